' Stores named session templates and assigns them to price and strategy-group pairs in a SQL
' Server Compact database, using the inherited Connection. A template's Sessions column holds a
' packed string of fixed 11-character entries. SortSessions orders those entries, and
' GetSessionTable expands them into display rows. Assignment rows in
' SystemGroup_Instrument_Sessions refer to templates by name, so Rename and Delete change both
' tables. Each query goes through one of three private helpers, which open the shared connection
' for that one statement and close it in a Finally block, so callers can run one statement after
' another.
Imports System.Data.SqlServerCe
Imports pmStruct.pmData
Imports System.Text


Public Class dspSession
    Inherits dspBase

#Region " sub/Funcs"
    ''' <summary>
    ''' Loads the whole result into a DataTable before the connection closes, so callers can walk
    ''' the rows and run more statements afterwards. The Finally block closes the connection even
    ''' when the command or reader throws.
    ''' </summary>
    Private Function ExecuteTable(ByVal sql As String, Optional ByVal parameters() As SqlCeParameter = Nothing) As DataTable
        Dim dt As New DataTable

        Connection.Open()
        Try
            Using objCommand As New SqlCeCommand(sql, Connection)
                If parameters IsNot Nothing Then
                    objCommand.Parameters.AddRange(parameters)
                End If
                dt.Load(objCommand.ExecuteReader)
            End Using
        Finally
            Connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no row. Exists
    ''' and GetSessionsTemplateName rely on that Nothing.
    ''' </summary>
    Private Function ExecuteScalar(ByVal sql As String, Optional ByVal parameters() As SqlCeParameter = Nothing) As Object
        Dim objReturn As Object = Nothing

        Connection.Open()
        Try
            Using objCommand As New SqlCeCommand(sql, Connection)
                If parameters IsNot Nothing Then
                    objCommand.Parameters.AddRange(parameters)
                End If
                objReturn = objCommand.ExecuteScalar
            End Using
        Finally
            Connection.Close()
        End Try

        Return objReturn
    End Function

    ''' <summary>
    ''' Runs every insert, update and delete in this class as a single statement. No transaction
    ''' spans two calls.
    ''' </summary>
    Private Sub ExecuteNonQuery(ByVal sql As String, Optional ByVal parameters() As SqlCeParameter = Nothing)
        Connection.Open()
        Try
            Using objCommand As New SqlCeCommand(sql, Connection)
                If parameters IsNot Nothing Then
                    objCommand.Parameters.AddRange(parameters)
                End If
                objCommand.ExecuteNonQuery()
            End Using
        Finally
            Connection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Overwrites the packed string of an existing template. It affects no row when the name is
    ''' absent, which is why Add checks Exists first.
    ''' </summary>
    Private Sub Update(name As String, strSessions As String)
        Dim sql As String
        Dim parameters(1) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@Name", name)
        parameters(1) = New SqlCeParameter("@Sessions", strSessions)
        sql = "UPDATE SessionsTemplate SET Sessions=@Sessions WHERE [Name]=@Name"
        ExecuteNonQuery(sql, parameters)
    End Sub

    Private Sub AddNewSession(name As String, strSessions As String)
        Dim sql As String
        Dim parameters(1) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@Name", name)
        parameters(1) = New SqlCeParameter("@Sessions", strSessions)
        sql = "INSERT INTO SessionsTemplate ([Name],Sessions) VALUES (@Name,@Sessions)"
        ExecuteNonQuery(sql, parameters)
    End Sub
#End Region

    Public Sub New()
        PerformDataSetInit()
    End Sub

    ''' <summary>
    ''' Orders entries by characters 1 to 5 of each: the start day digit plus HHMM. Because these
    ''' fields are fixed-width digits, ordinal comparison gives chronological order. Example:
    ''' "02093016000" and "01093016000" compare as "20930" against "10930", so the second entry,
    ''' which starts on day 1, comes first. The input must be a whole number of 11-character
    ''' entries. Null and strings shorter than 10 are returned unchanged.
    ''' </summary>
    Public Function SortSessions(strSessions As String) As String
        If strSessions Is Nothing OrElse strSessions.Length < 10 Then
            Return strSessions
        End If

        Dim lst As New List(Of String)
        For i As Integer = 0 To strSessions.Length - 1 Step 11
            lst.Add(strSessions.Substring(i, 11))
        Next
        lst.Sort(Function(a, b) String.CompareOrdinal(a.Substring(1, 5), b.Substring(1, 5)))

        Dim sb As New StringBuilder
        For Each s As String In lst
            sb.Append(s)
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' True when at least one SessionsTemplate row carries this name.
    ''' </summary>
    Public Function Exists(name As String) As Boolean
        Dim sql As String
        Dim parameters(0) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@Name", name)
        sql = "SELECT [Name] FROM SessionsTemplate WHERE [Name]=@Name"
        Return ExecuteScalar(sql, parameters) IsNot Nothing
    End Function

    ''' <summary>
    ''' Renames the template and repoints every assignment that used the old name, so assignments
    ''' stay linked to it. The two updates run as separate statements, and the second command gets
    ''' newly built parameter objects.
    ''' </summary>
    Public Sub Rename(oldName As String, newName As String)
        Dim sql As String
        Dim parameters(1) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@OldName", oldName)
        parameters(1) = New SqlCeParameter("@NewName", newName)
        sql = "UPDATE SessionsTemplate SET [Name]=@NewName  WHERE [Name]=@OldName"
        ExecuteNonQuery(sql, parameters)
        parameters(0) = New SqlCeParameter("@OldName", oldName)
        parameters(1) = New SqlCeParameter("@NewName", newName)
        sql = "UPDATE SystemGroup_Instrument_Sessions SET SessionTemplateName=@NewName  WHERE SessionTemplateName=@OldName"
        ExecuteNonQuery(sql, parameters)
    End Sub

    ''' <summary>
    ''' Inserts a new template, or replaces the sessions string of an existing template with the
    ''' same name.
    ''' </summary>
    Public Sub Add(name As String, strSessions As String)
        If Exists(name) Then
            Update(name, strSessions)
        Else
            AddNewSession(name, strSessions)
        End If
    End Sub

    ''' <summary>
    ''' Removes the template and all of its assignments, using two independent statements as Rename
    ''' does.
    ''' </summary>
    Public Sub Delete(name As String)
        Dim sql As String
        Dim parameters(0) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@Name", name)
        sql = "DELETE SessionsTemplate WHERE [Name]=@Name"
        ExecuteNonQuery(sql, parameters)
        parameters(0) = New SqlCeParameter("@Name", name)
        sql = "DELETE SystemGroup_Instrument_Sessions WHERE SessionTemplateName=@Name"
        ExecuteNonQuery(sql, parameters)

    End Sub

    ''' <summary>
    ''' Expands each 11-character entry into one row. Character 0 is the SEOC flag ("1" means True),
    ''' character 1 the start DayOfWeek digit, characters 2-5 the start HHMM, character 6 the end
    ''' day digit and characters 7-10 the end HHMM. Example: "01093016000" yields "Monday 09:30 AM",
    ''' "Monday 04:00 PM", False in an English culture. An unknown name gives a null string, and so
    ''' an empty table with the three columns.
    ''' </summary>
    Public Function GetSessionTable(name As String) As DataTable
        Dim strSessions As String = GetSessions(name)
        Dim dt As DataTable = CreateSessionsTable()
        If strSessions Is Nothing Then
            Return dt
        End If

        For i As Integer = 0 To strSessions.Length - 1 Step 11
            Dim start As DateTime
            Dim end1 As DateTime
            Dim startHr As String
            Dim startMin As String
            Dim endHr As String
            Dim endMin As String

            startHr = strSessions.Substring(i + 2, 2)
            startMin = strSessions.Substring(i + 4, 2)
            ' January 1 of year 1 only carries the time of day so it can be formatted with "hh:mm
            ' tt". Hours must be 00-23 and minutes 00-59, or the parse or the constructor throws.
            start = New DateTime(1, 1, 1, Integer.Parse(startHr), Integer.Parse(startMin), 0)
            endHr = strSessions.Substring(i + 7, 2)
            endMin = strSessions.Substring(i + 9, 2)
            end1 = New DateTime(1, 1, 1, Integer.Parse(endHr), Integer.Parse(endMin), 0)
            ' Each day digit is cast to DayOfWeek, where 0 is Sunday and 6 is Saturday, and its
            ' enum name is put before the 12-hour time.
            dt.Rows.Add(New Object() {CType(Integer.Parse(CStr(strSessions.Chars(i + 1))), DayOfWeek).ToString & " " & start.ToString("hh:mm tt"),
                         CType(Integer.Parse(CStr(strSessions.Chars(i + 6))), DayOfWeek).ToString & " " & end1.ToString("hh:mm tt"),
                         strSessions.Chars(i) = "1"c})
        Next

        Return dt
    End Function

    Public Function GetAllTemplateNames() As DataTable
        Dim sql As String

        sql = "SELECT [Name] FROM SessionsTemplate ORDER BY [Name]"
        Return ExecuteTable(sql)
    End Function

    ''' <summary>
    ''' The Start, End, SEOC column order here must match the row arrays that GetSessionTable adds.
    ''' </summary>
    Public Function CreateSessionsTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Start", GetType(String))
        dt.Columns.Add("End", GetType(String))
        dt.Columns.Add("SEOC", GetType(Boolean))

        Return dt
    End Function

    ''' <summary>
    ''' Returns Nothing when no template has this name.
    ''' </summary>
    Private Function GetSessions(name As String) As String
        Dim sql As String
        Dim parameters(0) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@Name", name)
        sql = "SELECT Sessions FROM SessionsTemplate WHERE [Name]=@Name"
        Return CType(ExecuteScalar(sql, parameters), String)
    End Function

    ''' <summary>
    ''' Resolves the pair's assigned template name, then that template's sessions string. When the
    ''' pair has no assignment, the second lookup runs with the empty name returned by
    ''' GetSessionsTemplateName.
    ''' </summary>
    Public Function GetSessions(priceId As Integer,
                                strategyGroupId As Integer) As String
        Dim name As String = GetSessionsTemplateName(priceId, strategyGroupId)
        Return GetSessions(name)
    End Function

    ''' <summary>
    ''' The parameters are named, so their order in the array need not follow the SQL. Returns the
    ''' empty string rather than Nothing when the pair has no row.
    ''' </summary>
    Public Function GetSessionsTemplateName(priceId As Integer,
                                            strategyGroupId As Integer) As String
        Dim sql As String
        Dim parameters(1) As SqlCeParameter
        Dim obj As Object

        parameters(0) = New SqlCeParameter("@SystemGroupID", strategyGroupId)
        parameters(1) = New SqlCeParameter("@PriceID", priceId)
        sql = "SELECT SessionTemplateName FROM SystemGroup_Instrument_Sessions WHERE SystemGroupID=@SystemGroupID AND PriceID=@PriceID"
        obj = ExecuteScalar(sql, parameters)
        If obj Is Nothing Then
            Return ""
        End If

        Return CStr(obj)
    End Function

    Public Sub DeleteSessionsForSymbol(priceId As Integer,
                                       strategyGroupId As Integer)
        Dim sql As String
        Dim parameters(1) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@SystemGroupID", strategyGroupId)
        parameters(1) = New SqlCeParameter("@PriceID", priceId)
        sql = "DELETE  SystemGroup_Instrument_Sessions WHERE SystemGroupID=@SystemGroupID AND PriceID=@PriceID"
        ExecuteNonQuery(sql, parameters)
    End Sub

    ''' <summary>
    ''' Inserts without checking for an existing row for the same pair. DeleteSessionsForSymbol
    ''' removes such rows.
    ''' </summary>
    Public Sub SaveSessionsForSymbol(priceID As Integer,
                                     strategyGroupId As Integer,
                                     tempName As String)
        Dim sql As String
        Dim parameters(2) As SqlCeParameter

        parameters(0) = New SqlCeParameter("@SystemGroupID", strategyGroupId)
        parameters(1) = New SqlCeParameter("@PriceID", priceID)
        parameters(2) = New SqlCeParameter("@SessionTemplateName", tempName)
        sql = "INSERT INTO SystemGroup_Instrument_Sessions (SystemGroupID,PriceID,SessionTemplateName) VALUES (@SystemGroupID,@PriceID,@SessionTemplateName)"
        ExecuteNonQuery(sql, parameters)
    End Sub

    ''' <summary>
    ''' For each assigned price whose VolumeType differs from volType, finds the price with the same
    ''' instrument, compression and minutes but the new volume type. It then repoints the assignment
    ''' to that price and keeps the same template. All assignment rows are read into memory first,
    ''' so the updates inside the loop do not disturb the iteration.
    ''' </summary>
    Public Sub UpdateSessionsForVolTypeChanged(strategyGroupId As Integer,
                                               volType As Integer)
        Dim sql As String
        Dim parameters(0) As SqlCeParameter
        Dim dt As DataTable
        Dim currentPrice As PriceRecord
        Dim newPrice As PriceRecord

        parameters(0) = New SqlCeParameter("@SystemGroupID", strategyGroupId)
        sql = "SELECT * FROM SystemGroup_Instrument_Sessions WHERE SystemGroupID=@SystemGroupID"
        dt = ExecuteTable(sql, parameters)
        Dim dspPrice As New dspPrice(True, 400, 250)
        For Each dr As DataRow In dt.Rows
            currentPrice = dspPrice.PriceByID(CInt(dr("PriceID")))
            If currentPrice.VolumeType <> volType Then
                newPrice = dspPrice.PriceIdByCompressionID(currentPrice.InstrumentID, currentPrice.CompressionID, currentPrice.Minutes, volType, True)
                ' The array was sized for the single SELECT parameter. It is resized to three for
                ' the UPDATE, and new parameter objects are built on each pass.
                ReDim parameters(2)
                parameters(0) = New SqlCeParameter("@SystemGroupID", strategyGroupId)
                parameters(1) = New SqlCeParameter("@NewPriceID", newPrice.ID)
                parameters(2) = New SqlCeParameter("@OldPriceID", currentPrice.ID)
                sql = "UPDATE SystemGroup_Instrument_Sessions SET PriceID=@NewPriceID WHERE SystemGroupID=@SystemGroupID AND PriceID=@OldPriceID"
                ExecuteNonQuery(sql, parameters)
            End If
        Next
    End Sub

