' Everything here is compiled only when the _MD_SDK_ symbol is defined, and it gives the program a
' shared-only gateway to market data and strategy information. Price bars are sorted and written
' as fixed-size binary records, roll rates are written through RollRateFactors, and instrument
' lookups and searches are forwarded to the dspMarketDataProvider singleton. Strategy lists,
' inputs and notes come from the warehouse singleton. WarehouseAccessor marks that singleton as
' loaded, so CloseMD only disposes it when something has used it. Version checks, HKCU setting
' helpers and the PriceBars observer, which buffers bars pushed by an IObservable until
' completion, round out the file.
#If _MD_SDK_ Then
Imports System.IO
Imports System.Xml
Imports Microsoft.Win32
Imports TradeStation.MarketData
Imports TradeStation.MarketData.Common
Imports TradeStation.MarketData.SDK
Imports TradeStation.MarketData.Common.Event

Public Class dspTradeStation

#Region "Public Constant Properties"

  ''' <summary>
  ''' Display text for the minimum supported release, kept next to MinTSVersion so messages can name
  ''' what the numeric check requires.
  ''' </summary>
  Public Const MinTSVersionTxt As String = "TradeStation 9.5"

  ''' <summary>
  ''' Compared part by part against TSVersion in QualifiedTSInstalled, so it must stay as
  ''' dot-separated integer parts.
  ''' </summary>
  Public Const MinTSVersion As String = "9.05.00.0000"

#End Region

#Region "Private Attributes"

  Private Shared mSymbolLists As SortedList(Of String, SymbolList)
  ''' <summary>
  ''' Caches the product version after the first read of TSVersion; an empty value means it has not
  ''' been read yet.
  ''' </summary>
  Private Shared m_TSVersion As String = String.Empty
  Private Shared m_TSUsingPrivateBuild As Boolean = False
  Private Shared mConnectionStatus As MarketDataConnectionStatusObserver
  Private Shared m_ProgramPath As String
  Private Shared mInvalidSymbols As New List(Of String)
  Public Shared m24HrSession As New Sessions(SessionType.All)
  ''' <summary>
  ''' Set by WarehouseAccessor and cleared by CloseWarehouse, so the warehouse is only disposed when
  ''' it has been handed out since the last close.
  ''' </summary>
  Private Shared m_WHLoaded As Boolean = False

