''' <summary>
''' Builds a delete-confirmation message naming the item being deleted and the parent record that
''' references it. Message asks the parent provider for its type and for the parent's name by ID
''' each time it is read, so the provider must be set.
''' </summary>
Public Class DependencyDeletionException

    Inherits Exception

    Private mProvider As dspBase = Nothing
    Private mName As String = ""
    Private mParentId As Integer

    Public Sub New(ByVal myname As String, ByVal parentProvider As dspBase, ByVal parentId As Integer)
        mName = myname
        mProvider = parentProvider
        mParentId = parentId
    End Sub

    Public Overrides ReadOnly Property Message() As String
        Get
            Select Case mProvider.Type
                Case "Execution"
            End Select
            Return mName & " is referenced by " & mProvider.Type & " """ & mProvider.DetailName(mParentId) & """.  Are you sure you want to delete?"

        End Get
    End Property

End Class
