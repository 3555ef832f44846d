' Stands in for the trading platform's strategy warehouse (PMWarehouseWrapper).
Imports System.IO

Namespace PMWarehouseWrapper

    ''' <summary>
    ''' One input of a strategy.
    ''' </summary>
    Public Class InputInfoM
        Public Property Name As String
        Public Property Type As String
        Public Property DefaultValue As String
    End Class

    ''' <summary>
    ''' A strategy of the warehouse.
    ''' </summary>
    Public Class StudyInfoM
        Public Property Name As String
        Public Property Notes As String
        Public Property DateString As String
        Public Property TimeString As String
        Public Property IsVerified As Boolean
        Public Property UsesOpenNextBar As Boolean
        Public Property IsBuy As Boolean
        Public Property IsSell As Boolean
        Public Property IsShort As Boolean
        Public Property IsCover As Boolean
        Public Property IsProtected As Boolean
        Public Property IsTokenOnly As Boolean
        Public Property InputInfo As IEnumerable(Of InputInfoM) = New List(Of InputInfoM)
    End Class

    ''' <summary>
    ''' The strategy warehouse (one per process).
    ''' </summary>
    Public Class WarehouseIf
        Implements IDisposable

        Private Shared mInstance As WarehouseIf

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The warehouse, opened on first use.
        ''' </summary>
        Public Shared ReadOnly Property Instance As WarehouseIf
            Get
                If mInstance Is Nothing Then
                    mInstance = New WarehouseIf
                End If
                Return mInstance
            End Get
        End Property

        ''' <summary>
        ''' The strategy of that name, or Nothing.
        ''' </summary>
        Public Function GetStrategyByName(name As String) As StudyInfoM
            Return getStrategies().FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' All strategies: one file &lt;name&gt;.txt each in the platform's WarehouseData folder.
        ''' </summary>
        Public Function getStrategies() As IEnumerable(Of StudyInfoM)
            Dim studies As New List(Of StudyInfoM)
            Dim folder As String = TsShareNet.QuadaRoEnvironment.GetFolderPath(TsShareNet.SpecialFolder.WarehouseData)
            If Directory.Exists(folder) Then
                For Each fileName As String In Directory.GetFiles(folder, "*.txt").OrderBy(Function(f) f)
                    studies.Add(ReadStudy(fileName))
                Next
            End If
            Return studies
        End Function

        ''' <summary>
        ''' A strategy from its file's Key=Value lines: Date, Time, Flags (any of Verified,
        ''' UsesOpenNextBar, Buy, Sell, Short, Cover, Protected, TokenOnly), Input (name,type,default)
        ''' and Notes (one line each).
        ''' </summary>
        Private Shared Function ReadStudy(ByVal fileName As String) As StudyInfoM
            Dim study As New StudyInfoM With {.Name = Path.GetFileNameWithoutExtension(fileName)}
            Dim inputs As New List(Of InputInfoM)
            Dim notes As New List(Of String)
            Dim flags As New List(Of String)
            For Each line As String In File.ReadAllLines(fileName)
                Dim k As Integer = line.IndexOf("="c)
                If k < 0 Then
                    Continue For
                End If
                Dim value As String = line.Substring(k + 1).Trim()
                Select Case line.Substring(0, k).Trim()
                    Case "Date"
                        study.DateString = value
                    Case "Time"
                        study.TimeString = value
                    Case "Flags"
                        flags.AddRange(value.Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries))
                    Case "Input"
                        Dim parts As String() = value.Split({","c}, 3)
                        inputs.Add(New InputInfoM With {.Name = parts(0).Trim(), .Type = parts(1).Trim(), .DefaultValue = parts(2)})
                    Case "Notes"
                        notes.Add(value)
                End Select
            Next
            study.IsVerified = flags.Contains("Verified")
            study.UsesOpenNextBar = flags.Contains("UsesOpenNextBar")
            study.IsBuy = flags.Contains("Buy")
            study.IsSell = flags.Contains("Sell")
            study.IsShort = flags.Contains("Short")
            study.IsCover = flags.Contains("Cover")
            study.IsProtected = flags.Contains("Protected")
            study.IsTokenOnly = flags.Contains("TokenOnly")
            study.InputInfo = inputs
            study.Notes = String.Join(Environment.NewLine, notes)
            Return study
        End Function

        ''' <summary>
        ''' Reloads the strategy list.
        ''' </summary>
        Public Sub RefreshStrategyList()
        End Sub

        ''' <summary>
        ''' Closes the warehouse; the next Instance opens it again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            mInstance = Nothing
        End Sub
    End Class

End Namespace
