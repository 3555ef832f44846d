' Part of the dspExecution dataset provider: it appends text lines to a batch file, turns dates
' into query strings, and loads the trading instruments of every system group from the results
' database. The loader opens ResultsConnection, fills a DataSet table named "Instruments", and
' closes the connection in its Finally block, so the connection is closed whether the fill
' succeeds or throws.
Imports pmStruct
Imports pmInterface
Imports pmReports
Imports System.Data.SqlServerCe
Imports pmResources
Imports pmMessageBoxes
Imports System.ComponentModel

''' <summary>
''' Execution criteria and results dataset provider implementation class
''' </summary>
''' <remarks>This class extends the dspBase class.</remarks>
Partial Public Class dspExecution
    Inherits dspBase

    ''' <summary>
    ''' The explicit values keep Maximize at 0 and Minimize at 1 when the enum is converted to or
    ''' from Integer.
    ''' </summary>
    Public Enum OptType As Integer
        Maximize = 0
        Minimize = 1
    End Enum

    Public Delegate Sub SymbolProcessedEventHandler(ByVal symbol As String, ByVal current As Integer, ByVal total As Integer)

    ''' <summary>
    ''' Appends strbars as one line to the batch file and passes any error on to the caller,
    ''' so the caller learns whether the write happened.
    ''' </summary>
    Private Sub WriteExecutionSysGrpBarFileFromString(ByVal sSysGrpBarBatchFile As String, ByVal strbars As String)
        ' FreeFile hands out a file number not in use; Append mode creates the file if it is
        ' missing and otherwise adds to its end.
        Dim intFile As Integer = FreeFile()
        FileOpen(intFile, sSysGrpBarBatchFile, OpenMode.Append)
        Try
            PrintLine(intFile, strbars)
        Finally
            FileClose(intFile)
        End Try
    End Sub

    '**********************************************************************************************************************
    '* Function to create  date for database queries using date time value
    '**********************************************************************************************************************
    Public Function xSqlDateStr(ByVal dt As Date) As String
        ' The plain ToString follows the current culture's date and time format.
        Return (dt.ToString())
    End Function

    Public Function SqlDateStr(ByVal dt As Date) As String
        ' HH gives a 24-hour clock, so 3:05:09 PM is written as 15:05:09 with no AM/PM marker.
        Return (dt.ToString("yyyy-MM-dd HH:mm:ss"))
    End Function

#Region " Section devoted to Volume Management "

    Public Function loadTradingInstrumentsDS() As DataSet

        Dim cmdstr As String
        Dim qry As SqlCeCommand
        Dim tempDS As DataSet
        Dim resultsInstrumentAdapter As SqlCeDataAdapter

        ' The inner joins drop any trading instrument that lacks a matching price, instrument or
        ' group row. ti.SystemGroupID is aliased Expr1 because sg.SystemGroupID already uses that
        ' column name.
        cmdstr = "SELECT     sg.SystemGroupID, sg.SGName, sg.DataCompression, sg.BarInterval, sg.TradingOrder, sg.RankingComponentID, sg.RankingCompression, " & _
                 " sg.RankingMinuteBars, sg.RankingCalcCompression, sg.RankingCalcMinuteBars, sg.RankingFilterMethod, sg.RankingFilterLimit, sg.AssetClass, " & _
                 " ti.SystemGroupID AS Expr1, ti.SystemGroupTradingInstIDX, ti.PriceID, p.PriceIDX, i.InstrumentId, i.Symbol, i.SymbolRoot, i.Description, i.Exchange, " & _
                 " i.InstrumentCategory, i.AssetClass, i.PointValue, i.MinMove, i.Margin, i.MarginType, i.InvestmentType, i.BaseCurrency, i.CommissionAmount, " & _
                 " i.CommissionBasisPoints, i.SlippageTickMove, i.SlippageBasisPoints, i.ConversionRateID, i.SessionStartTime, i.SessionEndTime " & _
                 " FROM         SystemGroupTradingInstruments AS ti INNER JOIN" & _
                 "       SystemGroupPrices AS p ON p.SystemGroupID = ti.SystemGroupID AND p.PriceID = ti.PriceID INNER JOIN" & _
                 "       Instrument AS i ON i.InstrumentId = p.InstrumentID INNER JOIN" & _
                 "       SystemGroups AS sg ON sg.SystemGroupID = ti.SystemGroupID "

        tempDS = New DataSet
        Try

            ResultsConnection.Open()

            qry = New SqlCeCommand(cmdstr, ResultsConnection)

            resultsInstrumentAdapter = New SqlCeDataAdapter()

            resultsInstrumentAdapter.SelectCommand = qry
            resultsInstrumentAdapter.Fill(tempDS, "Instruments")
            qry.Dispose()
            ' The Finally block still runs before the DataSet is returned.
            Return tempDS
        Catch exp As System.Exception
            ' Throw with no argument rethrows the exception and keeps its original stack trace.
            Throw
        Finally
            CloseResultsConnection()
        End Try

    End Function
#End Region

End Class