#End Region

  ''' <summary>
  ''' Bit flags for LoadAllELStrategies: callers OR them together, and zero keeps every strategy.
  ''' </summary>
  Public Const StrategyFilterNone As Integer = 0
  Public Const StrategyFilterUsesOpenNextBar As Integer = 1

#Region "Initialization"

  ''' <summary>
  ''' Runs once before the first use of any shared member, so the connection status observer exists
  ''' before other code reads it.
  ''' </summary>
  Shared Sub New()
    m_ProgramPath = Nothing
    mConnectionStatus = New MarketDataConnectionStatusObserver
  End Sub

  ''' <summary>
  ''' Safe to call when no warehouse call was ever made, because CloseWarehouse checks the loaded
  ''' flag first.
  ''' </summary>
  Public Shared Sub CloseMD()
    CloseWarehouse()
  End Sub

  Public Shared Sub CheckForMarketDataDLLReg()
    Try
      '  make sure the microsoft XML dll is registered
      Dim sFolder As String = dspDirectoryMapper.Instance.TSCustomListDir
      ' The DLL is looked up in the custom list folder and registered silently through regsvr32
      ' with its quoted full path; each failure path only logs, so startup carries on even if
      ' registration does not happen.
      Dim microsoftXMLDLL As FileInfo = New FileInfo(Path.Combine(sFolder, "calps.dll"))
      Dim regsvr As String = Path.Combine(Environment.SystemDirectory, "regsvr32.exe")
      If (microsoftXMLDLL.Exists) Then
        Try
          If File.Exists(regsvr) Then
            ' Process.Start returns without waiting, so registration may still be running when
            ' this method returns.
            Diagnostics.Process.Start(regsvr, " /s " & Chr(34) & microsoftXMLDLL.FullName & Chr(34))
          Else
            pmError.PexErrorLog.Write("Unable to locate" & regsvr & "  so the file " + sFolder + "calps.dll could not be registered and the TradeStation data access will not function.")
          End If
        Catch ex As Exception
          pmError.PexErrorLog.Write("Unable to call " + regsvr + " for " + sFolder + "calps.dll - " & ex.Message)
        End Try
      Else
        pmError.PexErrorLog.Write("Cannot find " + sFolder + "calps.dll")
      End If
    Catch ex As Exception
      pmError.PexErrorLog.Write("CheckForMarketDataDLLReg: " & ex.Message)
    End Try
  End Sub

#End Region

#Region "Write Price and Roll Rate Files"

  Public Shared Sub WritePriceBarsToFile(ByVal symbol As String, ByVal compression As pmStruct.pmData.enumCompressionTypes, ByVal volType As pmStruct.pmData.enumVolumeType, ByVal pbid As Integer, ByVal thePrices As IList(Of IntradayBar))
    ' A Nothing price list writes no file at all, leaving any earlier file for this pbid in place.
    If Not IsNothing(thePrices) Then
      Dim sDir As String = Path.Combine(dspDirectoryMapper.Instance.DatabaseFileDir, "DataFiles")
      If Not Directory.Exists(sDir) Then
        Directory.CreateDirectory(sDir)
      End If
      ' One file per price block id, so pbid 42 becomes DataFiles\pm-42.pb under the database
      ' folder; FileMode.Create replaces any earlier contents.
      Dim sFilename As String = Path.Combine(sDir, "pm-" + pbid.ToString + ".pb")
      Using fstream As New FileStream(sFilename, FileMode.Create)
        Using bw As New BinaryWriter(fstream)
          Dim firstBar As Boolean = True
          Dim last As Date = Date.MinValue
          ' The bars are copied and sorted by timestamp so records are written in ascending time
          ' order, whatever order the source delivered them in.
          Dim sortedPrices As List(Of IntradayBar) = thePrices.ToList
          sortedPrices.Sort(Function(a As IntradayBar, b As IntradayBar) a.TimeStamp.CompareTo(b.TimeStamp))
          For Each bar As IntradayBar In sortedPrices
            ' Bars with a zero close are skipped entirely, so the record count can be lower than
            ' the input count.
            If bar.Close <> 0D Then
              Dim dtime As DateTime
              Dim utTime As New DateTime
              If firstBar Then
                utTime = bar.TimeStamp.ToLocalTime
                firstBar = False
              End If
              dtime = bar.TimeStamp.ToLocalTime
              ' An out-of-order local time is only logged; the bar is still written, and last
              ' moves forward to it.
              If dtime < last Then
                pmError.PexErrorLog.Write("The timestamp is not in order.")
                pmError.PexErrorLog.Write("Symbol: " & symbol)
                pmError.PexErrorLog.Write("Last: " & last.ToString)
                pmError.PexErrorLog.Write("Now: " & dtime.ToString)
              End If
              last = dtime
              Dim vol1 As Double = bar.TotalVolume
              Dim vol2 As Double = bar.OpenInterest
              ' Only tick compression chooses the volume pair by volType: UpDown writes up and
              ' down volume, UpTicks_DownTicks writes up and down ticks, and any other type falls
              ' back to total volume and open interest. Every other compression always writes
              ' total volume and open interest.
              If compression = pmStruct.pmData.enumCompressionTypes.Ticks Then
                If volType = pmStruct.pmData.enumVolumeType.UpDown Then
                  vol1 = bar.UpVolume
                  vol2 = bar.DownVolume
                ElseIf volType = pmStruct.pmData.enumVolumeType.UpTicks_DownTicks Then
                  vol1 = bar.UpTicks
                  vol2 = bar.DownTicks
                Else
                  vol1 = bar.TotalVolume
                  vol2 = bar.OpenInterest
                End If
              End If
              ' Each record is an 8-byte local-time value from ToBinary followed by six doubles
              ' (open, high, low, close, vol1, vol2), 56 bytes in all. A reader must use the same
              ' order and DateTime.FromBinary.
              bw.Write(bar.TimeStamp.ToLocalTime.ToBinary)
              bw.Write(Convert.ToDouble(bar.Open))
              bw.Write(Convert.ToDouble(bar.High))
              bw.Write(Convert.ToDouble(bar.Low))
              bw.Write(Convert.ToDouble(bar.Close))
              bw.Write(vol1)
              bw.Write(vol2)
            End If
          Next
        End Using
      End Using
    End If
  End Sub

  Public Shared Sub WriteRollRatesToFile(ByVal symbol As String, ByVal rrid As Integer, ByVal rollRateDictionary As IDictionary(Of Integer, pmStruct.pmData.RollRateRecord))
    ' An empty dictionary creates no roll rate file; otherwise a file that cannot be created stops
    ' the load with an exception.
    If rollRateDictionary.Count > 0 Then
      Dim rfactors As New RollRateFactors(rrid)
      If Not rfactors.CreateRollRateFile Then
        Throw New dspDataLoadExceptionMarketData("Roll rate data file could not be created for " + symbol)
      End If
      ' Records are appended in the dictionary's enumeration order, and the keys are not written.
      For Each rrkvp As KeyValuePair(Of Integer, pmStruct.pmData.RollRateRecord) In rollRateDictionary
        rfactors.AppendRollRate(rrkvp.Value)
      Next
      rfactors.CloseRollRateFile()
    End If
  End Sub

#End Region

  ''' <summary>
  ''' These lookups and searches forward to the dspMarketDataProvider singleton. Description
  ''' searches return arrays, and name searches return enumerables, each limited to the category
  ''' given.
  ''' </summary>
  Public Shared Function GetExchange(ByVal theSymbol As String) As String
    Return dspMarketDataProvider.Instance.GetExchange(theSymbol)
  End Function

  Public Shared Function GetInstrumentRecord(ByVal theSymbol As String) As pmStruct.pmData.InstrumentRecord
    Return dspMarketDataProvider.Instance.GetInstrumentRecord(theSymbol)
  End Function

  Public Shared Function SearchStockByDescription(ByVal str As String) As pmStruct.pmData.InstrumentRecord()
    Return dspMarketDataProvider.Instance.SearchInstrumentByDescription(str, SymbolCategory.Stock)
  End Function

  Public Shared Function SearchFutureByDescription(ByVal str As String) As pmStruct.pmData.InstrumentRecord()
    Return dspMarketDataProvider.Instance.SearchInstrumentByDescription(str, SymbolCategory.Future)
  End Function

  Public Shared Function SearchForexByDescription(ByVal str As String) As pmStruct.pmData.InstrumentRecord()
    Return dspMarketDataProvider.Instance.SearchInstrumentByDescription(str, SymbolCategory.Currency)
  End Function

  Public Shared Function SearchIndexByDescription(ByVal str As String) As pmStruct.pmData.InstrumentRecord()
    Return dspMarketDataProvider.Instance.SearchInstrumentByDescription(str, SymbolCategory.Index)
  End Function

  Public Shared Function SearchStockByName(ByVal str As String) As IEnumerable(Of pmStruct.pmData.InstrumentRecord)
    Return dspMarketDataProvider.Instance.SearchInstrumentsByName(str, SymbolCategory.Stock)
  End Function

  Public Shared Function SearchFutureByName(ByVal str As String) As IEnumerable(Of pmStruct.pmData.InstrumentRecord)
    Return dspMarketDataProvider.Instance.SearchInstrumentsByName(str, SymbolCategory.Future)
  End Function

  Public Shared Function SearchForexByName(ByVal str As String) As IEnumerable(Of pmStruct.pmData.InstrumentRecord)
    Return dspMarketDataProvider.Instance.SearchInstrumentsByName(str, SymbolCategory.Currency)
  End Function

  Public Shared Function SearchIndexByName(ByVal str As String) As IEnumerable(Of pmStruct.pmData.InstrumentRecord)
    Return dspMarketDataProvider.Instance.SearchInstrumentsByName(str, SymbolCategory.Index)
  End Function

  ''' <summary>
  ''' Returns the first symbol whose Name is not Nothing through the ByRef argument. If nothing
  ''' matches, or enumeration throws, the exception is swallowed, symbol stays Nothing and the
  ''' result is False.
  ''' </summary>
  Private Shared Function HasItem(symbols As IEnumerable(Of Symbol), ByRef symbol As Symbol) As Boolean
    symbol = Nothing
    Try
      For Each result As Symbol In symbols
        If result.Name IsNot Nothing Then
          symbol = result
          Return True
        End If
      Next
    Catch ex As Exception

    End Try
    Return False
  End Function


#Region "PMWareHouseIF functions"

  ''' <summary>
  ''' Every warehouse call goes through here so the loaded flag is set before the singleton is used.
  ''' CloseWarehouse depends on that flag to know that Dispose is needed.
  ''' </summary>
  Private Shared Function WarehouseAccessor() As PMWarehouseWrapper.WarehouseIf
    'accesses the WarehouseIf singleton and initializes the warehouse
    m_WHLoaded = True
    Return PMWarehouseWrapper.WarehouseIf.Instance
  End Function

  ''' <summary>
  ''' Errors during Dispose are logged and not rethrown. In that case the flag stays True, so a
  ''' later close tries again.
  ''' </summary>
  Private Shared Sub CloseWarehouse()
    Try
      If m_WHLoaded Then
        PMWarehouseWrapper.WarehouseIf.Instance.Dispose()
        m_WHLoaded = False
      End If
    Catch ex As Exception
      pmError.PexErrorLog.Write("ERROR: Closing the Warehouse: " & ex.Message())
    End Try
  End Sub

#Region "Custom Sessions"

  ''' <summary>
  ''' Reads the names of the user defined sessions
  ''' </summary>
  ''' <returns>Returns the session names.  If no session manager is available, this
  ''' method will return an empty list.</returns>
  ''' <remarks></remarks>
  Public Shared Function GetCustomSessionList() As IEnumerable(Of String)
    ' A Nothing manager is turned into an empty list, so callers can enumerate the result without
    ' a null check.
    Dim tradeSessionManger As TSEngineWrapper.ITSSessionMgmtSession = TSEngineWrapper.TSEngineSessionFactory.Instance.CreateTradeSessionMgr()
    If tradeSessionManger IsNot Nothing Then
      Return tradeSessionManger.ReadSessionNames()
    Else
      Return New List(Of String)
    End If
  End Function

#End Region

#Region "Easy Language"

  ''' <summary>
  ''' Returns Nothing when the warehouse has no such strategy, and an empty list when it exists but
  ''' is not verified. After an exception it retries once with iRetry set to 1; a second failure
  ''' returns the empty list.
  ''' </summary>
  Public Shared Function GetELInputs(ByVal strategyName As String, Optional ByVal iRetry As Integer = 0) As List(Of pmStruct.pmData.ParameterRecord)

    Dim inputParms As New List(Of pmStruct.pmData.ParameterRecord)
    Try


      Dim ssInfo As PMWarehouseWrapper.StudyInfoM = WarehouseAccessor().GetStrategyByName(strategyName)
      If IsNothing(ssInfo) = True Then
        Return Nothing
      End If
      If ssInfo.IsVerified Then
        inputParms = GetELInputParms(ssInfo)
        Return inputParms
      End If
    Catch ex As Exception
      pmError.PexErrorLog.WriteArgs("dspTradestation.GetELInputs() - call to GetStrategyByName(", strategyName, ") threw an exception: ", ex.Message)
      If iRetry = 0 Then
        pmError.PexErrorLog.Write("  Retrying once...")
        Return GetELInputs(strategyName, 1)
      End If
    End Try

    Return inputParms

  End Function

  ''' <summary>
  ''' Maps each warehouse input to a ParameterRecord. The type text "boolean" or "string" picks
  ''' those types, and any other text is treated as numeric. If an input throws, the records built
  ''' before it are returned.
  ''' </summary>
  Private Shared Function GetELInputParms(ByRef strategy As PMWarehouseWrapper.StudyInfoM) As List(Of pmStruct.pmData.ParameterRecord)

    Dim inputParms As New List(Of pmStruct.pmData.ParameterRecord)
    Try
      Dim inputs As IEnumerable(Of PMWarehouseWrapper.InputInfoM) = strategy.InputInfo
      For Each input As PMWarehouseWrapper.InputInfoM In inputs
        Dim p As New pmStruct.pmData.ParameterRecord
        p.Name = input.Name
        Select Case input.Type
          Case "boolean"
            p.Type = pmStruct.pmData.enumParamType.eParamBoolean
          Case "string"
            p.Type = pmStruct.pmData.enumParamType.eParamString
          Case Else
            p.Type = pmStruct.pmData.enumParamType.eParamNumeric
        End Select
        ' The trimmed default fills both DefaultValue and Value, so a new parameter starts at its
        ' default.
        p.DefaultValue = input.DefaultValue.Trim
        p.Value = input.DefaultValue.Trim
        p.Description = String.Empty
        inputParms.Add(p)
      Next

      Return inputParms
    Catch ex As Exception
      pmError.PexErrorLog.WriteArgs("dspTradestation.GetELInputParms() - threw an exception: ", ex.Message)
      Return inputParms
    End Try
  End Function

  ''' <summary>
  ''' Gives notes only for verified strategies and an empty string otherwise. Like GetELInputs, it
  ''' retries once after an exception before giving up.
  ''' </summary>
  Public Shared Function GetELNotes(ByVal strategyName As String, Optional iRetry As Integer = 0) As String
    Try

      Dim ssInfo As PMWarehouseWrapper.StudyInfoM = WarehouseAccessor().GetStrategyByName(strategyName)
      If ssInfo.IsVerified Then
        Return ssInfo.Notes
      End If
    Catch ex As Exception
      pmError.PexErrorLog.WriteArgs("dspTradestation.GetELNotes(", strategyName, ") - threw an exception: ", ex.Message)
      If iRetry = 0 Then
        pmError.PexErrorLog.Write("   Retrying once")
        Return GetELNotes(strategyName, 1)
      End If
    End Try
    Return String.Empty
  End Function

  Public Shared Function LoadElStrategies(ByVal names As IList(Of String)) As IList(Of pmStruct.pmData.StrategyRecord)
    'PM calls PowerQuote to retrieve all strategies currently in the strategy library.
    If Not IsNothing(names) Then
      Dim strategies As New List(Of pmStruct.pmData.StrategyRecord)(names.Count)
      For Each name As String In names
        Dim studyInfo As PMWarehouseWrapper.StudyInfoM = Nothing
        Try
          studyInfo = WarehouseAccessor().GetStrategyByName(name)
        Catch ex As Exception
          pmError.PexErrorLog.WriteArgs("WarehouseAccessor.GetStrategyByName(", name, ") threw an exception: ", ex.Message)
          ' Rethrowing means one failing lookup aborts the whole load instead of returning a
          ' partial list.
          Throw
        End Try
        Dim theDate As DateTime
        ' The date and time strings are joined and parsed together. For example "3/4/2020" and
        ' "10:15" parse as one value, and unparsable text falls back to the current time.
        If Not DateTime.TryParse(studyInfo.DateString & " " & studyInfo.TimeString, theDate) Then
          theDate = DateTime.Now
        End If
        Dim theStrategy = New pmStruct.pmData.StrategyRecord
        ' The -1 IDs mark records that have not yet been stored by the program.
        theStrategy.ComponentID = -1
        theStrategy.EasyLanguage = ""
        theStrategy.TradingClassDescription = studyInfo.Notes
        theStrategy.ELMoneyManagementDefined = False
        theStrategy.ID = -1
        theStrategy.Modified = theDate
        theStrategy.Name = studyInfo.Name
        theStrategy.Type = "EasyLanguage"
        theStrategy.Version = ("TS 8 or above")
        theStrategy.Status = String.Empty
        ' An empty name is reported as missing before verification is checked; otherwise only
        ' unverified strategies get a status text.
        If String.IsNullOrEmpty(studyInfo.Name) Then
          theStrategy.Status = pmResources.Properties.Resources.STR_STATUS_MISSING
        Else
          If Not studyInfo.IsVerified Then
            theStrategy.Status = pmResources.Properties.Resources.STR_STATUS_NOT_VERIFIED
          End If
        End If
        theStrategy.InputParameters = GetELInputParms(studyInfo).ToArray
        strategies.Add(theStrategy)
      Next
      Return strategies
    End If
    Return Nothing
  End Function

  Public Shared Sub ResetListOfStrategies()
    ' Asks the warehouse to reload its strategy list, so that later calls to LoadAllELStrategies
    ' and GetStrategyByName see library changes.
    WarehouseAccessor().RefreshStrategyList()
  End Sub

  ''' <summary>
  ''' Unlike LoadElStrategies, this walks every study in the warehouse and fills in the order-type
  ''' flags but leaves the input parameters empty.
  ''' </summary>
  Public Shared Function LoadAllELStrategies(ByVal theFilter As Integer) As pmStruct.pmData.StrategyRecord()
    'PM calls PowerQuote to retrieve all strategies currently in the strategy library.
    Dim strategies As New List(Of pmStruct.pmData.StrategyRecord)
    Dim studies As IEnumerable(Of PMWarehouseWrapper.StudyInfoM) = Nothing
    Try
      studies = WarehouseAccessor().getStrategies()
    Catch ex As Exception
      pmError.PexErrorLog.WriteArgs("WarehouseAccessor.getStrategies() threw an exception: ", ex.Message)
      Throw
    End Try
    For Each study As PMWarehouseWrapper.StudyInfoM In studies
      ' The filter is tested as a bit mask. With theFilter = 1, studies that use the next bar's
      ' open are logged and left out; with 0, nothing is filtered.
      If ((theFilter And StrategyFilterUsesOpenNextBar) <> 0) AndAlso (study.UsesOpenNextBar) Then
        pmError.PexErrorLog.WriteArgs("dspTradeStation.LoadAllELStrategies - Filtered out an OpenNextBar strategy: ", study.Name)
        Continue For
      End If
      Dim theStrategy = New pmStruct.pmData.StrategyRecord
      theStrategy.Name = study.Name
      theStrategy.EasyLanguage = String.Empty
      theStrategy.Buy = study.IsBuy
      theStrategy.Sell = study.IsSell
      theStrategy.SellShort = study.IsShort
      theStrategy.BuyCover = study.IsCover
      theStrategy.TradingClassDescription = study.Notes
      ' Protected or token-only status takes precedence, so such a study reports protected even
      ' when it is also unverified.
      If (study.IsProtected Or study.IsTokenOnly) Then
        'some studies cannot be optimized within PriceLab
        theStrategy.Status = pmResources.Properties.Resources.STR_STATUS_PROTECTED
      ElseIf Not study.IsVerified Then
        'this study is unknown
        theStrategy.Status = pmResources.Properties.Resources.STR_STATUS_NOT_VERIFIED
      Else
        'this study is fully enabled in PriceLab
        theStrategy.Status = String.Empty
      End If
      strategies.Add(theStrategy)
    Next
    Return strategies.ToArray
  End Function

#End Region

  ''' <summary>
  ''' Any code other than 2 or 3, including unknown values, falls back to numeric.
  ''' </summary>
  Private Shared Function ConvertReturnTypeToParamType(ByVal rt As Integer) As pmStruct.pmData.enumParamType
    'return TS_NUMERIC (  1 )    integer value
    '         TS_STRING  (  2 )    string value
    '         TS_TRUEFALSE	(  3 )    boolean value
    Select Case rt
      Case 2
        Return pmStruct.pmData.enumParamType.eParamString
      Case 3
        Return pmStruct.pmData.enumParamType.eParamBoolean
      Case Else
        Return pmStruct.pmData.enumParamType.eParamNumeric
    End Select
  End Function

