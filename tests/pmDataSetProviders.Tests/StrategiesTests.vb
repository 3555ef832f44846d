Imports pmDataSetProviders
Imports pmStruct.pmData

''' <summary>
''' Strategies, components, strategy instances, functions and strategy groups on the installed
''' database, with the plug-ins of components/ in the component folder.
''' </summary>
Public Class StrategiesTests

    ''' <summary>
    ''' Sets up the data folder.
    ''' </summary>
    Private Shared Sub Setup()
        ' TestData.Root builds the platform folder, both databases and the plug-in copies only on
        ' its first call in the run. Later calls return the same folder, so every test shares one
        ' database and must pick unique names.
        TestData.Root()
    End Sub

    ''' <summary>
    ''' Appends the first eight characters of a new GUID in "N" format, which has no hyphens.
    ''' Unique("S") therefore gives "S" plus eight hex characters, which keeps names from separate
    ''' calls apart in the shared database.
    ''' </summary>
    Private Shared Function Unique(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Builds an integer parameter whose value and default are the same string, with the name
    ''' reused as its description. Tests that change the value later can compare it against this
    ''' untouched default.
    ''' </summary>
    Private Shared Function Param(ByVal name As String, ByVal value As String) As ParameterRecord
        Return New ParameterRecord With {.Name = name, .Type = enumParamType.IntValue, .Value = value, .DefaultValue = value, .Description = name}
    End Function

    ''' <summary>
    ''' Saves a new EasyLanguage strategy with the given parameters and returns its ID.
    ''' </summary>
    Private Shared Function NewStrategy(ByVal name As String, ParamArray parms As ParameterRecord()) As Integer
        Dim strategy As New dspStrategy
        ' The new object is initialised before SetStrategy so that its current record starts
        ' empty; the name, type, text and parameters then all come from the arguments.
        strategy.InitializeCurrentRecord()
        strategy.SetStrategy(New StrategyRecord With {.Name = name, .Type = "EasyLanguage", .Version = "TS 8 or above", .EasyLanguage = "Buy next bar at market;"}, parms)
        ' With prompt:=False the save runs without confirmation, and afterwards DetailId holds the
        ' ID the save assigned.
        strategy.SaveDetails(prompt:=False)
        Return strategy.DetailId
    End Function

    Private Shared Function NewInstance(ByVal strategyID As Integer) As Integer
        Dim instance As New dspStrategyInstance
        ' The instance is created under its own unique name and linked to the strategy. The delete
        ' tests rely on this link to turn the instance into a dependency of the strategy.
        instance.NewStrategyInstance(Unique("SI"), strategyID)
        Return instance.DetailId
    End Function

    Private Shared Function ComponentID(ByVal type As enumComponentType, ByVal name As String) As Integer
        ' Finds a component's ID by its display name among the components of one type. Single
        ' throws unless exactly one row matches, so a missing or duplicated built-in plug-in fails
        ' the calling test here.
        Return (From r In New dspStrategy().ComponentsByType(type).Tables(0).Rows.Cast(Of DataRow)() Where CStr(r("ComponentName")) = name Select CInt(r("ComponentID"))).Single()
    End Function

    ''' <summary>
    ''' A custom symbol list; its .csl file is not written, so it loads empty.
    ''' </summary>
    Private Shared Function NewSymbolList() As Integer
        ' ID -1 marks the record as new for Add, which returns the ID of the stored list.
        Return New dspInstrumentList().Add(New InstrumentListRecord With {.ID = -1, .Name = Unique("L"), .Type = CInt(dspBase.enumSymbolListTypes.QuadaRoCustom)})
    End Function

    ''' <summary>
    ''' A strategy group with these instances and symbol lists, saved under a new name.
    ''' </summary>
    Private Shared Function NewGroup(ByVal instances As Integer(), ByVal lists As Integer(), Optional ByVal mmID As Integer = 0) As dspSystemGroup
        Dim record As New SystemGroupRecord With {.Name = Unique("G"), .Compression = 3, .AssetClass = 3, .VolumeType = 1, .MoneyManagementComponentID = mmID}
        Dim group As New dspSystemGroup
        ' The members are set on the object before Save so that they are written with the group;
        ' callers pass Nothing for a group without members.
        group.StrategyInstanceIDs = instances
        group.InstrumentListIDs = lists
        group.Save(record)
        Return group
    End Function

    ''' <summary>
    ''' Reads one column of the first table as strings. Convert.ToString turns a DBNull into an
    ''' empty string where CStr would throw.
    ''' </summary>
    Private Shared Function Names(ByVal data As DataSet, ByVal column As String) As List(Of String)
        Return (From r In data.Tables(0).Rows.Cast(Of DataRow)() Select Convert.ToString(r(column))).ToList()
    End Function

    <Fact>
    Public Sub StrategyIsAddedLoadedListedAndSaved()
        Setup()
        Dim name As String = Unique("S")
        ' Two parameters are used so that ParameterString has to report both entries.
        Dim id As Integer = NewStrategy(name, Param("Len", "14"), Param("Stop", "2"))
        Assert.True(id > 0)

        Dim strategy As New dspStrategy
        strategy.LoadDetails(id)
        Assert.Equal(name, strategy.DetailName)
        Assert.Equal("EasyLanguage", strategy.StrategyType)
        Assert.Equal(CInt(enumStrategyType.EasyLanguage), strategy.StrategyTypeID)
        Assert.Equal("Buy next bar at market;", strategy.StrategyText)
        ' ParameterString joins "name=value" pairs with ", ". Splitting and sorting make the check
        ' independent of order, so "Stop=2, Len=14" and "Len=14, Stop=2" both become
        ' {"Len=14","Stop=2"}.
        Assert.Equal({"Len=14", "Stop=2"}, strategy.ParameterString().Split({", "}, StringSplitOptions.None).OrderBy(Function(s) s).ToArray())

        ' Replaces the name, version, text and whole parameter set on the loaded strategy. Saving
        ' after a load updates the same row, as the unchanged DetailId and the ID found by the new
        ' name show.
        strategy.SetStrategy(New StrategyRecord With {.Name = name & "b", .Type = "EasyLanguage", .Version = "TS 9", .EasyLanguage = "x"}, {Param("Len", "20")})
        strategy.SaveDetails(prompt:=False)
        Assert.Equal(id, strategy.DetailId)
        Dim saved As StrategyRecord = strategy.StrategyByName(name & "b")
        Assert.Equal(id, saved.ID)
        Assert.Equal("TS 9", saved.Version)
        ' The forced reload reads the parameters back after the save. Getting only "Len=20" shows
        ' that the save replaced both stored parameters instead of adding to them.
        strategy.LoadDetails(id, forceReload:=True)
        Assert.Equal("Len=20", strategy.ParameterString())

        ' A new strategy started after that load keeps none of its parameters.
        Dim fresh As New dspStrategy
        fresh.LoadDetails(id)
        ' The load comes before InitializeCurrentRecord on purpose: the save that follows creates
        ' a second strategy, and its empty parameter string shows that the load left nothing
        ' behind in the new record.
        fresh.InitializeCurrentRecord()
        fresh.DetailName = Unique("S")
        fresh.SaveDetails(prompt:=False)
        Dim copy As New dspStrategy
        copy.LoadDetails(fresh.DetailId)
        Assert.Equal("", copy.ParameterString())

        ' StrategyList(id) is filtered to the one strategy, so its first row is the renamed one.
        Dim row As DataRow = strategy.StrategyList(id).Tables(0).Rows(0)
        Assert.Equal("EasyLanguage", row("Type"))
        Assert.Contains(name & "b", Names(strategy.ELStrategyList(), "Name"))
        ' The renamed strategy still has the EasyLanguage type. It therefore appears in
        ' ELStrategyList but not in the list of .NET strategies.
        Assert.DoesNotContain(name & "b", Names(strategy.DetailListOfNetStrategies(), "Name"))
        ' GetStrategyTypes is expected to return exactly these two type IDs in this order.
        Assert.Equal({CInt(enumStrategyType.EasyLanguage), CInt(enumStrategyType.eNET)}, (From r In strategy.GetStrategyTypes().Rows.Cast(Of DataRow)() Select CInt(r("StrategyTypeID"))).ToArray())

        ' With True the delete first reports dependencies. A strategy with no instances has a
        ' count of 0, so the delete goes ahead.
        Assert.Equal(0, strategy.GetDependencyCount(strategy.DeleteDetailItem(True, id)))
        Assert.False(strategy.DetailExists(id))
    End Sub

    <Fact>
    Public Sub ComponentRegistryListsPlugInsAndDeletesComponents()
        Setup()
        Dim registry As New dspStrategy
        ' Only the three portfolio-stop plug-ins copied into the component folder by TestData.Root
        ' are expected. Sorting by name makes the check order-free.
        Dim stops As List(Of PortfolioStopStrategy) = registry.GetAllPortfolioStopStrategies().ToList()
        Assert.Equal({"Portfolio Percent Trailing Stop", "Portfolio Profit Target", "Portfolio Stop Loss"}, stops.Select(Function(s) s.ComponentName).OrderBy(Function(s) s).ToArray())
        ' ComponentByID reports the DLL as a full path inside the component folder of this run.
        Assert.Equal(Path.Combine(dspDirectoryMapper.Instance().ComponentDir, "pmPortfolioStop.dll"), registry.ComponentByID(stops(0).ComponentID).DLLName)

        ' Ranking plug-ins whose DLL is missing (all but pmVolatility) are left out.
        Dim ranking As DataTable = registry.GetComponentInfoByType(enumComponentType.eEntryRankingMethod).Tables(0)
        ' Row 0 is the resource "none" entry and row 1 is the one ranking plug-in whose DLL
        ' exists. The next line therefore takes its ID from row 1.
        Assert.Equal({pmResources.Properties.Resources.STR_NONE, "Volatility Std Dev"}, (From r In ranking.Rows.Cast(Of DataRow)() Select CStr(r("Name"))).ToArray())
        Dim rankingID As Integer = CInt(ranking.Rows(1)("ComponentID"))
        Assert.Equal("Volatility - Standard Deviation", registry.ComponentByID(rankingID).Description)

        ' No DLL is written under this name, so the component can be saved and listed but its
        ' plug-in cannot be found.
        Dim info As New ComponentInfo With {.Name = Unique("C"), .Description = "d", .ComponentType = CInt(enumComponentType.eMoneyManagement), .DLLName = ".\" & Unique("Missing") & ".dll", .DLLClass = "Missing.Manager"}
        registry.SaveComponent(info)
        Dim id As Integer = registry.DetailId
        info.Name = Unique("C")
        ' The same ComponentInfo is saved again under a new name. This updates the component saved
        ' first instead of adding another, so DetailId is unchanged and the listing shows the
        ' second name.
        registry.SaveComponent(info)
        Assert.Equal(id, registry.DetailId)
        Dim listed As List(Of String) = Names(registry.ComponentsByType(enumComponentType.eMoneyManagement), "ComponentName")
        Assert.Equal(pmResources.Properties.Resources.STR_NONE, listed(0))
        Assert.Contains(info.Name, listed)
        ' ComponentByID gives an empty Name for this component even though ComponentsByType lists
        ' it, and this test expects that difference.
        Assert.Equal(String.Empty, registry.ComponentByID(id).Name)
        ' GetComponentInfoByType leaves out the new component with the missing DLL. Only the three
        ' installed money-management plug-ins and the "none" entry remain, sorted here by name.
        Assert.Equal({"Fixed Amount by Market Value", "Fixed Amount with Margin", pmResources.Properties.Resources.STR_NONE, "Quantity per Amount"},
                     Names(registry.GetComponentInfoByType(enumComponentType.eMoneyManagement), "Name").OrderBy(Function(n) n).ToArray())

        ' A .NET strategy on the component, with an instance, is a dependency.
        Dim count As Integer, ref As String = Nothing
        ' Before any strategy uses the component it has no dependency; the call fills count and
        ' ref when it finds one.
        Assert.False(registry.ComponentHasDependency(id, count, ref))
        Dim net As New dspStrategy
        ' SetStrategy with an empty record stages the parameter so that the following Add stores
        ' it with the new strategy. After the component delete, the SQL check on
        ' Strategy_Parameter expects that row to be gone.
        net.SetStrategy(New StrategyRecord, {Param("Len", "5")})
        Dim strategyID As Integer = net.Add(New StrategyRecord With {.Name = Unique("N"), .Type = "eNET", .Version = "PM Trading", .ComponentID = id, .EasyLanguage = ""})
        ' A second .NET strategy added on the same component gets back the ID of the strategy
        ' already there, not a new one.
        Assert.Equal(strategyID, net.Add(New StrategyRecord With {.Name = Unique("N"), .Type = "eNET", .Version = "PM Trading", .ComponentID = id, .EasyLanguage = ""}))
        Assert.Contains(strategyID, From r In net.DetailListOfNetStrategies().Tables(0).Rows.Cast(Of DataRow)() Select CInt(r("ID")))
        net.LoadDetails(strategyID, forceReload:=True)
        ' Loading a .NET strategy fills TradingClassDescription from its component's description
        ' "d". InitializeCurrentRecord clears it to an empty string again.
        Assert.Equal("d", net.GetInfoValue("TradingClassDescription"))
        net.InitializeCurrentRecord()
        Assert.Equal("", net.GetInfoValue("TradingClassDescription"))
        Dim instanceID As Integer = NewInstance(strategyID)
        ' The instance on the strategy is what creates the dependency: count becomes 1 and ref
        ' reports "Strategy".
        Assert.True(registry.ComponentHasDependency(id, count, ref))
        Assert.Equal(1, count)
        Assert.Equal("Strategy", ref)

        ' Deleting the component also removes its strategy, that strategy's instance and its
        ' parameter rows; the parameter rows are checked with raw SQL.
        registry.DeleteComponent(id)
        Assert.DoesNotContain(info.Name, Names(registry.ComponentsByType(enumComponentType.eMoneyManagement), "ComponentName"))
        Assert.False(net.DetailExists(strategyID))
        Assert.False(New dspStrategyInstance().DetailExists(instanceID))
        Assert.Null(Data.DatabasePool.Instance("pmDB.sdf").ExecuteScalar("SELECT Name FROM Strategy_Parameter WHERE StrategyID=" & strategyID))

        ' A strategy component is a trading component.
        info = New ComponentInfo With {.Name = Unique("T"), .Description = "d", .ComponentType = CInt(enumComponentType.eStrategy), .DLLName = ".\Trading.dll", .DLLClass = Unique("Trading.S")}
        ' A component of the strategy type is listed by GetTradingComponents. It is deleted
        ' afterwards because components persist in the shared database.
        registry.SaveComponent(info)
        Assert.Contains(info.Name, Names(registry.GetTradingComponents(), "ComponentName"))
        registry.DeleteComponent(registry.DetailId)
    End Sub

    <Fact>
    Public Sub StrategyInstanceKeepsItsParametersAndStatus()
        Setup()
        Dim strategyID As Integer = NewStrategy(Unique("S"), Param("Len", "14"))
        Dim otherID As Integer = NewStrategy(Unique("S"))
        ' A new instance starts with status Missing and money-management type 1, as the following
        ' checks show.
        Dim id As Integer = NewInstance(strategyID)

        Dim instance As New dspStrategyInstance
        instance.LoadDetails(id)
        Assert.Equal(strategyID, instance.StrategyID)
        Assert.Equal("EasyLanguage", instance.StrategyType)
        Assert.Equal(enumStrategyInstanceStatus.Missing, instance.Status)
        Assert.Equal(1, instance.MoneyMgmtType)
        ' SetParameter takes a name, an index and a value. After SaveParameters and a forced
        ' reload the value reads "21", while the default keeps the strategy's "14".
        instance.SetParameter("Len", 0, "21")
        instance.SaveParameters()
        instance.LoadDetails(id, forceReload:=True)
        Assert.Equal("21", instance.Parameters(0).Value)
        Assert.Equal("14", instance.Parameters(0).DefaultValue)
        ' ResetParameterValues sets the numeric CurVal from the string, so "30" reads back as
        ' 30.0; nothing is saved here.
        instance.ResetParameterValues("Len", "30")
        Assert.Equal(30.0, instance.Parameters(0).CurVal)

        ' Moved to another strategy and saved.
        instance.StrategyID = otherID
        ' StrategyInstanceList(-1, strategyID) filters by strategy. After the save the old
        ' strategy's list is empty and the other strategy's list holds this instance.
        instance.MoneyMgmtType = 5
        instance.SaveDetails(prompt:=False)
        Assert.Empty(instance.StrategyInstanceList(-1, strategyID).Tables(0).Rows)
        Assert.Equal(instance.DetailName, instance.StrategyInstanceList(-1, otherID).Tables(0).Rows(0)("Name"))

        Dim modified As New Date(2020, 5, 4, 3, 2, 1)
        ' UpdateModified and UpdateStatus take the ID rather than the loaded record, so a forced
        ' reload is needed to see them. The reload also shows that the earlier save kept the new
        ' strategy and money-management type 5.
        instance.UpdateModified(id, modified)
        instance.UpdateStatus(id, "Verified")
        instance.LoadDetails(id, forceReload:=True)
        Assert.Equal(modified, instance.Modified)
        Assert.Equal(otherID, instance.StrategyID)
        Assert.Equal(5, instance.MoneyMgmtType)

        Assert.Equal(0, instance.GetDependencyCount(instance.DeleteDetailItem(True, id)))
        Assert.False(instance.DetailExists(id))

        ' An EasyLanguage instance loaded next shows no strategy of the one before.
        Dim el As New dspStrategyInstance
        ' NewELStrategyInstance takes a name, the parameters (none here) and a modified time.
        ' Loading it into the old object, not a new one, makes the check prove that
        ' StrategyVersion is not kept from the previous load.
        el.NewELStrategyInstance(Unique("EL"), Nothing, Now)
        instance.LoadDetails(el.DetailId)
        Assert.Null(instance.StrategyVersion)
    End Sub

    <Fact>
    Public Sub InstanceParametersFollowThePlatformInputs()
        Setup()
        Dim name As String = Unique("EL")
        ' The instance reads its flags and inputs from a text file named after it in the warehouse
        ' data folder, so the file is written before the instance is created.
        Directory.CreateDirectory(dspDirectoryMapper.Instance().TSWarehouseDataDir)
        ' In this file a Flags=Verified line gives status Verified, and each Input line of name,
        ' type and default adds one platform input.
        File.WriteAllLines(Path.Combine(dspDirectoryMapper.Instance().TSWarehouseDataDir, name & ".txt"),
                           {"Flags=Verified", "Input=Len,numeric,20", "Input=Mode,string,Fast"})
        Dim instance As New dspStrategyInstance
        ' Of the saved parameters, "len" differs only in case from the platform's "Len", and "Old"
        ' has no matching platform input. The expected "Len=10, Mode=Fast" shows that names match
        ' case-insensitively and that unmatched saved parameters are dropped.
        instance.NewELStrategyInstance(name, {Param("len", "10"), Param("Old", "3")}, New Date(2021, 1, 2))

        Dim loaded As New dspStrategyInstance
        loaded.LoadDetails(instance.DetailId)
        Assert.Equal(enumStrategyInstanceStatus.Verified, loaded.Status)
        Assert.Equal("EasyLanguage", loaded.StrategyType)
        Assert.Equal(New Date(2021, 1, 2), loaded.Modified)
        ' Inputs of the platform, in its order, with the saved value kept where the names match.
        Assert.Equal("Len=10, Mode=Fast", loaded.ParameterString())

        ' The file is rewritten without a Flags line and with only Len. The reload reports
        ' NotVerified, and the parameters come back exactly as saved, including the lowercase
        ' "len" and "Old".
        File.WriteAllLines(Path.Combine(dspDirectoryMapper.Instance().TSWarehouseDataDir, name & ".txt"), {"Input=Len,numeric,20"})
        loaded.LoadDetails(instance.DetailId, forceReload:=True)
        Assert.Equal(enumStrategyInstanceStatus.NotVerified, loaded.Status)
        Assert.Equal("len=10, Old=3", loaded.ParameterString())
    End Sub

    <Fact>
    Public Sub FunctionIsAddedLoadedListedAndDeleted()
        Setup()
        Dim name As String = Unique("F")
        Dim functions As New dspFunction
        ' Add returns the new function's ID, which must be positive.
        Dim id As Integer = functions.Add(New StrategyFunctionRecord With {.Name = name, .Type = "EasyLanguage", .FunctionText = "MyFunc = 1;"})
        Assert.True(id > 0)

        functions.LoadDetails(id)
        Assert.Equal(name, functions.DetailName)
        Assert.Equal("MyFunc = 1;", functions.FunctionText)
        ' SetFunction followed by SaveDetails on a loaded function updates it in place. As a
        ' result, the old name returns a record with ID 0 from FunctionByName.
        functions.SetFunction(New StrategyFunctionRecord With {.Name = name & "b", .Type = "EasyLanguage", .FunctionText = "MyFunc = 2;"})
        functions.SaveDetails(prompt:=False)

        Assert.Equal(id, functions.FunctionByName(name & "b").ID)
        Assert.Equal("MyFunc = 2;", functions.FunctionTextByName(name & "b"))
        Assert.Equal("EasyLanguage", functions.FunctionList(id).Tables(0).Rows(0)("Type"))
        Assert.Equal(0, functions.FunctionByName(name).ID)

        functions.DeleteDetailItem(True, id)
        Assert.False(functions.DetailExists(id))
    End Sub

    <Fact>
    Public Sub StrategyGroupSavesAndLoadsItsMembersAndSettings()
        Setup()
        Dim instanceID As Integer = NewInstance(NewStrategy(Unique("S")))
        Dim listID As Integer = NewSymbolList()
        Dim mmID As Integer = ComponentID(enumComponentType.eMoneyManagement, "Quantity per Amount")
        Dim rankingID As Integer = ComponentID(enumComponentType.eEntryRankingMethod, "Volatility Std Dev")
        ' The ranking filter limit 2.5 and the session times 930 and 1600 are read back through
        ' GetInfoValue after the load.
        Dim record As New SystemGroupRecord With {.Name = Unique("G"), .Compression = 3, .AssetClass = 3, .VolumeType = 1, .MoneyManagementComponentID = mmID, .RankingComponentID = rankingID, .RankingFilterLimit = 2.5, .SessionStartTime = 930, .SessionEndTime = 1600}
        Dim group As New dspSystemGroup
        group.StrategyInstanceIDs = {instanceID}
        group.InstrumentListIDs = {listID}
        group.RankingParms = {Param("Period", "20")}
        group.AddMoneyManagementParameter("Quantity", enumParamType.IntValue, "2", "Quantity to purchase", False)
        ' One reference series with DataIndex 2 is saved; GetUndefinedReferenceSymbols later
        ' reports it as the group name followed by " data2".
        group.ReferenceSeries = {New ReferenceSeriesRecord With {.DataIndex = 2, .Compression = 3}}
        group.Save(record)
        Dim id As Integer = group.DetailId
        group.Properties.MaxBars = 77
        ' The second save of the same record keeps the group's ID and stores MaxBars 77. The load
        ' reports that value both as Properties.MaxBars and as the BarsRequired info value.
        group.Save(record)
        Assert.Equal(id, group.DetailId)
        ' Stores the template name "Night" under the key 5 for this group. The loaded group
        ' returns it for 5 and an empty string for 6.
        Call New dspSession().SaveSessionsForSymbol(5, id, "Night")

        Dim loaded As New dspSystemGroup
        loaded.LoadDetails(id)
        Assert.Equal(record.Name, loaded.DetailName)
        Assert.Equal({instanceID}, loaded.StrategyInstanceIDs)
        Assert.Equal({listID}, loaded.InstrumentListIDs)
        Assert.Equal(77, loaded.Properties.MaxBars)
        Assert.Equal(77, loaded.GetInfoValue("BarsRequired"))
        Assert.Equal("Volatility Std Dev", loaded.RankingName)
        Assert.Equal(2.5, loaded.GetInfoValue("RankingFilterLimit"))
        Assert.Equal("20", loaded.RankingParms(0).Value)
        Assert.Equal("Quantity per Amount", loaded.MoneyManagementName)
        Assert.Equal("Purchase a specified quantity per each amount of equity", loaded.MoneyManagementDescription)
        ' Only Quantity was added, yet the load returns Amount=10000 after it, in this order.
        Assert.Equal({"Quantity=2", "Amount=10000"}, loaded.MoneyManagementParameters.Select(Function(p) p.Name & "=" & CStr(p.Value)).ToArray())
        Assert.Equal(2, loaded.ReferenceSeries.Single().DataIndex)
        Assert.Equal(record.Name & " data2", loaded.GetUndefinedReferenceSymbols())
        Assert.Equal("Night", loaded.GetSessionsTemplateName(5))
        Assert.Equal(String.Empty, loaded.GetSessionsTemplateName(6))
        Assert.Equal({930, 1600}, {CInt(loaded.GetInfoValue("SessionStartTime")), CInt(loaded.GetInfoValue("SessionEndTime"))})
        loaded.CompressionID = 4
        ' SaveDetails returns True when it saves. The new CompressionID 4 is then read back by a
        ' separate object.
        Assert.True(loaded.SaveDetails())
        ' A group whose name was cleared is not saved, and keeps its ID.
        loaded.SetInfoValue("Name", "")
        Assert.False(loaded.SaveDetails())
        Assert.Equal(id, loaded.DetailId)
        Dim reloaded As New dspSystemGroup
        reloaded.LoadDetails(id)
        ' The failed save with a cleared name leaves the earlier saved compression 4 and start
        ' time 930 in place.
        Assert.Equal({4, 930}, {reloaded.CompressionID, CInt(reloaded.GetInfoValue("SessionStartTime"))})
        Dim fresh As New dspSystemGroup
        ' A group that was never saved still stores and returns VolumeType.
        fresh.VolumeType = 2
        Assert.Equal(2, fresh.VolumeType)

        ' The light class reads and writes the same row.
        Dim light As dspStrategyGroup = dspStrategyGroup.Load(id)
        Assert.Equal(mmID, light.MoneyManagementComponentID)
        Assert.Equal(2.5, light.RankingFilterLimit)
        light.RankingFilterLimit = 1.5
        light.Save()
        Assert.Equal(1.5, dspStrategyGroup.Load(id).RankingFilterLimit)
        ' CreateDefault(-1, 3) gives properties for a group that has no ID yet. Save assigns the
        ' ID that the following Load uses.
        Dim created As New dspStrategyGroup With {.Name = Unique("G"), .Properties = pcStrategyGroupProperties.CreateDefault(-1, 3)}
        created.Properties.MaxBars = 66
        created.Save()
        Assert.Equal(66, dspStrategyGroup.Load(created.ID).Properties.MaxBars)

        Dim newName As String = Unique("G")
        loaded.Rename(id, newName)
        ' SystemGroups maps each group ID to its stored name, so the new name appears under the
        ' same ID.
        Assert.Equal(newName, loaded.SystemGroups()(id))
        ' SearchDetailList takes a filter expression. A name from Unique holds only letters and
        ' hex digits, so it needs no escaping inside the quotes.
        Dim found As DataTable = loaded.SearchDetailList(-1, "Name = '" & newName & "'").Tables(0)
        ' AssetClass 3 from the record is shown with the equities display name.
        Assert.Equal(pmResources.Properties.Resources.DISPLAY_ASSET_TYPE_EQUITIES, found.Rows.Cast(Of DataRow).Single()("AssetClassName"))

        ' A delete takes the group's instances and links with it.
        loaded.DeleteDetailItem(True, id)
        ' A delete with True and no other dependents removes the group, its member instance and
        ' its symbol-list links.
        Assert.False(loaded.DetailExists(id))
        Assert.False(New dspStrategyInstance().DetailExists(instanceID))
        Assert.Empty(loaded.SymbolLists(id))
    End Sub

    <Fact>
    Public Sub DuplicateNamesAreRefused()
        Setup()
        Dim name As String = Unique("D")
        NewStrategy(name)
        ' CheckNameForDupe throws DuplicateDetailName for a strategy name already stored.
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() Call New dspStrategy().CheckNameForDupe(name))
        Dim functions As New dspFunction
        functions.Add(New StrategyFunctionRecord With {.Name = name, .Type = "EasyLanguage", .FunctionText = ""})
        ' dspFunction.Add reports a duplicate with a plain Exception instead. Assert.Throws(Of
        ' Exception) matches only that exact type, so a subclass would fail the test.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() functions.Add(New StrategyFunctionRecord With {.Name = name, .Type = "EasyLanguage", .FunctionText = ""}))
        Assert.Equal("Function " & name & " already exists.", ex.Message)
        Dim instance As New dspStrategyInstance
        ' The same name is accepted for a function and an instance after the strategy, so
        ' duplicates are checked only within each kind.
        instance.NewELStrategyInstance(name, Nothing, Now)
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() instance.CheckNameForDupe(name))
        Dim group As dspSystemGroup = NewGroup(Nothing, Nothing)
        ' The group is checked against its own stored name, read through SystemGroups.
        Assert.Throws(Of dspExceptions.DuplicateDetailName)(Sub() group.CheckNameForDupe(group.SystemGroups()(group.DetailId)))
        ' A new object saved under a stored group's name updates that group.
        Assert.Equal(group.DetailId, New dspSystemGroup().Save(New SystemGroupRecord With {.Name = group.SystemGroups()(group.DetailId), .Compression = 3, .AssetClass = 3}))
        ' A name not yet stored passes the check without throwing.
        Call New dspStrategy().CheckNameForDupe(Unique("D"))
    End Sub

    <Fact>
    Public Sub DependenciesBlockADeleteUntilPromptIsOff()
        Setup()
        Dim strategyID As Integer = NewStrategy(Unique("S"))
        Dim instanceID As Integer = NewInstance(strategyID)
        Dim group As dspSystemGroup = NewGroup({instanceID}, Nothing)

        Dim instances As New dspStrategyInstance
        ' With True the delete is refused because a group uses the instance. The group's name is
        ' reported in the "Dependencies" table, and the instance stays.
        Dim report As DataSet = instances.DeleteDetailItem(True, instanceID)
        Assert.Equal(group.SystemGroups()(group.DetailId), report.Tables("Dependencies").Rows(0)("Name"))
        Assert.True(instances.DetailExists(instanceID))

        Dim strategies As New dspStrategy
        ' For the strategy, the instance is its one dependency; the "Status" table holds that
        ' count.
        report = strategies.DeleteDetailItem(True, strategyID)
        Assert.Equal(1, strategies.GetDependencyCount(report))
        Assert.Equal(1, report.Tables("Status").Rows(0)("Count"))
        Assert.True(strategies.DetailExists(strategyID))

        ' With False the delete ignores the dependencies and also removes the strategy's instance.
        strategies.DeleteDetailItem(False, strategyID)
        Assert.False(strategies.DetailExists(strategyID))
        Assert.False(instances.DetailExists(instanceID))
    End Sub

    <Fact>
    Public Sub MissingMoneyManagementDllFailsTheGroupLoad()
        Setup()
        Dim registry As New dspStrategy
        ' No DLL is written under this name. The group still saves with this component, but a
        ' fresh load throws DetailNotFoundException.
        registry.SaveComponent(New ComponentInfo With {.Name = Unique("C"), .Description = "d", .ComponentType = CInt(enumComponentType.eMoneyManagement), .DLLName = ".\" & Unique("Gone") & ".dll", .DLLClass = "Gone.Manager"})
        Dim group As dspSystemGroup = NewGroup(Nothing, Nothing, registry.DetailId)
        Assert.Throws(Of dspExceptions.DetailNotFoundException)(Sub() Call New dspSystemGroup().LoadDetails(group.DetailId))
    End Sub

    <Fact>
    Public Sub GroupStatusReportsMissingMembersAndEmptyLists()
        Setup()
        Dim instanceID As Integer = NewInstance(NewStrategy(Unique("S")))
        Dim group As dspSystemGroup = NewGroup(Nothing, Nothing)
        ' The statuses are checked in this order: no instances gives MissingStrategies, an
        ' instance without a list gives MissingInstrumentList, and only lists that load empty give
        ' MissingAllSymbolLists.
        Assert.Empty(group.SystemGroupStrategies(group.DetailId))
        group.LoadDetails(group.DetailId, forceReload:=True)
        Assert.Equal(dspSystemGroup.StrategyGroupStatus.MissingStrategies, group.GetStatus())
        Assert.Empty(group.SystemGroupSymbolLists(group.DetailId))

        group = NewGroup({instanceID}, Nothing)
        group.LoadDetails(group.DetailId, forceReload:=True)
        Assert.Equal(dspSystemGroup.StrategyGroupStatus.MissingInstrumentList, group.GetStatus())

        Dim listID As Integer = NewSymbolList()
        group = NewGroup({instanceID}, {listID})
        group.LoadDetails(group.DetailId, forceReload:=True)
        Assert.Equal(dspSystemGroup.StrategyGroupStatus.MissingAllSymbolLists, group.GetStatus())
        ' The new list has no .csl file and loads empty, so GetEmptySymbolListNames names it.
        Assert.Equal({group.InstrumentLists(0).DetailName}, group.GetEmptySymbolListNames())
    End Sub

End Class
