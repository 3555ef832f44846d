' Gives the partial dspUI class, derived from pmBase, a publicly settable DataTable.
Imports pmStruct

Partial Public Class dspUI
    Inherits pmBase

#Region "Public"
    Public Property Data As DataTable

#End Region

End Class
