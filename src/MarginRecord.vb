''' <summary>
''' Mutable record of a symbol root's margin settings: description, currency symbol, margin amount,
''' a user-override flag and a modification time, each behind a plain read-write property that
''' stores values unchecked. The parameterless constructor leaves the strings empty, the margin at
''' zero, the flag False and Modified at DateTime.MinValue. The six-argument constructor sets all
''' six fields in the order root, description, currency, margin, override flag, modified time.
''' Nothing stops a setter from later storing Nothing in a string field that started empty.
''' </summary>
Public Class MarginRecord

	Private m_SymbolRoot As String = String.Empty
	Private m_Description As String = String.Empty
	Private m_Currency As String = String.Empty
	Private m_Margin As Double = 0
	Private m_IsUserOverride As Boolean = False
	Private m_Modified As DateTime = DateTime.MinValue

#Region " Constructor "

       Public Sub New()
           MyBase.New()
       End Sub

       Public Sub New(ByVal theSymbolRoot As String, _
                      ByVal theDescription As String, _
                      ByVal theCurrency As String, _
                      ByVal theMargin As Double, _
                      ByVal theOverrideFlag As Boolean, _
                      ByVal theModifiedTime As DateTime)

           MyBase.new
           m_SymbolRoot = theSymbolRoot
           m_Description = theDescription
           m_Currency = theCurrency
           m_Margin = theMargin
           m_IsUserOverride = theOverrideFlag
           m_Modified = theModifiedTime

       End Sub

#End Region

#Region " Public Properties "

       Public Property SymbolRoot() As String
           Get
               Return m_SymbolRoot
           End Get
           Set(ByVal value As String)
               m_SymbolRoot = value
           End Set
       End Property

	Public Property Description() As String
		Get
			Return m_Description
		End Get
		Set(ByVal Value As String)
			m_Description = Value
		End Set
	End Property

	Public Property CurrencySymbol() As String
		Get
			Return m_Currency
		End Get
		Set(ByVal Value As String)
			m_Currency = Value
		End Set
	End Property

	Public Property Margin() As Double
		Get
			Return m_Margin
		End Get
		Set(ByVal Value As Double)
			m_Margin = Value
		End Set
	End Property

	Public Property IsUserOverride() As Boolean
		Get
			Return m_IsUserOverride
		End Get
		Set(ByVal Value As Boolean)
			m_IsUserOverride = Value
		End Set
	End Property

       Property Modified() As DateTime
           Get
               Return m_Modified
           End Get
           Set(ByVal value As DateTime)
               m_Modified = value
           End Set
       End Property

#End Region

   End Class
