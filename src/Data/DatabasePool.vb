' Keeps one process-wide cache of Database objects keyed by file name, created once by the shared
' constructor and reached through Instance. Lookups go through the default Item property, which
' returns a cached entry or opens a new one through CreateDatabase. A race between two creators is
' settled under the lock. All access to the dictionary is guarded by m_InternalLock. Dispose
' disposes every cached database.
Namespace Data

    Public Class DatabasePool : Implements IDisposable

#Region " Private Data Members "

        Private m_InternalLock As New Object

#End Region

#Region " DB File Name Constants "

        ''' <summary>
        ''' File names are joined to dspDirectoryMapper's database directory when the connection
        ''' string is built.
        ''' </summary>
        Public Const MainDB As String = "pmDB.sdf"
        Public Const ResultDBTemplate As String = "pmResultDBTemplate.sdf"

#End Region

#Region " Shared Data Members "

        Private Shared _instance As DatabasePool

#End Region

#Region " Member Data Members "

        ''' <summary>
        ''' Keys are the names exactly as passed, subfolder included; the default comparer is
        ''' case-sensitive, so "pmDB.sdf" and "PMDB.SDF" would open two entries.
        ''' </summary>
        Private m_MainDBCache As Dictionary(Of String, IPmDatabase) = Nothing

#End Region

#Region " Public Instance "

        Public Shared ReadOnly Property Instance() As DatabasePool
            Get
                Return _instance
            End Get
        End Property

#End Region

#Region " Public methods "

        ''' <summary>
        ''' Execution ID 42 maps to "Results\pexResultDB42.sdf", which is then looked up or opened
        ''' like any other name.
        ''' </summary>
        Public Function ResultDatabase(ByVal theExecutionID As Integer) As IPmDatabase

            Dim aDBName As String = GenerateResultDBName(theExecutionID)
            Return Me(aDBName)

        End Function

        ''' <summary>
        ''' The lookup is done under the lock, but the creation is done outside it, so a slow file
        ''' open does not hold up other lookups; CreateDatabase resolves any race that follows.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal theDBName As String) As IPmDatabase
            Get

                Dim aResult As IPmDatabase = Nothing

                SyncLock m_InternalLock
                    If m_MainDBCache.ContainsKey(theDBName) Then
                        aResult = m_MainDBCache.Item(theDBName)
                    End If
                End SyncLock

                If IsNothing(aResult) Then
                    aResult = CreateDatabase(theDBName)
                End If

                Return aResult

            End Get
        End Property

#End Region

#Region " Private methods "

        ''' <summary>
        ''' The runtime runs this once, before the first use of the type, so Instance is set before
        ''' any caller can read it.
        ''' </summary>
        Shared Sub New()
            _instance = New DatabasePool()
        End Sub

        Private Function GenerateResultDBName(ByVal theExecutionID As Integer) As String
            Return String.Format("Results\pexResultDB{0}.sdf", theExecutionID)
        End Function

        Private Function GenerateConnectionString(ByVal theDBFile As String) As String
            Dim aDBPath As String = IO.Path.Combine(dspDirectoryMapper.Instance().DatabaseFileDir, theDBFile)
            ' Max Database Size is in megabytes, so each file may grow to 2048 MB.
            Return "Data Source='" & aDBPath & "'; Max Database Size = 2048"
        End Function

        Private Sub New()

            MyBase.New()

            SyncLock m_InternalLock
                m_MainDBCache = New Dictionary(Of String, IPmDatabase)
            End SyncLock

        End Sub

        Private Function CreateDatabase(ByVal dbFile As String) As IPmDatabase

            Dim aResult As New Database()
            ' Connect opens the file before it is cached. If opening fails, nothing is added.
            ' If another thread cached dbFile first, that instance is returned and this one is closed.
            aResult.Connect(GenerateConnectionString(dbFile))

            Dim aCached As IPmDatabase = Nothing
            SyncLock m_InternalLock
                If Not m_MainDBCache.TryGetValue(dbFile, aCached) Then
                    m_MainDBCache.Add(dbFile, aResult)
                End If
            End SyncLock

            If Not IsNothing(aCached) Then
                aResult.Disconnect()
                aResult.Dispose()
                Return aCached
            End If

            Return aResult
        End Function

        ''' <summary>
        ''' Copies the keys first and then relocks for each entry, so other threads can use the
        ''' cache between checks. Idle connections are closed but kept in the cache, and their next
        ''' execute call reopens them.
        ''' </summary>
        Private Sub CloseUnusedDatabases()

            If Not (IsNothing(m_MainDBCache)) Then

                Dim aDBNames As List(Of String) = Nothing
                SyncLock m_InternalLock
                    aDBNames = New List(Of String)(m_MainDBCache.Keys)
                End SyncLock

                For Each aDBName As String In aDBNames
                    SyncLock m_InternalLock
                        Dim aDB As IPmDatabase = m_MainDBCache(aDBName)
                        ' A database last used 6 minutes ago gives 6 > 5 and is closed; one used 5
                        ' minutes ago stays open.
                        If (Now - aDB.LastAccessTime).TotalMinutes > 5 Then
                            aDB.Disconnect()
                        End If
                    End SyncLock
                Next

            End If

        End Sub

#End Region

#Region " IDisposable Support "
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Disposes each cached database once; the entries stay in the dictionary, and the flag
            ' makes later calls do nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    If Not (IsNothing(m_MainDBCache)) Then
                        For Each aDB As IPmDatabase In m_MainDBCache.Values
                            aDB.Dispose()
                        Next
                    End If
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
