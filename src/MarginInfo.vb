''' <summary>
''' Carries one margin entry: symbol, symbol root, description, exchange, a Double margin and a
''' currency. The six-argument constructor fills them, and every field stays settable through its
''' public property. The second constructor copies an instance by reading each of its public
''' properties, so passing Nothing throws a NullReferenceException. The currency is stored in
''' _mCurrency, which is read and written only through the private mCurrency property, and both
''' constructors and Currency go through it. ToString gives the currency, a space, and the margin in
''' default number format, so ABC with 2500 yields "ABC 2500".
''' </summary>
Public Class MarginInfo
    Private mExchange As String
    Private mSymbol As String
    Private mMargin As Double
    Private mDescription As String
    Private mRoot As String
    Private _mCurrency As String

    Public Sub New(ByVal theSymbol As String, _
                   ByVal theSymbolRoot As String, _
                   ByVal theDescription As String, _
                   ByVal theExchange As String, _
                   ByVal theMargin As Double, _
                   ByVal theCurrency As String)


        mSymbol = theSymbol
        mRoot = theSymbolRoot
        mDescription = theDescription
        mMargin = theMargin
        mCurrency = theCurrency
        mExchange = theExchange


    End Sub

    Public Sub New(ByVal theValue As MarginInfo)

        mSymbol = theValue.Symbol
        mRoot = theValue.Root
        mDescription = theValue.Description
        mMargin = theValue.Margin
        mCurrency = theValue.Currency
        mExchange = theValue.Exchange

    End Sub

    Public Property Symbol() As String
        Get
            Return mSymbol
        End Get
        Set(ByVal value As String)
            mSymbol = value
        End Set
    End Property

    Public Property Root() As String
        Get
            Return mRoot
        End Get
        Set(ByVal value As String)
            mRoot = value
        End Set
    End Property


    Public Property Currency() As String
        Get
            Return mCurrency
        End Get
        Set(ByVal value As String)
            mCurrency = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal value As String)
            mDescription = value
        End Set
    End Property

    Public Property Margin() As Double
        Get
            Return mMargin
        End Get
        Set(ByVal value As Double)
            mMargin = value
        End Set
    End Property

    Public Property Exchange() As String
        Get
            Return mExchange
        End Get
        Set(ByVal value As String)
            mExchange = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return mCurrency + " " + mMargin.ToString
    End Function


    Private Property mCurrency() As String
        Get
            Return _mCurrency
        End Get
        Set(ByVal value As String)
            _mCurrency = value
        End Set
    End Property
End Class
