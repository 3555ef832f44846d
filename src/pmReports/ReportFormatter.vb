Imports System.Globalization

Namespace Global.pmReports

    ''' <summary>
    ''' Formats report values in the user's culture, money with the currency's symbol.
    ''' NaN and infinite values become the not-available text the caller passes.
    ''' </summary>
    Public Class ReportFormatter

        Private mCurrencyCulture As CultureInfo
        Private mUserCulture As CultureInfo

        ''' <summary>
        ''' Keeps the currency and user cultures.
        ''' </summary>
        Public Sub New(ByVal currencyCulture As CultureInfo, ByVal userCulture As CultureInfo, ByVal usCulture As CultureInfo)
            mCurrencyCulture = currencyCulture
            mUserCulture = userCulture
        End Sub

        ''' <summary>
        ''' The value as money, laid out in the user's culture with the currency's symbol (as
        ''' teldeviaCustomization.FormatCurrency does), e.g. 1234.5 in dollars gives "$1,234.50" in en-US.
        ''' </summary>
        Public Function FormatCurrency(ByVal value As Double, ByVal notAvailable As String) As String
            If IsMissing(value) Then Return notAvailable
            Return value.ToString("C", mUserCulture).Replace(mUserCulture.NumberFormat.CurrencySymbol, mCurrencyCulture.NumberFormat.CurrencySymbol)
        End Function

        ''' <summary>
        ''' A fraction as a percentage with two decimals, e.g. 0.125 gives 12.50 percent.
        ''' </summary>
        Public Function FormatPercentage(ByVal value As Double, ByVal notAvailable As String) As String
            If IsMissing(value) Then Return notAvailable
            Return value.ToString("P2", mUserCulture)
        End Function

        ''' <summary>
        ''' The value with group separators and at most two decimals.
        ''' </summary>
        Public Function Format(ByVal value As Double, ByVal notAvailable As String) As String
            If IsMissing(value) Then Return notAvailable
            Return value.ToString("#,0.##", mUserCulture)
        End Function

        ''' <summary>
        ''' The value with group separators and the given number of decimals.
        ''' </summary>
        Public Function Format(ByVal value As Double, ByVal decimals As Integer, ByVal notAvailable As String) As String
            If IsMissing(value) Then Return notAvailable
            Return value.ToString("N" & decimals.ToString(CultureInfo.InvariantCulture), mUserCulture)
        End Function

        ''' <summary>
        ''' The value with group separators; an Integer is never missing.
        ''' </summary>
        Public Function Format(ByVal value As Integer, Optional ByVal notAvailable As String = "") As String
            Return value.ToString("N0", mUserCulture)
        End Function

        ''' <summary>
        ''' The short date; Date.MinValue gives the not-available text.
        ''' </summary>
        Public Function Format(ByVal value As Date, ByVal notAvailable As String) As String
            If value = Date.MinValue Then Return notAvailable
            Return value.ToString("d", mUserCulture)
        End Function

        Private Shared Function IsMissing(ByVal value As Double) As Boolean
            Return Double.IsNaN(value) OrElse Double.IsInfinity(value)
        End Function

    End Class

End Namespace
