' Stands in for the trading platform's strategy warehouse (PMWarehouseWrapper).
Namespace PMWarehouseWrapper

    ''' <summary>
    ''' One input of a strategy.
    ''' </summary>
    Public Class InputInfoM
        Public Property Name As String
        Public Property Type As String
        Public Property DefaultValue As String
    End Class

    ''' <summary>
    ''' A strategy of the warehouse.
    ''' </summary>
    Public Class StudyInfoM
        Public Property Name As String
        Public Property Notes As String
        Public Property DateString As String
        Public Property TimeString As String
        Public Property IsVerified As Boolean
        Public Property UsesOpenNextBar As Boolean
        Public Property IsBuy As Boolean
        Public Property IsSell As Boolean
        Public Property IsShort As Boolean
        Public Property IsCover As Boolean
        Public Property IsProtected As Boolean
        Public Property IsTokenOnly As Boolean
        Public Property InputInfo As IEnumerable(Of InputInfoM) = New List(Of InputInfoM)
    End Class

    ''' <summary>
    ''' The strategy warehouse (one per process).
    ''' </summary>
    Public Class WarehouseIf
        Implements IDisposable

        Private Shared mInstance As WarehouseIf

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The warehouse, opened on first use.
        ''' </summary>
        Public Shared ReadOnly Property Instance As WarehouseIf
            Get
                If mInstance Is Nothing Then
                    mInstance = New WarehouseIf
                End If
                Return mInstance
            End Get
        End Property

        ''' <summary>
        ''' The strategy of that name, or Nothing.
        ''' </summary>
        Public Function GetStrategyByName(name As String) As StudyInfoM
            Return getStrategies().FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' All strategies.
        ''' </summary>
        Public Function getStrategies() As IEnumerable(Of StudyInfoM)
            Return New List(Of StudyInfoM)
        End Function

        ''' <summary>
        ''' Reloads the strategy list.
        ''' </summary>
        Public Sub RefreshStrategyList()
        End Sub

        ''' <summary>
        ''' Closes the warehouse; the next Instance opens it again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            mInstance = Nothing
        End Sub
    End Class

End Namespace
