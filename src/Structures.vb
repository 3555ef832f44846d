''' <summary>
''' Shared enumerations and plain value structures used across the program: data kinds, a strategy
''' instance's verification status, commission and slippage settings, and flat records for
''' configuration entries, instrument lists and strategy instances.
''' </summary>
Public Enum enumDataType
    [Portfolio]
    [SystemGroup]
    [Strategy]
    [InstrumentList]
    [Instrument]
    [Analysis]
    [Optimization]
    [MonteCarlo]
    [WalkForward]
    [Price]
    [Orders]
    [TraceLog]
    [GeneticAlgorithm]
    [Correlation]
End Enum

''' <summary>
''' Values are numbered explicitly, so reordering the members keeps each status's integer value
''' unchanged wherever it is stored or compared as a number.
''' </summary>
Public Enum enumStrategyInstanceStatus
    [Verified] = 0
    [NotVerified] = 1
    [Missing] = 2
End Enum

Public Structure pcCommissions
    Public CommissionMethod As pmStruct.pmData.enumCommissionMethod
    Public Amount, Percent As Double
End Structure

Public Structure pcSlippage
    Public IsPerTrade As Boolean
    Public Amount As Double
End Structure

Public Structure ConfigRecord
    Public Name As String
    Public ConfigValue As String
End Structure

Public Structure InstrumentListRecord
    Public ID As Integer
    Public Name As String
    Public FullPath As String
    Public Modified As Date
    Public Type As Integer
    Public ComponentID As Integer
End Structure

Public Structure StrategyInstanceRecord
    Public ID As Integer
    Public Name As String
    Public Description As String
    Public Modified As Date
    Public StrategyID As Integer
    Public Ranged As Boolean
    Public MMType As Integer
    Public MMComponentID As Integer
    Public Status As enumStrategyInstanceStatus
End Structure
