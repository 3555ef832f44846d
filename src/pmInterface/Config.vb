Namespace Global.pmInterface.Config

    ''' <summary>
    ''' Interface constants.
    ''' </summary>
    Public NotInheritable Class pmIF
        ''' <summary>Strategy-group asset class: futures.</summary>
        Public Const iASSET_CLASS_FUTURES As Integer = 1
        ''' <summary>Strategy-group asset class: forex.</summary>
        Public Const iASSET_CLASS_FOREX As Integer = 2
        ''' <summary>Strategy-group asset class: stocks.</summary>
        Public Const iASSET_CLASS_STOCKS As Integer = 3

        Private Sub New()
        End Sub
    End Class

End Namespace
