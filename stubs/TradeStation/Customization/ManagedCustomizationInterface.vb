' Stands in for the trading platform's customization settings (TradeStation.Customization).
Imports System.Globalization

Namespace TradeStation.Customization

    ''' <summary>
    ''' The user's platform settings: locale from this machine's culture, other values defaults.
    ''' </summary>
    Public Class ManagedCustomizationInterface

        ''' <summary>
        ''' LCID of the current culture, or en-US when it is neutral or invariant.
        ''' </summary>
        Public Function GetCommonUserLocaleID() As Integer
            Dim culture As CultureInfo = CultureInfo.CurrentCulture
            If culture.IsNeutralCulture OrElse culture.LCID = CultureInfo.InvariantCulture.LCID Then
                Return CultureInfo.GetCultureInfo("en-US").LCID
            End If
            Return culture.LCID
        End Function

        Public Function GetChartingSecondRes() As Integer
            Return 5
        End Function

        Public Function GetChartingTInterval() As Integer
            Return 1
        End Function

        Public Function GetChartingInterval() As Integer
            Return 10
        End Function

        Public Function GetChartingCommissionType() As Integer
            Return 0
        End Function

        Public Function GetChartingInitialCapital() As Double
            Return 100000.0
        End Function

        Public Function GetChartingInterestRate() As Double
            Return 2.0
        End Function

        Public Function GetOrderBarEqMaxDollarAmt() As Double
            Return 1000000.0
        End Function

        Public Function GetOrderBarFxMaxDollarAmt() As Double
            Return 1000000.0
        End Function

        Public Function GetOrderBarFuMaxDollarAmt() As Double
            Return 1000000.0
        End Function

        Public Function GetOrderBarFxQtyDef() As Integer
            Return 100000
        End Function

        Public Function GetOrderBarFxDollarDef() As Double
            Return 100000.0
        End Function

        Public Function GetOrderBarFuQtyDef() As Integer
            Return 1
        End Function

        Public Function GetOrderBarFuDollarDef() As Double
            Return 10000.0
        End Function

        Public Function GetOrderBarEqQtyDef() As Integer
            Return 100
        End Function

        Public Function GetOrderBarEqDollarDef() As Double
            Return 10000.0
        End Function

        ''' <summary>
        ''' Always False.
        ''' </summary>
        Public Function IsMaestroEnabled() As Boolean
            Return False
        End Function

        Public Function IsEquitiesTradingEnabled() As Boolean
            Return True
        End Function

        Public Function IsFuturesTradingEnabled() As Boolean
            Return True
        End Function

        Public Function IsForexTradingEnabled() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Address of the platform's real-time host.
        ''' </summary>
        Public Function GetRTAHost() As String
            Return "http://localhost/"
        End Function

        Public Function GetZipLicense() As String
            Return String.Empty
        End Function

    End Class

End Namespace