#End Region

#Region "Version Information"

  ''' <summary>
  ''' Reading this property creates the folder under the 32-bit Program Files location if it is
  ''' missing, so the returned path exists after the call.
  ''' </summary>
  Public Shared ReadOnly Property TSArchivesPath As String
    Get
      Dim retVal As String = Path.Combine(ProgramFilesx86(), "TradeStation Archives")
      If Not Directory.Exists(retVal) Then
        Directory.CreateDirectory(retVal)
      End If
      Return retVal
    End Get
  End Property

  Public Shared Function TSVersionComparer(v1 As String, v2 As String) As Integer
    Dim v1Array = v1.Split(New Char() {"."c})
    Dim v2Array = v2.Split(New Char() {"."c})
    For i As Integer = 0 To Math.Min(v1Array.Length, v2Array.Length) - 1
      Dim v1Value As Integer = -1
      Dim v2Value As Integer = -1
      If Not Integer.TryParse(v1Array(i), v1Value) Then
        Return -888
      End If
      If Not Integer.TryParse(v2Array(i), v2Value) Then
        Return -888
      End If
      If v1Value <> v2Value Then
        Return v1Value.CompareTo(v2Value)
      End If
    Next
    Return 0
  End Function

  Public Shared ReadOnly Property QualifiedTSInstalled As Boolean
    Get
      ' Qualified means at or above MinTSVersion. The -888 parse result is negative, so an
      ' unparsable version counts as not qualified.
      Return TSVersionComparer(TSVersion, MinTSVersion) >= 0
    End Get
  End Property

  Public Shared ReadOnly Property Is64OS As Boolean
    Get
      ' True for a 64-bit process, or for a 32-bit process under WOW64, where Windows sets
      ' PROCESSOR_ARCHITEW6432.
      Return IntPtr.Size = 8 Or Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))
    End Get
  End Property

  Private Shared Sub WriteStartupLog(sMsg As String)
    pmError.PexErrorLog.WriteStartupLog(sMsg, Nothing)
  End Sub

  ''' <summary>
  ''' Picks the 32-bit Program Files folder on 64-bit Windows and the only Program Files folder
  ''' otherwise.
  ''' </summary>
  Private Shared Function ProgramFilesx86() As String
    'Find the path of program file x86 for OS independence.
    If Is64OS Then
      Return Environment.GetEnvironmentVariable("ProgramFiles(x86)")
    Else
      Return Environment.GetEnvironmentVariable("ProgramFiles")
    End If
  End Function

  ''' <summary>
  ''' Same choice as ProgramFilesx86, but for the common program files folder, using the
  ''' special-folder API.
  ''' </summary>
  Private Shared Function CommonProgramFilesx86() As String
    'Find the path of program file x86 for OS independence.
    If Is64OS Then
      Return Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86)
    Else
      Return Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
    End If
  End Function

  Public Shared ReadOnly Property TSMajorVersion As Integer
    Get
      ' These properties read successive dot parts of TSVersion, and a part that does not parse
      ' yields 0. For "9.05.00.0000" they give 9, 5, 0 and 0.
      Dim sValue As String = TSVersion.Split(New Char() {"."c})(0)
      Dim iRetVal As Integer = 0
      Integer.TryParse(sValue, iRetVal)
      Return iRetVal
    End Get
  End Property

  Public Shared ReadOnly Property TSMinorVersion1 As Integer
    Get
      Dim sValue As String = TSVersion.Split(New Char() {"."c})(1)
      Dim iRetVal As Integer = 0
      Integer.TryParse(sValue, iRetVal)
      Return iRetVal
    End Get
  End Property

  Public Shared ReadOnly Property TSMinorVersion2 As Integer
    Get
      Dim sValue As String = TSVersion.Split(New Char() {"."c})(2)
      Dim iRetVal As Integer = 0
      Integer.TryParse(sValue, iRetVal)
      Return iRetVal
    End Get
  End Property

  Public Shared ReadOnly Property TSBuildVersion As Integer
    Get
      Dim sValue As String = TSVersion.Split(New Char() {"."c})(3)
      Dim iRetVal As Integer = 0
      Integer.TryParse(sValue, iRetVal)
      Return iRetVal
    End Get
  End Property

  Public Shared ReadOnly Property TSVersion() As String
    Get
      ' The value is queried only while the cache is empty, then kept for the life of the process.
      If m_TSVersion = String.Empty Then
        m_TSVersion = "0.0.0.0"
        m_TSVersion = TsShareNet.TradeStationEnvironment.ProductVersion.ToString
      End If
      Return m_TSVersion
    End Get
  End Property

