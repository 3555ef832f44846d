Imports System.Windows.Forms

Namespace Global.pmMessageBoxes

    ''' <summary>
    ''' Shows the program's error, warning and information messages.
    ''' </summary>
    Public Class DialogMgr

        Private Shared mInstance As New DialogMgr()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The one instance.
        ''' </summary>
        Public Shared Function Instance() As DialogMgr
            Return mInstance
        End Function

        ''' <summary>
        ''' Shows an error message.
        ''' </summary>
        Public Sub ErrorBox(ByVal title As String, ByVal message As String)
            MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>
        ''' Shows a warning.
        ''' </summary>
        Public Sub WarningBox(ByVal title As String, ByVal message As String)
            MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

        ''' <summary>
        ''' Shows an information message.
        ''' </summary>
        Public Sub InfoBox(ByVal title As String, ByVal message As String)
            MessageBox.Show(message, title, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

    End Class

End Namespace
