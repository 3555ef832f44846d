' Stands in for the trading platform's market-data service: the data files it serves from (<PM_PLATFORM_ROOT>\MarketData).
Imports System.Globalization
Imports System.IO
Imports TradeStation.MarketData.Common
Imports TradeStation.MarketData.Common.Exceptions

Namespace TradeStation.MarketData.Interop.CAL

    ''' <summary>
    ''' Reads the service's data files (README, "Market data files") and computes bars from them.
    ''' </summary>
    Friend Module DataFiles

        ''' <summary>
        ''' The folder of the data files.
        ''' </summary>
        Friend ReadOnly Property Folder As String
            Get
                Return Path.Combine(TsShareNet.QuadaRoEnvironment.RootFolder, "MarketData")
            End Get
        End Property

        ''' <summary>
        ''' The comma-separated fields of each line of a file under Folder (none when it is missing);
        ''' blank lines and lines starting with # are skipped.
        ''' </summary>
        Friend Function ReadRows(ByVal theFile As String) As List(Of String())
            Dim rows As New List(Of String())
            Dim fileName As String = Path.Combine(Folder, theFile)
            If File.Exists(fileName) Then
                For Each line As String In File.ReadAllLines(fileName)
                    If line.Trim() <> "" AndAlso Not line.StartsWith("#") Then
                        rows.Add(line.Split(","c).Select(Function(f) f.Trim()).ToArray())
                    End If
                Next
            End If
            Return rows
        End Function

        ''' <summary>
        ''' The Symbols.csv row of a symbol (any case) among rows, or Nothing.
        ''' </summary>
        Friend Function FindSymbol(ByVal rows As List(Of String()), ByVal theSymbol As String) As String()
            Return rows.FirstOrDefault(Function(r) String.Equals(r(0), theSymbol, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' The Symbols.csv row of a symbol; an unknown symbol throws InvalidInstrumentException.
        ''' </summary>
        Friend Function SymbolRow(ByVal theSymbol As String) As String()
            Dim row As String() = FindSymbol(ReadRows("Symbols.csv"), theSymbol)
            If row Is Nothing Then
                Throw New InvalidInstrumentException(theSymbol & " is not a known symbol")
            End If
            Return row
        End Function

        ''' <summary>
        ''' A number written with a decimal point.
        ''' </summary>
        Friend Function Number(ByVal theText As String) As Decimal
            Return Decimal.Parse(theText, NumberStyles.Float, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A yyyy-MM-dd date, or a yyyy-MM-dd HH:mm:ss time in UTC.
        ''' </summary>
        Friend Function UtcTime(ByVal theText As String) As Date
            Return Date.ParseExact(theText, {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"}, CultureInfo.InvariantCulture,
                                   DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal)
        End Function

        ''' <summary>
        ''' The bars the criteria ask for, computed from Bars\&lt;symbol&gt;.csv: its lines from the
        ''' start to the end (an end at midnight reaches to the end of that day) and within the
        ''' sessions, grouped by interval lines (tick), interval minutes, day or week (from Sunday).
        ''' </summary>
        Friend Function Bars(ByVal theSymbol As String, ByVal criteria As BarQueryCriteria) As List(Of IntradayBar)
            Dim symbol As String = SymbolRow(theSymbol)(0)
            Dim lastTime As Date = If(criteria.EndTime.TimeOfDay = TimeSpan.Zero, criteria.EndTime.AddDays(1).AddTicks(-1), criteria.EndTime)
            Dim result As New List(Of IntradayBar)
            Dim bar As IntradayBar = Nothing
            Dim barKey As Long = -1
            Dim lineCount As Integer = 0
            Dim previousClose As Decimal = 0D
            For Each row As String() In ReadRows(Path.Combine("Bars", symbol & ".csv"))
                Dim time As Date = UtcTime(row(0))
                If time < criteria.StartTime OrElse time > lastTime OrElse Not InSessions(time, criteria.Sessions) Then
                    Continue For
                End If
                Dim key As Long
                Select Case criteria.Unit
                    Case ChartResolutionUnit.Tick
                        key = lineCount \ Math.Max(criteria.Interval, 1)
                    Case ChartResolutionUnit.Minute
                        key = time.Ticks \ TimeSpan.FromMinutes(Math.Max(criteria.Interval, 1)).Ticks
                    Case ChartResolutionUnit.Day
                        key = time.Date.Ticks
                    Case Else
                        key = time.Date.AddDays(-CInt(time.DayOfWeek)).Ticks
                End Select
                If bar Is Nothing OrElse key <> barKey Then
                    bar = New IntradayBar With {.Open = Number(row(1)), .High = Number(row(2)), .Low = Number(row(3))}
                    result.Add(bar)
                    barKey = key
                End If
                Dim close As Decimal = Number(row(4))
                Dim volume As Long = CLng(Number(row(5)))
                bar.TimeStamp = time
                bar.High = Math.Max(bar.High, Number(row(2)))
                bar.Low = Math.Min(bar.Low, Number(row(3)))
                bar.Close = close
                bar.TotalVolume += volume
                bar.OpenInterest = CLng(Number(row(6)))
                If close >= previousClose Then
                    bar.UpVolume += volume
                    bar.UpTicks += 1
                Else
                    bar.DownVolume += volume
                    bar.DownTicks += 1
                End If
                previousClose = close
                lineCount += 1
            Next
            Return result
        End Function

        ''' <summary>
        ''' Whether a UTC time lies in one of the sessions (Nothing: all), each running Duration
        ''' minutes from its Day, Hour and Minutes (UTC), end included.
        ''' </summary>
        Private Function InSessions(ByVal time As Date, ByVal theSessions As Sessions) As Boolean
            If theSessions Is Nothing Then
                Return True
            End If
            Const week As Integer = 7 * 24 * 60
            Dim minute As Integer = CInt(time.DayOfWeek) * 1440 + time.Hour * 60 + time.Minute
            For Each session As Session In theSessions
                Dim start As Integer = CInt(session.Day) * 1440 + session.Hour * 60 + session.Minutes
                If ((minute - start) Mod week + 2 * week) Mod week <= session.Duration Then
                    Return True
                End If
            Next
            Return False
        End Function

    End Module

End Namespace
