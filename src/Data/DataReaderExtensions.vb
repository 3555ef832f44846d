Imports System.Runtime.CompilerServices

Namespace Data

    ''' <summary>
    ''' Helpers on the readers that IPmDatabase hands to its callbacks.
    ''' </summary>
    Public Module DataReaderExtensions

        ''' <summary>
        ''' The value of the named column in the current row.
        ''' </summary>
        <Extension()>
        Public Function ReaderValue(ByVal theReader As IDataReader, ByVal theColumn As String) As Object
            Return theReader(theColumn)
        End Function

    End Module

End Namespace
