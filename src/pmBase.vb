''' <summary>
''' Base of the UI data holders (dspUI).
''' </summary>
Public Class pmBase

End Class
