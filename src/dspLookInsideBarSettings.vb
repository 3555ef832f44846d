' Holds the look-inside-bar settings of a strategy group: an enabled flag, a compression and a
' resolution. They are stored as key/value rows in StrategyGroup_Config and come from dspConfig
' when defaults are needed. Load reads the rows back, Save rewrites them after Delete, and
' ToString formats them from resource strings. Trim fits the stored interval to a given
' compression and resolution through the Adjust helpers. Those helpers use FindClosestDivisor to
' pick the largest value not above the current resolution that divides a target count evenly.
Imports System.Data.SqlServerCe
Imports pmStruct.BaseTypes
Imports pmStruct.pmData
Imports pmResources

Public Class dspLookInsideBarSettings
    Implements ICloneable

    Private m_IsEnabled As Boolean = False
    ''' <summary>
    ''' A new instance means daily with resolution 1, the same values GetDefaultDaily uses for these
    ''' two fields.
    ''' </summary>
    Private m_Compression As enumCompressionTypes = enumCompressionTypes.eDaily
    Private m_Resolution As Integer = 1

    Public Sub New()
    End Sub
    Public Sub New(ByVal isEnabled As Boolean, ByVal theCompression As enumCompressionTypes, ByVal theResolution As Integer)
        m_IsEnabled = isEnabled
        m_Compression = theCompression
        m_Resolution = theResolution

    End Sub

    ''' <summary>
    ''' Each adjust helper may change both the compression and the resolution. eTickByTick, eWeekly
    ''' and any other compression leave the settings untouched.
    ''' </summary>
    Public Sub Trim(ByVal theCompression As enumCompressionTypes, ByVal theResolution As Integer)
        If theCompression = enumCompressionTypes.eDaily Then
            Me.AdjustLIBToDailyInterval()
        ElseIf theCompression = enumCompressionTypes.eMinute Then
            Me.AdjustToIntradayMinutesInterval(theResolution)
        ElseIf theCompression = enumCompressionTypes.eSecond Then
            Me.AdjustToIntradaySecondsInterval(theResolution)
        ElseIf (theCompression = enumCompressionTypes.eTickByTick) Then
        ElseIf (theCompression = enumCompressionTypes.eWeekly) Then
        End If

    End Sub
    Public Overrides Function ToString() As String
        ' Case Else covers eDaily and every other compression, such as eTickByTick or eWeekly, so
        ' all of them show the daily text.
        Select Case Compression
            Case enumCompressionTypes.eMinute
                Return String.Format(pmResources.Properties.Resources.STR_LIB_RESOLUTION_MINUTES, m_Resolution)
            Case enumCompressionTypes.eSecond
                Return String.Format(pmResources.Properties.Resources.STR_LIB_RESOLUTION_SECONDS, m_Resolution)
            Case enumCompressionTypes.eTick
                Return String.Format(pmResources.Properties.Resources.STR_LIB_RESOLUTION_TICKS, m_Resolution)
            Case Else
                Return pmResources.Properties.Resources.STR_LIB_RESOLUTION_DAILY
        End Select

    End Function

#Region "ICloneable Interface"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New dspLookInsideBarSettings(m_IsEnabled, m_Compression, m_Resolution)
    End Function
#End Region

#Region "Properties"
    Public Property IsEnabled() As Boolean
        Get
            Return m_IsEnabled
        End Get
        Set(ByVal value As Boolean)
            m_IsEnabled = value
        End Set
    End Property
    Public Property Compression() As enumCompressionTypes
        Get
            Return m_Compression
        End Get
        Set(ByVal value As enumCompressionTypes)
            m_Compression = value
        End Set
    End Property
    Public Property Resolution() As Integer
        Get
            Return m_Resolution
        End Get
        Set(ByVal value As Integer)
            m_Resolution = value
        End Set
    End Property
#End Region

