' A single shared object holds display and trading defaults: locale and culture, value colors,
' asset class flags, chart resolutions, capital, interest rate, order bar quantities and amounts,
' a host URI and a zip license key. The private constructor first assigns hard-coded fallbacks and
' then calls InitValues, which overwrites them from the customization interface. The UI locale
' comes from a native call made while holding a named machine-wide mutex, with the current
' culture's LCID as the fallback. The Format helpers render numbers, dates and percentages in
' UserCulture, so they reflect whatever InitValues loaded.
Imports System.Drawing
Imports System.Runtime.InteropServices

Public Class teldeviaCustomization

    ''' <summary>
    ''' Native export that returns the UI locale ID; it is called only from GetUILocaleID while the
    ''' named mutex is held.
    ''' </summary>
    <DllImport("orshr20.dll", EntryPoint:="GetUILCID")> _
    Private Shared Function GetUILCID() As Int32
    End Function

    ''' <summary>
    ''' VB's RGB packs red + green*256 + blue*65536, the Win32 COLORREF layout; here 160 + 40960 +
    ''' 10747904 = 10789024. InitValues therefore decodes it with ColorTranslator.FromWin32 to get
    ''' R160 G160 B164.
    ''' </summary>
    Private DefaultBackgroundColor As Int32 = RGB(160, 160, 164)
    ''' <summary>
    ''' RGB(0,0,0) is 0. InitValues passes it to Color.FromArgb(Int32) rather than FromWin32, and
    ''' with 0 both layouts give black.
    ''' </summary>
    Private DefaultChartingBackgroundColor As Int32 = RGB(0, 0, 0)
    ''' <summary>
    ''' Set on the first call to Instance. If the constructor throws, the assignment never happens,
    ''' so this stays Nothing and the next call tries again.
    ''' </summary>
    Private Shared _Instance As teldeviaCustomization
    ''' <summary>
    ''' The constructor is private, so this is the only way to obtain the object, and every caller
    ''' shares the values loaded at first use.
    ''' </summary>
    Public Shared Function Instance() As teldeviaCustomization
        If IsNothing(_Instance) Then _Instance = New teldeviaCustomization()
        Return _Instance
    End Function
    ''' <summary>
    ''' The constructor replaces 1033 with the current culture's LCID before any use. GetUILocaleID
    ''' returns this value on every fallback path.
    ''' </summary>
    Private DEFAULT_USER_LOCALE As Integer = 1033

    Private m_ColorDisplayedValue As Color
    Private m_ColorPositiveValue As Color
    Private m_ColorNegativeValue As Color
    Private m_ColorUnchangedValue As Color
    Private m_ColorBackgroundValue As Color
    Private m_EquitiesSupported As Boolean
    Private m_FuturesSupported As Boolean
    Private m_ForexSupported As Boolean
    Private m_DefaultSecondResolution As Integer
    Private m_DefaultTickResolution As Integer
    Private m_DefaultIntrabarResolution As Integer
    Private m_DefaultCommissionMethod As Integer
    Private m_UILocaleID As Integer
    Private m_UserLocaleID As Integer
    Private m_UserISOCurrencySymbol As String
    Private m_UserCurrencySymbol As String
    Private m_USCulture As System.Globalization.CultureInfo
    Private m_UserCulture As System.Globalization.CultureInfo
    Private m_InitialCapital As Double
    Private m_DefaultInterestRate As Double
    Private m_MaxDollarsEquityAmount As Double
    Private m_MaxDollarsForexAmount As Double
    Private m_MaxDollarsFutureAmount As Double
    Private m_DefaultQuantityForex As Int32
    Private m_DefaultDollarsPerTradeForex As Double
    Private m_DefaultQuantityFutures As Int32
    Private m_DefaultDollarsPerTradeFutures As Double
    Private m_DefaultQuantityEquites As Int32
    Private m_DefaultDollarsPerTradeEquites As Double
    Private m_IsMaestroEnabled As Boolean
    Private m_Host As Uri
    Private m_ZipLicenseKey As String

    Public ReadOnly Property IsMaestroEnabled() As Boolean
        Get
            Return m_IsMaestroEnabled
        End Get
    End Property

    ''' <summary>
    ''' Compares the en-US LCID with the LCID of the culture InitValues built from the user locale.
    ''' </summary>
    Public ReadOnly Property IsUSCulture() As Boolean
        Get
            Return m_USCulture.LCID = m_UserCulture.LCID
        End Get
    End Property
    Public ReadOnly Property UILocaleID() As Int32
        Get
            Return m_UILocaleID
        End Get
    End Property
    Public ReadOnly Property UserLocaleID() As Int32
        Get
            Return m_UserLocaleID
        End Get
    End Property
    Public ReadOnly Property UserISOCurrencySymbol() As String
        Get
            Return m_UserISOCurrencySymbol
        End Get
    End Property
    Public ReadOnly Property UserCurrencySymbol() As String
        Get
            Return m_UserCurrencySymbol
        End Get
    End Property
    Public ReadOnly Property USCulture() As System.Globalization.CultureInfo
        Get
            Return m_USCulture
        End Get
    End Property
    Public ReadOnly Property UserCulture() As System.Globalization.CultureInfo
        Get
            Return m_UserCulture
        End Get
    End Property
    Public ReadOnly Property ColorDisplayedValue() As Color
        Get
            Return m_ColorDisplayedValue
        End Get
    End Property
    Public ReadOnly Property ColorPositiveValue() As Color
        Get
            Return m_ColorPositiveValue
        End Get
    End Property
    Public ReadOnly Property ColorNegativeValue() As Color
        Get
            Return m_ColorNegativeValue
        End Get
    End Property
    Public ReadOnly Property ColorUnchangedValue() As Color
        Get
            Return m_ColorUnchangedValue
        End Get
    End Property
    Public ReadOnly Property ColorBackgroundValue() As Color
        Get
            Return m_ColorBackgroundValue
        End Get
    End Property
    Public ReadOnly Property EquitiesSupported() As Boolean
        Get
            Return m_EquitiesSupported
        End Get
    End Property
    Public ReadOnly Property FuturesSupported() As Boolean
        Get
            Return m_FuturesSupported
        End Get
    End Property
    Public ReadOnly Property ForexSupported() As Boolean
        Get
            Return m_ForexSupported
        End Get
    End Property
    Public ReadOnly Property DefaultSecondResolution() As Int32
        Get
            Return m_DefaultSecondResolution
        End Get
    End Property
    Public ReadOnly Property DefaultTickResolution() As Int32
        Get
            Return m_DefaultTickResolution
        End Get
    End Property
    Public ReadOnly Property DefaultIntrabarResolution() As Int32
        Get
            Return m_DefaultIntrabarResolution
        End Get
    End Property
    Public ReadOnly Property DefaultCommissionType() As Int32
        Get
            Return m_DefaultCommissionMethod
        End Get
    End Property
    Public ReadOnly Property DefaultInitialCapital() As Double
        Get
            Return m_InitialCapital
        End Get
    End Property
    Public ReadOnly Property DefaultInterestRate() As Double
        Get
            Return m_DefaultInterestRate
        End Get
    End Property
    Public ReadOnly Property MaxDollarsEquityAmount() As Double
        Get
            Return m_MaxDollarsEquityAmount
        End Get
    End Property
    Public ReadOnly Property MaxDollarsForexAmount() As Double
        Get
            Return m_MaxDollarsForexAmount
        End Get
    End Property
    Public ReadOnly Property MaxDollarsFutureAmount() As Double
        Get
            Return m_MaxDollarsFutureAmount
        End Get
    End Property
    ''' <summary>
    ''' Returns the configured order bar value loaded in InitValues. DefaultQuantityForex below
    ''' returns a fixed 100000 instead; the futures pair (fixed 1) and equities pair (fixed 100)
    ''' follow the same split.
    ''' </summary>
    Public ReadOnly Property DefaultOrderBarQuantityForex() As Int32
        Get
            Return m_DefaultQuantityForex
        End Get
    End Property
    Public ReadOnly Property DefaultQuantityForex() As Int32
        Get
            Return 100000
        End Get
    End Property
    Public ReadOnly Property DefaultDollarsPerTradeForex() As Double
        Get
            Return m_DefaultDollarsPerTradeForex
        End Get
    End Property
    Public ReadOnly Property DefaultOrderBarQuantityFuture() As Int32
        Get
            Return m_DefaultQuantityFutures
        End Get
    End Property
    Public ReadOnly Property DefaultQuantityFuture() As Int32
        Get
            Return 1
        End Get
    End Property
    Public ReadOnly Property DefaultDollarsPerTradeFuture() As Double
        Get
            Return m_DefaultDollarsPerTradeFutures
        End Get
    End Property
    Public ReadOnly Property DefaultOrderBarQuantityEquities() As Int32
        Get
            Return m_DefaultQuantityEquites
        End Get
    End Property
    Public ReadOnly Property DefaultQuantityEquities() As Int32
        Get
            Return 100
        End Get
    End Property
    Public ReadOnly Property DefaultDollarsPerTradeEquities() As Double
        Get
            Return m_DefaultDollarsPerTradeEquites
        End Get
    End Property
    ''' <summary>
    ''' This maximum and the slippage, commission and margin maxima below are fixed constants and
    ''' are not read from the customization interface.
    ''' </summary>
    Public ReadOnly Property MaxInitialCapital() As Double
        Get
            Return 1000000000
        End Get
    End Property
    Public ReadOnly Property MaxSlippageAmount() As Double
        Get
            Return 100000
        End Get
    End Property
    Public ReadOnly Property MaxCommissionsAmount() As Double
        Get
            Return 100000
        End Get
    End Property
    Public ReadOnly Property MaxMarginAmount() As Double
        Get
            Return 100000
        End Get
    End Property
    Public ReadOnly Property HostURL() As Uri
        Get
            Return m_Host
        End Get
    End Property
    Public ReadOnly Property ZipLicenseKey() As String
        Get
            Return m_ZipLicenseKey
        End Get
    End Property
    ''' <summary>
    ''' A NaN input returns theDefaultValue. Any other value uses the general numeric format of
    ''' UserCulture.
    ''' </summary>
    Public Function Format(ByVal value As Double, Optional ByVal theDefaultValue As String = "") As String
        If Double.IsNaN(value) Then
            Return theDefaultValue
        Else
            Return value.ToString(UserCulture)
        End If
    End Function
    ''' <summary>
    ''' Builds the custom format "0." followed by one zero per decimal place, so 2 gives "0.00" and
    ''' 1234.567 prints as 1234.57 in en-US. A value of 0 or less adds no zeros, because the loop
    ''' does not run.
    ''' </summary>
    Public Function Format(ByVal value As Double, ByVal theNumberOfDecimalPlaces As Integer, Optional ByVal theDefaultValue As String = "") As String
        If Double.IsNaN(value) Then
            Return theDefaultValue
        End If

        Dim formatStringBuilder As New System.Text.StringBuilder("0.")
        For i As Integer = 1 To theNumberOfDecimalPlaces
            formatStringBuilder.Append("0")
        Next

        Return value.ToString(formatStringBuilder.ToString(), UserCulture)
    End Function
    ''' <summary>
    ''' Formats with UserCulture only. An Int32 has no NaN case to map to the default.
    ''' </summary>
    Public Function Format(ByVal value As Int32, Optional ByVal theDefaultValue As String = "") As String
        Return value.ToString(UserCulture)
    End Function
    ''' <summary>
    ''' A Date equal to Nothing is DateTime's default value, and that maps to theDefaultValue. A
    ''' value at exact midnight prints as the short date ("d"); any time part adds the short time
    ''' ("g").
    ''' </summary>
    Public Function Format(ByVal value As Date, Optional ByVal theDefaultValue As String = "") As String
        If value = Nothing Then
            Return theDefaultValue
        End If
        If value.Hour = 0 AndAlso value.Minute = 0 AndAlso value.Second = 0 AndAlso value.Millisecond = 0 Then
            Return value.ToString("d", UserCulture)
        Else
            Return value.ToString("g", UserCulture)
        End If
    End Function
    ''' <summary>
    ''' In VB string comparison Nothing equals a zero-length string, so both return theDefaultValue.
    ''' </summary>
    Public Function Format(ByVal value As String, Optional ByVal theDefaultValue As String = "") As String
        If value = vbNullString Then
            Return theDefaultValue
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' Uses UserCulture's "C" pattern for grouping, decimals and symbol placement, then swaps in
    ''' the symbol of theCurrencyCulture's region for the user region's symbol. RegionInfo built
    ''' from an LCID throws for neutral cultures, so both cultures must be specific ones.
    ''' </summary>
    Public Function FormatCurrency(ByVal value As Double, ByVal theCurrencyCulture As System.Globalization.CultureInfo, Optional ByVal theDefaultValue As String = "") As String
        Dim r1 As New System.Globalization.RegionInfo(theCurrencyCulture.LCID)
        Dim r2 As New System.Globalization.RegionInfo(UserCulture.LCID)
        Return value.ToString("C", UserCulture).Replace(r2.CurrencySymbol, r1.CurrencySymbol)
    End Function
    ''' <summary>
    ''' Input is a percentage from 0 to 100. It is divided by 100 because the "P" format multiplies
    ''' by 100, so 12.5 becomes 0.125 and renders as twelve and a half percent in the culture's
    ''' percent pattern. Values outside the range return theDefaultValue.
    ''' </summary>
    Public Function FormatPercentage(ByVal value As Double, Optional ByVal theDefaultValue As String = "") As String
        If value < 0 OrElse value > 100 Then
            'This should not happen, if it happens it is a GUI bug
            Return theDefaultValue
        Else
            Return (value / 100).ToString("P", UserCulture)
        End If
    End Function
    ''' <summary>
    ''' Fallback values are assigned before InitValues, so any field InitValues does not reach keeps
    ''' these. If InitValues throws, the exception leaves Instance and no object is kept.
    ''' </summary>
    Private Sub New()
        DEFAULT_USER_LOCALE = System.Globalization.CultureInfo.CurrentCulture.LCID

        m_UserLocaleID = DEFAULT_USER_LOCALE
        m_UILocaleID = DEFAULT_USER_LOCALE
        m_USCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        ' The user culture starts as en-US, not the current culture. InitValues then rebuilds it
        ' from the user locale ID.
        m_UserCulture = System.Globalization.CultureInfo.GetCultureInfo("en-US")
        ' For en-US this gives the ISO currency symbol USD and "$". InitValues recomputes both
        ' from the user locale.
        Dim r As New System.Globalization.RegionInfo(m_UserCulture.Name)
        m_UserISOCurrencySymbol = r.ISOCurrencySymbol
        m_UserCurrencySymbol = r.CurrencySymbol

        m_EquitiesSupported = True
        m_FuturesSupported = True
        m_ForexSupported = True

        m_ColorDisplayedValue = Color.Silver
        m_ColorPositiveValue = Color.Silver
        m_ColorNegativeValue = Color.Red
        m_ColorUnchangedValue = Color.Silver
        m_ColorBackgroundValue = Color.Black

        m_DefaultSecondResolution = 5
        m_DefaultTickResolution = 1
        m_DefaultIntrabarResolution = 10

        m_InitialCapital = 100000.0
        m_DefaultInterestRate = 2.0

        m_MaxDollarsEquityAmount = 1000000.0
        m_MaxDollarsForexAmount = 1000000.0
        m_MaxDollarsFutureAmount = 1000000.0
        m_DefaultQuantityForex = 100000
        m_DefaultDollarsPerTradeForex = 100000.0
        m_DefaultQuantityFutures = 1
        m_DefaultDollarsPerTradeFutures = 10000.0
        m_DefaultQuantityEquites = 100
        m_DefaultDollarsPerTradeEquites = 10000.0

        m_IsMaestroEnabled = False

        InitValues()
    End Sub

    ''' <summary>
    ''' Waits up to 500 ms for a machine-wide named mutex, then asks the native library for the UI
    ''' locale. A timeout returns DEFAULT_USER_LOCALE, and so does any exception caught by the outer
    ''' handler, such as a failure to set access control, to load the library or to release.
    ''' </summary>
    Private Function GetUILocaleID() As Int32
        Using mutex As New System.Threading.Mutex(False, "Global\{89FBC9DB-AAEC-46BE-8689-A57C29606BCD}")
            ' Grants the world SID full control of the mutex, so processes running under other
            ' accounts can open and wait on the same name.
            Dim rule As New System.Security.AccessControl.MutexAccessRule(
            New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing),
            System.Security.AccessControl.MutexRights.FullControl,
            System.Security.AccessControl.AccessControlType.Allow)
            Dim security As New System.Security.AccessControl.MutexSecurity()
            security.AddAccessRule(rule)

            Try
                mutex.SetAccessControl(security)
                Try
                    ' On timeout the mutex is not owned, so this returns before the Try/Finally
                    ' that releases it.
                    If Not mutex.WaitOne(500, False) Then Return DEFAULT_USER_LOCALE
                Catch ex As System.Threading.AbandonedMutexException
                    'Seems like the main application crashed last time it was running.
                    'Just carry on.
                End Try

                ' Finally releases the mutex even if the native call throws. That exception is
                ' then swallowed by the outer Catch, which leads to the fallback return.
                Try
                    Return GetUILCID()
                Finally
                    mutex.ReleaseMutex()
                End Try
            Catch
            End Try
        End Using

        Return DEFAULT_USER_LOCALE
    End Function
    ''' <summary>
    ''' Reads every setting from a new customization interface instance. The user locale is read
    ''' first because the culture and currency symbols are derived from it. Colors come from fixed
    ''' RGB values, not from the interface.
    ''' </summary>
    Private Sub InitValues()
        Dim m_CustomizationIn As New TradeStation.Customization.ManagedCustomizationInterface()
        m_UserLocaleID = m_CustomizationIn.GetCommonUserLocaleID()
        ' CultureInfo and RegionInfo throw for an LCID they cannot resolve, and that aborts
        ' construction of the shared instance.
        m_UserCulture = New Globalization.CultureInfo(m_UserLocaleID)
        Dim r As New System.Globalization.RegionInfo(m_UserLocaleID)
        m_UserISOCurrencySymbol = r.ISOCurrencySymbol
        m_UserCurrencySymbol = r.CurrencySymbol

        RetrieveAssetClassEntitlements(m_CustomizationIn)

        ' The background default is used for displayed values. Each color is decoded from COLORREF
        ' layout and wrapped with alpha fixed at 255 so it is opaque.
        m_ColorDisplayedValue = System.Drawing.Color.FromArgb(255, System.Drawing.ColorTranslator.FromWin32(DefaultBackgroundColor))
        ' Positive is green, negative red, unchanged white. These replace the constructor's silver
        ' and red defaults.
        Dim rgbPos = RGB(0, 255, 0)
        Dim rgbNeg = RGB(255, 0, 0)
        Dim rgbNoChange = RGB(255, 255, 255)
        m_ColorPositiveValue = System.Drawing.Color.FromArgb(255, System.Drawing.ColorTranslator.FromWin32(rgbPos))
        m_ColorNegativeValue = System.Drawing.Color.FromArgb(255, System.Drawing.ColorTranslator.FromWin32(rgbNeg))
        m_ColorUnchangedValue = System.Drawing.Color.FromArgb(255, System.Drawing.ColorTranslator.FromWin32(rgbNoChange))
        m_ColorBackgroundValue = System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(DefaultChartingBackgroundColor))

        m_DefaultSecondResolution = m_CustomizationIn.GetChartingSecondRes()
        m_DefaultTickResolution = m_CustomizationIn.GetChartingTInterval()
        m_DefaultIntrabarResolution = m_CustomizationIn.GetChartingInterval()
        m_DefaultCommissionMethod = m_CustomizationIn.GetChartingCommissionType()

        ' The UI locale is fetched separately from the user locale through the mutex-guarded
        ' native call, so the two IDs can differ.
        m_UILocaleID = GetUILocaleID()

        m_InitialCapital = m_CustomizationIn.GetChartingInitialCapital()
        m_DefaultInterestRate = m_CustomizationIn.GetChartingInterestRate()

        m_MaxDollarsEquityAmount = m_CustomizationIn.GetOrderBarEqMaxDollarAmt()
        m_MaxDollarsForexAmount = m_CustomizationIn.GetOrderBarFxMaxDollarAmt()
        m_MaxDollarsFutureAmount = m_CustomizationIn.GetOrderBarFuMaxDollarAmt()
        m_DefaultQuantityForex = m_CustomizationIn.GetOrderBarFxQtyDef()
        m_DefaultDollarsPerTradeForex = m_CustomizationIn.GetOrderBarFxDollarDef()
        m_DefaultQuantityFutures = m_CustomizationIn.GetOrderBarFuQtyDef()
        m_DefaultDollarsPerTradeFutures = m_CustomizationIn.GetOrderBarFuDollarDef()
        m_DefaultQuantityEquites = m_CustomizationIn.GetOrderBarEqQtyDef()
        m_DefaultDollarsPerTradeEquites = m_CustomizationIn.GetOrderBarEqDollarDef()

        m_IsMaestroEnabled = m_CustomizationIn.IsMaestroEnabled()

        Dim hostStr As String = m_CustomizationIn.GetRTAHost()
        ' UriKind.Absolute makes a relative or malformed host string throw here, inside the
        ' constructor.
        m_Host = New Uri(hostStr, UriKind.Absolute)

        m_ZipLicenseKey = m_CustomizationIn.GetZipLicense()
    End Sub
    ''' <summary>
    ''' Refreshes only the three asset class flags through a new interface instance. All other
    ''' settings keep the values loaded at first use.
    ''' </summary>
    Public Sub GetAssetClassEntitlements()
        Dim tsCustomizationIf As New TradeStation.Customization.ManagedCustomizationInterface()
        RetrieveAssetClassEntitlements(tsCustomizationIf)
    End Sub
    ''' <summary>
    ''' Shared by InitValues and GetAssetClassEntitlements so both assign the three flags the same
    ''' way.
    ''' </summary>
    Private Sub RetrieveAssetClassEntitlements(ByRef tsCustomizationIf As TradeStation.Customization.ManagedCustomizationInterface)
        m_EquitiesSupported = tsCustomizationIf.IsEquitiesTradingEnabled()
        m_FuturesSupported = tsCustomizationIf.IsFuturesTradingEnabled()
        m_ForexSupported = tsCustomizationIf.IsForexTradingEnabled()
    End Sub
End Class
