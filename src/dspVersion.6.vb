' Upgrades the application's SQL Server Compact database to revisions 1.7.131 through 1.7.133 as
' part of the dspVersion class. CheckMainUpdate17point1 compares the stored version fields and
' runs each revision's steps in ascending order, raising ApplyingDBUpdate and setting
' mVersionUpdated for each one. Most steps open their own connection to the database file in
' dspDirectoryMapper's database directory, run SQL through ExecuteSqlCeCommand, log any exception
' to PexErrorLog and close the connection, so a failing step does not stop later ones.
' registerMMDLL is the exception: it throws when its DLL is missing or cannot be loaded. Revision
' 132 depends on call order, because component type rows must exist before components are
' registered, and registered components must exist before old strategy codes are remapped to them.
Imports System.Data
Imports System.IO
Imports System.Reflection
Imports System.Xml.XPath
Imports pmStruct.pmData
Imports pmError
Imports pmInterface
Imports pmResources.My.Resources.modResource

Partial Public Class dspVersion

    ''' <summary>
    ''' Revisions are applied cumulatively: with mRevision 130 all three blocks run, and with 132
    ''' only the 133 block runs. Because mRevision is not advanced here, every block below the
    ''' stored revision runs in the same call.
    ''' </summary>
    Private Sub CheckMainUpdate17point1()
        ' The revision checks run only for versions up to 1.7; a 1.8 or 2.x database skips this
        ' whole method.
        If mMainVersion <= 1 AndAlso mMinorVersion <= 7 Then
            If mRevision < 131 Then
                PexErrorLog.Write("Apply 1.7.131 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.7.131")
                UpdateESignalPriceSources17131()
                mVersionUpdated = True
            End If

            ' Order matters in this block. The DLLClass column is widened and UpdateComponent is
            ' replaced before registration. Component types 24 and 25 are inserted before
            ' registerMMDLL saves components of those types. updateOldMMTypes runs last because it
            ' looks up the components registerMMDLL has just saved.
            If mRevision < 132 Then
                PexErrorLog.Write("Apply 1.7.132 Version Upgrade")
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.7.132")
                AlterComponentTable17132()
                AlterUpdateComponentSp17132()
                AddMoneyManagementComponent17132()
                createPortfolio_SystemGroup_AllocationTypetable17132()
                createPortfolio_SystemGroup_AllocationType_Parametertable17132()
                AddGroupAllocationComponent17132()
                ' registerMMDLL throws if the file is missing or fails to load. That exception
                ' leaves this method, so updateOldMMTypes, mVersionUpdated and the 133 block are
                ' skipped.
                registerMMDLL("MMStrategies.dll")
                updateOldMMTypes()
                mVersionUpdated = True
            End If

            ' Only inserts new bar lengths; it does not depend on the 132 changes.
            If mRevision < 133 Then
                PexErrorLog.Write("Apply 1.7.133 Version Update")
                RaiseEvent ApplyingDBUpdate("Database", "Version 1.7.133")
                InsertBarMinutes17133()
                mVersionUpdated = True
            End If
        End If
    End Sub

    'Non Members
    ' Update eSignal PriceSource
    Private Sub UpdateESignalPriceSources17131()
        ' Moves instruments off price source 5, removes that source and renames source 8. All
        ' three statements share one Try, so a failure stops the remaining statements, and the
        ' error is logged instead of thrown.
        Dim Cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim Cmd As New SqlServerCe.SqlCeCommand
        Dim mySQL As String = ""
        Try
            Cn.Open()
            ' update all eSignal PriceSources to eSignalAPI
            mySQL = "Update Instrument Set PriceSourceID=8 where PriceSourceID=5"
            ExecuteSqlCeCommand(Cn, mySQL)
            ' Instruments are repointed before the source row is deleted, so no instrument is left
            ' referring to a missing price source.
            mySQL = "DELETE FROM PriceSources where PriceSourceID=5"
            ExecuteSqlCeCommand(Cn, mySQL)
            ' update PriceSource name for eSignalAPI
            mySQL = "Update PriceSources Set PriceSource='eSignal' where PriceSourceID=8"

            ExecuteSqlCeCommand(Cn, mySQL)

            ' Also set by the caller; setting it here has no additional effect when the method is
            ' called from CheckMainUpdate17point1.
            mVersionUpdated = True
        Catch ex As Exception
            PexErrorLog.Write("Error performing Database Update Version 1.7.131: " & ex.Message)
        Finally
            Cn.Close()
            Cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the UpdateComponent stored procedure with an upsert keyed on the DLLName and
    ''' DLLClass pair. The inner Catch logs errors, and the Finally always closes the connection.
    ''' </summary>
    Private Sub AlterUpdateComponentSp17132()
        Dim Cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim Cmd As New SqlServerCe.SqlCeCommand
        Dim mySQL As String

        Try
            Cn.Open()

            Try
                ' @compID starts as -1 when no row matches, which selects the INSERT branch. After
                ' an insert it takes IDENT_CURRENT('Component'), or -2 if that is null. Otherwise
                ' the existing row is updated in place. The procedure returns the ID, or -1 or -2
                ' as described.
                mySQL = "ALTER PROCEDURE [dbo].[UpdateComponent] " & _
                            "	@ComponentName nvarchar(50), " & _
                            "  @ComponentDescr nvarchar(1024), " & _
                            "  @ComponentType int, " & _
                            "  @DLLName nvarchar(256), " & _
                            "  @DLLClass nvarchar(256) " & _
                            " AS     " & _
                            "   BEGIN " & _
                            "	DECLARE @compID int " & _
                            "	SELECT @compID=ComponentID FROM Component WHERE DLLName=@DLLName and DLLClass=@DLLClass;  " & _
                            " SET @compID=COALESCE(@compID,-1) " & _
                            "	IF @compID = -1         " & _
                            "   BEGIN " & _
                            "			INSERT INTO Component (ComponentName,ComponentDescr,ComponentType,DLLName,DLLCLass) " & _
                            "			VALUES (@ComponentName,@ComponentDescr,@ComponentType,@DLLName,@DLLCLass); " & _
                            "			SET @compID = IDENT_CURRENT('Component')  " & _
                            "			SET @compID=COALESCE(@compID,-2)         " & _
                            "   End     " & _
                            "   Else         " & _
                            "   BEGIN         " & _
                            "   UPDATE Component " & _
                            "			SET ComponentName=@ComponentName, " & _
                            "               ComponentDescr=@ComponentDescr, " & _
                            "               ComponentType=@ComponentType, " & _
                            "               DLLName=@DLLName, " & _
                            "			    DLLCLass=@DLLCLass " & _
                            "			WHERE ComponentID = @compID;         " & _
                            "   End " & _
                            "	RETURN @compID; " & _
                            "           End "
                ExecuteSqlCeCommand(Cn, mySQL)

            Catch ex As Exception
                PexErrorLog.Write(ex.Message)
            End Try
        Finally
            Cn.Close()
            Cn.Dispose()
        End Try
    End Sub

    Private Sub AlterComponentTable17132()
        Dim Cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim sql As String
        Try
            Cn.Open()
            sql = "Alter Table Component Alter Column DLLClass nvarchar(256)"
            ExecuteSqlCeCommand(Cn, sql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            Cn.Close()
            Cn.Dispose()
        End Try
    End Sub

    Private Sub AddGroupAllocationComponent17132()
        Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim sql As String

        Try
            cn.Open()
            sql = "INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) "
            ' Type 25 is the ComponentType that registerMMDLL gives to group-allocation classes.
            ' TradingStrategy 0 marks it as a non-strategy component type.
            sql &= "VALUES (25, 'Group Allocation', 0)"
            ExecuteSqlCeCommand(cn, sql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Sub AddMoneyManagementComponent17132()
        Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim sql As String

        Try
            cn.Open()
            sql = "INSERT INTO config_ComponentType (ComponentTypeID, ComponentTypeName, TradingStrategy) "
            ' Type 24 is the ComponentType that registerMMDLL gives to money-management classes
            ' and that updateOldMMTypes searches for.
            sql &= "VALUES (24, 'Money Management', 0)"
            ExecuteSqlCeCommand(cn, sql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the table that holds one allocation type per portfolio and system group pair,
    ''' enforced by the two-column primary key. Any exception, including one from an existing table,
    ''' is logged and the upgrade continues.
    ''' </summary>
    Private Sub createPortfolio_SystemGroup_AllocationTypetable17132()
        Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim sql As String

        Try
            cn.Open()
            sql = "CREATE TABLE [dbo].[Portfolio_SystemGroup_AllocationType]( " & _
                  "      [PortfolioId] [int] NOT NULL, " & _
                  "       [SystemGroupId] [int] NOT NULL, " & _
                  "       [AllocationType] [int] NOT NULL, " & _
                  "CONSTRAINT [PK_Portfolio_SystemGroup_AllocationType] PRIMARY KEY CLUSTERED " & _
                  "(  " & _
                  " [PortfolioId] ASC,  " & _
                  "  [SystemGroupId] ASC " & _
                  ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                  ") ON [PRIMARY] "

            ExecuteSqlCeCommand(cn, sql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    Private Sub createPortfolio_SystemGroup_AllocationType_Parametertable17132()
        Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim sql As String

        Try
            cn.Open()
            ' The primary key includes AllocationType and Name, so each named parameter appears at
            ' most once per allocation type for a given portfolio and system group pair.
            sql = " CREATE TABLE [dbo].[Portfolio_SystemGroup_AllocationType_Parameter]( " & _
                  "      [PortfolioId] [int] NOT NULL, " & _
                  "       [SystemGroupId] [int] NOT NULL, " & _
                  "       [AllocationType] [int] NOT NULL, " & _
                  "	[Name] [varchar](100) NOT NULL, " & _
                  "	[Descr] [varchar](100) NULL, " & _
                  "	[ParamType] [int] NULL, " & _
                  "	[DefaultValue] [varchar](100) NULL, " & _
                  "	[InstanceValue] [varchar](100) NULL, " & _
                  " CONSTRAINT [PK_Portfolio_SystemGroup_AllocationType_Parameter] PRIMARY KEY CLUSTERED " & _
                  "(  " & _
                  " [PortfolioId] ASC,  " & _
                  "  [SystemGroupId] ASC, " & _
                  "  [AllocationType] ASC,     " & _
                  "  [Name] ASC  " & _
                  ")WITH (PAD_INDEX  = OFF, STATISTICS_NORECOMPUTE  = OFF, IGNORE_DUP_KEY = OFF, ALLOW_ROW_LOCKS  = ON, ALLOW_PAGE_LOCKS  = ON) ON [PRIMARY] " & _
                  ") ON [PRIMARY] "

            ExecuteSqlCeCommand(cn, sql)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Loads DLLFileName from the components folder and tests every exported type as a
    ''' money-management object and as a group-allocation object. It collects a row for each match,
    ''' then saves the rows as components. A type that implements both interfaces produces two rows.
    ''' </summary>
    Private Sub registerMMDLL(DLLFileName As String)
        Dim tblComponents As New DataTable("Component")
        tblComponents.Columns.Add("ComponentType", GetType(Integer))
        tblComponents.Columns.Add("ComponentTypeName", GetType(String))
        tblComponents.Columns.Add("ComponentName", GetType(String))
        tblComponents.Columns.Add("Description", GetType(String))
        tblComponents.Columns.Add("DLLClass", GetType(String))

        ' ok check for DLLFileName: Load MM Objects
        Dim DLLPath As String = mComponentsPath
        ' Plain concatenation, so mComponentsPath must already end with a directory separator.
        Dim DLLFilePath As String = DLLPath & DLLFileName

        'check fileExistance
        If Not File.Exists(DLLFilePath) Then
            Throw New Exception("Can not register component: " & DLLFileName & " was not found.")
        End If

        Dim Assy As Assembly = Nothing
        Try
            ' A load failure is rethrown to the caller instead of being logged.
            Assy = Reflection.Assembly.LoadFrom(DLLFilePath)
        Catch ex As Exception
            Throw ex
        End Try


        ' put DLL name and dll class  together
        Try
            ' If the assembly name cannot be read, the method returns before any type is inspected
            ' or saved.
            Dim sName As String = Assy.GetName.Name
        Catch ex As Exception
            Exit Sub
        End Try

        Dim MM As IpmMoneyManagement = Nothing
        Dim ga As IpmGroupAllocation = Nothing

        ' and now add all available MM functions
        For Each myType As Type In Assy.GetExportedTypes()
            ' The full class name is what CreateInstance needs. It is also stored as DLLClass, so
            ' it can be used to create the object later.
            Dim sTypeName As String = myType.Name.ToString()
            Dim sClassName As String = myType.FullName.ToString()

            'Try to get a money management object, to see if this type is a money management type
            Try
                ' A type with no public parameterless constructor, or one that does not implement
                ' IpmMoneyManagement, throws here. The empty Catch then skips it as a
                ' money-management candidate.
                MM = DirectCast(Assy.CreateInstance(sClassName), IpmMoneyManagement)
                ' Initialize runs with portfolio ID 0 before Name and Descr are read, in case
                ' those values depend on initialization.
                MM.Initialize(0) ' pass portfolioid just in case
                Dim myComponentKey As String = "Money Management: " & sTypeName

                ' add to table
                ' Component table (for loading object at runtime)
                Dim newRow As DataRow = tblComponents.NewRow
                ' 24 matches the Money Management row in config_ComponentType.
                newRow.Item("ComponentType") = 24
                newRow.Item("ComponentTypeName") = "Money Management"
                newRow.Item("ComponentName") = MM.Name
                newRow.Item("Description") = MM.Descr
                newRow.Item("DLLClass") = sClassName

                tblComponents.Rows.Add(newRow)

                MM = Nothing

            Catch ex As Exception
                ' not a Money Management Source, let's try a Group Allocation
                'type not supported
                'skip
            End Try

            'Try to get a group allocation
            Try
                ' Runs for every type, including those already matched above, so each interface is
                ' tested independently on a new instance.
                ga = DirectCast(Assy.CreateInstance(sClassName), IpmGroupAllocation)
                ga.Initialize(0) ' pass portfolioid just in case
                Dim myComponentKey As String = "Group Allocation: " & sTypeName

                ' add to table
                ' Component table (for loading object at runtime)
                Dim newRow As DataRow = tblComponents.NewRow
                ' 25 matches the Group Allocation row in config_ComponentType.
                newRow.Item("ComponentType") = 25
                newRow.Item("ComponentTypeName") = "Group Allocation"
                newRow.Item("ComponentName") = ga.Name
                newRow.Item("Description") = ga.Descr
                newRow.Item("DLLClass") = sClassName

                tblComponents.Rows.Add(newRow)

                ga = Nothing
            Catch ex As Exception
                ' not a Group Allocation, let's try next one
            End Try

        Next

        ' Components are saved only after every type has been examined, so a reflection failure on
        ' one type cannot leave a partial set from that type.
        Dim aSMD As dspStrategy = New dspStrategy
        With aSMD

            Dim cmp As ComponentInfo


            For Each rowSD As DataRow In tblComponents.Rows
                ' A component that fails to save is logged and skipped, and the rest are still
                ' saved.
                Try
                    ' All fields of cmp are assigned on each pass, so values from the previous row
                    ' do not carry over.
                    cmp.Name = CStr(rowSD.Item("ComponentName"))
                    cmp.Description = CStr(rowSD.Item("Description"))
                    cmp.ComponentType = CInt(rowSD.Item("ComponentType"))
                    ' The stored path is relative to the application, not the absolute DLLFilePath
                    ' used for loading.
                    cmp.DLLName = ".\Component\" & DLLFileName
                    cmp.DLLClass = CStr(rowSD.Item("DLLClass"))
                    aSMD.SaveComponent(cmp)
                Catch ex As Exception
                    PexErrorLog.Write(ex.Message)
                End Try
            Next

        End With
    End Sub

    ''' <summary>
    ''' Rewrites StrategyInstance.MMType from the old codes 3 to 11 to the ComponentID of the
    ''' matching type-24 component. Each row is handled in its own Try, so a bad row is logged and
    ''' the rest are still converted.
    ''' </summary>
    Private Sub updateOldMMTypes()
        Dim cn As New SqlServerCe.SqlCeConnection(ConnectString(System.IO.Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, DATABASENAME)))
        Dim sql As String
        Try
            cn.Open()
            sql = "Select ID,MMType From StrategyInstance Where MMType BETWEEN 3 and 11"
            Dim cmmm As New SqlServerCe.SqlCeCommand(sql, cn)
            Dim ds As New DataSet
            Dim da As New SqlServerCe.SqlCeDataAdapter(cmmm)
            ' The whole result set is loaded before the loop, so the updates below run on the same
            ' connection without disturbing the rows being iterated.
            da.Fill(ds, "Portfolios")
            For Each oRow As DataRow In ds.Tables(0).Rows
                Dim mmType As Integer = CInt(oRow("MMType"))
                Dim siID As Integer = CInt(oRow("ID"))
                ' The stored integer is cast directly to enumMMType, and MMTypeName supplies the
                ' component name it is matched against.
                Dim myMMT As enumMMType = CType(mmType, enumMMType)
                Try
                    ' get name for this one
                    Dim myName As String = MMTypeName(myMMT)
                    ' get componentID
                    Dim newMMid As Integer = 0
                    sql = "Select ComponentID From Component Where ComponentName=@ComponentName And ComponentType=24"
                    Dim cmdName As New SqlServerCe.SqlCeCommand(sql, cn)
                    cmdName.Parameters.AddWithValue("@ComponentName", myName.Trim)
                    newMMid = CInt(cmdName.ExecuteScalar())
                    ' ExecuteScalar returns Nothing when no component has that name, and
                    ' CInt(Nothing) is 0. Such rows are set to -1. For example, a row with ID 12
                    ' whose name matches ComponentID 40 becomes MMType=40, and with no match it
                    ' becomes MMType=-1.
                    If newMMid = 0 Then newMMid = -1
                    ' Update
                    ExecuteSqlCeCommand(cn, "Update StrategyInstance Set MMType=" & newMMid.ToString & " WHERE ID=" & siID.ToString)
                Catch ex As Exception
                    PexErrorLog.Write(ex.Message)
                End Try
            Next
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the shared DatabasePool connection instead of a private SqlCeConnection. Because the
    ''' three inserts share one Try, a failure skips the inserts that follow it.
    ''' </summary>
    Private Sub InsertBarMinutes17133()
        Try
            Dim sqlAdd As String = "INSERT INTO config_MinuteBars (Minutes, Name) "
            sqlAdd &= "VALUES (85, '85-minute Bars')"
            ' Each row pairs a bar length in minutes with its display name, here 85.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sqlAdd)

            sqlAdd = "INSERT INTO config_MinuteBars (Minutes, Name) "
            sqlAdd &= "VALUES (103, '103-minute Bars')"
            ' Adds the 103-minute entry only if the 85-minute insert succeeded.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sqlAdd)

            sqlAdd = "INSERT INTO config_MinuteBars (Minutes, Name) "
            sqlAdd &= "VALUES (105, '105-minute Bars')"
            ' Adds the 105-minute entry, the last of the three.
            Data.DatabasePool.Instance(DATABASENAME).ExecuteNonQuerySql(sqlAdd)
        Catch ex As Exception
            PexErrorLog.Write(ex.Message)
        End Try
    End Sub

End Class