#Region "Methods"
    Public Sub Load(ByVal theStrategyID As Integer, ByVal connection As SqlCeConnection)
        ' The group id is appended as an integer and the key list matches the five keys the
        ' DataView overload, Save and Delete use.
        Dim Sql As New System.Text.StringBuilder("SELECT * FROM StrategyGroup_Config Where StrategyGroupID =")
        Sql.Append(Convert.ToString(theStrategyID))
        Sql.Append(" AND ConfigKey IN ('EnableLookInsideBar', 'LookInsideBarInterval', 'LookInsideBarTickCount', 'LookInsideBarSecondCount', 'LookInsideBarMinuteCount')")
        ' The connection is opened and closed here only if it was closed on entry, so a caller's
        ' open connection stays open.
        Dim sqlOpened As Boolean = (connection.State = ConnectionState.Open)

        Try
            If Not sqlOpened Then connection.Open()

            Using adapter As New SqlCeDataAdapter(Sql.ToString(), connection)
                Dim table As New DataTable()
                adapter.Fill(table)
                Me.Load(theStrategyID, table.DefaultView)
            End Using

        Finally
            If Not sqlOpened Then connection.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Rows for other group ids and rows with an empty key or value are skipped. Convert.ToBoolean
    ''' and Convert.ToInt32 throw on values they cannot parse.
    ''' </summary>
    Public Sub Load(ByVal theStrategyGroupID As Integer, ByVal theStrategyGroupConfigView As DataView)
        Dim parm, val As String
        For Each aDataRowView As DataRowView In theStrategyGroupConfigView
            If (Convert.ToInt32(aDataRowView("StrategyGroupID")) = theStrategyGroupID) Then
                parm = Convert.ToString(aDataRowView("ConfigKey"))
                val = Convert.ToString(aDataRowView("ConfigValue"))

                If Not String.IsNullOrEmpty(parm) AndAlso Not String.IsNullOrEmpty(val) Then
                    Select Case parm
                        Case "EnableLookInsideBar"
                            Me.m_IsEnabled = Convert.ToBoolean(val)
                        Case "LookInsideBarInterval"
                            m_Compression = dspConverter.ToLIBCompressionType(val)
                        ' A count is taken only if m_Compression already matches when the row is
                        ' read. So a count row that comes before the LookInsideBarInterval row is
                        ' compared against the previous compression.
                        Case "LookInsideBarMinuteCount"
                            If (m_Compression = enumCompressionTypes.eMinute) Then m_Resolution = Convert.ToInt32(val)
                        Case "LookInsideBarTickCount"
                            If (m_Compression = enumCompressionTypes.eTick) Then m_Resolution = Convert.ToInt32(val)
                        Case "LookInsideBarSecondCount"
                            If (m_Compression = enumCompressionTypes.eSecond) Then m_Resolution = Convert.ToInt32(val)
                    End Select

                End If
            End If
        Next

    End Sub
    Public Sub Save(ByVal theStrategyID As Integer, ByVal connection As SqlCeConnection)
        Dim sqlOpened As Boolean = (connection.State = ConnectionState.Open)
        Dim cmdString As String = "Insert into StrategyGroup_Config (StrategyGroupID, ConfigKey, ConfigValue) " _
                                  & "Values (@StrategyGroupID,@ConfKey,@ConfVal)"
        Try
            If Not sqlOpened Then connection.Open()
            ' Deleting the five keys first means each key is inserted at most once for the group.
            Me.Delete(theStrategyID, connection)

            ' One command is reused for every insert, so only the parameter values change between
            ' ExecuteNonQuery calls.
            Using command As SqlCeCommand = New SqlCeCommand(cmdString, connection)
                command.Parameters.Add("@StrategyGroupID", SqlDbType.Int)
                command.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50)
                command.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200)
                command.CommandType = CommandType.Text

                command.Parameters("@StrategyGroupID").Value = theStrategyID
                command.Parameters("@ConfKey").Value = "EnableLookInsideBar"
                ' The Boolean is bound to an NVarChar parameter, which gives the string form that
                ' Load later passes to Convert.ToBoolean.
                command.Parameters("@ConfVal").Value = Me.m_IsEnabled
                command.ExecuteNonQuery()

                command.Parameters("@StrategyGroupID").Value = theStrategyID
                command.Parameters("@ConfKey").Value = "LookInsideBarInterval"
                command.Parameters("@ConfVal").Value = dspConverter.ToLIBIntervalString(Me.m_Compression)
                command.ExecuteNonQuery()

                ' Daily settings store no count row, and Load then leaves the resolution at its
                ' current value.
                If (Compression <> enumCompressionTypes.eDaily) Then
                    Select Case (Compression)
                        Case enumCompressionTypes.eMinute
                            command.Parameters("@ConfKey").Value = "LookInsideBarMinuteCount"
                        Case enumCompressionTypes.eSecond
                            command.Parameters("@ConfKey").Value = "LookInsideBarSecondCount"
                        Case enumCompressionTypes.eTick
                            command.Parameters("@ConfKey").Value = "LookInsideBarTickCount"
                    End Select
                    command.Parameters("@StrategyGroupID").Value = theStrategyID
                    command.Parameters("@ConfVal").Value = Me.m_Resolution
                    command.ExecuteNonQuery()
                End If

            End Using

        Finally
            If Not sqlOpened Then connection.Close()
        End Try

    End Sub
    Public Sub Delete(ByVal theStrategyId As Integer, ByVal connection As SqlCeConnection)
        ' Only the five look-inside-bar keys are removed, so other config rows of the same group
        ' survive.
        Dim cmdQuery As String = "Delete from StrategyGroup_Config Where StrategyGroupID =" + theStrategyId.ToString()
        cmdQuery += " AND ConfigKey IN ('EnableLookInsideBar', 'LookInsideBarInterval', 'LookInsideBarTickCount', 'LookInsideBarSecondCount', 'LookInsideBarMinuteCount')"
        Dim sqlOpened As Boolean = (connection.State = ConnectionState.Open)

        Try
            If Not sqlOpened Then connection.Open()
            Using deleteCommand As SqlCeCommand = New SqlCeCommand(cmdQuery, connection)
                deleteCommand.ExecuteNonQuery()
            End Using
        Finally
            If Not sqlOpened Then connection.Close()
        End Try
    End Sub
