Imports System.Drawing
Imports System.Windows.Forms

Namespace Global.pmMessageBoxes

    ''' <summary>
    ''' A small modal question box: a prompt and two buttons. ShowDialog returns Yes or No, or
    ''' Cancel when the box is closed or Escape is pressed.
    ''' </summary>
    Public Class YesNoBox
        Inherits Form

        Private mPrompt As Label
        Private mYes As Button
        Private mNo As Button

        ''' <summary>
        ''' Builds the box with its prompt, title and the texts of the Yes and No buttons.
        ''' </summary>
        Public Sub New(ByVal prompt As String, ByVal title As String, ByVal yesText As String, ByVal noText As String)
            Text = title
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            ShowInTaskbar = False
            ClientSize = New Size(360, 120)

            mPrompt = New Label With {.Text = prompt, .Location = New Point(12, 12), .Size = New Size(336, 60)}
            mYes = New Button With {.Text = yesText, .DialogResult = DialogResult.Yes, .Location = New Point(186, 84), .Size = New Size(75, 24)}
            mNo = New Button With {.Text = noText, .DialogResult = DialogResult.No, .Location = New Point(273, 84), .Size = New Size(75, 24)}
            Controls.AddRange(New Control() {mPrompt, mYes, mNo})
            AcceptButton = mYes
        End Sub

        ''' <summary>
        ''' Escape closes the box with Cancel.
        ''' </summary>
        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            If keyData = Keys.Escape Then
                DialogResult = DialogResult.Cancel
                Return True
            End If
            Return MyBase.ProcessDialogKey(keyData)
        End Function

    End Class

End Namespace
