Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text

Public Class dspPortfolioShare

    Private pmDBPath As String
    Private connStr As String
    Private _conn As SqlCeConnection
    Private appPath As String
    ''' <summary>
    ''' Set by ProcessTable to the database ID of each Portfolio row it imports, and handed back to
    ''' the caller by Load through portID.
    ''' </summary>
    Private iNewPortfolioID As Integer = 0
    ''' <summary>
    ''' Maps an instrument's database ID to its ID in the file, only for instruments whose ID
    ''' changed. Loadv3 and Loadv4 create it just before the Instrument table is processed, and
    ''' ProcessInstrumentLists reads it to find the file's Instrument row again after the membership
    ''' rows were relinked.
    ''' </summary>
    Private instConversion As Dictionary(Of Integer, Integer) = Nothing
    ''' <summary>
    ''' Used only to look up a component by ID when deciding whether a strategy instance's MMType
    ''' names a component of type 24.
    ''' </summary>
    Private StratDSP As dspStrategy = New dspStrategy()
    ''' <summary>
    ''' Maps a newly inserted strategy instance ID to its MMType component ID; it is filled while
    ''' the StrategyInstance table is imported and only for components of type 24.
    ''' </summary>
    Dim mStratInstMMConversion As Dictionary(Of Integer, Integer) = Nothing
    ''' <summary>
    ''' Maps a system group ID to the ID of the first strategy instance in it, by ProcessOrder, that
    ''' has an entry in mStratInstMMConversion; it is built by ProcessMoneyManagement3.
    ''' </summary>
    Dim mStratGroupMMConversion As Dictionary(Of Integer, Integer) = Nothing
    '4.3: Asset Classes
    Dim mStratGroupAssetClass As Dictionary(Of Integer, Integer) = Nothing

    ''' <summary>Binds only the types of a DataSet saved in binary remoting format; any other type is refused.</summary>
    Private Class DataSetBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Types are matched by full name only, so the assembly name the stream records plays no
        ''' part in the decision.
        ''' </summary>
        Private Shared ReadOnly allowed As Type() = {GetType(DataSet), GetType(PropertyCollection), GetType(SerializationFormat), GetType(Collections.ArrayList), GetType(Collections.BitArray), GetType(Collections.Hashtable), GetType(Version)}

        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            ' Array.Find returns the first listed type whose FullName equals typeName, or Nothing,
            ' which triggers the refusal below.
            Dim t As Type = Array.Find(allowed, Function(a) a.FullName = typeName)
            If t Is Nothing Then Throw New System.Runtime.Serialization.SerializationException("Type not allowed in a portfolio file: " & typeName)
            Return t
        End Function
    End Class

    Public ReadOnly Property Conn As SqlCeConnection
        Get
            If _conn Is Nothing Then
                _conn = New SqlCeConnection(connStr)
                _conn.Open()
            End If
            Return _conn
        End Get
    End Property

    Public Sub New()
        Dim dspList As New dspInstrumentList()
        ' Only the connection string is stored here; the connection itself is opened by the first
        ' use of Conn.
        Me.connStr = dspBase.ConnectString

    End Sub

    ''' <summary>
    ''' Closes and drops the shared connection; a later Conn access reopens it, so the instance
    ''' stays usable.
    ''' </summary>
    Public Sub Dispose()
        If Not IsNothing(_conn) Then
            _conn.Close()
            _conn = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs the query on the shared connection and loads every row into a new DataTable, so the
    ''' reader is fully consumed before returning. params may be Nothing for SQL without
    ''' placeholders, which is how GenerateDS passes its IN-list queries.
    ''' </summary>
    Public Function GetTable(ByVal sql As String, ByVal [params]() As SqlCeParameter) As DataTable
        Using comm As New SqlCeCommand(sql, Conn)

            If [params] IsNot Nothing Then
                comm.Parameters.AddRange([params])
            End If

            Dim dt As New DataTable
            dt.Load(comm.ExecuteReader)
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Maps Nothing to DBNull.Value, so callers can pass Nothing to mean SQL NULL.
    ''' </summary>
    Public Function CreateParameter(ByVal name As String, ByVal dataType As SqlDbType, ByVal v As Object) As System.Data.SqlServerCe.SqlCeParameter
        Dim param As New SqlCeParameter(name, dataType)

        If v Is Nothing Then
            param.Value = DBNull.Value
        Else
            param.Value = v
        End If
        Return param

    End Function

    Private Function ExecuteID(ByVal sql As String, ByVal p() As SqlCeParameter) As Object
        Using comm As New SqlCeCommand(sql, Conn)
            If Not p Is Nothing AndAlso p.Length > 0 Then
                comm.Parameters.AddRange(p)
            End If
            comm.ExecuteNonQuery()
            comm.Parameters.Clear()

            comm.CommandText = "SELECT @@IDENTITY AS ['ID']"
            Return comm.ExecuteScalar()

        End Using

    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no rows. Rename
    ''' depends on that Nothing. InsertMMParms3 also uses this to run INSERTs and ignores the
    ''' result.
    ''' </summary>
    Private Function ExecuteScalar(ByVal sql As String, ByVal p() As SqlCeParameter) As Object
        Using comm As New SqlCeCommand(sql, Conn)
            If Not p Is Nothing AndAlso p.Length > 0 Then
                comm.Parameters.AddRange(p)
            End If
            Return comm.ExecuteScalar()
        End Using

    End Function

    ''' <summary>
    ''' Returns the first row of the result, or Nothing when nothing matches; the row keeps its
    ''' DataTable alive after the command is disposed.
    ''' </summary>
    Private Function ExecuteDataRow(ByVal sql As String, ByVal p() As SqlCeParameter) As DataRow
        Using comm As New SqlCeCommand(sql, Conn)
            If Not p Is Nothing AndAlso p.Length > 0 Then
                comm.Parameters.AddRange(p)
            End If
            Dim dt As New DataTable
            dt.Load(comm.ExecuteReader)
            If dt.Rows.Count > 0 Then Return dt.Rows(0)

        End Using
        Return Nothing
    End Function

    Private Function CreateSqlFromDataRow(ByVal dr As DataRow, ByVal autoIncCol As String, ByVal excludeColumns As List(Of String), ByVal addedCols As Dictionary(Of String, String)) As String
        Dim sql As String = "INSERT INTO " & dr.Table.TableName & " ( "
        Dim values As String = "Values( "
        Dim col As String = ""
        For i As Integer = 0 To dr.Table.Columns.Count - 1
            col = dr.Table.Columns(i).ColumnName
            ' Excluded columns are dropped before the autoIncCol check, so the two filters are
            ' independent.
            If excludeColumns.Contains(col) Then
                'do not add this
            Else
                If dr.Table.Columns(i).ColumnName <> autoIncCol Then
                    ' The check uses values rather than sql because sql already holds the table
                    ' name; no comma is added before the first column.
                    If values <> "Values( " Then
                        sql &= ", "
                        values &= ", "
                    End If
                    sql &= col
                    values &= "@" & col
                End If
            End If
        Next
        ' Each added pair contributes its key as a column and its value verbatim as the SQL value
        ' expression, not as a parameter. The leading comma assumes at least one regular column
        ' came before.
        For Each kv As KeyValuePair(Of String, String) In addedCols
            sql &= ", " & kv.Key
            values &= ", " & kv.Value
        Next
        values &= ")"
        sql &= ") " & values

        Return sql
    End Function

    ''' <summary>
    ''' Applies exactly the same exclusion and autoIncCol filters as CreateSqlFromDataRow, so the
    ''' parameters match its placeholders one for one. Each SQL type is inferred from the value's
    ''' runtime type.
    ''' </summary>
    Private Function CreateParamsFromDataRow(ByVal dr As DataRow, ByVal autoIncCol As String, ByVal excludeColumns As List(Of String)) As SqlCeParameter()
        Dim params As New List(Of SqlCeParameter)
        Dim col As String = ""
        For i As Integer = 0 To dr.Table.Columns.Count - 1
            col = dr.Table.Columns(i).ColumnName
            If excludeColumns.Contains(col) Then
                'do not add this
            Else
                If col <> autoIncCol Then
                    params.Add(CreateParameter("@" & col, GetSqlType(dr(i)), dr(i)))
                End If
            End If
            
        Next
        Return params.ToArray()
    End Function

    ''' <summary>
    ''' Same as CreateParamsFromDataRow, but it has no exclusion list and substitutes sName for the
    ''' Name column. It must therefore be paired with CreateSqlFromDataRow given an empty exclusion
    ''' list, as CreateInstrumentListRecord does.
    ''' </summary>
    Private Function CreateParamsWithNewNameFromDataRow(ByVal dr As DataRow, ByVal autoIncCol As String, ByVal sName As String) As SqlCeParameter()
        Dim params As New List(Of SqlCeParameter)

        For i As Integer = 0 To dr.Table.Columns.Count - 1
            If dr.Table.Columns(i).ColumnName = autoIncCol Then
                'skip
            Else
                If dr.Table.Columns(i).ColumnName = "Name" Then
                    params.Add(CreateParameter("@" & dr.Table.Columns(i).ColumnName, GetSqlType(dr(i)), sName))
                Else
                    params.Add(CreateParameter("@" & dr.Table.Columns(i).ColumnName, GetSqlType(dr(i)), dr(i)))
                End If
            End If
        Next
        Return params.ToArray()
    End Function

    ''' <summary>
    ''' Chooses the SQL type from the runtime type of the value. Any other runtime type, including
    ''' DBNull for a NULL column, matches no case and returns SqlDbType's default member.
    ''' </summary>
    Private Function GetSqlType(ByVal o As Object) As SqlDbType
        Dim dt As SqlDbType

        Select Case o.GetType()
            Case GetType(Int32)
                dt = SqlDbType.Int
            Case GetType(String)
                dt = SqlDbType.NVarChar
            Case GetType(DateTime)
                dt = SqlDbType.DateTime
            Case GetType(Double)
                dt = SqlDbType.Float
            Case GetType(Boolean)
                dt = SqlDbType.Bit
        End Select
        Return dt

    End Function

    ''' <summary>
    ''' Formats integers as an IN list; for example, [3, 5, 8] becomes "(3,5,8)". An empty or
    ''' Nothing list gives "", so GenerateDS calls this only when the list is non-empty. Duplicate
    ''' IDs are kept as they are.
    ''' </summary>
    Private Function GetSqlInCollectionStr(ByVal lst As List(Of Integer)) As String
        Dim ir As String = ""
        If lst Is Nothing OrElse lst.Count = 0 Then
            Return ""
        Else
            ir = "(" & lst(0)
            For i As Integer = 1 To lst.Count - 1
                ir &= "," & lst(i)
            Next
            ir &= ")"
            Return ir
        End If
    End Function

    ''' <summary>
    ''' Quotes each string and doubles embedded apostrophes; for example, ["Day", "O'Hare"] becomes
    ''' "('Day','O''Hare')". An empty list gives "".
    ''' </summary>
    Private Function GetSqlInCollectionStr(ByVal lst As List(Of String)) As String
        Dim ir As String = ""
        If lst Is Nothing OrElse lst.Count = 0 Then
            Return ""
        Else
            ir = "('" & Replace(lst(0), "'", "''") & "'"
            For i As Integer = 1 To lst.Count - 1
                ir &= "," & "'" & Replace(lst(i), "'", "''") & "'"
            Next
            ir &= ")"
            Return ir
        End If
    End Function

    ''' <summary>
    ''' Deserializes the whole file, restricted to the DataSetBinder types, only to read
    ''' DataSetName. That is where Save stored the exporter's version string, which callers then
    ''' pass to Load as impVersion.
    ''' </summary>
    Public Function GetVersion(ByVal filePath As String) As String
        Dim pmVersion As String = String.Empty
        Dim ds As DataSet

        Dim bf As BinaryFormatter = New BinaryFormatter()
        bf.Binder = New DataSetBinder()

        Using f As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
            ds = CType(bf.Deserialize(f), DataSet)
        End Using

        Return ds.DataSetName

    End Function

    ''' <summary>
    ''' Returns an empty string on success and an error message otherwise; exceptions from parsing
    ''' or loading become that message and are never rethrown.
    ''' </summary>
    Public Function Load(ByVal filePath As String, ByRef portName As String, ByRef portID As Integer, ByRef impVersion As String) As String
        Dim ls As String = ""

        ' The maps are recreated on every call because ProcessTable, ProcessMoneyManagement3 and
        ' ProcessStrategyGroupConfig4 add to and read them. Calling those without going through
        ' Load would hit Nothing.
        mStratInstMMConversion = New Dictionary(Of Integer, Integer)()
        mStratGroupMMConversion = New Dictionary(Of Integer, Integer)()
        '4.3: Asset Classes
        mStratGroupAssetClass = New Dictionary(Of Integer, Integer)()

        Try

            ' Only the text before the first dot is used. For example, "4.3" selects Loadv4 and
            ' "3.9.1" selects Loadv3, while "5.0" returns the unsupported-format message.
            ' Non-numeric text or Nothing throws, and the Catch below turns that into the message.
            Select Case Int32.Parse(impVersion.Split("."c)(0))
                Case 1, 2, 3
                    ls = Loadv3(filePath, portName)
                Case 4, 9
                    ls = Loadv4(filePath, portName)
                Case Else
                    ls = "Unable to process export format from version " & impVersion
            End Select
            ' Set whenever no exception escaped, even if the loader itself returned an error
            ' message.
            portID = Me.iNewPortfolioID
        Catch ex As Exception
            ls = ex.Message
        End Try

        Return ls

    End Function

    ''' <summary>
    ''' Imports the older layout, in which money-management settings belong to strategy instances.
    ''' Parents are processed before children so that every foreign key in the DataSet already holds
    ''' a database ID by the time its row is matched or inserted. Failures inside ProcessTable are
    ''' logged per table rather than ending the import.
    ''' </summary>
    Private Function Loadv3(ByVal filePath As String, ByRef portName As String) As String
        Dim ls As String = String.Empty
        Dim ds As DataSet
        portName = ""

        Dim bf As BinaryFormatter = New BinaryFormatter()
        bf.Binder = New DataSetBinder()
        Dim excludeCols As List(Of String) = New List(Of String)
        Dim addedCols As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try

            ' Deserialization is limited by DataSetBinder to DataSet-related types; anything else
            ' throws and ends the import with its message.
            Using f As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
                ds = CType(bf.Deserialize(f), DataSet)
            End Using

            'Process each table.  
            'Components need to be physicaly copied to the folder
            ProcessTable(ds, "Component", excludeCols, addedCols, New String() {"ComponentName", "ComponentType", "DLLClass"}, "ComponentID", New String() {"Portfolio_Stop", "SystemGroup", "Strategy", "Portfolio_StopParameter", "InstrumentList", "Instrument", "PriceSources"}, New String() {"ComponentID", "RankingComponentID", "ComponentID", "ComponentID", "ComponentID", "PriceSourceID", "PriceSourceID"}, False)

            ' Created only now because the Instrument table is the only one that fills it.
            instConversion = New Dictionary(Of Integer, Integer)

            ''Instrument relinks to instrument
            ProcessTable(ds, "Instrument", excludeCols, addedCols, New String() {"Name", "PriceSourceID"}, "Id", New String() {"InstrumentList_Instrument", "StrategyInstance_ReferenceInstrument", "StrategyInstance_RefInstPerTradingInst", "StrategyInstance_RefInstPerTradingInst", "Strategy_ReferenceInstrument", "Price"}, New String() {"InstrumentId", "InstrumentID", "TradingInstrumentID", "ReferenceInstrumentID", "InstrumentID", "InstrumentId"}, False)

            ' InstrumentId in Price was already relinked by the Instrument step, so the match
            ' against existing prices uses database instrument IDs. The new price ID is then
            ' written into SystemGroup_Instrument_Sessions.
            ProcessTable(ds, "Price", excludeCols, addedCols, New String() {"InstrumentId", "Compression", "Minutes", "VolumeType"}, "Id", New String() {"SystemGroup_Instrument_Sessions"}, New String() {"PriceID"}, False)

            ' With an empty autoIncCol, templates are matched on Sessions and inserted if absent,
            ' but ProcessTable relinks nothing, despite the relink table passed.
            ProcessTable(ds, "SessionsTemplate", excludeCols, addedCols, New String() {"Sessions"}, "", New String() {"SystemGroup_Instrument_Sessions"}, New String() {"SessionTemplateName"}, False)

            ' Runs after the Instrument step so InstrumentList_Instrument already holds database
            ' instrument IDs, which the instConversion lookup in ProcessInstrumentLists expects.
            ProcessInstrumentLists(ds)

            ' Strategies are matched on Name plus ComponentID, which the Component step has
            ' already translated to database IDs, so an existing matching strategy is reused.
            ProcessTable(ds, "Strategy", excludeCols, addedCols, New String() {"Name", "ComponentID"}, "Id", New String() {"StrategyInstance", "Strategy_Parameter", "Strategy_ReferenceInstrument"}, New String() {"StrategyId", "StrategyId", "StrategyId"}, False)
            'need to remove the BarsReferenced column
            Dim issInstexcludeCol As List(Of String) = New List(Of String)
            ' This column is kept out of both the INSERT column list and its parameters.
            issInstexcludeCol.Add("BarsReferenced")
            ' With bCreateNew True, every strategy instance is inserted even when the same name
            ' and strategy already exist, without renaming. Each new ID is written into the five
            ' child tables listed.
            ProcessTable(ds, "StrategyInstance", issInstexcludeCol, addedCols, New String() {"Name", "StrategyId"}, "Id", New String() {"StrategyInstance_MMParameter", "StrategyInstance_Parameter", "StrategyInstance_ReferenceInstrument", "StrategyInstance_RefInstPerTradingInst", "SystemGroup_StrategyInstance"}, New String() {"StrategyInstanceId", "StrategyInstanceId", "StrategyInstanceId", "StrategyInstanceId", "StrategyInstanceId"}, True)

            ' The portfolio is always inserted. With bRename, a name already in the database gets
            ' a numeric suffix before insertion.
            ProcessTable(ds, "Portfolio", excludeCols, addedCols, New String() {"Name"}, "Id", New String() {"Portfolio_Stop", "Portfolio_StopParameter", "Portfolio_SystemGroup", "Portfolio_SystemGroup_AllocationType", "Portfolio_SystemGroup_AllocationType_Parameter"}, New String() {"PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId"}, True, True)
            ' This is read after the Portfolio step because the rename changes the row in place;
            ' for example, an existing "Growth" makes portName "Growth_1".
            If ds.Tables.Contains("Portfolio") AndAlso ds.Tables("Portfolio").Rows.Count > 0 Then
                portName = CStr(ds.Tables("Portfolio").Rows(0).Item("Name"))
            End If

            'Need to remove BarsRequired column
            Dim colList As List(Of String) = New List(Of String)
            ' Both columns are dropped from the SystemGroup INSERT.
            colList.Add("Scaling")
            colList.Add("BarsRequired")
            ' System groups are always inserted, renamed on a name clash. Their new IDs are pushed
            ' into the link and parameter tables listed, pairwise with the column names.
            ProcessTable(ds, "SystemGroup", colList, addedCols, New String() {"Name"}, "Id", New String() {"Portfolio_SystemGroup", "Portfolio_SystemGroup_AllocationType", "Portfolio_SystemGroup_AllocationType_Parameter", "SystemGroup_InstrumentList", "SystemGroup_Instrument_Sessions", "SystemGroup_RankingParameter", "SystemGroup_StrategyInstance"}, New String() {"SystemGroupId", "SystemGroupId", "SystemGroupId", "SystemGroupID", "SystemGroupID", "SystemGroupId", "SystemGroupId"}, True, True)
            ' Link and parameter tables have no identity column. Each row is compared on the
            ' listed columns, which now hold database IDs, and inserted only if no equal row
            ' exists, so repeated imports do not duplicate them.
            ProcessTable(ds, "Portfolio_Constraint", excludeCols, addedCols, New String() {"PortfolioId", "ConstraintType"}, "", New String() {}, New String() {}, False)

            ProcessTable(ds, "Portfolio_ConstraintParameter", excludeCols, addedCols, New String() {"PortfolioId", "ConstraintType", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_Stop", excludeCols, addedCols, New String() {"PortfolioId", "ComponentID"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_StopParameter", excludeCols, addedCols, New String() {"PortfolioId", "ComponentID", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_SystemGroup", excludeCols, addedCols, New String() {"PortfolioId", "SystemGroupId"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_SystemGroup_AllocationType", excludeCols, addedCols, New String() {"PortfolioId", "SystemGroupId"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_SystemGroup_AllocationType_Parameter", excludeCols, addedCols, New String() {"PortfolioId", "SystemGroupId", "AllocationType", "Name"}, "", New String() {}, New String() {}, False)

            ' PriceSourceID was relinked from Component IDs in the first step, so the match uses
            ' the database component ID.
            ProcessTable(ds, "PriceSources", excludeCols, addedCols, New String() {"PriceSourceID"}, "", New String() {}, New String() {}, False)

            ProcessTable(ds, "StrategyInstance_Parameter", excludeCols, addedCols, New String() {"StrategyInstanceId", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "StrategyInstance_ReferenceInstrument", excludeCols, addedCols, New String() {"StrategyInstanceId", "DataIndex"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "StrategyInstance_RefInstPerTradingInst", excludeCols, addedCols, New String() {"StrategyInstanceId", "DataIndex", "TradingInstrumentID"}, "", New String() {}, New String() {}, False)

            ProcessTable(ds, "Strategy_Parameter", excludeCols, addedCols, New String() {"StrategyId", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Strategy_ReferenceInstrument", excludeCols, addedCols, New String() {"StrategyId", "DataIndex"}, "", New String() {}, New String() {}, False)

            ProcessTable(ds, "SystemGroup_InstrumentList", excludeCols, addedCols, New String() {"SystemGroupID", "InstrumentListId"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "SystemGroup_Instrument_Sessions", excludeCols, addedCols, New String() {"SystemGroupID", "PriceID"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "SystemGroup_RankingParameter", excludeCols, addedCols, New String() {"SystemGroupId", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "SystemGroup_StrategyInstance", excludeCols, addedCols, New String() {"SystemGroupId", "StrategyInstanceId"}, "", New String() {}, New String() {}, False)

            ' Must run last: it needs both the relinked SystemGroup_StrategyInstance rows and the
            ' instance-to-MM map filled during the StrategyInstance step.
            ProcessMoneyManagement3(ds)

        Catch ex As Exception
            ' Only failures outside ProcessTable reach here, such as a file that fails to open or
            ' deserialize; ProcessTable logs its own errors and keeps going.
            ls = ex.Message
        End Try

        Return ls
    End Function

    ''' <summary>
    ''' Imports the newer layout, in which money-management parameters, reference instruments and
    ''' configuration belong to strategy groups keyed by system group ID. The order follows Loadv3,
    ''' with the StrategyGroup tables relinked from SystemGroup and configuration saved through
    ''' ProcessStrategyGroupConfig4.
    ''' </summary>
    Private Function Loadv4(ByVal filePath As String, ByRef portName As String) As String
        Dim ls As String = String.Empty
        Dim ds As DataSet
        portName = ""

        Dim bf As BinaryFormatter = New BinaryFormatter()
        bf.Binder = New DataSetBinder()
        Dim excludeCols As List(Of String) = New List(Of String)
        Dim addedCols As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try

            ' As in Loadv3, only DataSetBinder's listed types can be deserialized.
            Using f As FileStream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
                ds = CType(bf.Deserialize(f), DataSet)
            End Using

            ' Remove obsolete columns
            RemoveDSColumn(ds, "SystemGroup", "BarsRequired")
            ' Removing the columns from the DataSet before any insert means the INSERT statements
            ' built from the rows' columns no longer name them, replacing the exclusion lists
            ' Loadv3 uses.
            RemoveDSColumn(ds, "StrategyInstance", "BarsReferenced")

            'Process each table.  
            'Components need to be physicaly copied to the folder
            ProcessTable(ds, "Component", excludeCols, addedCols,
                         New String() {"ComponentName", "ComponentType", "DLLClass"},
                         "ComponentID",
                         New String() {"Portfolio_Stop", "SystemGroup", "Strategy", "Portfolio_StopParameter",
                                       "InstrumentList", "Instrument", "PriceSources"},
                         New String() {"ComponentID", "RankingComponentID", "ComponentID", "ComponentID",
                                       "ComponentID", "PriceSourceID", "PriceSourceID"}, False)

            ' Recreated before the Instrument step, the only step that fills it.
            instConversion = New Dictionary(Of Integer, Integer)

            ''Instrument relinks to instrument
            ProcessTable(ds, "Instrument", excludeCols, addedCols,
                         New String() {"Name", "PriceSourceID"},
                         "Id",
                         New String() {"InstrumentList_Instrument", "StrategyGroup_ReferenceInstrument",
                                       "StrategyGroup_RefInstPerTradingInst", "StrategyGroup_RefInstPerTradingInst",
                                       "Strategy_ReferenceInstrument", "Price"},
                         New String() {"InstrumentId", "InstrumentID", "TradingInstrumentID",
                                       "ReferenceInstrumentID", "InstrumentID", "InstrumentId"}, False)

            ' Prices match existing rows on database instrument ID, compression, minutes and
            ' volume type, and their IDs are relinked into SystemGroup_Instrument_Sessions.
            ProcessTable(ds, "Price", excludeCols, addedCols,
                         New String() {"InstrumentId", "Compression", "Minutes", "VolumeType"},
                         "Id", New String() {"SystemGroup_Instrument_Sessions"}, New String() {"PriceID"}, False)

            ProcessTable(ds, "SessionsTemplate", excludeCols, addedCols, New String() {"Sessions"}, "",
                         New String() {"SystemGroup_Instrument_Sessions"}, New String() {"SessionTemplateName"}, False)

            ' Depends on the Instrument step having already rewritten InstrumentList_Instrument to
            ' database IDs.
            ProcessInstrumentLists(ds)

            ProcessTable(ds, "Strategy", excludeCols, addedCols,
                         New String() {"Name", "ComponentID"}, "Id",
                         New String() {"StrategyInstance", "Strategy_Parameter", "Strategy_ReferenceInstrument"},
                         New String() {"StrategyId", "StrategyId", "StrategyId"}, False)
            ' Strategy instances are always inserted; their IDs are relinked into the parameter
            ' and group-membership tables.
            ProcessTable(ds, "StrategyInstance", excludeCols, addedCols, New String() {"Name", "StrategyId"}, "Id",
                         New String() {"StrategyInstance_Parameter", "SystemGroup_StrategyInstance"},
                         New String() {"StrategyInstanceId", "StrategyInstanceId", "StrategyInstanceId",
                                       "StrategyInstanceId", "StrategyInstanceId"}, True)

            ' Unlike Loadv3, the constraint tables are also relinked to the new portfolio ID here.
            ProcessTable(ds, "Portfolio", excludeCols, addedCols,
                         New String() {"Name"}, "Id",
                         New String() {"Portfolio_Stop", "Portfolio_StopParameter", "Portfolio_SystemGroup",
                                       "Portfolio_SystemGroup_AllocationType",
                                       "Portfolio_SystemGroup_AllocationType_Parameter", "Portfolio_Constraint",
                                       "Portfolio_ConstraintParameter"},
                         New String() {"PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId",
                                       "PortfolioId", "PortfolioId"}, True, True)
            ' portName reflects any "_n" suffix the rename step applied.
            If ds.Tables.Contains("Portfolio") AndAlso ds.Tables("Portfolio").Rows.Count > 0 Then
                portName = CStr(ds.Tables("Portfolio").Rows(0).Item("Name"))
            End If

            ' Besides the Portfolio and SystemGroup link tables, the new group ID is written into
            ' the StrategyGroup tables, whose StrategyGroupId columns carry system group IDs. This
            ' pass also records each group's asset class in mStratGroupAssetClass.
            ProcessTable(ds, "SystemGroup", excludeCols, addedCols,
                         New String() {"Name"}, "Id",
                         New String() {"Portfolio_SystemGroup", "Portfolio_SystemGroup_AllocationType",
                                       "Portfolio_SystemGroup_AllocationType_Parameter",
                                       "SystemGroup_InstrumentList", "SystemGroup_Instrument_Sessions",
                                       "SystemGroup_RankingParameter", "SystemGroup_StrategyInstance",
                                       "StrategyGroup_MMParameter", "StrategyGroup_Config",
                                       "StrategyGroup_ReferenceInstrument", "StrategyGroup_RefInstPerTradingInst"},
                         New String() {"SystemGroupId", "SystemGroupId", "SystemGroupId", "SystemGroupID",
                                       "SystemGroupID", "SystemGroupId", "SystemGroupId", "StrategyGroupId",
                                       "StrategyGroupID", "StrategyGroupID", "StrategyGroupID"}, True, True)

            ' From here on, tables are matched on their compare columns and inserted only when
            ' missing.
            ProcessTable(ds, "Portfolio_Constraint", excludeCols, addedCols, New String() {"PortfolioId", "ConstraintType"}, "", New String() {}, New String() {}, False)

            ProcessTable(ds, "Portfolio_ConstraintParameter", excludeCols, addedCols, New String() {"PortfolioId", "ConstraintType", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_Stop", excludeCols, addedCols, New String() {"PortfolioId", "ComponentID"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_StopParameter", excludeCols, addedCols, New String() {"PortfolioId", "ComponentID", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_SystemGroup", excludeCols, addedCols, New String() {"PortfolioId", "SystemGroupId"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_SystemGroup_AllocationType", excludeCols, addedCols, New String() {"PortfolioId", "SystemGroupId"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Portfolio_SystemGroup_AllocationType_Parameter", excludeCols, addedCols, New String() {"PortfolioId", "SystemGroupId", "AllocationType", "Name"}, "", New String() {}, New String() {}, False)

            ProcessTable(ds, "PriceSources", excludeCols, addedCols, New String() {"PriceSourceID"}, "", New String() {}, New String() {}, False)

            ' These rows already carry the new group IDs from the SystemGroup step, so duplicates
            ' of existing parameters are skipped.
            ProcessTable(ds, "StrategyGroup_MMParameter", excludeCols, addedCols, New String() {"StrategyGroupId", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "StrategyGroup_ReferenceInstrument", excludeCols, addedCols, New String() {"StrategyGroupId", "DataIndex"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "StrategyGroup_RefInstPerTradingInst", excludeCols, addedCols, New String() {"StrategyGroupId", "DataIndex", "TradingInstrumentID"}, "", New String() {}, New String() {}, False)

            ' Must follow the SystemGroup step, which filled mStratGroupAssetClass and relinked
            ' StrategyGroup_Config to database group IDs.
            ProcessStrategyGroupConfig4(ds)

            ProcessTable(ds, "StrategyInstance_Parameter", excludeCols, addedCols, New String() {"StrategyInstanceId", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Strategy_Parameter", excludeCols, addedCols, New String() {"StrategyId", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "Strategy_ReferenceInstrument", excludeCols, addedCols, New String() {"StrategyId", "DataIndex"}, "", New String() {}, New String() {}, False)

            ProcessTable(ds, "SystemGroup_InstrumentList", excludeCols, addedCols, New String() {"SystemGroupID", "InstrumentListId"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "SystemGroup_Instrument_Sessions", excludeCols, addedCols, New String() {"SystemGroupID", "PriceID"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "SystemGroup_RankingParameter", excludeCols, addedCols, New String() {"SystemGroupId", "Name"}, "", New String() {}, New String() {}, False)
            ProcessTable(ds, "SystemGroup_StrategyInstance", excludeCols, addedCols, New String() {"SystemGroupId", "StrategyInstanceId"}, "", New String() {}, New String() {}, False)

        Catch ex As Exception
            ' Errors logged inside ProcessTable do not reach this Catch.
            ls = ex.Message
        End Try

        Return ls
    End Function

    ''' <summary>
    ''' Does nothing when the column is absent, so it is safe to apply to files that never had it.
    ''' </summary>
    Private Sub RemoveDSColumn(ByRef ds As DataSet, ByRef sTableName As String, ByRef sColumnName As String)
        Dim tbl As DataTable
        Dim cols As DataColumnCollection
        ' Remove column
        tbl = ds.Tables(sTableName)
        cols = tbl.Columns
        If cols.Contains(sColumnName) Then
            cols.Remove(sColumnName)
        End If
    End Sub

    ''' <summary>
    ''' Imports every row of one table in file order. bCreateNew chooses CreateNewRecordAlways,
    ''' which inserts every row and optionally renames clashing names, over
    ''' CreateNewOrUseExistingRecord, which reuses a database row equal on compareCols and inserts
    ''' otherwise. When autoIncCol is non-empty, the row's file ID and database ID go to ReLinkID,
    ''' so child tables point at the database row before they are imported. relinkTables and
    ''' relinkCols are read pairwise by index.
    ''' </summary>
    Private Sub ProcessTable(ByVal ds As DataSet, ByVal tableName As String, ByVal excludeCols As List(Of String), ByVal addedCols As Dictionary(Of String, String), ByVal compareCols() As String, ByVal autoIncCol As String, ByVal relinkTables() As String, ByVal relinkCols() As String, ByVal bCreateNew As Boolean, Optional ByVal bRename As Boolean = False)
        Try

            If ds.Tables.Contains(tableName) Then
                ' One set serves all rows of this table, so a child row relinked for an earlier
                ' parent is never relinked again for a later one.
                Dim relinked As New HashSet(Of Tuple(Of Integer, DataRow))
                For i As Integer = 0 To ds.Tables(tableName).Rows.Count - 1
                    Dim oi As DataRow = ds.Tables(tableName).Rows(i)
                    ' ni is either the matching database row, carrying the database's own ID, or a
                    ' detached copy of oi whose autoIncCol holds the newly generated identity.
                    Dim ni As DataRow = If(bCreateNew, CreateNewRecordAlways(oi, excludeCols, addedCols, compareCols, autoIncCol, bRename), CreateNewOrUseExistingRecord(oi, excludeCols, addedCols, compareCols, autoIncCol))

                    ' Before we do the asset class, store all StrategyInstances with an MM
                    If tableName = "StrategyInstance" Then
                        ' Rows with a NULL or zero MMType are not recorded, so they contribute
                        ' nothing to ProcessMoneyManagement3.
                        If Not IsDBNull(oi("MMType")) Then
                            Dim iMMType As Integer = oi("MMType")
                            ' Only keep the parms if it is in fact an MM
                            If iMMType > 0 Then
                                Try
                                    ' Try to process this
                                    ' If it is not  money management, don't save the MM
                                    If StratDSP.ComponentByID(iMMType).ComponentType = 24 Then
                                        ' The key is the new database instance ID, which matches
                                        ' the relinked StrategyInstanceId values in
                                        ' SystemGroup_StrategyInstance and
                                        ' StrategyInstance_MMParameter. Any exception in the
                                        ' lookup or the Add is swallowed, and the instance is left
                                        ' out.
                                        Me.mStratInstMMConversion.Add(CType(ni(autoIncCol), Integer), iMMType)
                                    Else
                                        iMMType = 0
                                    End If
                                Catch ex As Exception
                                    ' unable to figure this out, so just don't save
                                    iMMType = 0
                                End Try
                            End If
                        End If

                    End If

                    ' save SystemGroupID, as we go through them to set the asset class
                    If tableName = "SystemGroup" Then
                        ' The file ID is read from oi and the database ID from ni; only the
                        ' database ID is kept as the key.
                        Dim iExistingSystemGroupID As Integer = oi(autoIncCol)
                        Dim iNewSystemGroupID As Integer = ni(autoIncCol)
                        ' Futures is used when AssetClass is NULL, and also when reading it
                        ' throws, as for files whose SystemGroup table has no AssetClass column.
                        Dim iAC As Integer = gAssetClass.Futures
                        ' Default is Futures
                        Try
                            ' Default is futures
                            iAC = If(IsDBNull(oi("AssetClass")), gAssetClass.Futures, CInt(oi("AssetClass")))
                        Catch
                        End Try
                        ' Dictionary.Add throws on a repeated group ID; the outer Catch would log
                        ' that and skip the table's remaining rows.
                        Me.mStratGroupAssetClass.Add(iNewSystemGroupID, iAC)
                    End If

                    If Not String.IsNullOrEmpty(autoIncCol) Then
                        ' Every Portfolio row overwrites the field, so with several rows the last
                        ' one wins.
                        If tableName = "Portfolio" Then iNewPortfolioID = ni(autoIncCol)

                        ' Existing instruments are considered: an instrument that got another ID is recorded
                        ' We assume that all instruments will have a scalar (autoIncCol)
                        If tableName = "Instrument" Then
                            Dim iOldInstrumentID As Integer = oi(autoIncCol)
                            Dim iNewInstrumentID As Integer = ni(autoIncCol)
                            ' Example: file instrument 12 matches an existing database instrument
                            ' 40, so the entry 40 to 12 is added. The first mapping for a database
                            ' ID is kept, and unchanged IDs are never recorded.
                            If iOldInstrumentID <> iNewInstrumentID AndAlso Not instConversion.ContainsKey(iNewInstrumentID) Then instConversion.Add(iNewInstrumentID, iOldInstrumentID)
                        End If

                        ' relink ID
                        ReLinkID(ds, relinkTables, relinkCols, oi(autoIncCol), ni(autoIncCol), relinked)
                    End If
                Next
            End If
        Catch ex As Exception
            ' An exception logs the table name with its message and stops processing the remaining
            ' rows of this table; the caller continues with the next table.
            pmError.PexErrorLog.Write(tableName & " " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rows in relinked already hold the new ID of an earlier record, so a later record whose old
    ''' ID equals that new ID leaves them alone.
    ''' </summary>
    Private Sub ReLinkID(ByVal ds As DataSet, ByVal relinkTables() As String, ByVal relinkCols() As String, ByVal oldVal As Object, ByVal newVal As Object, ByVal relinked As HashSet(Of Tuple(Of Integer, DataRow)))
        For i As Integer = 0 To relinkTables.Length - 1
            ' Tables missing from the file are skipped.
            If ds.Tables.Contains(relinkTables(i)) Then
                Dim tb As DataTable = ds.Tables(relinkTables(i))
                For t As Integer = 0 To tb.Rows.Count - 1
                    Dim r As DataRow = tb.Rows(t)
                    ' The set key pairs the relinkTables index with the row. A table listed twice
                    ' for two columns, such as StrategyInstance_RefInstPerTradingInst for
                    ' TradingInstrumentID and ReferenceInstrumentID, is therefore guarded
                    ' separately per column. Because of AndAlso, Add runs only for rows whose
                    ' value matched.
                    If CInt(r(relinkCols(i))) = CInt(oldVal) AndAlso relinked.Add(Tuple.Create(i, r)) Then
                        r(relinkCols(i)) = newVal
                    End If
                Next
            End If
        Next

    End Sub

    Private Function CreateNewOrUseExistingRecord(ByVal dr As DataRow, ByVal excludeCols As List(Of String), ByVal addedCols As Dictionary(Of String, String), ByVal compareColumns As String(), ByVal autoIncCol As String) As DataRow
        Dim existing As DataRow
        If Not compareColumns Is Nothing AndAlso compareColumns.Length > 0 Then
            Dim params(compareColumns.Length - 1) As SqlCeParameter
            Dim sqlCheck As String = "SELECT * FROM " & dr.Table.TableName & " WHERE " & dr.Table.Columns(compareColumns(0)).ColumnName & "=@" & dr.Table.Columns(compareColumns(0)).ColumnName
            params(0) = CreateParameter("@" & dr.Table.Columns(compareColumns(0)).ColumnName, GetSqlType(dr(compareColumns(0))), dr(compareColumns(0)))
            For i As Integer = 1 To compareColumns.Length - 1
                sqlCheck &= " AND " & dr.Table.Columns(compareColumns(i)).ColumnName & "=@" & dr.Table.Columns(compareColumns(i)).ColumnName
                params(i) = CreateParameter("@" & dr.Table.Columns(compareColumns(i)).ColumnName, GetSqlType(dr(compareColumns(i))), dr(compareColumns(i)))
            Next

            ' An existing row is returned as read from the database, so its ID column is the one
            ' children get relinked to.
            existing = ExecuteDataRow(sqlCheck, params)
            If existing Is Nothing Then
                Dim newId As Object = ExecuteID(CreateSqlFromDataRow(dr, autoIncCol, excludeCols, addedCols), CreateParamsFromDataRow(dr, autoIncCol, excludeCols))
                ' Adding a copy of the values and removing it at once yields a detached row with
                ' the same values, while the file's table ends up with its original rows and
                ' indexes.
                existing = dr.Table.Rows.Add(dr.ItemArray)
                dr.Table.Rows.RemoveAt(dr.Table.Rows.Count - 1)
                ' The identity arrives as a Decimal; when it is DBNull, the copy keeps the file's
                ' ID, so relinking becomes a no-op.
                If autoIncCol <> "" AndAlso Not IsDBNull(newId) Then existing(autoIncCol) = Decimal.ToInt32(newId)
            End If

            Return existing
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Like CreateNewOrUseExistingRecord, but the lookup only decides whether to rename; a row is
    ''' inserted every time. With compareColumns empty, nothing is inserted and Nothing is returned.
    ''' </summary>
    Private Function CreateNewRecordAlways(ByVal dr As DataRow, ByVal excludeCols As List(Of String), ByVal addedCols As Dictionary(Of String, String), ByVal compareColumns As String(), ByVal autoIncCol As String, ByVal bRename As Boolean) As DataRow
        Dim existing As DataRow
        If Not compareColumns Is Nothing AndAlso compareColumns.Length > 0 Then
            Dim params(compareColumns.Length - 1) As SqlCeParameter
            Dim sqlCheck As String = "SELECT * FROM " & dr.Table.TableName & " WHERE " & dr.Table.Columns(compareColumns(0)).ColumnName & "=@" & dr.Table.Columns(compareColumns(0)).ColumnName
            params(0) = CreateParameter("@" & dr.Table.Columns(compareColumns(0)).ColumnName, GetSqlType(dr(compareColumns(0))), dr(compareColumns(0)))
            For i As Integer = 1 To compareColumns.Length - 1
                sqlCheck &= " AND " & dr.Table.Columns(compareColumns(i)).ColumnName & "=@" & dr.Table.Columns(compareColumns(i)).ColumnName
                params(i) = CreateParameter("@" & dr.Table.Columns(compareColumns(i)).ColumnName, GetSqlType(dr(compareColumns(i))), dr(compareColumns(i)))
            Next

            existing = ExecuteDataRow(sqlCheck, params)
            ' Only string-typed compare columns are renamed, and dr itself is changed, so later
            ' reads of the file row see the new name. For example, Portfolio "Growth" becomes
            ' "Growth_1" if that name is free.
            If Not existing Is Nothing AndAlso bRename Then
                For Each compareCol As String In compareColumns
                    If dr(compareCol).GetType() Is GetType(String) Then
                        dr(compareCol) = Rename(CStr(dr(compareCol)), dr.Table.TableName, compareCol)
                    End If
                Next
            End If
            ' The INSERT uses dr's current values, including any new name set just above.
            Dim newId As Object = ExecuteID(CreateSqlFromDataRow(dr, autoIncCol, excludeCols, addedCols), CreateParamsFromDataRow(dr, autoIncCol, excludeCols))
            existing = dr.Table.Rows.Add(dr.ItemArray)
            dr.Table.Rows.RemoveAt(dr.Table.Rows.Count - 1)
            If autoIncCol <> "" AndAlso Not IsDBNull(newId) Then existing(autoIncCol) = Decimal.ToInt32(newId)

            Return existing
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Tries val_1, val_2 and so on, and returns the first candidate not present in table.col; it
    ''' returns "" when all 10000 candidates are taken. Table and column names are joined into the
    ''' SQL text, and only the candidate is a parameter.
    ''' </summary>
    Private Function Rename(ByVal val As String, ByVal table As String, ByVal col As String) As String
        For i As Integer = 1 To 10000
            Dim v As String = val & "_" & i
            Dim params() As SqlCeParameter = {
                CreateParameter("@col", SqlDbType.NVarChar, v)
            }
            Dim sql As String = "SELECT " & col & " FROM " & table & " WHERE " & col & "=@col"
            If ExecuteScalar(sql, params) Is Nothing Then
                Return v
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Picks a file name for a clashing symbol list by checking the custom list folder only. For
    ''' example, "Majors" with ".csl" tries "pmMajors_1.csl", "pmMajors_2.csl" and so on, returning
    ''' the base name without the extension, or "" after 10000 tries.
    ''' </summary>
    Private Function GetNewSymbolListName(
        sILName As String,
        sExtension As String) As String
        For i As Integer = 1 To 10000
            Dim v As String = "pm" & sILName & "_" & i.ToString
            If Not File.Exists(Path.Combine(
                dspDirectoryMapper.Instance.TSCustomListDir, v & sExtension)) Then Return v
        Next
        Return ""
    End Function

    ''' <summary>
    ''' For each file instrument list, writes its members to a symbol file (for non-static lists),
    ''' then inserts or reuses the database list and relinks SystemGroup_InstrumentList. A name
    ''' clash with an existing file renames the list, and the database record takes that new name
    ''' too.
    ''' </summary>
    Private Sub ProcessInstrumentLists(ds As DataSet)
        Dim oi As DataRow
        Dim ilType As Integer
        Dim ilID As Integer
        Dim ilName As String
        Dim newID As Integer

        If ds.Tables.Contains("InstrumentList") Then
            Dim relinked As New HashSet(Of Tuple(Of Integer, DataRow))
            For i As Integer = 0 To ds.Tables("InstrumentList").Rows.Count - 1
                oi = ds.Tables("InstrumentList").Rows(i)
                ' Direct Integer and String conversions, so NULL values in ILType, Id or Name
                ' throw here.
                ilType = oi("ILType")
                ilID = oi("Id")
                ilName = oi("Name")
                ' Static lists get no symbol file; only their database record is created or
                ' reused.
                If ilType <> gInstrumentListType.Static Then
                    Dim ilExtension As String = ".csl"
                    Dim iComponentID As Integer = oi("ComponentID")
                    ' The file extension encodes the component; for example, ComponentID 7 gives
                    ' ".ocsl7", and 0 or less keeps ".csl".
                    If iComponentID > 0 Then _
                        ilExtension = ".ocsl" & iComponentID.ToString

                    ''Copy symbol files
                    Dim sSymbolFile As String = ilName & ilExtension
                    Dim sSymbolPath As String = Path.Combine(
                        dspDirectoryMapper.Instance.TSCustomListDir,
                        sSymbolFile)

                    ' Creates the custom list folder on first use so WriteAllText below does not
                    ' fail on a missing directory.
                    If Not Directory.Exists(dspDirectoryMapper.Instance.TSCustomListDir) Then _
                        Directory.CreateDirectory(dspDirectoryMapper.Instance.TSCustomListDir)

                    ' An existing file is never overwritten; a fresh "pm"-prefixed name is chosen
                    ' instead.
                    If File.Exists(sSymbolPath) Then
                        ' Get a new name for the symbol list
                        Dim sTmp As String = ilName
                        ilName = GetNewSymbolListName(sTmp, ilExtension)

                        ' Change the file name
                        sSymbolFile = ilName & ilExtension
                        sSymbolPath = Path.Combine(
                            dspDirectoryMapper.Instance.TSCustomListDir,
                            sSymbolFile)
                    End If
                    Dim ssb As New StringBuilder
                    Dim instID As Integer = 0
                    Dim existingId_instID As Integer = 0

                    For Each ir As DataRow In ds.Tables("InstrumentList_Instrument").Rows
                        If CType(ir("InstrumentListId"), Integer) = ilID Then
                            For Each instr As DataRow In ds.Tables("Instrument").Rows
                                ' Membership rows hold database instrument IDs after the
                                ' Instrument step, while the Instrument table keeps file IDs.
                                ' instConversion translates back; for example, membership 40 maps
                                ' to file instrument 12, whose Name and Exchange are written.
                                existingId_instID = CType(ir("InstrumentId"), Integer)
                                ' If, in fact, we have changed the instrumnet ID, then use the original ID to write the symbol list, otherwise use the existingID
                                If instConversion.ContainsKey(existingId_instID) Then instID = instConversion(existingId_instID) Else instID = existingId_instID
                                If CType(instr("Id"), Integer) = instID Then
                                    'add to sym file 
                                    ssb.AppendLine(String.Format("""{0}"",""{1}""", instr("Name"), instr("Exchange")))
                                    Exit For
                                End If
                            Next

                        End If
                    Next
                    ' The file is written even when no members were found, leaving it empty.
                    System.IO.File.WriteAllText(sSymbolPath, ssb.ToString)
                End If

                ' The list is stored under ilName, which may be the renamed name chosen for the
                ' symbol file.
                newID = CreateInstrumentListRecord(oi, ilName)
                ' Relinking is needed only when the database assigned or matched a different ID.
                If ilID <> newID Then
                    ReLinkID(ds, New String() {"SystemGroup_InstrumentList"}, New String() {"InstrumentListId"}, ilID, newID, relinked)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Matches existing lists by name alone; a match is reused as is, with its members untouched.
    ''' Otherwise it inserts the row with the given name and returns the new ID, or -1 when no
    ''' identity came back.
    ''' </summary>
    Private Function CreateInstrumentListRecord(ByRef dr As DataRow, ByVal name As String) As Integer
        Dim existing As DataRow
        Dim params(0) As SqlCeParameter
        Dim sqlCheck As String = "SELECT * FROM InstrumentList WHERE Name=@Name"
        params(0) = CreateParameter("@Name", SqlDbType.NVarChar, name)
        existing = ExecuteDataRow(sqlCheck, params)
        If existing Is Nothing Then
            Dim newId As Object = ExecuteID(CreateSqlFromDataRow(dr, "Id", New List(Of String), New Dictionary(Of String, String)), CreateParamsWithNewNameFromDataRow(dr, "Id", name))
            existing = dr.Table.Rows.Add(dr.ItemArray)
            dr.Table.Rows.RemoveAt(dr.Table.Rows.Count - 1)
            existing("Id") = If(IsDBNull(newId), -1, Decimal.ToInt32(newId))
        End If

        Return existing("Id")

    End Function

    ''' <summary>
    ''' Moves money management from strategy instances, as in the older layout, to system groups. In
    ''' each group, the first instance by ProcessOrder that has a recorded MM type supplies the
    ''' group's MMType and parameters. For example, if group 9 has instance 20 (no MM) then instance
    ''' 21 (MM 55), group 9 gets MMType 55 and instance 21's parameter rows.
    ''' </summary>
    Private Sub ProcessMoneyManagement3(ds As DataSet)
        If ds.Tables.Contains("SystemGroup_StrategyInstance") Then
            Dim dv As DataView = ds.Tables("SystemGroup_StrategyInstance").DefaultView
            ' Sort the table by SystemGroupID and ProcessOrder
            dv.Sort = "SystemGroupID, Processorder"
            Dim dr As DataRowView
            Dim i As Integer
            Dim iSGrpId As Integer
            Dim iStratInstId As Integer
            Dim iMMType As Integer
            Dim stmt As String
            Dim dvMM As DataView

            For i = 0 To dv.Count - 1 Step 1
                dr = dv(i)
                iSGrpId = dr("SystemGroupID")
                iStratInstId = dr("StrategyInstanceID")
                ' Save the first MM we find for each strategy group
                If Not Me.mStratGroupMMConversion.ContainsKey(iSGrpId) AndAlso _
                   Me.mStratInstMMConversion.ContainsKey(iStratInstId) Then
                    ' Only the instance ID is stored; the MM type is looked up again from
                    ' mStratInstMMConversion in the second loop.
                    Me.mStratGroupMMConversion.Add(iSGrpId, iStratInstId)
                End If
            Next
            For Each kv As KeyValuePair(Of Integer, Integer) In Me.mStratGroupMMConversion
                iSGrpId = kv.Key
                iStratInstId = kv.Value
                iMMType = Me.mStratInstMMConversion(iStratInstId)
                ' Set the SystemGroup's MM
                ' Need to use a SqlCeCommand to do this, as we are missing the MMType column in the build of the SystemGroup just after import
                stmt = "Update SystemGroup Set MMType=" & iMMType.ToString & " Where ID=" & iSGrpId.ToString
                Using sqlComm As SqlCeCommand = New SqlCeCommand(stmt, Conn)
                    sqlComm.ExecuteScalar()
                End Using
                ' Now Set the current strategy group's MMParams, but first set Row Filter to only get this instance's params
                dvMM = ds.Tables("StrategyInstance_MMParameter").DefaultView
                ' Setting RowFilter on the shared DefaultView replaces the previous group's
                ' filter, so InsertMMParms3 sees only this instance's parameter rows.
                dvMM.RowFilter = "StrategyInstanceID=" & iStratInstId.ToString
                InsertMMParms3(dvMM, iSGrpId)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves configuration for every system group recorded in mStratGroupAssetClass, passing its
    ''' database ID, its asset class and the whole StrategyGroup_Config view to
    ''' pcStrategyGroupProperties. Nothing is saved when the file has no StrategyGroup_Config table.
    ''' </summary>
    Private Sub ProcessStrategyGroupConfig4(ds As DataSet)
        If ds.Tables.Contains("StrategyGroup_Config") Then
            Dim dv As DataView = ds.Tables("StrategyGroup_Config").DefaultView
            Dim pcSG As pcStrategyGroupProperties
            For Each iSysId As Integer In Me.mStratGroupAssetClass.Keys
                Dim iAC As Integer = Me.mStratGroupAssetClass(iSysId)
                pcSG = New pcStrategyGroupProperties(iSysId, iAC, dv)
                pcSG.Save()
            Next

        End If

    End Sub

    Private Sub InsertMMParms3(ByVal dv As DataView, ByVal iSGrpId As Integer)
        Dim dt As DataTable = dv.Table
        For i As Integer = 0 To dv.Count - 1
            Dim dr As DataRow = dv(i).Row
            Dim sql As String = "INSERT INTO StrategyGroup_MMParameter ( "
            Dim values As String = "Values( "
            Dim col As String = ""
            Dim params(dt.Columns.Count - 1) As SqlCeParameter
            For i1 As Integer = 0 To dt.Columns.Count - 1
                If dt.Columns(i1).ColumnName = "StrategyInstanceId" Then
                    col = "StrategyGroupID"
                Else
                    col = dt.Columns(i1).ColumnName
                End If
                If values <> "Values( " Then
                    sql &= ", "
                    values &= ", "
                End If
                sql &= col
                values &= "@" & col
                ' The parameter type comes from the original column's value, while its value is
                ' the group ID for the renamed column.
                params(i1) = CreateParameter("@" & col, GetSqlType(dr(dt.Columns(i1).ColumnName)), If(col = "StrategyGroupID", iSGrpId, dr(dt.Columns(i1).ColumnName)))
            Next
            values &= ")"
            sql &= ") " & values

            ExecuteScalar(sql, params)
        Next

    End Sub

    ''' <summary>
    ''' Builds the export DataSet, stamps it with pmVersion for GetVersion, and serializes it in
    ''' binary remoting format. FileMode.Create replaces any existing file.
    ''' </summary>
    Public Sub Save(ByVal portId As Integer, ByVal filePath As String, ByVal pmVersion As String)
        Dim ds As DataSet = GenerateDS(portId, filePath)
        ds.DataSetName = pmVersion
        ds.RemotingFormat = SerializationFormat.Binary

        Using f As FileStream = New FileStream(filePath, FileMode.Create)
            Dim bf As BinaryFormatter = New BinaryFormatter()

            bf.Serialize(f, ds)

        End Using
    End Sub

    ''' <summary>
    ''' Collects IDs stage by stage, and each stage queries only when its ID list is non-empty,
    ''' because an empty IN list would produce invalid SQL. Tables for empty stages are simply
    ''' absent from the DataSet, which the importer tolerates through ds.Tables.Contains. The
    ''' Component query runs last because components are gathered from stops, ranking, strategies,
    ''' instrument lists and price sources.
    ''' </summary>
    Public Function GenerateDS(ByVal portId As Integer, ByVal filePath As String) As DataSet
        Dim ds = New DataSet()
        Dim componentList As List(Of Integer) = New List(Of Integer)
        Dim systemGroupList As List(Of Integer) = New List(Of Integer)
        Dim strategyInstanceList As List(Of Integer) = New List(Of Integer)
        Dim instrumentList As List(Of Integer) = New List(Of Integer)
        Dim strategyList As List(Of Integer) = New List(Of Integer)
        Dim instrumentListList As List(Of Integer) = New List(Of Integer)
        Dim sessionTemplateList As List(Of String) = New List(Of String)
        Dim priceSources As List(Of Integer) = New List(Of Integer)
        Dim priceInstrList As List(Of Integer) = New List(Of Integer)

        'First load all of the "portfolio" related tables.
        Dim portTables() As String = {"Portfolio", "Portfolio_Constraint", "Portfolio_ConstraintParameter", "Portfolio_Stop", "Portfolio_StopParameter", "Portfolio_SystemGroup", "Portfolio_SystemGroup_AllocationType", "Portfolio_SystemGroup_AllocationType_Parameter"}
        ' Paired by index with portTables: each table is filtered on the named column equal to
        ' portId.
        Dim portAutocol() As String = {"Id", "PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId", "PortfolioId"}


        For i As Integer = 0 To portTables.Length - 1
            ' This first stage binds the portfolio ID as a parameter; later stages use IN lists
            ' built from integers or escaped strings.
            ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1}=@{1}", portTables(i), portAutocol(i)), New SqlCeParameter() {CreateParameter("@" & portAutocol(i), SqlDbType.Int, portId)}))
        Next

        ' Check the Stop components pulled for the portfolio
        For Each dr As DataRow In ds.Tables("Portfolio_Stop").Rows
            ' Stop components are collected first; more are added by later stages.
            componentList.Add(dr("ComponentID"))
        Next

        ' Check the SystemGroups pulled for the portfolio
        For Each dr As DataRow In ds.Tables("Portfolio_SystemGroup").Rows
            systemGroupList.Add(dr("SystemGroupId"))
        Next


        ' Without system groups, no strategy, instrument-list, session or group-config data is
        ' gathered. Price sources and components then come only from the stops.
        If systemGroupList.Count > 0 Then

            'Load the system group data. 
            portTables = {"SystemGroup", "SystemGroup_InstrumentList", "SystemGroup_Instrument_Sessions", "SystemGroup_RankingParameter", "SystemGroup_StrategyInstance", "StrategyGroup_MMParameter", "StrategyGroup_ReferenceInstrument", "StrategyGroup_RefInstPerTradingInst"}
            ' The StrategyGroup tables are filtered with the same system group IDs, because their
            ' StrategyGroupId columns hold system group IDs.
            portAutocol = {"Id", "SystemGroupID", "SystemGroupID", "SystemGroupID", "SystemGroupID", "StrategyGroupId", "StrategyGroupId", "StrategyGroupId"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(systemGroupList), portTables(i), portAutocol(i)), Nothing))
            Next


            'Add any ranking components to the list of component.
            For Each dr As DataRow In ds.Tables("SystemGroup").Rows
                ' A ranking component of 0 or less means none, and it is not exported.
                Dim rankCompId As Integer = dr("RankingComponentID")
                If rankCompId > 0 Then componentList.Add(rankCompId)
            Next

            For Each dr As DataRow In ds.Tables("SystemGroup_InstrumentList").Rows
                instrumentListList.Add(dr("InstrumentListId"))
            Next

            For Each dr As DataRow In ds.Tables("SystemGroup_Instrument_Sessions").Rows
                ' Session templates are referenced by name, so the string overload of
                ' GetSqlInCollectionStr builds their IN list later.
                sessionTemplateList.Add(dr("SessionTemplateName"))
            Next

            For Each dr As DataRow In ds.Tables("SystemGroup_StrategyInstance").Rows
                strategyInstanceList.Add(dr("StrategyInstanceId"))
            Next

            'Add the reference and trading instruments of the strategy groups.
            For Each dr As DataRow In ds.Tables("StrategyGroup_ReferenceInstrument").Rows
                Dim iInstrId As Integer = dr("InstrumentID")
                ' Reference and trading instruments of 0 or less are skipped; the rest join the
                ' instrument list, duplicates included.
                If iInstrId > 0 Then instrumentList.Add(iInstrId)
            Next
            For Each dr As DataRow In ds.Tables("StrategyGroup_RefInstPerTradingInst").Rows
                Dim iInstrId As Integer = dr("TradingInstrumentID")
                If iInstrId > 0 Then instrumentList.Add(iInstrId)
                iInstrId = dr("ReferenceInstrumentID")
                If iInstrId > 0 Then instrumentList.Add(iInstrId)
            Next

            ' Asset Class
            ' We want to save the StrategyGroupConfig for all of the strategy groups exported
            Dim dt As DataTable = CreateStrategyGroupConfig()
            Dim iSGrpId As Integer
            For i As Integer = 0 To systemGroupList.Count - 1
                iSGrpId = systemGroupList(i)
                Dim dspSGC As dspConfig = New dspConfig()
                ' Each key/value pair becomes one row tagged with the group ID, which the importer
                ' relinks to the new group.
                Dim kvDict As Dictionary(Of String, String) = dspSGC.GetCurrentStrategyGroupConfigList(iSGrpId, -1)
                For Each kv As KeyValuePair(Of String, String) In kvDict
                    Dim dr As DataRow = dt.NewRow
                    dr("StrategyGroupID") = iSGrpId
                    dr("ConfigKey") = kv.Key
                    dr("ConfigValue") = kv.Value
                    dt.Rows.Add(dr)
                Next
            Next
            ds.Tables.Add(dt)
        End If

        If strategyInstanceList.Count > 0 Then

            'Load the strategy instance data.
            portTables = {"StrategyInstance", "StrategyInstance_Parameter"}
            portAutocol = {"Id", "StrategyInstanceId", "StrategyInstanceId", "StrategyInstanceId"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(strategyInstanceList), portTables(i), portAutocol(i)), Nothing))
            Next

            'Get the strategies of the strategy instances.
            For Each dr As DataRow In ds.Tables("StrategyInstance").Rows
                ' A StrategyId of 0 or less is not followed.
                Dim iStrategyId As Integer = dr("StrategyId")
                If iStrategyId > 0 Then
                    strategyList.Add(iStrategyId)
                End If
            Next
        End If

        ' Strategy
        If strategyList.Count > 0 Then

            'Load the strategy data.
            portTables = {"Strategy", "Strategy_Parameter", "Strategy_ReferenceInstrument"}
            portAutocol = {"Id", "StrategyId", "StrategyId"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(strategyList), portTables(i), portAutocol(i)), Nothing))
            Next

            ' Get the ComponentIDs 
            For Each dr As DataRow In ds.Tables("Strategy").Rows
                ' Strategy components join the Component export.
                Dim iCompID As Integer = dr("ComponentID")
                If iCompID > 0 Then
                    componentList.Add(iCompID)
                End If
            Next

            ' Get Instrument IDs from Strategy ReferenceInstrument
            For Each dr As DataRow In ds.Tables("Strategy_ReferenceInstrument").Rows
                ' Instruments referenced by strategies join those from groups and instrument
                ' lists.
                Dim iInstrumentID As Integer = dr("InstrumentID")
                If iInstrumentID > 0 Then
                    instrumentList.Add(iInstrumentID)
                End If
            Next
        End If

        ' InstrumentLists
        Dim dspList As dspInstrumentList
        If instrumentListList.Count > 0 Then

            'Load the instrument list data.
            portTables = {"InstrumentList", "InstrumentList_Instrument"}
            portAutocol = {"Id", "InstrumentListId"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(instrumentListList), portTables(i), portAutocol(i)), Nothing))
            Next

            'Instrument lists have to call a method in dspInstrumentList to get instruments. 
            dspList = New dspInstrumentList()
            ' Current members are appended to the rows already loaded from
            ' InstrumentList_Instrument, so the file carries the members as dspInstrumentList
            ' reports them.
            Dim instrumentListInstrumentTbl = ds.Tables("InstrumentList_Instrument")
            Dim ilIntr As DataRow = Nothing

            For Each dr As DataRow In ds.Tables("InstrumentList").Rows

                Dim componentID As Integer = dr("ComponentID")
                Dim id As Integer = dr("Id")

                If componentID > 0 Then componentList.Add(componentID)

                ' InstrumentListByID must run before InstrumentIDs is read; a Nothing result adds
                ' no members.
                dspList.InstrumentListByID(id)
                Dim ar As Integer() = dspList.InstrumentIDs
                If Not ar Is Nothing Then
                    For i As Integer = 0 To ar.Length - 1
                        instrumentList.Add(ar(i))
                        ilIntr = instrumentListInstrumentTbl.NewRow()
                        ilIntr("InstrumentListId") = id
                        ilIntr("InstrumentId") = ar(i)
                        instrumentListInstrumentTbl.Rows.Add(ilIntr)
                    Next
                End If
            Next
        End If

        If instrumentList.Count > 0 Then

            portTables = {"Instrument"}
            portAutocol = {"Id"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(instrumentList), portTables(i), portAutocol(i)), Nothing))
            Next

            'Add price source list for the instruments in the portfolio.
            For Each dr As DataRow In ds.Tables("Instrument").Rows
                ' Price source IDs above 1 are exported both as components and as PriceSources
                ' rows; the importer relinks PriceSourceID from Component IDs accordingly.
                Dim priceSrcId As Integer = dr("PriceSourceID")
                If priceSrcId > 1 Then
                    componentList.Add(priceSrcId)
                    priceSources.Add(priceSrcId)
                End If
            Next

            ' Take the collection of instruments (instrumentList), and include all of the prices associated. 

        End If

        ' All price rows for every collected instrument are exported; the importer reuses equal
        ' prices.
        If instrumentList.Count > 0 Then
            portTables = {"Price"}
            portAutocol = {"InstrumentId"}
            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(instrumentList), portTables(i), portAutocol(i)), Nothing))
            Next
        End If

        'get component list for the stops and ranking
        If componentList.Count > 0 Then
            ' Duplicate IDs from the different sources are harmless in the IN list.
            portTables = {"Component"}
            portAutocol = {"ComponentID"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(componentList), portTables(i), portAutocol(i)), Nothing))
            Next
        End If

        'Export session templates that are referenced.
        If sessionTemplateList.Count > 0 Then
            portTables = {"SessionsTemplate"}
            ' Templates are selected by Name, matching the names recorded from
            ' SystemGroup_Instrument_Sessions.
            portAutocol = {"Name"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(sessionTemplateList), portTables(i), portAutocol(i)), Nothing))
            Next
        End If

        If priceSources.Count > 0 Then
            ' Only sources found on exported instruments are included.
            portTables = {"PriceSources"}
            portAutocol = {"PriceSourceID"}

            For i As Integer = 0 To portTables.Length - 1
                ds.Tables.Add(GetTable(String.Format("SELECT * FROM {0} WHERE {1} in " & GetSqlInCollectionStr(priceSources), portTables(i), portAutocol(i)), Nothing))
            Next
        End If


        Return ds
    End Function


    ''' <summary>
    ''' The table name and columns must match what Loadv4 and ProcessStrategyGroupConfig4 read:
    ''' StrategyGroupID is relinked by the SystemGroup step, and the key/value pairs feed
    ''' pcStrategyGroupProperties.
    ''' </summary>
    Private Function CreateStrategyGroupConfig() As DataTable
        Dim dt As DataTable = New DataTable("StrategyGroup_Config")
        dt.Columns.Add("StrategyGroupID", GetType(Integer))
        dt.Columns.Add("ConfigKey", GetType(String))
        dt.Columns.Add("ConfigValue", GetType(String))
        Return dt
    End Function


End Class
