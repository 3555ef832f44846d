' Holds one portfolio stop component, meaning the DLL path and class that implement it plus its
' named parameters, and moves it between the strategy structure, the database and the component
' DLL. Load reads the stop row and its stored parameters. It then maps a relative DLL path into
' the component directory, checks that the file exists, and instantiates the DLL class so its
' declared parameters can be merged with the stored ones. Save rewrites both tables for one
' portfolio and component by deleting first and then inserting. The copying constructor and the
' widening conversion translate to and from PortfolioStopStrategy.
Imports pmStruct
Imports pmInterface
Imports pmEngineWrapper
Imports System.IO
Imports System.Reflection
Imports pmDataSetProviders.dspBase
Imports System.Linq

Public Class PortfolioStop

    ''' <summary>
    ''' Zero means no component. IsValid rejects it, and Save then only deletes.
    ''' </summary>
    Private m_ComponentID As Integer
    Private m_DLLClass As String
    Private m_DLLName As String
    Private m_ComponentName As String
    Private m_ComponentDescription As String
    Private m_Inputs As List(Of pmStruct.pmData.ParameterRecord)

    Public Sub New()
        m_Inputs = New List(Of pmStruct.pmData.ParameterRecord)
        ' Strings start empty rather than Nothing, so Load's StartsWith call and IsValid still
        ' work when the stop query returns no row.
        m_DLLClass = String.Empty
        m_DLLName = String.Empty
        m_ComponentID = 0
        m_ComponentDescription = String.Empty
        m_ComponentName = String.Empty
    End Sub

    ''' <summary>
    ''' Builds the list from the structure's Parms array, so the array itself is not kept.
    ''' </summary>
    Public Sub New(ByRef theSource As pmStruct.pmData.PortfolioStopStrategy)
        m_DLLClass = theSource.DLLClass
        m_DLLName = theSource.DLLName
        m_ComponentID = theSource.ComponentID
        m_ComponentName = theSource.ComponentName
        m_ComponentDescription = theSource.ComponentDescr
        m_Inputs = New List(Of pmStruct.pmData.ParameterRecord)

        For Each p As pmStruct.pmData.ParameterRecord In theSource.Parms
            ' Each source parameter is copied field by field into a fresh record, including its
            ' range settings (Min, Max, ParmStep, Ranged).
            Dim array_parm As New pmStruct.pmData.ParameterRecord()

            With array_parm
                .Name = p.Name
                .CurVal = p.CurVal
                .DefaultValue = p.DefaultValue
                .Description = p.Description
                .Max = p.Max
                .Min = p.Min
                .ParmStep = p.ParmStep
                .Ranged = p.Ranged
                .Type = p.Type
                .Value = p.Value
            End With

            m_Inputs.Add(array_parm)
        Next
    End Sub

    ''' <summary>
    ''' Parms becomes a new array made from the current list, so later Add or Remove calls on the
    ''' list do not change the returned structure.
    ''' </summary>
    Public Shared Widening Operator CType(value As PortfolioStop) As pmStruct.pmData.PortfolioStopStrategy
        Return New pmStruct.pmData.PortfolioStopStrategy() With {
                .DLLClass = value.m_DLLClass,
                .DLLName = value.DLLName,
                .ComponentID = value.ComponentID,
                .ComponentName = value.ComponentName,
                .ComponentDescr = value.m_ComponentDescription,
                .Parms = value.m_Inputs.ToArray()
                }
    End Operator

    Public Property ComponentID() As Integer
        Get
            Return m_ComponentID
        End Get

        Set(value As Integer)
            m_ComponentID = value
        End Set
    End Property
    Public Property ComponentName() As String
        Get
            Return m_ComponentName
        End Get

        Set(value As String)
            m_ComponentName = value
        End Set
    End Property
    Public Property ComponentDescription() As String
        Get
            Return m_ComponentDescription
        End Get

        Set(value As String)
            m_ComponentDescription = value
        End Set
    End Property
    Public Property DLLName() As String
        Get
            Return m_DLLName
        End Get

        Set(value As String)
            m_DLLName = value
        End Set
    End Property
    Public Property DLLClass() As String
        Get
            Return m_DLLClass
        End Get

        Set(value As String)
            m_DLLClass = value
        End Set
    End Property
    Public Property Parms() As List(Of pmStruct.pmData.ParameterRecord)
        Get
            ' Returns the live list, so callers that edit it change what Save writes.
            Return m_Inputs
        End Get

        Set(value As List(Of pmStruct.pmData.ParameterRecord))
            ' Replaces the list reference outright; the caller's list is then shared with this
            ' object.
            m_Inputs = value
        End Set
    End Property


    ''' <summary>
    ''' Load portfolio stop from database 
    ''' </summary>
    Public Shared Function Load(ByVal thePortfolioID As Integer,
                                ByVal theComponentID As Integer,
                                Optional ByVal theDatabase As String = Nothing) As PortfolioStop

        If String.IsNullOrEmpty(theDatabase) Then
            ' With no database given, Load reads the same file that Save always writes to.
            theDatabase = "pmDB.sdf"
        End If

        ' Joins the stop row with its Component row to get the DLL location and class for this
        ' portfolio and component pair.
        Dim SQL As String = String.Format("Select c.ComponentID, c.ComponentName, p.Description, c.DLLName, c.DLLClass " &
                    "From Portfolio_Stop p INNER JOIN Component c ON c.ComponentID=p.ComponentID  WHERE P.PortfolioID={0} AND c.ComponentID={1}", thePortfolioID, theComponentID)

        Dim myStop As New PortfolioStop()
        myStop.m_Inputs = New List(Of pmStruct.pmData.ParameterRecord)

        Data.DatabasePool.Instance(theDatabase).ExecuteReader(SQL,
            Function(reader As IDataReader) As Boolean

                ' Each row read overwrites the same fields. The callback returns False here,
                ' unlike the parameter callback below, which returns True for every row.
                myStop.m_ComponentID = GetDBInteger(reader, "ComponentID")
                myStop.m_ComponentName = GetDBString(reader, "ComponentName")
                myStop.m_ComponentDescription = GetDBString(reader, "Description")
                myStop.m_DLLClass = GetDBString(reader, "DLLClass")
                myStop.m_DLLName = GetDBString(reader, "DLLName")

                Return False

            End Function)

        ''''''''''''''''''''''''''
        ' Map the DLLName
        '
        If myStop.m_DLLName.StartsWith(".\") Then

            ' A stored name such as ".\StopA.dll" becomes ComponentDir combined with "StopA.dll".
            ' Any other form is used as stored.
            myStop.m_DLLName = Path.Combine(dspDirectoryMapper.Instance().ComponentDir, myStop.m_DLLName.Substring(2))

        End If

        ' Throws both when no stop row matched (the ID is still 0) and when the DLL file is
        ' absent, before any reflection load is tried.
        If Not myStop.IsValid Then
            Throw New dspBase.DLLNameNotFoundException(pmResources.Properties.Resources.DISPLAY_COMPONENT_NAME_PORTFOLIO_STOP, myStop.m_DLLName)
        End If

        ' Reads the stored values only; descriptions and defaults are filled in later from the DLL
        ' by SyncParameters.
        SQL = "Select Name, ParamType, ParamValue From Portfolio_StopParameter Where PortfolioId=" & Convert.ToString(thePortfolioID) & " AND ComponentID=" & Convert.ToString(theComponentID)

        Data.DatabasePool.Instance(theDatabase).ExecuteReader(SQL,
            Function(reader As IDataReader) As Boolean

                Dim Para As New pmData.ParameterRecord
                Para.Name = GetDBString(reader, "Name")
                ' ParamType is stored as an integer and cast back to the enum, mirroring the
                ' integer cast in Save.
                Para.Type = CType(GetDBInteger(reader, "ParamType"), pmData.enumParamType)
                Para.Value = GetDBString(reader, "ParamValue")

                Call myStop.m_Inputs.Add(Para)

                Return True

            End Function)

        ' Runs after both reads because the merge needs the stored parameters and a validated DLL
        ' path.
        myStop.SyncParameters()

        Return myStop

    End Function

    ''' <summary>
    ''' Save this portfolio stop into the database
    ''' </summary>
    Public Sub Save(ByVal portfolioid As Integer)

        ' First delete the existing record
        Data.DatabasePool.Instance("pmDB.sdf").
            ExecuteNonQuerySql(String.Format("DELETE FROM Portfolio_StopParameter Where PortfolioID={0} AND ComponentID={1}",
                                    portfolioid, ComponentID))
        Data.DatabasePool.Instance("pmDB.sdf").
            ExecuteNonQuerySql(String.Format("DELETE FROM Portfolio_Stop Where PortfolioID={0} AND ComponentID={1}",
                                    portfolioid, ComponentID))
        ' With ComponentID 0 or below, Save ends after the deletes, leaving the portfolio with no
        ' stop rows for that ID.
        If ComponentID > 0 Then
            'Insert record in Portfolio_Stop table
            Using cmd1 = New SqlServerCe.SqlCeCommand("Insert Into Portfolio_Stop (PortfolioID,ComponentID,Description) VALUES (@PortfolioID,@ComponentID,@Description)")

                cmd1.Parameters.Add("@PortfolioID", SqlDbType.Int)
                cmd1.Parameters.Add("@ComponentID", SqlDbType.Int)
                cmd1.Parameters.Add("@Description", SqlDbType.NVarChar, 1024)
                cmd1.CommandType = CommandType.Text
                cmd1.Parameters("@PortfolioID").Value = portfolioid
                cmd1.Parameters("@ComponentID").Value = ComponentID

                ' A Nothing description is stored as an empty string.
                Dim des As String = ""
                If Not ComponentDescription Is Nothing Then
                    des = ComponentDescription
                End If
                cmd1.Parameters("@Description").Value = des.Substring(0, des.Length)

                Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd1)
            End Using

            'Insert parameters into database
            Using cmd2 = New SqlServerCe.SqlCeCommand()
                ' One command object is reused for all parameters; only its parameter values
                ' change on each pass.
                cmd2.CommandText = "Insert Into Portfolio_StopParameter (PortfolioID,ComponentID,Name,ParamType,ParamValue) Values (@PortfolioID,@ComponentID,@Name,@ParamType,@ParamValue)"
                cmd2.Parameters.Add("@PortfolioId", SqlDbType.Int)
                cmd2.Parameters.Add("@ComponentID", SqlDbType.Int)
                cmd2.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                cmd2.Parameters.Add("@ParamType", SqlDbType.Int)
                cmd2.Parameters.Add("@ParamValue", SqlDbType.NVarChar, 100)
                cmd2.CommandType = CommandType.Text

                Dim parmEnumerator As List(Of pmStruct.pmData.ParameterRecord).Enumerator = Parms.GetEnumerator()
                    While parmEnumerator.MoveNext()
                        With parmEnumerator.Current
                            ' The key values are re-set on every record even though they do not
                            ' change between records.
                            cmd2.Parameters("@PortfolioId").Value = portfolioid
                            cmd2.Parameters("@ComponentID").Value = ComponentID
                            cmd2.Parameters("@Name").Value = .Name
                            cmd2.Parameters("@ParamType").Value = CType(.Type, Integer)
                            ' Values are written as text, and Load reads them back as strings via
                            ' GetDBString.
                            cmd2.Parameters("@ParamValue").Value = .Value.ToString()

                            Data.DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd2)
                        End With
                    End While
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Valid only with a nonzero component ID and an existing file at m_DLLName. A relative path is
    ''' resolved by FileInfo against the current directory.
    ''' </summary>
    Private Function IsValid() As Boolean
        If (m_ComponentID <> 0) Then
            Return New FileInfo(m_DLLName).Exists
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Synchronize parameters from DLL with those from the DB
    ''' </summary>
    Private Sub SyncParameters()
        Dim dll_stop As IpmPortfolioStopCalculation
        ' Loads the assembly from the mapped path and creates m_DLLClass by name. Initialize must
        ' run before ParameterList is read.
        dll_stop = CType(Reflection.Assembly.LoadFrom(m_DLLName).CreateInstance(m_DLLClass), IpmPortfolioStopCalculation)
        dll_stop.Initialize()

        Dim dll_parms As List(Of pmStruct.pmData.ParameterRecord) = Nothing
        ' A Nothing or empty ParameterList leaves dll_parms as Nothing, and the merge below then
        ' empties m_Inputs completely.
        If Not dll_stop.ParameterList Is Nothing AndAlso dll_stop.ParameterList.Length > 0 Then
            dll_parms = New List(Of pmStruct.pmData.ParameterRecord)(dll_stop.ParameterList.Length)
            For i As Integer = 0 To dll_stop.ParameterList.Length - 1
                Dim parm As pmStruct.pmData.ParameterRecord = dspConverter.ToParameterRecord(dll_stop.ParameterList(i))
                dll_parms.Add(parm)
            Next
        End If

        Dim syncParms As New List(Of pmStruct.pmData.ParameterRecord)

        If Not dll_parms Is Nothing Then

            ' Keeps a stored parameter only if the DLL declares one with the same name, ignoring
            ' case. The stored value and type are kept, while the description and default come
            ' from the DLL. Stored names the DLL no longer declares are dropped. Duplicate stored
            ' names each survive.
            For Each db_i As pmStruct.pmData.ParameterRecord In m_Inputs
                For Each dll_j As pmStruct.pmData.ParameterRecord In dll_parms
                    If (String.Compare(db_i.Name, dll_j.Name, True) = 0) Then
                        db_i.Description = dll_j.Description
                        db_i.DefaultValue = dll_j.DefaultValue
                        syncParms.Add(db_i)
                        Exit For
                    End If
                Next
            Next

            'Add new parameters
            For Each dll_j As pmStruct.pmData.ParameterRecord In dll_parms
                ' DLL parameters with no stored match are appended with the DLL's own values.
                If Not syncParms.Any(Function(x) String.Compare(x.Name, dll_j.Name, True) = 0) Then
                    syncParms.Add(dll_j)
                End If
            Next

        End If

        ' Example: stored {ATR=3, Old=1} and DLL {atr default 2, Period default 14} give [ATR
        ' value 3 default 2, Period 14]. Old is dropped.
        m_Inputs = syncParms
    End Sub

End Class
