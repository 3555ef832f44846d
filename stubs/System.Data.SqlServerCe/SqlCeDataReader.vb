' Stands in for SQL Server Compact's data reader and data adapter (System.Data.SqlServerCe), over SQLite.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    ''' <summary>Reads the rows of a query, typed by the columns' declared SQL types as SQL CE types them.</summary>
    Public Class SqlCeDataReader
        Inherits DbDataReader

        Private mCommand As SqliteCommand
        Private mReader As SqliteDataReader
        Private mCloseConnection As SqlCeConnection
        Private mTypes() As Type

        Friend Sub New(ByVal theCommand As SqliteCommand, ByVal theReader As SqliteDataReader, ByVal theCloseConnection As SqlCeConnection)
            mCommand = theCommand
            mReader = theReader
            mCloseConnection = theCloseConnection
        End Sub

        ''' <summary>Moves to the next row; False after the last.</summary>
        Public Overrides Function Read() As Boolean
            Try
                Return mReader.Read()
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, CInt(ex.ErrorCode))
            End Try
        End Function

        ''' <summary>Closes the reader (and the connection if the command asked for it).</summary>
        Public Overrides Sub Close()
            If mReader.IsClosed Then Return
            mReader.Close()
            mCommand.Dispose()
            If mCloseConnection IsNot Nothing Then mCloseConnection.Close()
        End Sub

        ''' <summary>
        ''' The value of a column: int/INTEGER and untyped integers as Integer, bigint as Long, bit as Boolean,
        ''' datetime as Date, float as Double, real as Single, numeric/money as Decimal, text as String, image as Byte().
        ''' </summary>
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Dim aValue As Object = mReader.GetValue(ordinal)
            If TypeOf aValue Is Long AndAlso GetFieldType(ordinal) Is GetType(Integer) Then
                Dim aLong As Long = CLng(aValue)
                If aLong >= Integer.MinValue AndAlso aLong <= Integer.MaxValue Then Return CInt(aLong)
            End If
            Return aValue
        End Function

        ''' <summary>The .NET type of a column (see GetValue).</summary>
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            If mTypes Is Nothing Then ReDim mTypes(mReader.FieldCount - 1)
            If mTypes(ordinal) Is Nothing Then
                Dim aType As Type = mReader.GetFieldType(ordinal)
                If aType Is GetType(Long) AndAlso Not mReader.GetDataTypeName(ordinal).StartsWith("bigint", StringComparison.OrdinalIgnoreCase) Then
                    aType = GetType(Integer)
                End If
                mTypes(ordinal) = aType
            End If
            Return mTypes(ordinal)
        End Function

        ''' <summary>
        ''' The schema of the columns, with the types of GetFieldType. Like SQL CE without KeyInfo it reports no
        ''' keys, and text columns have no size limit (Mono cannot binary-serialize a DataSet whose columns have one).
        ''' </summary>
        Public Overrides Function GetSchemaTable() As DataTable
            Dim aTable As DataTable = mReader.GetSchemaTable()
            For Each aRow As DataRow In aTable.Rows
                aRow("DataType") = GetFieldType(CInt(aRow("ColumnOrdinal")))
                If aRow("DataType") Is GetType(String) Then aRow("ColumnSize") = -1
                aRow("IsKey") = False
                aRow("IsUnique") = False
            Next
            Return aTable
        End Function

        ''' <summary>The value of a column (see GetValue).</summary>
        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        ''' <summary>The value of the named column (see GetValue).</summary>
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        ''' <summary>Always 0 (no nesting).</summary>
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>The number of columns.</summary>
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return mReader.FieldCount
            End Get
        End Property

        ''' <summary>True when the query returned a row.</summary>
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return mReader.HasRows
            End Get
        End Property

        ''' <summary>True once closed.</summary>
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return mReader.IsClosed
            End Get
        End Property

        ''' <summary>Rows changed by the statement.</summary>
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return mReader.RecordsAffected
            End Get
        End Property

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(ordinal))
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(GetValue(ordinal))
        End Function

        ''' <summary>Reads bytes of a binary column.</summary>
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return mReader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Convert.ToChar(GetValue(ordinal))
        End Function

        ''' <summary>Reads characters of a text column.</summary>
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return mReader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        ''' <summary>The declared SQL type of a column.</summary>
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return mReader.GetDataTypeName(ordinal)
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return Convert.ToDateTime(GetValue(ordinal))
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(GetValue(ordinal))
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Convert.ToDouble(GetValue(ordinal))
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(GetValue(ordinal))
        End Function

        ''' <summary>The value as a Guid.</summary>
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return mReader.GetGuid(ordinal)
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(GetValue(ordinal))
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(GetValue(ordinal))
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(GetValue(ordinal))
        End Function

        ''' <summary>The name of a column.</summary>
        Public Overrides Function GetName(ordinal As Integer) As String
            Return mReader.GetName(ordinal)
        End Function

        ''' <summary>The index of the named column (any case).</summary>
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return mReader.GetOrdinal(name)
        End Function

        ''' <summary>The value converted to the getter's type.</summary>
        Public Overrides Function GetString(ordinal As Integer) As String
            Return Convert.ToString(GetValue(ordinal))
        End Function

        ''' <summary>Copies the row's values (see GetValue).</summary>
        Public Overrides Function GetValues(values() As Object) As Integer
            Dim aCount As Integer = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To aCount - 1
                values(i) = GetValue(i)
            Next
            Return aCount
        End Function

        ''' <summary>True when the value is NULL.</summary>
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return mReader.IsDBNull(ordinal)
        End Function

        ''' <summary>Moves to the next result set.</summary>
        Public Overrides Function NextResult() As Boolean
            mTypes = Nothing
            Return mReader.NextResult()
        End Function

        ''' <summary>The rows as DbDataRecords.</summary>
        Public Overrides Function GetEnumerator() As Collections.IEnumerator
            Return New DbEnumerator(Me)
        End Function

    End Class

    ''' <summary>Fills DataSets and DataTables from a SqlCeCommand.</summary>
    Public Class SqlCeDataAdapter
        Inherits DbDataAdapter

        ''' <summary>An adapter with no select command yet.</summary>
        Public Sub New()
        End Sub

        ''' <summary>An adapter for a select command.</summary>
        Public Sub New(ByVal selectCommand As SqlCeCommand)
            Me.SelectCommand = selectCommand
        End Sub

        ''' <summary>An adapter for a query on a connection.</summary>
        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As SqlCeConnection)
            Me.New(New SqlCeCommand(selectCommandText, selectConnection))
        End Sub

        ''' <summary>The query Fill runs.</summary>
        Public Shadows Property SelectCommand As SqlCeCommand
            Get
                Return DirectCast(MyBase.SelectCommand, SqlCeCommand)
            End Get
            Set(value As SqlCeCommand)
                MyBase.SelectCommand = value
            End Set
        End Property

    End Class

End Namespace