#End Region

#Region "TradeStation Registry values (user settings)"

  Public Shared Sub SetRegistryValue(ByVal theKey As String, ByVal theValue As String)
    Dim pmKEY As RegistryKey
    ' CreateSubKey opens the program's HKCU key, creating it if needed, and the Using block closes
    ' it after the write. The string overload stores REG_SZ.
    pmKEY = Registry.CurrentUser.CreateSubKey(dspDirectoryMapper.PMRegistryRoot, RegistryKeyPermissionCheck.Default)
    Using pmKEY
      pmKEY.SetValue(theKey, theValue, RegistryValueKind.String)
    End Using
  End Sub

  Public Shared Sub SetRegistryValue(ByVal theKey As String, ByVal theValue As Integer)
    Dim pmKEY As RegistryKey
    ' The Integer overload stores the value as a DWORD under the same key.
    pmKEY = Registry.CurrentUser.CreateSubKey(dspDirectoryMapper.PMRegistryRoot, RegistryKeyPermissionCheck.Default)
    Using pmKEY
      pmKEY.SetValue(theKey, theValue, RegistryValueKind.DWord)
    End Using
  End Sub

  Public Shared Function GetRegistryString(ByVal theKey As String, Optional ByVal theDefaultValue As String = "") As String
    ' Falls back to the default both when the key is missing and when the value is absent; a
    ' stored value of another kind is converted to text.
    Using pmKey As RegistryKey = Registry.CurrentUser.OpenSubKey(dspDirectoryMapper.PMRegistryRoot, False)
      If Not IsNothing(pmKey) Then
        Return Convert.ToString(pmKey.GetValue(theKey, theDefaultValue))
      End If
    End Using
    Return theDefaultValue
  End Function

  Public Shared Function GetRegistryInt(ByVal theKey As String, Optional ByVal theDefaultValue As Integer = 0) As Integer
    ' A missing key or value yields the default; otherwise the stored value goes through
    ' Convert.ToInt32.
    Using pmKey As RegistryKey = Registry.CurrentUser.OpenSubKey(dspDirectoryMapper.PMRegistryRoot, False)
      If Not IsNothing(pmKey) Then
        Return Convert.ToInt32(pmKey.GetValue(theKey, theDefaultValue))
      End If
    End Using
    Return theDefaultValue
  End Function

  Public Shared Function GetTSRegistryString(ByVal theTSFolder As String, ByVal theKey As String, Optional ByVal theDefaultValue As String = "") As String
    ' Reads a value under the given subfolder of the TradeStation HKCU root, falling back to the
    ' default like GetRegistryString.
    Dim tsRoot As String = dspDirectoryMapper.TSRegistryRoot() & "\\" + theTSFolder
    Using tsKey As RegistryKey = Registry.CurrentUser.OpenSubKey(tsRoot, False)
      If Not IsNothing(tsKey) Then
        Return Convert.ToString(tsKey.GetValue(theKey, theDefaultValue))
      End If
    End Using
    Return theDefaultValue
  End Function

