' Keeps one function record in memory as the current detail and stores it in the StrategyFunction
' table of a SQL Server Compact database reached through the inherited Connection. LoadDetails
' fills the record through LoadFunctionByID, and SaveDetails writes it back through Add. Add
' updates the row when the record's ID is nonzero, inserts it when the ID is 0, and after an
' insert reads the row back by name to learn its ID. The function type is kept in memory as an
' enumStrategyType name but stored as that member's integer, converted by StrategyTypeIsValid and
' StrategyTypeFromID. Each database method takes Me.Connection, opens it, and closes and disposes
' it in its Finally block. Option Strict Off lets Object values from GetInfoValue and SetInfoValue
' convert to the record's fields implicitly.
Option Strict Off
Option Explicit On

Imports System.Data.SqlServerCe
Imports pmStruct.pmData
Imports pmMessageBoxes

Public Class dspFunction

    Inherits dspBase

    ''' <summary>
    ''' The record being viewed or edited. LoadFunctionByID replaces it with a new instance, so it
    ''' is not the same object across loads.
    ''' </summary>
    Private CurrentRecord As New StrategyFunctionRecord

    Public Sub New()
        ' Gives a new, unloaded record the default type "EasyLanguage".
        PerformDataSetInit()
    End Sub

    Public ReadOnly Property StrategyFunction() As StrategyFunctionRecord
        Get
            Return CurrentRecord
        End Get
    End Property

    Public Overrides ReadOnly Property Type() As String
        Get
            Return "Function"
        End Get
    End Property

    Public Overloads Overrides Function PrettyType(Optional ByVal plural As Boolean = False) As String
            If plural Then
                Return "Functions"
            Else
                Return "Function"
            End If
    End Function

    ''' <summary>
    ''' An ID of 0 is an unsaved record, so nothing is deleted and Nothing is returned. A negative
    ''' ID means the current detail. When prompt is True and dependents are found, the dependency
    ''' set is returned without deleting, so the caller can confirm and call again with prompt
    ''' False.
    ''' </summary>
    Public Overloads Overrides Function DeleteDetailItem(Optional ByVal prompt As Boolean = True, Optional ByVal ID As Integer = -1) As DataSet

        Dim delCurrent As Boolean = False
        Dim DependencyDS As DataSet = Nothing
        Dim nCount As Integer

        If ID = 0 Then Return Nothing
        If ID < 0 Then
            ID = DetailId
        End If
        delCurrent = ID = DetailId
        DependencyDS = CreateDependencyDataset()
        CheckForDependencies(DependencyDS, ID)
        nCount = GetDependencyCount(DependencyDS)

        If nCount > 0 And prompt Then Return DependencyDS

        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim sSQL As String

        Try
            'open the connection
            Conn.Open()
            ' ID is an Integer, so only a number can reach the SQL text.
            sSQL = "Delete From StrategyFunction WHERE ID=" & ID.ToString

            Comm = New SqlCeCommand(sSQL, Conn)
            Comm.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            ' Comm was created with New, so it is never Nothing here.
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
        Return DependencyDS

    End Function

    ''' <summary>
    ''' Maps directly to the record's ID. 0 marks a new, unsaved record and -1 marks no record at
    ''' all, as SaveDetails treats it.
    ''' </summary>
    Public Overrides Property DetailId() As Integer
        Get
            Return CurrentRecord.ID
        End Get
        Set(ByVal Value As Integer)
            CurrentRecord.ID = Value
        End Set
    End Property

    Public Overrides Property DetailName() As String
        Get
            Return CurrentRecord.Name
        End Get
        Set(ByVal Value As String)
            CurrentRecord.Name = Value
        End Set
    End Property

    ''' <summary>
    ''' The column name is matched without regard to case, so "functiontext" returns FunctionText.
    ''' Any unrecognised name, such as "Foo", falls through to the ID.
    ''' </summary>
    Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
        Select Case sColumn.ToUpper
            Case "NAME" : Return CurrentRecord.Name
            Case "MODIFIED" : Return CurrentRecord.Modified
            Case "TYPE" : Return CurrentRecord.Type
            Case "FUNCTIONTEXT" : Return CurrentRecord.FunctionText
            Case Else : Return CurrentRecord.ID
        End Select
    End Function

    ''' <summary>
    ''' Only Name, Type and FunctionText can be set; any other column name, including ID and
    ''' Modified, is ignored. The Object value converts implicitly to the field's type.
    ''' </summary>
    Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
        Dim success As Boolean = False

        Select Case sColumn.ToUpper
            Case "NAME"
                CurrentRecord.Name = sValue
            Case "TYPE"
                CurrentRecord.Type = sValue
            Case "FUNCTIONTEXT"
                CurrentRecord.FunctionText = sValue
        End Select
        Return success

    End Function

    Protected Overrides Sub PerformDataSetInit()
        ' Sets the type by name. StrategyTypeIsValid later turns this name into the integer that
        ' is stored.
        SetInfoValue("Type", "EasyLanguage")
    End Sub

    ''' <summary>
    ''' A negative id means the current detail. If that is also negative, nothing is loaded. When
    ''' the id changes, handlers of the load-attempt event can veto the switch by setting
    ''' CancelSaveFlag. The flag is cleared first so a veto from an earlier call cannot carry over.
    ''' The record is read only when the id differs or forceReload is set. Any read error becomes a
    ''' DetailNotFoundException.
    ''' </summary>
    Public Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional supressDetailLoadEvent As Boolean = False)
        If id < 0 Then
            id = DetailId
        End If
        If id < 0 Then Exit Sub
        If RejectLoadDetails Then Exit Sub

        CancelSaveFlag = False
        If DetailId <> id Then
            RaiseLoadDetailAttemptEvent(DetailId, id)
        End If

        If DetailId <> id Or forceReload Then
            ' A handler vetoed the load. The flag is reset here so the veto does not leak into the
            ' next call.
            If CancelSaveFlag Then
                CancelSaveFlag = False
                Exit Sub
            End If
            Try
                LoadFunctionByID(id)
            Catch
                Throw New dspExceptions.DetailNotFoundException(Type, id)
            End Try
            ' LoadFunctionByID has replaced CurrentRecord, so these set the ID and name on the new
            ' instance.
            DetailId = id
            DetailName = CurrentRecord.Name
        End If

        If Not supressDetailLoadEvent Then RaiseDetailLoadedEvent(False)
    End Sub

    ''' <summary>
    ''' A DetailId of -1 means there is nothing to save, so it reports success. If prompting: Yes
    ''' saves; No reloads from the database, discarding edits, and returns True; Cancel returns
    ''' False so the caller can stop. Add inserts or updates and returns the row's ID. Modified is
    ''' stamped locally, while the database sets its own time with GetDate().
    ''' </summary>
    Public Overrides Function SaveDetails(Optional ByVal prompt As Boolean = False, Optional ByVal savingOnLeave As Boolean = False) As Boolean

        If DetailId = -1 Then Return True

        If prompt Then
            Dim SavePrompt As New YesNoBox("Save changes to " & Me.PrettyType & " " & DetailName & "?", "Save " & Me.PrettyType & " Changes", "Yes", "No")
            Select Case SavePrompt.ShowDialog
                Case Windows.Forms.DialogResult.Yes : 'continue with save
                Case Windows.Forms.DialogResult.No : LoadDetails(forceReload:=True) : Return True
                Case Windows.Forms.DialogResult.Cancel : Return False
            End Select
        End If

        DetailId = Add(CurrentRecord)
        CurrentRecord.Modified = Now
        Return True

    End Function

    ''' <summary>
    ''' An ID of 0 makes the next SaveDetails go through Add's insert path.
    ''' </summary>
    Public Overrides Sub InitializeCurrentRecord()
        CurrentRecord.ID = 0
        CurrentRecord.Name = ""
        CurrentRecord.Modified = Now
        CurrentRecord.Type = "EasyLanguage"
        CurrentRecord.FunctionText = ""
    End Sub

    ''' <summary>
    ''' Throws DuplicateDetailName when any row already has this name. That throw happens inside the
    ''' Try, so the Catch rethrows it and the Finally still closes the reader.
    ''' </summary>
    Public Overrides Sub CheckNameForDupe(ByVal sName As String)

        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim Dupe As Boolean
        Dim sSQL As String
        Dim DR As SqlCeDataReader = Nothing

        Try
            sSQL = "SELECT * FROM StrategyFunction Where Name=@Name"

            'open the connection
            Conn.Open()

            'Get the Current Records
            Comm = New SqlCeCommand(sSQL, Conn)
            Comm.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = sName

            DR = Comm.ExecuteReader()
            Dupe = DR.Read
            If Dupe Then
                Throw New dspExceptions.DuplicateDetailName(Type, sName)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing Then DR.Close()
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

    End Sub

    Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
        ' With the default -1, or with 0, FunctionList returns every row; a positive id returns
        ' only that row.
        Return FunctionList(id)
    End Function

    Public Overrides ReadOnly Property DetailCount() As Integer
        Get
            Return FunctionCount()
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when a row with exactly this id is read. The id is used as given.
    ''' </summary>
    Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        DetailExists = False
        Dim DR As SqlCeDataReader = Nothing
        Dim sSQL As String

        Try
            sSQL = "SELECT ID from StrategyFunction "
            sSQL = sSQL & "Where id = " & id.ToString

            'open the connection
            Conn.Open()

            'Get the Current Records
            Comm = New SqlCeCommand(sSQL, Conn)
            DR = Comm.ExecuteReader()
            DetailExists = DR.Read
            DR.Close()
            DR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing Then
                DR.Close()
            End If
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

    End Function

#Region " Private Functions "

    ''' <summary>
    ''' Only records of the EasyLanguage type have a description, which is their function text.
    ''' Other types, and Nothing or DBNull text, give "". The setter keeps nothing.
    ''' </summary>
    Public Overrides Property Description() As String
        Get
            Dim desc As Object = Nothing
            Select Case CurrentRecord.Type
                Case enumStrategyType.EasyLanguage.ToString : desc = GetInfoValue("FunctionText")
                Case Else : desc = ""
            End Select

            If desc Is Nothing Or IsDBNull(desc) Then
                Return ""
            Else
                Return CStr(desc)
            End If
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Private Sub CheckForDependencies(ByRef DependencyDS As DataSet, ByVal ID As Integer)

    End Sub

    ''' <summary>
    ''' Counts every row in the table and returns 0 when no row is read.
    ''' </summary>
    Private Function FunctionCount() As Integer
        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim DR As SqlCeDataReader = Nothing
        Dim sSQL As String
        FunctionCount = 0

        Try
            sSQL = "SELECT Count([ID]) as DetailCount From StrategyFunction"

            'setup the command object
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            Comm.CommandText = sSQL

            'open the connection
            Conn.Open()

            'Get the Current Records
            DR = Comm.ExecuteReader()
            If DR.Read Then
                FunctionCount = GetDBInteger(DR, "DetailCount")
            End If
            DR.Close()
            DR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing Then
                DR.Close()
            End If
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Scans enum values from 1 up to 10 and stops at the first value not defined, comparing names
    ''' without regard to case. It returns the matching value, so "easylanguage" returns
    ''' EasyLanguage's integer. If the name is not found it returns 0. Example: with values 1, 2 and
    ''' 4 defined, the scan stops at 3, so the member at 4 is never matched.
    ''' </summary>
    Private Function StrategyTypeIsValid(ByVal stratType As String) As Integer
        Dim nCount As Integer = 0

        For idx As Integer = 1 To 10
            If Not [Enum].IsDefined(GetType(enumStrategyType), idx) Then Exit For
            Dim stEnum As enumStrategyType = CType(idx, enumStrategyType)
            If stEnum.ToString.ToUpper = stratType.ToUpper Then
                nCount = idx
                Exit For
            End If
        Next idx
        Return nCount

    End Function

    ''' <summary>
    ''' The reverse of StrategyTypeIsValid. An undefined number, such as the 0 stored for an unknown
    ''' name, gives "".
    ''' </summary>
    Public Function StrategyTypeFromID(ByVal st As Integer) As String
        If [Enum].IsDefined(GetType(enumStrategyType), st) Then
            Dim stEnum As enumStrategyType = CType(st, enumStrategyType)
            Return stEnum.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Lists every enum member as an ID and name pair, with the same column names FunctionList
    ''' uses.
    ''' </summary>
    Public Function GetStrategyTypes() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("FunctionTypeID", GetType(Integer))
        dt.Columns.Add("FunctionType", GetType(String))
        For Each stEnum As enumStrategyType In [Enum].GetValues(GetType(enumStrategyType))
            Dim R As DataRow = dt.NewRow
            R("FunctionTypeID") = CInt(stEnum)
            R("FunctionType") = stEnum.ToString
            dt.Rows.Add(R)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Returns the rows ordered by name in a table named "Functions". The query renames the stored
    ''' integer type to FunctionTypeID and adds an empty Type column, and the loop below fills that
    ''' column with the enum name.
    ''' </summary>
    Public Function FunctionList(Optional ByVal id As Integer = -1) As DataSet

        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim DA As SqlCeDataAdapter
        Dim DS As DataSet
        Dim sSQL As String

        Try
            'Set the Select Statement 
            sSQL = "SELECT [ID],[Name],Modified,[Type] as FunctionTypeID,FunctionText,'' as [Type] "
            sSQL = sSQL & "FROM StrategyFunction "
            If id > 0 Then
                sSQL = sSQL & "Where Id = " & id.ToString & " "
            End If
            sSQL = sSQL & "Order by [Name]"

            'setup the command object
            Comm.Connection = Conn
            Comm.CommandType = CommandType.Text
            Comm.CommandText = sSQL

            'open the connection
            Conn.Open()

            'Get the Lookup Codes
            DS = New DataSet
            DA = New SqlCeDataAdapter
            DA.SelectCommand = Comm
            DA.Fill(DS, "Functions")

            'convert the function type to text
            For Each R As DataRow In DS.Tables(0).Rows()
                ' An undefined type number leaves Type as "".
                Dim fType As String = Me.StrategyTypeFromID(GetDBInteger(R, "FunctionTypeID"))
                R.BeginEdit()
                R("Type") = fType
                R.EndEdit()
            Next

            Return DS

        Catch ex As Exception
            Throw ex
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Gives the same result as the Description getter: the function text for EasyLanguage records,
    ''' otherwise "".
    ''' </summary>
    Public ReadOnly Property FunctionText() As String
        Get
            Dim desc As Object = Nothing
            Select Case CurrentRecord.Type
                Case enumStrategyType.EasyLanguage.ToString : desc = GetInfoValue("FunctionText")
                Case Else : desc = ""
            End Select

            If desc Is Nothing Or IsDBNull(desc) Then
                Return ""
            Else
                Return CStr(desc)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies only Name, Type and FunctionText. The current ID and Modified time stay, so a later
    ''' save updates the current row. The result is always True.
    ''' </summary>
    Public Function SetFunction(ByVal stFunc As StrategyFunctionRecord) As Boolean
        CurrentRecord.Name = stFunc.Name
        CurrentRecord.Type = stFunc.Type
        CurrentRecord.FunctionText = stFunc.FunctionText
        Return True

    End Function

    Public Property StrategyType() As String
        Get
            ' GetInfoValue returns Object. Option Strict Off converts it to String here.
            Return GetInfoValue("Type")
        End Get
        Set(ByVal Value As String)
            SetInfoValue("Type", Value)
        End Set
    End Property

    Public ReadOnly Property StrategyTypeID() As Integer
        Get
            ' Returns the stored integer for the current type name, or 0 if the name is not an
            ' enum member.
            Return StrategyTypeIsValid(GetInfoValue("Type"))
        End Get
    End Property

    ''' <summary>
    ''' An ID of 0 means insert: the name is checked for duplicates first. A nonzero ID must already
    ''' exist and is updated. The name is re-checked only when it changes. Any failure of the
    ''' duplicate check, not just a real duplicate, is reported as "already exists".
    ''' </summary>
    Public Function Add(ByVal st As StrategyFunctionRecord) As Integer

        Dim FunctionExists As Boolean = False
        Dim Conn As SqlCeConnection
        Dim Comm As SqlCeCommand
        Dim sSQL As String
        Dim ID As Integer

        If st.ID = 0 Then
            'Make sure that the Detail does not already exist 
            Try
                CheckNameForDupe(st.Name)
            Catch ex As Exception
                Throw New Exception("Function " & st.Name & " already exists.")
            End Try
            ' Despite its name, True here selects the INSERT branch below.
            FunctionExists = True
        Else
            Dim rd As StrategyFunctionRecord = FunctionByID(st.ID)
            If rd.ID = 0 Then
                Throw New Exception("Error: FunctionID (" & CStr(st.ID) & ") does not exist.")
            Else
                ' Compares the stored name with the trimmed new name, both lowercased. Renaming
                ' "abc" to " ABC " is therefore not checked for duplicates.
                If rd.Name.ToLower <> st.Name.Trim.ToLower Then    'Make sure not about to make a dupe
                    'Make sure that the Detail does not already exist 
                    Try
                        CheckNameForDupe(st.Name)
                    Catch ex As Exception
                        Throw New Exception("Function " & st.Name & " already exists.")
                    End Try
                End If
            End If
        End If

        Conn = Me.Connection
        ID = 0

        Conn.Open()

        Try
            sSQL = ""
            ' Cleared so the Finally's Nothing test covers a failure before the command exists.
            Comm = Nothing
            If FunctionExists Then
                sSQL = "INSERT INTO StrategyFunction (Modified,[Name],Type,FunctionText) "
                sSQL = sSQL & "VALUES (GetDate(),@FunctionName,@FunctionType,@FunctionText)"
            Else
                sSQL = "UPDATE StrategyFunction SET Modified = GetDate(), "
                sSQL = sSQL & "[Name]=@FunctionName,"
                sSQL = sSQL & "Type=@FunctionType,"
                sSQL = sSQL & "FunctionText=@FunctionText "
                sSQL = sSQL & "WHERE ID = " & st.ID.ToString
                ID = st.ID
            End If

            Comm = New SqlCeCommand(sSQL, Conn)
            Comm.Parameters.Add("@FunctionName", SqlDbType.NVarChar, 100).Value = st.Name
            ' The type is stored as its enum integer. An unknown name is stored as 0.
            Comm.Parameters.Add("@FunctionType", SqlDbType.Int).Value = StrategyTypeIsValid(st.Type)
            Comm.Parameters.Add("@FunctionText", SqlDbType.NText).Value = st.FunctionText

            Comm.ExecuteNonQuery()

        Catch ex As Exception
            ' Wraps any database error, keeping its message.
            Throw New Exception("Unable to save Function Record: " & ex.Message)
        Finally
            If Not Comm Is Nothing Then Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

        If FunctionExists Then
            'Need to get the ID from the insert
            Dim rd As StrategyFunctionRecord = FunctionByName(st.Name)
            If rd.ID = 0 Then
                Throw New Exception("Unable to insert Function Record for " & st.Name & ".")
            Else
                ID = rd.ID
            End If
        End If
        Return ID

    End Function

    ''' <summary>
    ''' Returns a new record. If no row matches, its ID stays at 0, and callers test that. A null
    ''' name is searched as "".
    ''' </summary>
    Public Function FunctionByName(ByVal sName As String) As StrategyFunctionRecord

        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim sSQL As String
        Dim DR As SqlCeDataReader = Nothing
        Dim FR As New StrategyFunctionRecord

        Try
            sSQL = "SELECT * FROM StrategyFunction Where Name=@Name"

            'open the connection
            Conn.Open()

            'Get the Current Records
            Comm = New SqlCeCommand(sSQL, Conn)
            Comm.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = If(sName, "")
            DR = Comm.ExecuteReader()
            If DR.Read Then
                FR.ID = GetDBInteger(DR, "ID")
                FR.Modified = GetDBDate(DR, "Modified", DateTime.MinValue)
                FR.Name = GetDBString(DR, "Name")
                ' Turns the stored integer back into the enum name. An undefined number gives "".
                FR.Type = StrategyTypeFromID(GetDBInteger(DR, "Type"))
                FR.FunctionText = GetDBString(DR, "FunctionText")
            End If
            DR.Close()
            DR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing Then
                DR.Close()
            End If
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

        Return FR

    End Function

    ''' <summary>
    ''' Returns "" when no row has this name.
    ''' </summary>
    Public Function FunctionTextByName(ByVal sName As String) As String

        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim sSQL As String
        Dim DR As SqlCeDataReader = Nothing
        Dim retVal As String = ""

        Try
            sSQL = "SELECT FunctionText FROM StrategyFunction Where Name=@Name"

            'open the connection
            Conn.Open()

            'Get the Current Records
            Comm = New SqlCeCommand(sSQL, Conn)
            Comm.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = If(sName, "")
            DR = Comm.ExecuteReader()
            If DR.Read Then
                retVal = GetDBString(DR, "FunctionText")
            End If
            DR.Close()
            DR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing Then
                DR.Close()
            End If
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Returns a record with ID 0 when the id is not found, which Add uses to detect a missing row.
    ''' </summary>
    Public Function FunctionByID(ByVal id As Integer) As StrategyFunctionRecord

        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim sSQL As String
        Dim DR As SqlCeDataReader = Nothing
        Dim FR As New StrategyFunctionRecord

        Try
            sSQL = "SELECT * FROM StrategyFunction Where Id=" & id.ToString

            'open the connection
            Conn.Open()

            'Get the Current Records
            Comm = New SqlCeCommand(sSQL, Conn)
            DR = Comm.ExecuteReader()
            If DR.Read Then
                FR.ID = GetDBInteger(DR, "ID")
                FR.Modified = GetDBDate(DR, "Modified", DateTime.MinValue)
                FR.Name = GetDBString(DR, "Name")
                FR.Type = StrategyTypeFromID(GetDBInteger(DR, "Type"))
                FR.FunctionText = GetDBString(DR, "FunctionText")
            End If
            DR.Close()
            DR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing Then
                DR.Close()
            End If
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try

        Return FR

    End Function

    ''' <summary>
    ''' Replaces CurrentRecord before querying. If no row matches, it is left as a fresh record and
    ''' no exception is raised; only database errors propagate to LoadDetails.
    ''' </summary>
    Private Sub LoadFunctionByID(ByVal id As Integer)

        Dim Conn As SqlCeConnection = Me.Connection
        Dim Comm As New SqlCeCommand
        Dim sSQL As String
        Dim DR As SqlCeDataReader = Nothing

        CurrentRecord = New StrategyFunctionRecord

        Try
            sSQL = "SELECT * FROM StrategyFunction Where Id=" & id.ToString

            'open the connection
            Conn.Open()

            'Get the Current Records
            Comm = New SqlCeCommand(sSQL, Conn)
            DR = Comm.ExecuteReader()
            If DR.Read Then
                CurrentRecord.ID = GetDBInteger(DR, "ID")
                CurrentRecord.Modified = GetDBDate(DR, "Modified", DateTime.MinValue)
                CurrentRecord.Name = GetDBString(DR, "Name")
                CurrentRecord.Type = StrategyTypeFromID(GetDBInteger(DR, "Type"))
                CurrentRecord.FunctionText = GetDBString(DR, "FunctionText")
            End If
            DR.Close()
            DR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If Not DR Is Nothing Then
                DR.Close()
            End If
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try


    End Sub

#End Region

End Class