#End Region

#Region "Class Api"
    ''' <summary>
    ''' Compares the three fields directly, and both arguments must be instances.
    ''' </summary>
    Public Shared Function IsEqual(ByVal value1 As dspLookInsideBarSettings, ByVal value2 As dspLookInsideBarSettings) As Boolean
        Return value1.m_IsEnabled = value2.m_IsEnabled _
               AndAlso value1.m_Compression = value2.m_Compression _
               AndAlso value1.m_Resolution = value2.m_Resolution
    End Function
    Public Shared Function GetDefault() As dspLookInsideBarSettings
        ' A value other than the three named intervals falls through to the daily defaults.
        Dim defaultCompression As String = Convert.ToString((New dspConfig).GetInfoValue("LookInsideBarInterval"))
        Select Case (defaultCompression)
            Case "LookInsideBarMinute"
                Return dspLookInsideBarSettings.GetDefaultMinutes()
            Case "LookInsideBarSecond"
                Return dspLookInsideBarSettings.GetDefaultSeconds()
            Case "LookInsideBarTick"
                Return dspLookInsideBarSettings.GetDefaultTicks()
            Case Else
                Return dspLookInsideBarSettings.GetDefaultDaily()
        End Select
    End Function
    Public Shared Function GetDefaultDaily() As dspLookInsideBarSettings
        Dim defaultInfo As New dspConfig
        ' Daily always gets resolution 1, and only the enabled flag comes from configuration.
        Return New dspLookInsideBarSettings With {.m_IsEnabled = Convert.ToBoolean(defaultInfo.GetInfoValue("EnableLookInsideBar")), .m_Compression = enumCompressionTypes.eDaily, .m_Resolution = 1}
    End Function
    Public Shared Function GetDefaultMinutes() As dspLookInsideBarSettings
        Dim defaultInfo As New dspConfig
        ' The minute, second and tick variants read their resolution from the matching count key
        ' and convert it with Convert.ToInt32.
        Return New dspLookInsideBarSettings With {.m_IsEnabled = Convert.ToBoolean(defaultInfo.GetInfoValue("EnableLookInsideBar")), .m_Compression = enumCompressionTypes.eMinute, .m_Resolution = Convert.ToInt32(defaultInfo.GetInfoValue("LookInsideBarMinuteCount"))}
    End Function
    Public Shared Function GetDefaultSeconds() As dspLookInsideBarSettings
        Dim defaultInfo As New dspConfig
        Return New dspLookInsideBarSettings With {.m_IsEnabled = Convert.ToBoolean(defaultInfo.GetInfoValue("EnableLookInsideBar")), .m_Compression = enumCompressionTypes.eSecond, .m_Resolution = Convert.ToInt32(defaultInfo.GetInfoValue("LookInsideBarSecondCount"))}
    End Function
    Public Shared Function GetDefaultTicks() As dspLookInsideBarSettings
        Dim defaultInfo As New dspConfig
        Return New dspLookInsideBarSettings With {.m_IsEnabled = Convert.ToBoolean(defaultInfo.GetInfoValue("EnableLookInsideBar")), .m_Compression = enumCompressionTypes.eTick, .m_Resolution = Convert.ToInt32(defaultInfo.GetInfoValue("LookInsideBarTickCount"))}
    End Function
#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Daily becomes 60-minute bars, and minute or second resolutions are moved down to a divisor
    ''' of 1440 or 86400. For example, minute 50 gives 48 and minute 45 stays 45. Tick settings are
    ''' unchanged.
    ''' </summary>
    Private Sub AdjustLIBToDailyInterval()
        If Me.m_Compression = enumCompressionTypes.eDaily Then
            Me.m_Compression = enumCompressionTypes.eMinute
            Me.m_Resolution = 60
        ElseIf Me.m_Compression = enumCompressionTypes.eMinute Then
            Dim newResolution As Integer = FindClosestDivisor(1440, Me.m_Resolution)
            Me.m_Resolution = newResolution
        ElseIf Me.m_Compression = enumCompressionTypes.eSecond Then
            Dim newResolution As Integer = FindClosestDivisor(86400, Me.m_Resolution)
            Me.m_Resolution = newResolution
        End If
    End Sub
    ''' <summary>
    ''' For example, with theMinutes 5 and minute resolution 7, FindClosestDivisor(5, 7) returns 1.
    ''' A second resolution is fitted to theMinutes times 60.
    ''' </summary>
    Private Sub AdjustToIntradayMinutesInterval(ByVal theMinutes As Integer)
        If Me.m_Compression = enumCompressionTypes.eDaily Then
            Me.m_Compression = enumCompressionTypes.eMinute
            Me.m_Resolution = FindClosestDivisor(theMinutes, Me.m_Resolution)
        ElseIf Me.m_Compression = enumCompressionTypes.eMinute Then
            Dim newResolution As Integer = FindClosestDivisor(theMinutes, Me.m_Resolution)
            Me.m_Resolution = newResolution
        ElseIf Me.m_Compression = enumCompressionTypes.eSecond Then
            Dim newResolution As Integer = FindClosestDivisor(theMinutes * 60, Me.m_Resolution)
            Me.m_Resolution = newResolution
        End If
    End Sub
    Private Sub AdjustToIntradaySecondsInterval(ByVal theSeconds As Integer)
        ' Daily or minute settings collapse to one-second bars rather than being converted, and
        ' tick settings are left alone.
        If (Me.m_Compression = enumCompressionTypes.eDaily OrElse Me.m_Compression = enumCompressionTypes.eMinute) Then
            Me.m_Compression = enumCompressionTypes.eSecond
            Me.m_Resolution = 1
        ElseIf (Me.m_Compression = enumCompressionTypes.eSecond) Then
            Dim newResolution As Integer = FindClosestDivisor(theSeconds, Me.m_Resolution)
            Me.m_Resolution = newResolution
        End If
    End Sub
    ''' <summary>
    ''' Scans n from 2 up to the square root, as rounded by Convert.ToInt32, and returns number \ n
    ''' for the first factor found. For example, 1440 gives 720 and 15 gives 5. Primes and values
    ''' below 4, such as 5 or 2, give 1 because no factor is found.
    ''' </summary>
    Private Shared Function Divisor(ByVal number As Integer) As Integer
        Dim u As Integer = System.Convert.ToInt32(Math.Sqrt(number))
        For n As Integer = 2 To u
            If (number Mod n = 0) Then
                Return number \ n
            End If
        Next
        Return 1
    End Function
    Private Shared Function FindClosestDivisor(ByVal theDivisible As Integer, ByVal theDivisor As Integer) As Integer
        ' A resolution above the target is lowered to target minus one. For example, (30, 45)
        ' becomes 29, then Divisor(30) is 15, and 15 is returned.
        If (theDivisor > theDivisible) Then theDivisor = theDivisible - 1
        If (theDivisor > 1) Then
            Dim greatestDowndivisor As Integer = Divisor(theDivisible)
            ' Any request above the largest proper divisor is capped to it. For example, (60, 60)
            ' returns 30, so the target itself is never returned.
            If (theDivisor > greatestDowndivisor) Then
                Return greatestDowndivisor
            End If

            ' Walks down to the first exact divisor and stops at 1 at worst. For example, (1440,
            ' 100) tries 100, 99, 98 and 97 before returning 96.
            Do While ((theDivisible Mod theDivisor <> 0) AndAlso theDivisor > 1)
                theDivisor -= 1
            Loop
            Return theDivisor
        Else
            ' A resolution of 1, 0 or a negative value always gives 1.
            Return 1
        End If
    End Function
#End Region


End Class
