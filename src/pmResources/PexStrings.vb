Namespace Global.pmResources

    ''' <summary>
    ''' Shared constants of the program.
    ''' </summary>
    Public NotInheritable Class PexStrings

        ''' <summary>
        ''' The Integer stored in the database for True.
        ''' </summary>
        Public Const TRUE_INTEGER As Integer = 1

        ''' <summary>
        ''' The Integer stored in the database for False.
        ''' </summary>
        Public Const FALSE_INTEGER As Integer = 0

        Private Sub New()
        End Sub

    End Class

End Namespace
