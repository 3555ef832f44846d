Option Strict Off
Option Explicit On
Imports System
'!!! DO NOT USE pmError.dll IN THIS CLASS CAN CREATE CIRCULAR REFERENCE TO PMDATA
'!!! AND WILL NOT BUILD -- USE PEX... LOGGER SO WILL NOT CREATE CIRCULAR REFERENCES
Public Class Base
    Implements IDisposable

    ' *******************************************************
    ' DESC: Dispose base class.
    ' *******************************************************
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Derived classes release their resources in the Dispose(Boolean) override;
        ' SuppressFinalize then skips finalization for this object.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Called with True from Dispose; overrides should call this base version last.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    End Sub

End Class
