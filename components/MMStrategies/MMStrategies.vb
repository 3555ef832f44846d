Imports pmInterface
Imports pmInterface.pmExData
Imports pmStruct.pmData

''' <summary>
''' A money manager: its name, description and numeric parameters.
''' </summary>
Public MustInherit Class MoneyManagerBase
    Implements IpmMoneyManagement

    Private ReadOnly mName As String
    Private ReadOnly mDescr As String
    Private ReadOnly mParameters As exParameterRecord()

    ''' <summary>
    ''' theParameters holds name, default value and description for each parameter in turn.
    ''' </summary>
    Protected Sub New(ByVal theName As String, ByVal theDescr As String, ParamArray theParameters As String())
        mName = theName
        mDescr = theDescr
        ReDim mParameters(theParameters.Length \ 3 - 1)
        For i As Integer = 0 To mParameters.Length - 1
            mParameters(i) = New exParameterRecord With {.Name = theParameters(3 * i), .PType = enumParamType.exNumeric, .Value = theParameters(3 * i + 1), .Description = theParameters(3 * i + 2)}
        Next
    End Sub

    ''' <summary>
    ''' Prepares the manager; nothing to set up.
    ''' </summary>
    Public Sub Initialize(ByVal id As Integer) Implements IpmMoneyManagement.Initialize
    End Sub

    ''' <summary>
    ''' Display name.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IpmMoneyManagement.Name
        Get
            Return mName
        End Get
    End Property

    ''' <summary>
    ''' Description.
    ''' </summary>
    Public ReadOnly Property Descr() As String Implements IpmMoneyManagement.Descr
        Get
            Return mDescr
        End Get
    End Property

    ''' <summary>
    ''' The parameters with their current values.
    ''' </summary>
    Public ReadOnly Property ParameterList() As exParameterRecord() Implements IpmMoneyManagement.ParameterList
        Get
            Return mParameters
        End Get
    End Property

    ''' <summary>
    ''' Sets the value of the parameter of that name (case ignored).
    ''' </summary>
    Public Sub SetParameterValue(ByVal name As String, ByVal value As String) Implements IpmMoneyManagement.SetParameterValue
        For i As Integer = 0 To mParameters.Length - 1
            If String.Compare(mParameters(i).Name, name, True) = 0 Then mParameters(i).Value = value
        Next
    End Sub

End Class

''' <summary>
''' Buys a quantity for each amount of equity.
''' </summary>
Public Class FixedContractPerAmountMoneyManager
    Inherits MoneyManagerBase

    Public Sub New()
        MyBase.New("Quantity per Amount", "Purchase a specified quantity per each amount of equity",
                   "Quantity", "1", "Quantity to purchase", "Amount", "10000", "Amount of equity per quantity")
    End Sub
End Class

''' <summary>
''' Sizes a position as a fixed amount of its market value.
''' </summary>
Public Class FixedAmountByMarketValueMoneyManager
    Inherits MoneyManagerBase

    Public Sub New()
        MyBase.New("Fixed Amount by Market Value", "Calculate number of contract based on a Fixed Amount by Market Value",
                   "FixedAmount", "10000", "Fixed Amount by Market Value")
    End Sub
End Class

''' <summary>
''' Sizes a position as a fixed amount of its margin.
''' </summary>
Public Class FixedAmountWithMarginMoneyManager
    Inherits MoneyManagerBase

    Public Sub New()
        MyBase.New("Fixed Amount with Margin", "Calculate number of contract based on a Fixed Amount with Margin",
                   "FixedAmount", "10000", "Fixed Amount with Margin")
    End Sub
End Class
