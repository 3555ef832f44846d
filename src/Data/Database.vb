' Wraps one SQL Server Compact connection behind IPmDatabase and runs every command on it one at a
' time, serialized by a private lock object. Connect must come first, because every execute method
' reads the connection's state directly. Each execute call takes the lock, stamps LastAccessTime,
' reopens the connection if it is closed, runs its command, and on failure writes the command text
' and message to PexErrorLog before rethrowing. Disconnect only closes the connection, so the next
' call can reopen it. Dispose releases the connection for good.
Imports pmError

Namespace Data

    Friend Class Database
        Implements IPmDatabase

#Region " Private Data Members "

        ''' <summary>
        ''' Created by Connect and set to Nothing by Dispose; shared by every command this instance
        ''' runs.
        ''' </summary>
        Private m_Connection As System.Data.SqlServerCe.SqlCeConnection
        ''' <summary>
        ''' Held around every state check, open and command execution, so two threads never drive
        ''' the connection at once.
        ''' </summary>
        Private m_InternalLock As New Object
        ''' <summary>
        ''' Starts at construction time and is refreshed by each execute call; DatabasePool compares
        ''' it with Now to close idle connections.
        ''' </summary>
        Private m_LastAccessTime As DateTime = Now

#End Region

#Region " Lifetime methods "

        ''' <summary>
        ''' Builds a fresh connection object from the string and opens it under the lock; a bad path
        ''' or string makes Open throw straight to the caller.
        ''' </summary>
        Public Sub Connect(ByVal theConnectionString As String)

            m_Connection = New System.Data.SqlServerCe.SqlCeConnection
            m_Connection.ConnectionString = theConnectionString

            SyncLock m_InternalLock
                With m_Connection
                    Select Case .State
                        ' Only Closed and Connecting lead to Open; any other state leaves the
                        ' connection as it is.
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With
            End SyncLock
        End Sub

        ''' <summary>
        ''' Closes but keeps the connection object, so a later execute call reopens it through its
        ''' state check; before Connect or after Dispose the Nothing test makes this do nothing.
        ''' </summary>
        Public Sub Disconnect() Implements IPmDatabase.Disconnect

            SyncLock m_InternalLock
                If Not (IsNothing(m_Connection)) AndAlso m_Connection.State <> ConnectionState.Closed Then
                    m_Connection.Close()
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Hands out the underlying connection directly; anything done through it runs outside
        ''' m_InternalLock.
        ''' </summary>
        Public ReadOnly Property Connection() As System.Data.IDbConnection
            Get
                Return m_Connection
            End Get
        End Property

        Public ReadOnly Property LastAccessTime() As DateTime Implements IPmDatabase.LastAccessTime
            Get
                Return m_LastAccessTime
            End Get
        End Property

#End Region