#Region "Not Implemented"

    ''' <summary>
    ''' These are members that dspBase requires. CheckNameForDupe does nothing and every other
    ''' member below throws NotImplementedException, so code working through dspBase must not call
    ''' them on a dspSession.
    ''' </summary>
    Public Overrides Sub CheckNameForDupe(sName As String)
    End Sub

    Public Overrides Function DeleteDetailItem(Optional prompt As Boolean = True,
                                               Optional ID As Integer = -1) As DataSet
        Throw New NotImplementedException("dspSession.DeleteDetailItem")
    End Function

    Public Overrides Property Description() As String
        Get
            Throw New NotImplementedException("dspSession.Description.Get")
        End Get
        Set(value As String)
            Throw New NotImplementedException("dspSession.Description.Set")
        End Set
    End Property

    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Throw New NotImplementedException("dspSession.DetailCount")
        End Get
    End Property

    Public Overrides Function DetailExists(Optional id As Integer = -1) As Boolean
        Throw New NotImplementedException("dspSession.DetailExists")
    End Function

    Public Overrides Property DetailId() As Integer
        Get
            Throw New NotImplementedException("dspSession.DetailId.Get")
        End Get
        Set(value As Integer)
            Throw New NotImplementedException("dspSession.DetailID.Set")
        End Set
    End Property

    Public Overrides Function DetailList(Optional id As Integer = -1) As DataSet
        Throw New NotImplementedException("dspSession.DetailList")
    End Function

    Public Overrides Property DetailName() As String
        Get
            Throw New NotImplementedException("dspSession.DetailName.Get")
        End Get
        Set(value As String)
            Throw New NotImplementedException("dspSession.DetailName.Set")
        End Set
    End Property

    Public Overrides Function GetInfoValue(sColumn As String) As Object
        Throw New NotImplementedException("dspSession.GetInfoValue")
    End Function

    Public Overrides Sub InitializeCurrentRecord()
        Throw New NotImplementedException("dspSession.InitializeCurrentRecord")
    End Sub

    Public Overrides Function PrettyType(Optional plural As Boolean = False) As String
        Throw New NotImplementedException("dspSession.PrettyType.Get")
    End Function

    Public Overrides Function SetInfoValue(sColumn As String,
                                           sValue As Object) As Boolean
        Throw New NotImplementedException("dspSession.SetInfoValue")
    End Function

    Public Overrides ReadOnly Property Type() As String
        Get
            Throw New NotImplementedException("dspSession.Type.Get")
        End Get
    End Property

#End Region 'Not Implemented

End Class
