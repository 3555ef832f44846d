' Holds a strategy group's trading settings (position limits, pyramiding, bars referenced, trade
' size, commissions, slippage, limit and market order fill rules, portfolio objects and
' look-inside-bar settings) and moves them between this object and the per-group key/value
' configuration store. Reset fills the fields from global defaults read through dspConfig, chosen
' by asset class. SetProperty then overlays stored per-group keys, which arrive either as DataView
' rows or as the dictionary read by Refresh. Save writes the whole set back under the group ID.
' The asset class must be set before stored values are applied, because trade size keys are
' accepted only for the current class, and the group ID must be set before Refresh or Save.
Option Explicit On
Option Strict On
Imports pmStruct
Imports pmInterface.Config
Imports pmStruct.pmData
Imports pmStruct.pmProduct
Imports pmError

Public Class pcStrategyGroupProperties
    ''' <summary>
    ''' Stays -1 until a constructor, a factory or the group's save assigns a group ID; CopyTo never
    ''' changes it.
    ''' </summary>
    Private mID As Integer = -1
    ''' <summary>
    ''' Decides which trade size keys Save writes and which ones SetProperty accepts.
    ''' </summary>
    Private mAssetClass As Integer = pmIF.iASSET_CLASS_STOCKS
    Private mAllowPyramid As Boolean = False
    ''' <summary>
    ''' The three position limit fields are filled by Reset from global defaults and written back by
    ''' Save under the PosLim keys.
    ''' </summary>
    Private mPosLimPyramidType As Integer = 1
    Private mPosLimMaxOrders As Integer = 1
    Private mPosLimMaxSize As Integer = 1
    Private mCommission As pcCommissions
    ''' <summary>
    ''' Amount is per contract or per trade depending on IsPerTrade; Save stores it under exactly
    ''' one of the two slippage keys.
    ''' </summary>
    Private mSlippage As pcSlippage
    Private mLookInsideBarCfg As dspLookInsideBarSettings
    Private mMaxBars As Integer = 50
    Private mTradeSize As pcTradeSize
    Private mLimitOrderFillType As pmStruct.pmOrderFillType = pmStruct.pmOrderFillType.Legacy
    Private mLimitOrderFillReqShares As Integer = 1
    Private mLimitOrderFillReqTrades As Integer = 1
    ''' <summary>
    ''' Persisted under the key "NoMarketOrderFillOutsideBar", and read back from that same key.
    ''' </summary>
    Private mMarketOrderFillInsideBar As Boolean = False
    Private mMarketOrderFillAmt As Double = 0
    Private mEnablePortfolioObjects As Boolean = False

    '-----------------------------------------
    ' ctor with properties for specific asset type
    '-----------------------------------------
    Public Sub New(ByVal theStrategyGroupID As Integer, ByVal theAssetClass As Integer)
        ' Both values must be in place before Reset or LoadFromDataView run, because SetProperty
        ' filters trade size keys by mAssetClass and Save writes under mID.
        mID = theStrategyGroupID
        mAssetClass = theAssetClass

        Dim cfg As New dspConfig
        Dim d As DataView = cfg.GetStrategyGroupConfigView(theStrategyGroupID)

        ' With no stored rows, the group gets factory defaults that are written to the store at
        ' once, so the next load finds rows; Reset also sets the look-inside-bar settings, which
        ' is why the method can exit here.
        If d.Table.Rows.Count = 0 Then
            ' No strategy group properties exist yet. Set defaults and save them.
            Me.Reset(theAssetClass)
            Me.Save()
            Exit Sub
        End If

        ' Reset is not called on this path, so any field that no row names keeps its declared
        ' initial value rather than a global default.
        LoadFromDataView(theStrategyGroupID, d)

        mLookInsideBarCfg = New dspLookInsideBarSettings
        mLookInsideBarCfg.Load(theStrategyGroupID, d)
    End Sub

    ''' <summary>
    ''' Builds an unsaved stocks object with no group ID; every other field keeps its declared
    ''' initial value until Reset, a load or the setters change it.
    ''' </summary>
    Public Sub New()
        mAssetClass = pmIF.iASSET_CLASS_STOCKS
        mID = -1
        mLookInsideBarCfg = dspLookInsideBarSettings.GetDefault
    End Sub

    '-----------------------------------------
    ' ctor with properties for specific asset type and a given DataView showing
    ' strategy group properties - typically used with the group wizard
    '-----------------------------------------
    Public Sub New(ByVal theStrategyGroupID As Integer, _
        ByVal theAssetClass As Integer, _
        ByVal theStrategyGroupConfigView As DataView)

        ' Reset runs first so that every field has its default for the asset class; rows in the
        ' view then overwrite only the keys they contain.
        Me.Reset(theAssetClass)
        mID = theStrategyGroupID
        LoadFromDataView(theStrategyGroupID, theStrategyGroupConfigView)

        ' Starts from the default look-inside-bar settings so that values missing from the view
        ' keep their defaults before Load applies the stored ones.
        mLookInsideBarCfg = dspLookInsideBarSettings.GetDefault
        mLookInsideBarCfg.Load(theStrategyGroupID, theStrategyGroupConfigView)

    End Sub
    '----------------------------------------------
    ' Load properties from given dataview 
    '----------------------------------------------
    Public Sub LoadFromDataView(ByVal theStrategyGroupID As Integer, _
        ByVal theStrategyGroupConfigView As DataView)

        ' Rows belonging to other groups are skipped, so a view holding several groups can be
        ' shared. If a key appears twice, the later row wins, because each row is applied in
        ' order.
        For Each rV As DataRowView In theStrategyGroupConfigView
            If Convert.ToInt32(rV("StrategyGroupID")) = theStrategyGroupID Then
                ' Unknown keys are ignored and bad values are logged inside SetProperty, so one
                ' faulty row does not stop the rest from loading.
                Me.SetProperty(Convert.ToString(rV("ConfigKey")), Convert.ToString(rV("ConfigValue")))
            End If
        Next

    End Sub

    '-----------------------------------------------------------------
    ' Create a defaults object with factory default properties
    '-----------------------------------------------------------------
    Public Shared Function CreateDefault(ByVal theStrategyGroupID As Integer, ByVal theAssetClass As Integer) As pcStrategyGroupProperties
        ' The object initializer sets mID before Reset runs, and Reset never touches mID. Nothing
        ' is saved; the caller decides whether to persist.
        CreateDefault = New pcStrategyGroupProperties() With {.mID = theStrategyGroupID}
        CreateDefault.Reset(theAssetClass)
    End Function

    '-------------------------------------------------------------------------------------------
    ' InitStrategyGroupSettings
    '  Date: 18/08/2015
    '  @param theStrategyGroupID, theAssetClass
    '  @return void
    '  Creates default settings for strategy group
    '-------------------------------------------------------------------------------------------
    Public Shared Sub InitializeStrategyGroupSettings(ByVal theStrategyGroupID As Integer, ByVal theAssetClass As Integer)
        ' Defaults, then stored values, then a save: keys that already exist keep their stored
        ' values, and any key missing from the store is written with its default, so afterwards
        ' the group has a complete set.
        Dim SGProps As New pcStrategyGroupProperties() With {.mID = theStrategyGroupID}


        SGProps.Reset(theAssetClass) ' initialize the properties to default value

        ' Must follow Reset, because SetProperty accepts trade size keys only for the mAssetClass
        ' that Reset assigns.
        SGProps.Refresh()       ' populates the properties from the Lite DB[config table]

        SGProps.Save()          ' SAVE PROPERTIES TO DB
    End Sub
    '------------------------------------------------------------------------------------------
    ' Trim the LIB range based on the input parameters.
    '------------------------------------------------------------------------------------------
    Public Sub AdjustLIBRange(ByVal theType As pmStruct.pmData.enumCompressionTypes, ByVal theAmount As Integer)

        ' Trimming is skipped when look-inside-bar is off, so disabled settings keep their stored
        ' range.
        If Not Me.mLookInsideBarCfg.IsEnabled Then
            Exit Sub
        End If

        Me.mLookInsideBarCfg.Trim(theType, theAmount)

    End Sub
    '------------------------------------------------------------------------
    ' Adjust the limit order fill type based on the new symbol volume type.
    ' A smart way to query if we've changed the limit order fill type.
    '------------------------------------------------------------------------
    Public Function AdjustLimitOrderFillType(ByVal theVolumeType As pmData.enumVolumeType) As Boolean

        ' A fill type that depends on a kind of volume the symbol lacks falls back to Legacy. For
        ' example, volume type Trades with fill type VolumeBased becomes Legacy and returns True;
        ' Shares with VolumeBased is left unchanged and returns False.
        Dim c As Boolean = _
            (theVolumeType = enumVolumeType.Shares AndAlso Me.LimitOrderFillType = pmStruct.pmOrderFillType.TradeBased) OrElse _
            (theVolumeType = enumVolumeType.Trades AndAlso Me.LimitOrderFillType = pmStruct.pmOrderFillType.VolumeBased)

        If c Then
            Me.LimitOrderFillType = pmStruct.pmOrderFillType.Legacy
            Return True
        End If

        Return False

    End Function
    '------------------------------------------------------------------------
    ' copy properties to another object
    '------------------------------------------------------------------------
    Public Sub CopyTo(ByRef theTargetObj As pcStrategyGroupProperties)
        ' NOTE: do not copy ID

        theTargetObj.mAllowPyramid = Me.mAllowPyramid
        ' Fields are copied one by one, and commission and slippage are copied member by member
        ' into the target's own fields; the target must already have trade size, commission and
        ' slippage set up.
        theTargetObj.mPosLimPyramidType = Me.mPosLimPyramidType
        theTargetObj.mPosLimMaxOrders = Me.mPosLimMaxOrders
        theTargetObj.mPosLimMaxSize = Me.mPosLimMaxSize
        theTargetObj.mMaxBars = Me.mMaxBars
        theTargetObj.mEnablePortfolioObjects = Me.mEnablePortfolioObjects
        theTargetObj.TradeSize = Me.TradeSize
        theTargetObj.mCommission.CommissionMethod = Me.mCommission.CommissionMethod
        theTargetObj.mCommission.Amount = Me.mCommission.Amount
        theTargetObj.mCommission.Percent = Me.mCommission.Percent
        theTargetObj.mSlippage.Amount = Me.mSlippage.Amount
        theTargetObj.mSlippage.IsPerTrade = Me.mSlippage.IsPerTrade
        theTargetObj.mLimitOrderFillType = Me.mLimitOrderFillType
        theTargetObj.mLimitOrderFillReqShares = Me.mLimitOrderFillReqShares
        theTargetObj.mLimitOrderFillReqTrades = Me.mLimitOrderFillReqTrades
        theTargetObj.mMarketOrderFillAmt = Me.mMarketOrderFillAmt
        theTargetObj.mMarketOrderFillInsideBar = Me.mMarketOrderFillInsideBar
        ' The look-inside-bar settings are cloned so that later changes to either object do not
        ' affect the other.
        theTargetObj.mLookInsideBarCfg = DirectCast(Me.mLookInsideBarCfg.Clone(), dspLookInsideBarSettings)
        ' mAssetClass is copied directly, not through the AssetClass setter, so the copied
        ' commission and slippage are not replaced with the target class defaults.
        theTargetObj.mAssetClass = Me.mAssetClass

    End Sub
    '------------------------------------------------------------------------
    ' Save strategy group properties settings
    '------------------------------------------------------------------------
    Public Sub Save()
        ' Every key is added only once, since Dictionary.Add throws on a duplicate key; a new key
        ' must not repeat one that is already written.
        Dim dspCfg As New dspConfig()
        Dim d As Dictionary(Of String, String) = New Dictionary(Of String, String)

        d.Add("PosLimAllowPyramid", Convert.ToString(mAllowPyramid))
        d.Add("PosLimPyramidType", Convert.ToString(mPosLimPyramidType))
        d.Add("PosLimMaxOrders", Convert.ToString(mPosLimMaxOrders))
        ' Written under "PosLimMax" whatever the asset class, although Reset reads class-specific
        ' global keys; SetProperty accepts both "PosLimMax" and "PosLimMaxShares".
        d.Add("PosLimMax", Convert.ToString(mPosLimMaxSize))
        d.Add("MaxBarsReferenced", Convert.ToString(mMaxBars))

        ' Add the portfolio object configuration data.
        d.Add("EnablePortfolioObjects", Convert.ToString(mEnablePortfolioObjects))

        ' Save the trade size.
        Select Case mAssetClass
            Case pmIF.iASSET_CLASS_FUTURES
                ' "1" means a fixed quantity and "2" anything else; SetProperty treats only 1 as
                ' fixed.
                d.Add("OrderQtyTypeFutures", If(Me.TradeSize.IsFixed, "1", "2"))
                d.Add("DefaultQtyFutures", Convert.ToString(TradeSize.Quantity))
                d.Add("DefaultDollarsPerTradeFutures", Convert.ToString(TradeSize.QuantityDollars))
                d.Add("RoundedQtyFutures", Convert.ToString(TradeSize.RoundDownTo))
                d.Add("MinimumQtyFutures", Convert.ToString(TradeSize.MinQuantity))

            Case pmIF.iASSET_CLASS_STOCKS
                d.Add("OrderQtyTypeStocks", If(Me.TradeSize.IsFixed, "1", "2"))
                d.Add("DefaultQtyStocks", Convert.ToString(TradeSize.Quantity))
                ' These key names, including "DefaultDollarsPerTradeShares" here and
                ' "MinimumQtyUnits" below, must match the cases in SetProperty exactly, or the
                ' value will not load back.
                d.Add("DefaultDollarsPerTradeShares", Convert.ToString(TradeSize.QuantityDollars))
                d.Add("RoundedQtyStocks", Convert.ToString(TradeSize.RoundDownTo))
                d.Add("MinimumQtyStocks", Convert.ToString(TradeSize.MinQuantity))

            ' Any class other than futures or stocks is stored under the currency keys.
            Case Else ' pmIF.iASSET_CLASS_FOREX
                d.Add("OrderQtyTypeCurrency", If(Me.TradeSize.IsFixed, "1", "2"))
                d.Add("DefaultQtyCurrency", Convert.ToString(TradeSize.Quantity))
                d.Add("DefaultDollarsPerTradeForex", Convert.ToString(TradeSize.QuantityDollars))
                d.Add("RoundedQtyCurrency", Convert.ToString(TradeSize.RoundDownTo))
                d.Add("MinimumQtyUnits", Convert.ToString(TradeSize.MinQuantity))
        End Select

        ' Save the commission setup.
        d.Add("CommissionMethod", Convert.ToString(CInt(mCommission.CommissionMethod)))
        d.Add("CommissionAmount", Convert.ToString(mCommission.Amount))
        d.Add("CommissionPercent", Convert.ToString(mCommission.Percent))

        ' Save the slippage amount.
        If mSlippage.IsPerTrade Then
            ' The unused slippage key is written as "0" because SetProperty ignores values that
            ' are not positive. For example, per-trade 0.05 is stored as SlippagePerTrade "0.05"
            ' and SlippagePerContract "0", and only the first is applied on reload. An amount of 0
            ' writes "0" to both keys, so neither is applied on reload.
            d.Add("SlippagePerTrade", Convert.ToString(mSlippage.Amount))
            d.Add("SlippagePerContract", "0")
        Else
            d.Add("SlippagePerContract", Convert.ToString(mSlippage.Amount))
            d.Add("SlippagePerTrade", "0")
        End If

        ' Save the limit order fill type.
        d.Add("LimitOrderFillType", Convert.ToString(mLimitOrderFillType.Value))

        ' Save the limit order fill volumes.
        d.Add("LimitOrderFillReqShares", Convert.ToString(mLimitOrderFillReqShares))
        ' Both fill volumes are written whatever the fill type, so switching the type later keeps
        ' the other threshold.
        d.Add("LimitOrderFillReqTrades", Convert.ToString(mLimitOrderFillReqTrades))

        ' Save market order fill assumptions.
        d.Add("NoMarketOrderFillOutsideBar", Convert.ToString(mMarketOrderFillInsideBar))
        ' Written under the same key that SetProperty reads for the inside-bar flag.
        d.Add("MarketOrderFillAmt", Convert.ToString(mMarketOrderFillAmt))

        ' Save the group information.
        dspCfg.SaveStrategyGroupConfigList(mID, d)

        ' Save the LIB configuration.
        If Not mLookInsideBarCfg Is Nothing Then
            ' Uses dspCfg's connection so that the look-inside-bar settings are written through
            ' the same connection as the group values.
            mLookInsideBarCfg.Save(mID, dspCfg.Connection)
        End If

    End Sub
    '------------------------------------------------------------------------
    ' Refresh the properties from the stored strategy group config values
    '------------------------------------------------------------------------
    Public Sub Refresh()
        Dim dspCfg As New dspConfig
        ' Reads only the keys stored for mID, so the ID must be set first. Fields whose keys are
        ' not stored keep their current values.
        Dim d As Dictionary(Of String, String) = dspCfg.GetStrategyGroupConfigList(mID)

        For Each kvP As KeyValuePair(Of String, String) In d
            Dim key As String = kvP.Key
            Dim value As String = kvP.Value
            ' Each pair goes through SetProperty, so the same asset class filter and error logging
            ' apply here as in LoadFromDataView.
            SetProperty(key, value)
        Next

    End Sub
    '------------------------------------------------------------------------
    ' Change asset type
    '------------------------------------------------------------------------
    Public Sub ChangeAssetType(ByVal theNewAssetType As Integer)

        ' Replaces commissions, slippage, position limit size and trade size with the new class
        ' defaults. An unknown type throws from LoadDefaultPositionLimitSize after the commissions
        ' and slippage have been replaced and before mAssetClass changes.
        GetDefaultCommissionsAndSlippage(theNewAssetType, mCommission, mSlippage)
        LoadDefaultPositionLimitSize(theNewAssetType, New dspConfig)
        mTradeSize = LoadDefaultTradeSize(theNewAssetType)
        ' Assigned last, so the old class is still current while the defaults are loaded.
        mAssetClass = theNewAssetType

    End Sub
    '************************************************
    ' SetProperty
    '   Modified  10/5/2007
    '************************************************
    Private Sub SetProperty(ByRef sKey As String, ByRef sVal As String)
        ' Any conversion failure is caught and logged with the key, and the field keeps its
        ' previous value, so a partial load never throws to the caller.
        Try
            Select Case sKey
                Case "PosLimAllowPyramid" : mAllowPyramid = Convert.ToBoolean(sVal)
                Case "PosLimMaxOrders" : mPosLimMaxOrders = Convert.ToInt32(sVal)
                Case "PosLimPyramidType" : mPosLimPyramidType = Convert.ToInt32(sVal)
                ' Two key names map to the same field: the one Save writes and "PosLimMaxShares".
                Case "PosLimMax", "PosLimMaxShares" : mPosLimMaxSize = Convert.ToInt32(sVal)
                Case "MaxBarsReferenced" : mMaxBars = Convert.ToInt32(sVal)
                ' Trade size keys are applied only when their class matches mAssetClass; keys for
                ' other classes are ignored. For example, on a futures group "DefaultQtyStocks"
                ' has no effect.
                Case "OrderQtyTypeStocks" : If pmIF.iASSET_CLASS_STOCKS = Me.mAssetClass Then Me.mTradeSize.IsFixed = (Convert.ToInt32(sVal) = 1)
                Case "OrderQtyTypeCurrency" : If pmIF.iASSET_CLASS_FOREX = Me.mAssetClass Then Me.mTradeSize.IsFixed = (Convert.ToInt32(sVal) = 1)
                Case "OrderQtyTypeFutures" : If pmIF.iASSET_CLASS_FUTURES = Me.mAssetClass Then Me.mTradeSize.IsFixed = (Convert.ToInt32(sVal) = 1)
                Case "DefaultQtyStocks" : If pmIF.iASSET_CLASS_STOCKS = Me.mAssetClass Then Me.mTradeSize.Quantity = Convert.ToInt32(sVal)
                Case "DefaultQtyCurrency" : If pmIF.iASSET_CLASS_FOREX = Me.mAssetClass Then Me.mTradeSize.Quantity = Convert.ToInt32(sVal)
                Case "DefaultQtyFutures" : If pmIF.iASSET_CLASS_FUTURES = Me.mAssetClass Then Me.mTradeSize.Quantity = Convert.ToInt32(sVal)
                Case "DefaultDollarsPerTradeShares" : If pmIF.iASSET_CLASS_STOCKS = Me.mAssetClass Then Me.mTradeSize.QuantityDollars = Convert.ToDouble(sVal)
                Case "DefaultDollarsPerTradeForex" : If pmIF.iASSET_CLASS_FOREX = Me.mAssetClass Then Me.mTradeSize.QuantityDollars = Convert.ToDouble(sVal)
                Case "DefaultDollarsPerTradeFutures" : If pmIF.iASSET_CLASS_FUTURES = Me.mAssetClass Then Me.mTradeSize.QuantityDollars = Convert.ToDouble(sVal)
                Case "RoundedQtyStocks" : If pmIF.iASSET_CLASS_STOCKS = Me.mAssetClass Then Me.mTradeSize.RoundDownTo = Convert.ToInt32(sVal)
                Case "RoundedQtyFutures" : If pmIF.iASSET_CLASS_FUTURES = Me.mAssetClass Then Me.mTradeSize.RoundDownTo = Convert.ToInt32(sVal)
                Case "RoundedQtyCurrency" : If pmIF.iASSET_CLASS_FOREX = Me.mAssetClass Then Me.mTradeSize.RoundDownTo = Convert.ToInt32(sVal)
                Case "MinimumQtyStocks" : If pmIF.iASSET_CLASS_STOCKS = Me.mAssetClass Then Me.mTradeSize.MinQuantity = Convert.ToInt32(sVal)
                Case "MinimumQtyUnits" : If pmIF.iASSET_CLASS_FOREX = Me.mAssetClass Then Me.mTradeSize.MinQuantity = Convert.ToInt32(sVal)
                Case "MinimumQtyFutures" : If pmIF.iASSET_CLASS_FUTURES = Me.mAssetClass Then Me.mTradeSize.MinQuantity = Convert.ToInt32(sVal)
                ' The stored integer is cast to the enum without a range check.
                Case "CommissionMethod" : Me.mCommission.CommissionMethod = CType(Convert.ToInt32(sVal), pmData.enumCommissionMethod)
                Case "CommissionAmount" : Me.mCommission.Amount = Convert.ToDouble(sVal)
                Case "CommissionPercent" : Me.mCommission.Percent = Convert.ToDouble(sVal)
                Case "SlippagePerContract"
                    Dim d As Double = Convert.ToDouble(sVal)
                    ' Only a positive amount is applied, and it also sets the mode, so the "0"
                    ' that Save writes for the unused key cannot override the active one. If both
                    ' keys are positive, the one applied last wins.
                    If d > 0 Then Me.mSlippage.Amount = d : Me.mSlippage.IsPerTrade = False
                Case "SlippagePerTrade"
                    Dim d As Double = Convert.ToDouble(sVal)
                    If d > 0 Then Me.mSlippage.Amount = d : Me.mSlippage.IsPerTrade = True
                ' The stored number is turned back into a fill type through FromNumeric, the
                ' reverse of the .Value that Save writes.
                Case "LimitOrderFillType" : mLimitOrderFillType = pmOrderFillType.FromNumeric(Convert.ToInt32(sVal))
                Case "LimitOrderFillReqShares" : mLimitOrderFillReqShares = Convert.ToInt32(sVal)
                Case "LimitOrderFillReqTrades" : mLimitOrderFillReqTrades = Convert.ToInt32(sVal)
                ' The stored key is phrased as a negative, but its value is assigned to the
                ' inside-bar flag as it is, without inversion, matching how Save writes it.
                Case "NoMarketOrderFillOutsideBar" : mMarketOrderFillInsideBar = Convert.ToBoolean(sVal)
                Case "MarketOrderFillAmt" : mMarketOrderFillAmt = Convert.ToDouble(sVal)
                Case "EnablePortfolioObjects" : mEnablePortfolioObjects = Convert.ToBoolean(sVal)

            End Select
        Catch e As Exception
            ' Keys that are not matched fall through the Select without a log entry; only values
            ' that fail to convert are logged.
            pmError.PexErrorLog.Write("Error Loading Strategy Group Overrride " & sKey & " - " & e.Message)
        End Try
    End Sub
    '------------------------------------------------------------------------
    ' Reset
    '   Modified
    '       10/5/2007
    '------------------------------------------------------------------------
    Private Sub Reset(ByVal theAssetClass As Integer)
        ' One dspConfig instance is shared by the helpers below, so all global defaults are read
        ' through it.
        Dim dc As dspConfig = New dspConfig()

        ' Set first because LoadDefaultPositionLimitSize and LoadDefaultTradeSize choose keys by
        ' class. An unknown class throws ArgumentException from LoadDefaultPositionLimitSize,
        ' leaving the object partly reset. mID is not touched.
        mAssetClass = theAssetClass

        Me.AllowPyramid = Convert.ToBoolean(dc.GetInfoValue("PosLimAllowPyramid"))
        Me.PosLimMaxOrders = Convert.ToInt32(dc.GetInfoValue("PosLimMaxOrders"))
        Me.PosLimPyramidType = Convert.ToInt32(dc.GetInfoValue("PosLimPyramidType"))
        LoadDefaultPositionLimitSize(theAssetClass, dc)
        ' Replaces any existing look-inside-bar settings with a fresh default object.
        mLookInsideBarCfg = dspLookInsideBarSettings.GetDefault
        mTradeSize = LoadDefaultTradeSize(theAssetClass)

        Me.MaxBars = Convert.ToInt32(dc.GetInfoValue("MaxBarsReferenced"))
        Me.EnablePortfolioObjects = System.Convert.ToBoolean(dc.GetInfoValue("EnablePortfolioObjects"))

        Dim cms As pcCommissions
        Dim sl As pcSlippage
        ' cms and sl are filled member by member through the ByRef parameters before being
        ' assigned to the properties.
        Call GetDefaultCommissionsAndSlippage(theAssetClass, cms, sl)

        Me.Commission = cms
        Me.Slippage = sl
        Call LoadDefaultLimitOrderFillTypes(dc)
        Call LoadDefaultMarketOrderFillAssumptions(dc)
    End Sub

    '------------------------------------------------------------------------
    ' LoadDefaultLimitOrderFillTypes
    '   Modified
    '       10/5/2007
    '------------------------------------------------------------------------
    ' Load the limit order fill type and the constraints like shares and trades.
    Private Sub LoadDefaultLimitOrderFillTypes(ByVal config As dspConfig)

        ' The multi-value read is used only to test whether each key exists; the values themselves
        ' are fetched again one key at a time.
        Dim c As IDictionary(Of String, String) = config.GetMultipleInfoValues( _
            {"LimitOrderFillType", "LimitOrderFillReqShares", _
            "LimitOrderFillReqTrades"})

        ' Missing keys fall back to fill type numeric 1, 500 shares and 5 trades. These fallbacks
        ' differ from the field initializers (Legacy, 1 and 1), so a reset group and a freshly
        ' constructed one can disagree.
        mLimitOrderFillType = If(c.ContainsKey("LimitOrderFillType"), _
            pmOrderFillType.FromNumeric(Convert.ToInt32(config.GetInfoValue("LimitOrderFillType"))), _
            pmOrderFillType.FromNumeric(Convert.ToInt32("1")))

        mLimitOrderFillReqShares = If(c.ContainsKey("LimitOrderFillReqShares"), _
            Convert.ToInt32(config.GetInfoValue("LimitOrderFillReqShares")), _
            Convert.ToInt32("500"))

        mLimitOrderFillReqTrades = If(c.ContainsKey("LimitOrderFillReqTrades"), _
            Convert.ToInt32(config.GetInfoValue("LimitOrderFillReqTrades")), _
            Convert.ToInt32("5"))
    End Sub
    ''' <summary>
    ''' Unlike the limit order defaults, these keys have no presence check or fallback, so their
    ''' values come straight from GetInfoValue.
    ''' </summary>
    Private Sub LoadDefaultMarketOrderFillAssumptions(ByVal configDSP As dspConfig)
        Me.mMarketOrderFillInsideBar = Convert.ToBoolean(configDSP.GetInfoValue("NoMarketOrderFillOutsideBar"))
        Me.mMarketOrderFillAmt = Convert.ToDouble(configDSP.GetInfoValue("MarketOrderFillAmt"))
    End Sub


    '------------------------------------------------------------------------
    ' LoadDefaultPositionLimitSize
    '   Modified
    '       10/5/2007
    '------------------------------------------------------------------------
    Private Sub LoadDefaultPositionLimitSize(ByVal theAssetClass As Integer, ByVal config As dspConfig)
        ' Every branch that does not throw overwrites this initial value; it only keeps Option
        ' Strict satisfied.
        Dim key As String = "PosLimMaxShares"

        ' Stocks read "PosLimMaxShares", futures "PosLimMaxContracts" and forex "PosLimMaxUnits".
        ' Any other class throws before the field changes.
        Select Case theAssetClass
            Case pmIF.iASSET_CLASS_STOCKS : key = "PosLimMaxShares"
            Case pmIF.iASSET_CLASS_FUTURES : key = "PosLimMaxContracts"
            Case pmIF.iASSET_CLASS_FOREX : key = "PosLimMaxUnits"
            Case Else : Throw New ArgumentException("Asset type is not valid : " & Convert.ToString(theAssetClass))
        End Select

        Me.PosLimMaxSize = Convert.ToInt32(config.GetInfoValue(key))
    End Sub


    '----------------------------------------------------------------------
    ' LoadDefaultTradeSize
    '----------------------------------------------------------------------
    Private Shared Function LoadDefaultTradeSize(ByVal theAssetClass As Integer) As pcTradeSize
        ' Each known class gets its own default from pcTradeSize; any other value throws
        ' ArgumentOutOfRangeException.
        Select Case theAssetClass
            Case pmIF.iASSET_CLASS_STOCKS : Return pcTradeSize.DefaultTradeSizeStocks
            Case pmIF.iASSET_CLASS_FUTURES : Return pcTradeSize.DefaultTradeSizeFutures
            Case pmIF.iASSET_CLASS_FOREX : Return pcTradeSize.DefaultTradeSizeForex
            Case Else : Throw New ArgumentOutOfRangeException("theAssetType", "The value does not describe a valid asset class: " & Convert.ToString(theAssetClass))
        End Select
    End Function

    ''' <summary>
    ''' Fills the two ByRef outputs from the asset class defaults record, and callers assign the
    ''' results to fields.
    ''' </summary>
    Private Shared Sub GetDefaultCommissionsAndSlippage(ByVal theAssetClass As Integer, ByRef theCommissions As pcCommissions, _
        ByRef theSlippage As pcSlippage)

        Dim config As New dspConfig, commissions As pmData.InstrumentCommissionSlippageDefaultRecord1 = config.CommissionSlippageForAssetClass(theAssetClass)

        theCommissions.CommissionMethod = commissions.CommissionCalculationMethod
        theCommissions.Amount = commissions.CommissionAmount
        theCommissions.Percent = commissions.CommissionPercent

        ' A positive per-contract amount takes precedence. Otherwise the per-trade amount is used,
        ' even when it is zero. For example, contract 0 and trade 12.5 give 12.5 per trade;
        ' contract 0.02 and trade 10 give 0.02 per contract.
        If commissions.SlippageContractAmount > 0 Then
            theSlippage.Amount = commissions.SlippageContractAmount
            theSlippage.IsPerTrade = False
        Else
            theSlippage.Amount = commissions.SlippageTradeAmount
            theSlippage.IsPerTrade = True
        End If
    End Sub

    '************************************************
    '   Properties
    '************************************************
    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Friend Set(ByVal value As Integer)
            mID = value
        End Set
    End Property
    Public Property AllowPyramid() As Boolean
        Get
            AllowPyramid = mAllowPyramid
        End Get
        Set(ByVal Value As Boolean)
            mAllowPyramid = Value
        End Set
    End Property
    Public Property PosLimPyramidType() As Integer
        Get
            PosLimPyramidType = mPosLimPyramidType
        End Get
        Set(ByVal Value As Integer)
            mPosLimPyramidType = Value
        End Set
    End Property
    Public Property PosLimMaxOrders() As Integer
        Get
            PosLimMaxOrders = mPosLimMaxOrders
        End Get
        Set(ByVal Value As Integer)
            mPosLimMaxOrders = Value
        End Set
    End Property
    Public Property PosLimMaxSize() As Integer
        Get
            PosLimMaxSize = mPosLimMaxSize
        End Get
        Set(ByVal Value As Integer)
            mPosLimMaxSize = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the held settings object itself, so changes made through it affect this
    ''' group.
    ''' </summary>
    Public Property LookInsideBarCfg() As dspLookInsideBarSettings
        Get
            Return Me.mLookInsideBarCfg
        End Get
        Set(ByVal Value As dspLookInsideBarSettings)
            Me.mLookInsideBarCfg = Value
        End Set
    End Property
    Public Property MaxBars() As Integer
        Get
            MaxBars = mMaxBars
        End Get
        Set(ByVal Value As Integer)
            mMaxBars = Value
        End Set
    End Property
    Public Property Commission() As pcCommissions
        Get
            Commission = mCommission
        End Get
        Set(ByVal Value As pcCommissions)
            mCommission = Value
        End Set
    End Property
    Public Property Slippage() As pcSlippage
        Get
            Return Me.mSlippage
        End Get
        Set(ByVal Value As pcSlippage)
            Me.mSlippage = Value
        End Set
    End Property
    Public Property LimitOrderFillType() As pmStruct.pmOrderFillType
        Get
            Return Me.mLimitOrderFillType
        End Get
        Set(ByVal Value As pmStruct.pmOrderFillType)
            Me.mLimitOrderFillType = Value
        End Set
    End Property
    Public Property LimitOrderFillReqShares() As Integer
        Get
            Return Me.mLimitOrderFillReqShares
        End Get
        Set(ByVal Value As Integer)
            Me.mLimitOrderFillReqShares = Value
        End Set
    End Property
    Public Property LimitOrderFillReqTrades() As Integer
        Get
            Return Me.mLimitOrderFillReqTrades
        End Get
        Set(ByVal Value As Integer)
            Me.mLimitOrderFillReqTrades = Value
        End Set
    End Property

    Public Property MarketOrderFillInsideBar() As Boolean
        Get
            Return Me.mMarketOrderFillInsideBar
        End Get
        Set(ByVal Value As Boolean)
            Me.mMarketOrderFillInsideBar = Value
        End Set
    End Property

    Public Property MarketOrderFillAmt() As Double
        Get
            Return Me.mMarketOrderFillAmt
        End Get
        Set(ByVal Value As Double)
            Me.mMarketOrderFillAmt = Value
        End Set
    End Property

    Public Property EnablePortfolioObjects() As Boolean
        Get
            Return Me.mEnablePortfolioObjects
        End Get
        Set(ByVal Value As Boolean)
            Me.mEnablePortfolioObjects = Value
        End Set
    End Property

    Public Property AssetClass() As Integer
        Get
            Return mAssetClass
        End Get
        Set(ByVal theValue As Integer)
            ' Setting the same class is a no-op. A new class replaces only commissions and
            ' slippage with that class's defaults; unlike ChangeAssetType, it leaves trade size
            ' and position limit size unchanged, so those can still hold another class's values.
            Dim c As pcCommissions
            Dim s As pcSlippage

            If mAssetClass <> theValue Then
                mAssetClass = theValue
                Call GetDefaultCommissionsAndSlippage(mAssetClass, c, s)
                Me.Commission = c
                Me.Slippage = s
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter hands back the field itself, and CopyTo shares it with the target through this
    ''' property.
    ''' </summary>
    Public Property TradeSize() As pcTradeSize
        Get
            Return Me.mTradeSize
        End Get
        Set(ByVal Value As pcTradeSize)
            Me.mTradeSize = Value
        End Set
    End Property

End Class
