Namespace Global.pmError.Exceptions

    ''' <summary>
    ''' A plug-in's DLL is not where its component record says.
    ''' </summary>
    Public Class DLLNameNotFoundException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>
    ''' A plug-in's DLL does not hold the class its component record names.
    ''' </summary>
    Public Class DLLNameInvalidException
        Inherits Exception

        Public Sub New(ByVal dllName As String)
            MyBase.New(dllName)
        End Sub
    End Class

End Namespace
