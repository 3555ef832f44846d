Namespace Global.pmResources.My.Resources

    ''' <summary>
    ''' Helpers that turn values into display names.
    ''' </summary>
    Public Module modResource

        ''' <summary>
        ''' The name of a money-management type: the name of its enum member.
        ''' </summary>
        Public Function MMTypeName(ByVal mmType As [Enum]) As String
            Return mmType.ToString()
        End Function

    End Module

End Namespace
