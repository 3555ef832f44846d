Imports System.Data.SqlServerCe

Public Class dspBackup

    ''' <summary>
    ''' Removes the price range info that is changed for each time Real Time/Sim is running
    ''' And this is all that changed in the pex db during GAW process
    ''' </summary>
    ''' <param name="pexDBPath">original pex.sdf path</param>
    ''' <param name="pexDBCopyPath">dup copy from pex.sdf </param>
    Public Sub CleanPriceInfoInDuplicatedPexDB(pexDBPath As String, pexDBCopyPath As String)
        ' There is no WHERE clause, so every Price row in the copy gets the same fixed StartDate
        ' and EndDate. The source file is only copied, never opened.
        Const sqlUpDatePriceDateRange As String = "UPDATE Price SET StartDate = @Start, EndDate = @End"

        ' Overwrites any existing file at the copy path.
        System.IO.File.Copy(pexDBPath, pexDBCopyPath, True)
        ' Max Database Size is in MB. 2048 raises SQL CE's 256 MB default so a large copy can be
        ' opened and written.
        Dim strSql = $"Data Source='{pexDBCopyPath}'; Max Database Size = 2048"
        Using ceCon = New SqlCeConnection(strSql)
            ceCon.Open()
            Using cmd = New SqlCeCommand(sqlUpDatePriceDateRange, ceCon)
                cmd.Parameters.Add("@Start", SqlDbType.DateTime).Value = New DateTime(1899, 1, 1)
                cmd.Parameters.Add("@End", SqlDbType.DateTime).Value = New DateTime(1900, 1, 1)
                cmd.ExecuteNonQuery()
            End Using
            ceCon.Close()
        End Using
    End Sub

End Class
