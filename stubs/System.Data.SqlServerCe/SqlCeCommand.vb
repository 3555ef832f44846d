' Stands in for SQL Server Compact's command and parameters (System.Data.SqlServerCe), over SQLite.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    ''' <summary>One SQL statement in SQL CE's dialect, run on SQLite after SqlCeDialect rewrites it.</summary>
    Public Class SqlCeCommand
        Inherits DbCommand

        Private mConnection As SqlCeConnection
        Private mTransaction As SqlCeTransaction
        Private mParameters As New SqlCeParameterCollection()

        ''' <summary>An empty command.</summary>
        Public Sub New()
        End Sub

        ''' <summary>A command with the given text.</summary>
        Public Sub New(ByVal commandText As String)
            Me.CommandText = commandText
        End Sub

        ''' <summary>A command with the given text on a connection.</summary>
        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            Me.CommandText = commandText
            mConnection = connection
        End Sub

        ''' <summary>A command with the given text on a connection, in a transaction.</summary>
        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection, ByVal transaction As SqlCeTransaction)
            Me.New(commandText, connection)
            mTransaction = transaction
        End Sub

        ''' <summary>The statement text.</summary>
        Public Overrides Property CommandText As String = ""

        ''' <summary>Kept; the statement is not interrupted.</summary>
        Public Overrides Property CommandTimeout As Integer

        ''' <summary>Text; StoredProcedure fails at execution, as SQL CE has no procedures.</summary>
        Public Overrides Property CommandType As CommandType = CommandType.Text

        ''' <summary>Designer flag, kept.</summary>
        Public Overrides Property DesignTimeVisible As Boolean

        ''' <summary>Kept; not used.</summary>
        Public Overrides Property UpdatedRowSource As UpdateRowSource

        ''' <summary>The connection the command runs on.</summary>
        Public Shadows Property Connection As SqlCeConnection
            Get
                Return mConnection
            End Get
            Set(value As SqlCeConnection)
                mConnection = value
            End Set
        End Property

        ''' <summary>The parameters (@name) of the statement.</summary>
        Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        ''' <summary>The transaction the command belongs to.</summary>
        Public Shadows Property Transaction As SqlCeTransaction
            Get
                Return mTransaction
            End Get
            Set(value As SqlCeTransaction)
                mTransaction = value
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
            Set(value As DbConnection)
                mConnection = DirectCast(value, SqlCeConnection)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return mTransaction
            End Get
            Set(value As DbTransaction)
                mTransaction = DirectCast(value, SqlCeTransaction)
            End Set
        End Property

        ''' <summary>Runs the statement and returns the number of rows changed.</summary>
        Public Overrides Function ExecuteNonQuery() As Integer
            Using aCommand As SqliteCommand = CreateSqliteCommand()
                Try
                    Return aCommand.ExecuteNonQuery()
                Catch ex As SqliteException
                    Throw New SqlCeException(ex.Message, CInt(ex.ErrorCode))
                End Try
            End Using
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
        Public Overrides Function ExecuteScalar() As Object
            Using aReader As SqlCeDataReader = ExecuteReader()
                If aReader.Read() AndAlso aReader.FieldCount > 0 Then Return aReader.GetValue(0)
                Return Nothing
            End Using
        End Function

        ''' <summary>Runs the query and returns a reader over its rows.</summary>
        Public Shadows Function ExecuteReader() As SqlCeDataReader
            Return ExecuteReader(CommandBehavior.Default)
        End Function

        ''' <summary>Runs the query and returns a reader over its rows.</summary>
        Public Shadows Function ExecuteReader(ByVal behavior As CommandBehavior) As SqlCeDataReader
            Dim aCommand As SqliteCommand = CreateSqliteCommand()
            Try
                ' SQLite lays out a query's columns from the schema this connection read last; a read of the schema table
                ' first makes it load another connection's change, as SQL CE shows every open connection the current schema.
                Using aCheck As New SqliteCommand("SELECT 1 FROM sqlite_master LIMIT 1", mConnection.Sqlite)
                    aCheck.ExecuteScalar()
                End Using
                Return New SqlCeDataReader(aCommand, aCommand.ExecuteReader(behavior And Not CommandBehavior.CloseConnection),
                                           If((behavior And CommandBehavior.CloseConnection) <> 0, mConnection, Nothing))
            Catch ex As SqliteException
                aCommand.Dispose()
                Throw New SqlCeException(ex.Message, CInt(ex.ErrorCode))
            End Try
        End Function

        ''' <summary>Nothing to prepare.</summary>
        Public Overrides Sub Prepare()
        End Sub

        ''' <summary>Nothing to cancel.</summary>
        Public Overrides Sub Cancel()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlCeParameter()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return ExecuteReader(behavior)
        End Function

        ''' <summary>The SQLite command for this statement: text rewritten, parameters bound.</summary>
        Private Function CreateSqliteCommand() As SqliteCommand
            If mConnection Is Nothing OrElse mConnection.Sqlite Is Nothing Then
                Throw New InvalidOperationException("The command requires an open and available Connection. The connection's current state is Closed.")
            End If
            If CommandType <> CommandType.Text Then
                Throw New SqlCeException("SQL Server Compact does not support calls to stored procedures. [ " & CommandText & " ]", 25536)
            End If
            Dim aCommand As SqliteCommand = mConnection.Sqlite.CreateCommand()
            aCommand.CommandText = SqlCeDialect.Translate(CommandText)
            For Each aParameter As SqlCeParameter In mParameters
                Dim aName As String = aParameter.ParameterName
                If Not aName.StartsWith("@") Then aName = "@" & aName
                aCommand.Parameters.Add(New SqliteParameter(aName, SqlCeDialect.ToSqlite(aParameter)))
            Next
            Return aCommand
        End Function

    End Class

    ''' <summary>A named parameter of a SqlCeCommand.</summary>
    Public Class SqlCeParameter
        Inherits DbParameter

        Private mSqlDbType As SqlDbType?

        ''' <summary>An unnamed parameter.</summary>
        Public Sub New()
        End Sub

        ''' <summary>A parameter with a value; its type follows the value.</summary>
        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        ''' <summary>A typed parameter.</summary>
        Public Sub New(ByVal name As String, ByVal dataType As SqlDbType)
            ParameterName = name
            mSqlDbType = dataType
        End Sub

        ''' <summary>A typed parameter with a size.</summary>
        Public Sub New(ByVal name As String, ByVal dataType As SqlDbType, ByVal size As Integer)
            Me.New(name, dataType)
            Me.Size = size
        End Sub

        ''' <summary>The SQL type the value is converted to (NVarChar when none was given).</summary>
        Public Property SqlDbType As SqlDbType
            Get
                Return If(mSqlDbType, SqlDbType.NVarChar)
            End Get
            Set(value As SqlDbType)
                mSqlDbType = value
            End Set
        End Property

        ''' <summary>True when a SQL type was given.</summary>
        Friend ReadOnly Property HasSqlDbType As Boolean
            Get
                Return mSqlDbType.HasValue
            End Get
        End Property

        ''' <summary>Kept; the SQL type is SqlDbType.</summary>
        Public Overrides Property DbType As DbType = DbType.String

        ''' <summary>Input; output values are not returned.</summary>
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input

        ''' <summary>Kept.</summary>
        Public Overrides Property IsNullable As Boolean

        ''' <summary>The name (@name) used in the statement.</summary>
        Public Overrides Property ParameterName As String = ""

        ''' <summary>Kept.</summary>
        Public Overrides Property Size As Integer

        ''' <summary>Kept.</summary>
        Public Overrides Property SourceColumn As String = ""

        ''' <summary>Kept.</summary>
        Public Overrides Property SourceColumnNullMapping As Boolean

        ''' <summary>The value; Nothing and DBNull.Value are NULL.</summary>
        Public Overrides Property Value As Object

        ''' <summary>Forgets the SQL type.</summary>
        Public Overrides Sub ResetDbType()
            mSqlDbType = Nothing
        End Sub

    End Class

    ''' <summary>The parameters of a SqlCeCommand.</summary>
    Public Class SqlCeParameterCollection
        Inherits DbParameterCollection

        Private mItems As New List(Of SqlCeParameter)

        ''' <summary>The parameter at an index.</summary>
        Default Public Shadows Property Item(ByVal index As Integer) As SqlCeParameter
            Get
                Return mItems(index)
            End Get
            Set(value As SqlCeParameter)
                mItems(index) = value
            End Set
        End Property

        ''' <summary>The parameter with a name; throws when there is none.</summary>
        Default Public Shadows Property Item(ByVal parameterName As String) As SqlCeParameter
            Get
                Return mItems(IndexOfExisting(parameterName))
            End Get
            Set(value As SqlCeParameter)
                mItems(IndexOfExisting(parameterName)) = value
            End Set
        End Property

        ''' <summary>Adds a parameter and returns it.</summary>
        Public Overloads Function Add(ByVal value As SqlCeParameter) As SqlCeParameter
            mItems.Add(value)
            Return value
        End Function

        ''' <summary>Adds a typed parameter and returns it.</summary>
        Public Overloads Function Add(ByVal parameterName As String, ByVal type As SqlDbType) As SqlCeParameter
            Return Add(New SqlCeParameter(parameterName, type))
        End Function

        ''' <summary>Adds a typed parameter with a size and returns it.</summary>
        Public Overloads Function Add(ByVal parameterName As String, ByVal type As SqlDbType, ByVal size As Integer) As SqlCeParameter
            Return Add(New SqlCeParameter(parameterName, type, size))
        End Function

        ''' <summary>Adds a parameter with a value and returns it.</summary>
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlCeParameter
            Return Add(New SqlCeParameter(parameterName, value))
        End Function

        ''' <summary>Adds a SqlCeParameter and returns its index.</summary>
        Public Overrides Function Add(value As Object) As Integer
            mItems.Add(DirectCast(value, SqlCeParameter))
            Return mItems.Count - 1
        End Function

        ''' <summary>Adds each SqlCeParameter of the array.</summary>
        Public Overrides Sub AddRange(values As Array)
            For Each aValue As Object In values
                Add(aValue)
            Next
        End Sub

        ''' <summary>Removes all parameters.</summary>
        Public Overrides Sub Clear()
            mItems.Clear()
        End Sub

        ''' <summary>True when the parameter is in the collection.</summary>
        Public Overrides Function Contains(value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function

        ''' <summary>True when a parameter has the name.</summary>
        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        ''' <summary>Copies the parameters to an array.</summary>
        Public Overrides Sub CopyTo(array As Array, index As Integer)
            DirectCast(mItems, Collections.ICollection).CopyTo(array, index)
        End Sub

        ''' <summary>The number of parameters.</summary>
        Public Overrides ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        ''' <summary>The parameters in order.</summary>
        Public Overrides Function GetEnumerator() As Collections.IEnumerator
            Return mItems.GetEnumerator()
        End Function

        ''' <summary>The index of the parameter, or -1.</summary>
        Public Overrides Function IndexOf(value As Object) As Integer
            Return mItems.IndexOf(TryCast(value, SqlCeParameter))
        End Function

        ''' <summary>The index of the parameter with the name (any case), or -1.</summary>
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return mItems.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Inserts a parameter at an index.</summary>
        Public Overrides Sub Insert(index As Integer, value As Object)
            mItems.Insert(index, DirectCast(value, SqlCeParameter))
        End Sub

        ''' <summary>Removes the parameter.</summary>
        Public Overrides Sub Remove(value As Object)
            mItems.Remove(DirectCast(value, SqlCeParameter))
        End Sub

        ''' <summary>Removes the parameter at an index.</summary>
        Public Overrides Sub RemoveAt(index As Integer)
            mItems.RemoveAt(index)
        End Sub

        ''' <summary>Removes the parameter with the name; throws when there is none.</summary>
        Public Overrides Sub RemoveAt(parameterName As String)
            mItems.RemoveAt(IndexOfExisting(parameterName))
        End Sub

        ''' <summary>Lock object.</summary>
        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return mItems
            End Get
        End Property

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return mItems(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return mItems(IndexOfExisting(parameterName))
        End Function

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            mItems(index) = DirectCast(value, SqlCeParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            mItems(IndexOfExisting(parameterName)) = DirectCast(value, SqlCeParameter)
        End Sub

        Private Function IndexOfExisting(ByVal parameterName As String) As Integer
            Dim anIndex As Integer = IndexOf(parameterName)
            If anIndex < 0 Then
                Throw New IndexOutOfRangeException("An SqlCeParameter with ParameterName '" & parameterName & "' is not contained by this SqlCeParameterCollection.")
            End If
            Return anIndex
        End Function

    End Class

End Namespace
