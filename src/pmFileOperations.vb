' Small file-system helpers for deleting files, validating names and clearing the read-only
' attribute.
Imports System.IO


Public Module pmFileOperations

    ''' <summary>
    ''' Returns True only when the file existed and was deleted; an empty path, a missing file or
    ''' any exception from Delete gives False.
    ''' </summary>
    Public Function SafeDeleteFile(thePathName As String) As Boolean
        If Not String.IsNullOrEmpty(thePathName) AndAlso File.Exists(thePathName) Then
            Try
                File.Delete(thePathName)
                Return True
            Catch
            End Try

        End If
        Return False
    End Function

    ''' <summary>
    ''' Invalid file-name characters include path separators, so a directory-qualified path returns
    ''' False.
    ''' </summary>
    Public Function IsValidPathName(theFileName As String) As Boolean
        If String.IsNullOrWhiteSpace(theFileName) Then
            Return False
        Else
            For Each sChar As Char In Path.GetInvalidFileNameChars
                If theFileName.IndexOf(sChar) >= 0 Then
                    Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Does nothing when the file does not exist.
    ''' </summary>
    Public Sub ClearReadOnlyAttribue(thePathname As String)
        Dim pmFID As New FileInfo(thePathname)
        If pmFID.Exists Then
            pmFID.IsReadOnly = False
        End If
    End Sub
End Module