#End Region

End Class

''' <summary>
''' Collects bars pushed by an IObservable. OnNext appends, OnCompleted sets the flag, and OnError
''' only logs, so Completed stays False after an error.
''' </summary>
Public Class PriceBars
  Implements IObserver(Of IntradayBar)

  Private unsubscriber As IDisposable
  Private blist As New List(Of IntradayBar)
#Region " IObserver implementation"
  Private bCompleted As Boolean = False

  ''' <summary>
  ''' Returns the live list rather than a copy, so it keeps growing while bars are still arriving.
  ''' </summary>
  Public ReadOnly Property Bars As List(Of IntradayBar)
    Get
      Return blist
    End Get
  End Property

  Public ReadOnly Property Completed() As Boolean
    Get
      Return bCompleted
    End Get
  End Property

  Public Overridable Sub Subscribe(ByVal provider As IObservable(Of IntradayBar))
    If provider IsNot Nothing Then
      ' The returned handle is kept for Unsubscribe. A Nothing provider leaves it unset.
      unsubscriber = provider.Subscribe(Me)
    End If
  End Sub

  Public Overridable Sub OnCompleted() Implements IObserver(Of IntradayBar).OnCompleted
    pmError.PexErrorLog.Write("retrieval completed - " & blist.Count.ToString)
    bCompleted = True
  End Sub

  Public Overridable Sub OnError(ByVal e As [Exception]) Implements IObserver(Of IntradayBar).OnError
    pmError.PexErrorLog.Write("Error retrieving Prices - " & e.Message)
  End Sub

  Public Overridable Sub OnNext(ByVal value As IntradayBar) Implements IObserver(Of IntradayBar).OnNext
    blist.Add(value)
  End Sub

  ''' <summary>
  ''' Needs an earlier Subscribe with a non-Nothing provider, since the stored handle is what gets
  ''' disposed.
  ''' </summary>
  Public Overridable Sub Unsubscribe()
    unsubscriber.Dispose()
  End Sub

#End Region

End Class
#End If
