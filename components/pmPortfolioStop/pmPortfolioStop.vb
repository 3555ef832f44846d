Imports pmInterface
Imports pmInterface.pmExData
Imports pmStruct.pmData

''' <summary>
''' A portfolio stop: its name, description and the one amount it takes.
''' </summary>
Public MustInherit Class PortfolioStopBase
    Implements IpmPortfolioStopCalculation

    Private ReadOnly mName As String
    Private ReadOnly mDescription As String
    Private ReadOnly mParameters As exParameterRecord()

    Protected Sub New(ByVal theName As String, ByVal theDescription As String, ByVal theParameter As String, ByVal theValue As String, ByVal theParameterDescription As String)
        mName = theName
        mDescription = theDescription
        mParameters = {New exParameterRecord With {.Name = theParameter, .PType = enumParamType.exNumeric, .Value = theValue, .Description = theParameterDescription}}
    End Sub

    ''' <summary>
    ''' Prepares the stop; nothing to set up.
    ''' </summary>
    Public Sub Initialize() Implements IpmPortfolioStopCalculation.Initialize
    End Sub

    ''' <summary>
    ''' Display name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IpmPortfolioStopCalculation.Name
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' Description.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IpmPortfolioStopCalculation.Description
        Get
            Return mDescription
        End Get
    End Property

    ''' <summary>
    ''' The stop's parameter with its default value.
    ''' </summary>
    Public ReadOnly Property ParameterList() As exParameterRecord() Implements IpmPortfolioStopCalculation.ParameterList
        Get
            Return mParameters
        End Get
    End Property

End Class

''' <summary>
''' Closes all positions until the next period once equity rises to the profit target.
''' </summary>
Public Class pmPortProfitTarget
    Inherits PortfolioStopBase

    Public Sub New()
        MyBase.New("Portfolio Profit Target", "If Equity increases to Profit Target, close all positions until next period", "ProfitTarget", "10000", "Profit Target")
    End Sub
End Class

''' <summary>
''' Closes all positions until the next period once equity falls to the stop loss.
''' </summary>
Public Class pmPortStopLoss
    Inherits PortfolioStopBase

    Public Sub New()
        MyBase.New("Portfolio Stop Loss", "If Equity decreases to Stop Loss, close all positions until next period", "StopLoss", "10000", "Stop Loss")
    End Sub
End Class

''' <summary>
''' Closes all positions until the next week once profit falls by a percentage from its peak.
''' </summary>
Public Class pmPortPercentTrailing
    Inherits PortfolioStopBase

    Public Sub New()
        MyBase.New("Portfolio Percent Trailing Stop", "If Portfolio Equity increases, close all positions until the next week if Profit falls from peak", "PercentTrailing", "10", "Percent fall of Profit from peak")
    End Sub
End Class
