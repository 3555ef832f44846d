' Declares a disposable database access contract: SQL text or prepared commands can be read
' through a reader callback, returned as a scalar or a named DataSet, or run as non-queries one at
' a time or as a sequence, with the last access time exposed.
Namespace Data
    Public Interface IPmDatabase
        Inherits IDisposable
        Sub Disconnect()
        Sub ExecuteReader([theSqlQuery] As String, [theAction] As Func(Of IDataReader, Boolean))
        Sub ExecuteReader([theCommand] As IDbCommand, [theAction] As Func(Of IDataReader, Boolean))
        Function ExecuteScalar([theSqlQuery] As String) As Object
        Function ExecuteScalar([theCommand] As IDbCommand) As Object
        Function ExecuteDataSet([theSqlQuery] As String, [theSetName] As String) As DataSet
        Function [ExecuteNonQuerySql]([theSqlStatement] As String) As Integer
        Function [ExecuteNonQueryCmd]([theCommand] As IDbCommand) As Integer
        Function [ExecuteNonQueryCmd](ByVal [theCommands] As IEnumerable(Of IDbCommand)) As Integer
        ReadOnly Property [LastAccessTime]() As DateTime
    End Interface
End Namespace
