''' <summary>
''' Holds a name and a description that are fixed at construction and exposed read-only;
''' DisplayValue joins them as the name, a space, and the description in parentheses, so "A" and "B"
''' give "A (B)".
''' </summary>
Public Class CurrencyInfo
	Private m_Name As String
	Private m_Description As String

	Public Sub New(ByVal theName As String, ByVal theDescription As String)
		MyBase.New()

		m_Name = theName
		m_Description = theDescription
	End Sub

	ReadOnly Property DisplayValue() As String
		Get
			Return Me.Name + " (" + Me.Description + ")"
		End Get
	End Property

	ReadOnly Property Name() As String
		Get
			Return m_Name
		End Get
	End Property

	ReadOnly Property Description() As String
		Get
			Return m_Description
		End Get
	End Property

End Class
