Imports pmInterface

''' <summary>
''' Entry ranking by volatility (standard deviation), as the component registry lists it.
''' </summary>
Public Class pmVolatility
    Implements IpmRankingCalculation

    ''' <summary>
    ''' Prepares the ranking; nothing to set up for a listing.
    ''' </summary>
    Public Sub Initialize(ByVal id As Integer) Implements IpmRankingCalculation.Initialize
    End Sub

    ''' <summary>
    ''' Display name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IpmRankingCalculation.Name
        Get
            Return "Volatility Std Dev"
        End Get
    End Property

    ''' <summary>
    ''' Description.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IpmRankingCalculation.Description
        Get
            Return "Volatility - Standard Deviation"
        End Get
    End Property

End Class