#Region " IPmDatabase "

        ''' <summary>
        ''' Returns the first column of the first row, or Nothing when the query yields no rows;
        ''' Nothing, empty or whitespace-only text is rejected before the lock is taken.
        ''' </summary>
        Public Function ExecuteScalar(ByVal theSqlQuery As String) As Object Implements IPmDatabase.ExecuteScalar

            Dim aResult As Object

            If String.IsNullOrWhiteSpace(theSqlQuery) Then
                Throw New ArgumentException("theSqlQuery is Nothing")
            End If

            SyncLock m_InternalLock
                ' Stamped before the open and the query, so a call that then fails still counts as
                ' recent use.
                m_LastAccessTime = Now
                With m_Connection
                    Select Case .State
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With
                Try
                    ' Using disposes the command even when ExecuteScalar throws.
                    Using aCommand As New System.Data.SqlServerCe.SqlCeCommand(theSqlQuery, m_Connection)
                        aResult = aCommand.ExecuteScalar()
                    End Using
                Catch ex As Exception
                    PexErrorLog.Write("ExecuteReader: caught an exception while running the query: " & theSqlQuery)
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    ' A bare Throw rethrows the original exception with its stack trace after
                    ' logging.
                    Throw
                End Try

            End SyncLock

            Return aResult
        End Function

        ''' <summary>
        ''' Points the caller's command at this connection, replacing any it had; the caller keeps
        ''' ownership of the command and disposes it.
        ''' </summary>
        Public Function ExecuteScalar(ByVal theCommand As IDbCommand) As Object Implements IPmDatabase.ExecuteScalar
            Dim aResult As Object

            If IsNothing(theCommand) Then
                Throw New ArgumentException("theSqlCommand argument is Nothing")
            End If

            SyncLock m_InternalLock
                m_LastAccessTime = Now
                With m_Connection
                    Select Case .State
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With
                Try
                    ' The assignment sits inside Try, so a failure while attaching the connection
                    ' is logged as well.
                    theCommand.Connection = m_Connection
                    aResult = theCommand.ExecuteScalar()
                Catch ex As Exception
                    PexErrorLog.Write("ExecuteReader: caught an exception while running the query: " & theCommand.CommandText)
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    Throw
                End Try

            End SyncLock

            Return aResult

        End Function

        ''' <summary>
        ''' Fills a new DataSet from the query; with a set name the table gets that name, otherwise
        ''' the adapter's default name, "Table".
        ''' </summary>
        Public Function ExecuteDataSet(ByVal theSqlQuery As String, ByVal theSetName As String) As System.Data.DataSet Implements IPmDatabase.ExecuteDataSet

            Dim aResult As DataSet

            If String.IsNullOrWhiteSpace(theSqlQuery) Then
                Throw New ArgumentException("theSqlQuery is Nothing")
            End If

            SyncLock m_InternalLock
                m_LastAccessTime = Now
                With m_Connection
                    Select Case .State
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With
                Try
                    Using aCommand As New System.Data.SqlServerCe.SqlCeCommand(theSqlQuery, m_Connection)
                        Dim aData As New DataSet
                        Dim aDataAdapter As New System.Data.SqlServerCe.SqlCeDataAdapter(aCommand)
                        ' Only Nothing or "" fall back to the default; a whitespace name such as "
                        ' " is passed on as the table name.
                        If Not String.IsNullOrEmpty(theSetName) Then
                            aDataAdapter.Fill(aData, theSetName)
                        Else
                            aDataAdapter.Fill(aData)
                        End If
                        aResult = aData
                    End Using
                Catch ex As Exception
                    PexErrorLog.Write("ExecuteReader: caught an exception while running the query: " & theSqlQuery)
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    Throw
                End Try

            End SyncLock

            Return aResult

        End Function


        ''' <summary>
        ''' Builds a command without a connection and hands it to the IDbCommand overload, which
        ''' attaches m_Connection. That overload takes the same lock again; Monitor locks are
        ''' reentrant on one thread, so it does not block. An error there is logged by both
        ''' overloads before it reaches the caller.
        ''' </summary>
        Public Sub ExecuteReader(ByVal theSqlQuery As String, ByVal theAction As Func(Of System.Data.IDataReader, Boolean)) Implements IPmDatabase.ExecuteReader

            If String.IsNullOrWhiteSpace(theSqlQuery) Then
                Throw New ArgumentException("theSqlQuery is Nothing")
            ElseIf IsNothing(theAction) Then
                Throw New ArgumentException("theAction is Nothing")
            End If

            SyncLock m_InternalLock
                Try
                    Using aCommand As New System.Data.SqlServerCe.SqlCeCommand(theSqlQuery)
                        Me.ExecuteReader(aCommand, theAction)
                    End Using
                Catch ex As Exception
                    PexErrorLog.Write("The Action ExecuteReader: caught an exception while running the query: " & theSqlQuery)
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    Throw
                End Try

            End SyncLock

        End Sub

        ''' <summary>
        ''' Streams the result rows to theAction one at a time while the lock is held; returning
        ''' False from theAction stops the reading early.
        ''' </summary>
        Public Sub ExecuteReader(ByVal theCommand As IDbCommand, ByVal theAction As Func(Of System.Data.IDataReader, Boolean)) Implements IPmDatabase.ExecuteReader

            ' This stamp runs outside the lock and before the argument checks, so even a rejected
            ' call moves LastAccessTime.
            m_LastAccessTime = Now
            If IsNothing(theCommand) Then
                Throw New ArgumentException("theCommand is Nothing")
            ElseIf IsNothing(theAction) Then
                Throw New ArgumentException("theAction is Nothing")
            End If

            SyncLock m_InternalLock
                m_LastAccessTime = Now
                With m_Connection
                    Select Case .State
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With
                Try
                    theCommand.Connection = m_Connection
                    Using aReader As IDataReader = theCommand.ExecuteReader()
                        ' AndAlso keeps theAction from running once Read returns False. If
                        ' theAction returns True for two rows and False on the third, exactly
                        ' three rows are read.
                        While aReader.Read() AndAlso theAction.Invoke(aReader)
                            'loop, actions run in datareader
                        End While
                    End Using
                Catch ex As Exception
                    PexErrorLog.Write("ExecuteReader: caught an exception while running the query: " & theCommand.CommandText)
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    Throw
                End Try

            End SyncLock

        End Sub

        ''' <summary>
        ''' Returns ExecuteNonQuery's count of affected rows; by ADO.NET convention this is -1 for
        ''' statements that are not UPDATE, INSERT or DELETE.
        ''' </summary>
        Public Function ExecuteNonQuerySql(ByVal theSqlStatement As String) As Integer Implements IPmDatabase.ExecuteNonQuerySql

            Dim aResult As Integer = 0

            If String.IsNullOrWhiteSpace(theSqlStatement) Then
                Throw New ArgumentException("theSqlStatement is Nothing")
            End If

            SyncLock m_InternalLock
                m_LastAccessTime = Now
                With m_Connection
                    Select Case .State
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With

                Try
                    Using aCommand As New System.Data.SqlServerCe.SqlCeCommand(theSqlStatement, m_Connection)
                        aResult = aCommand.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    PexErrorLog.Write("ExecuteNonQuerySql: caught an exception while running the query: " & theSqlStatement)
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    Throw
                End Try

            End SyncLock

            Return aResult

        End Function


        Public Function ExecuteNonQueryCmd(ByVal theCommand As IDbCommand) As Integer Implements IPmDatabase.ExecuteNonQueryCmd

            Dim aResult As Integer = 0

            If IsNothing(theCommand) Then
                Throw New ArgumentException("theCommand is Nothing")
            End If

            SyncLock m_InternalLock
                m_LastAccessTime = Now
                With m_Connection
                    Select Case .State
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With
                ' This assignment is outside Try, so a failure here reaches the caller without a
                ' log entry.
                theCommand.Connection = m_Connection

                Try
                    aResult = theCommand.ExecuteNonQuery()
                Catch ex As Exception
                    PexErrorLog.Write("ExecuteNonQueryCmd: caught an exception while running the command: " & theCommand.CommandText)
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    Throw
                End Try

            End SyncLock

            Return aResult

        End Function

        ''' <summary>
        ''' Runs the commands in sequence and sums their counts. Counts of 3, 0 and 2 return 5,
        ''' counts of 2 and -1 return 1, and an empty sequence returns 0. No transaction is begun
        ''' here, so commands that ran before a failing one stay applied.
        ''' </summary>
        Public Function ExecuteNonQueryCmd(ByVal theCommands As IEnumerable(Of IDbCommand)) As Integer Implements IPmDatabase.ExecuteNonQueryCmd

            Dim aResult As Integer = 0

            If IsNothing(theCommands) Then
                Throw New ArgumentException("theCommands is Nothing")
            End If

            SyncLock m_InternalLock
                m_LastAccessTime = Now
                With m_Connection
                    Select Case .State
                        Case ConnectionState.Closed, ConnectionState.Connecting
                            .Open()
                    End Select
                End With

                Try
                    For Each aCommand As IDbCommand In theCommands
                        aCommand.Connection = m_Connection
                        aResult = aResult + aCommand.ExecuteNonQuery()
                    Next
                Catch ex As Exception
                    PexErrorLog.Write("ExecuteNonQueryCmd: caught an exception while running the command")
                    PexErrorLog.Write(("  Exception Details: " & ex.Message))
                    Throw
                End Try

            End SyncLock

            Return aResult

        End Function

#End Region

#Region " IDisposable Support "
        ''' <summary>
        ''' Set by the first Dispose so that repeated calls skip the cleanup.
        ''' </summary>
        Private disposedValue As Boolean = False        ' To detect redundant calls

        ''' <summary>
        ''' The connection is disposed and cleared only when disposing is True; the flag is set
        ''' either way.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If Not (IsNothing(m_Connection)) Then
                        m_Connection.Dispose()
                        m_Connection = Nothing
                    End If
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IPmDatabase.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region


    End Class

End Namespace
