' Saves a finished analysis and its result data to two SQL Server Compact databases. Add first
' updates the existing Analysis row in pmDB.sdf. It then inserts a matching row, with the same ID,
' into the result database for the record's execution. Unless mSaveAnalysisRecordOnly is set, it
' goes on to write the equity curve, positions, settings, runup, drawdown, orders, activities,
' result tables and trace logs, all keyed by that ID. SaveResults is raised with a stage name
' before each stage, and the delete-then-insert helpers shown here let a repeated save replace
' earlier rows instead of adding to them.
#Region "Imports..."
Imports System.IO
Imports System.Math
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Data.SqlServerCe
Imports System.Xml
Imports pmData = pmStruct.pmData
Imports pmCalc = pmStruct.pmCalc
Imports pmError
Imports pmDateFuncs = pmStruct.pmDateFuncs
Imports pmXmlFuncs = pmStruct.pmXmlFuncs
Imports pmDataSetProviders.Data
#End Region

Partial Public Class dspAnalysis
	Inherits dspBase

#Region "Add Analysis..."

	''' <summary>
	''' Works in two stages, each in its own Try. The first stage is an UPDATE keyed on ID, so the
	''' Analysis row must already exist in pmDB.sdf; with no matching ID the statement changes
	''' nothing. If the first stage fails, the exception is rethrown and the result database is
	''' never touched. The Finally of the second stage disconnects the result database whether that
	''' stage succeeds or fails.
	''' </summary>
	Public Sub Add(ByVal theAnalysisRecord As pmData.AnalysisRecord)
		RaiseEvent SaveResults("Main Analysis")
		PexErrorLog.Write("dspAnalysis.Add()")
		' The ID is captured once and used as the key for every result-database row written below.
		Dim aID As Integer = theAnalysisRecord.ID

		PexErrorLog.Write("dspAnalysis.Add() - Set parameters")
		' The list is built once and added to both the main-database UPDATE and the
		' result-database INSERT, so both rows receive the same values.
		Dim parms As New List(Of SqlCeParameter)
		parms.Add(New SqlCeParameter("@aID", theAnalysisRecord.ID))
		parms.Add(New SqlCeParameter("@Name", LimitedString(theAnalysisRecord.Name, 250)))
		parms.Add(New SqlCeParameter("@ExecutionID", theAnalysisRecord.ExecutionID))
		parms.Add(New SqlCeParameter("@TotalReturn", theAnalysisRecord.TotalReturn))
		parms.Add(New SqlCeParameter("@NumTrades", theAnalysisRecord.NumTrades))
		parms.Add(New SqlCeParameter("@AvgTrade", theAnalysisRecord.AvgTrade))
		parms.Add(New SqlCeParameter("@AvgDrawdown", theAnalysisRecord.AvgDrawdown))
		parms.Add(New SqlCeParameter("@MaxDrawdown", theAnalysisRecord.MaxDrawdown))
		parms.Add(New SqlCeParameter("@Description", LimitedString(theAnalysisRecord.Description, 200)))
		parms.Add(New SqlCeParameter("@Parms", LimitedString(theAnalysisRecord.Parameters, 4000)))
		parms.Add(New SqlCeParameter("@MMParms", LimitedString(theAnalysisRecord.MMParameters, 4000)))
		' SQL float columns cannot hold NaN or infinity, so such a Sharpe value is sent as a typed
		' NULL parameter instead; for example, Double.PositiveInfinity is stored as NULL, while
		' 1.25 is stored as 1.25.
		If (Double.IsInfinity(theAnalysisRecord.Sharpe) Or Double.IsNaN(theAnalysisRecord.Sharpe)) Then
			Dim parm As New SqlCeParameter("@Sharpe", SqlDbType.Float)
			parm.IsNullable = True
			parm.Value = DBNull.Value
			parms.Add(parm)
		Else
			parms.Add(New SqlCeParameter("@Sharpe", theAnalysisRecord.Sharpe))
		End If
		' Same NaN and infinity to NULL rule as Sharpe, applied to the K-ratio.
		If (Double.IsInfinity(theAnalysisRecord.Kratio) Or Double.IsNaN(theAnalysisRecord.Kratio)) Then
			Dim parm As New SqlCeParameter("@KRatio", SqlDbType.Float)
			parm.IsNullable = True
			parm.Value = DBNull.Value
			parms.Add(parm)
		Else
			parms.Add(New SqlCeParameter("@KRatio", theAnalysisRecord.Kratio))
		End If
		' Date.MinValue acts as the "no date" marker and becomes NULL, since year 1 is below the
		' range of the SQL datetime type.
		If theAnalysisRecord.LastBarDate = Date.MinValue Then
			Dim parm As New SqlCeParameter("@LastBarDate", SqlDbType.DateTime)
			parm.IsNullable = True
			parm.Value = DBNull.Value
			parms.Add(parm)
		Else
			parms.Add(New SqlCeParameter("@LastBarDate", theAnalysisRecord.LastBarDate))
		End If

		' The log records the raw record values, so NaN, Infinity or 01/01/0001 can appear here
		' even where NULL was sent.
		PexErrorLog.write("dspAnalysis.Add() - Parameters set")
		PexErrorLog.write("  -- @aID=" & theAnalysisRecord.ID.ToString())
		PexErrorLog.write("  -- @Name=" & LimitedString(theAnalysisRecord.Name, 250))
		PexErrorLog.write("  -- @ExecutionID=" & theAnalysisRecord.ExecutionID)
		PexErrorLog.write("  -- @TotalReturn=" & theAnalysisRecord.TotalReturn.ToString())
		PexErrorLog.write("  -- @NumTrades=" & theAnalysisRecord.NumTrades.ToString())
		PexErrorLog.write("  -- @AvgTrade=" & theAnalysisRecord.AvgTrade.ToString())
		PexErrorLog.write("  -- @AvgDrawdown=" & theAnalysisRecord.AvgDrawdown.ToString())
		PexErrorLog.write("  -- @MaxDrawdown=" & theAnalysisRecord.MaxDrawdown.ToString())
		PexErrorLog.write("  -- @Description=" & LimitedString(theAnalysisRecord.Description, 200))
		PexErrorLog.write("  -- @Parms=" & LimitedString(theAnalysisRecord.Parameters, 4000).ToString())
		PexErrorLog.write("  -- @MMParms=" & LimitedString(theAnalysisRecord.MMParameters, 4000).ToString())
		PexErrorLog.write("  -- @Sharpe=" & theAnalysisRecord.Sharpe.ToString())
		PexErrorLog.write("  -- @KRatio=" & theAnalysisRecord.Kratio.ToString())
		PexErrorLog.write("  -- @LastBarDate=" & theAnalysisRecord.LastBarDate.ToShortDateString())
		Try
			Using cmd As New SqlCeCommand
				PexErrorLog.write("dspAnalysis.Add() - Update Sql (UPDATE Analysis SET Modified = GetDate(), [Name]=@Name,ExecutionID=@ExecutionID,TotalReturn=@TotalReturn,NumTrades=@NumTrades,AvgTrade=@AvgTrade,AvgDrawdown=@AvgDrawdown,MaxDrawdown=@MaxDrawdown,Sharpe=@Sharpe,KRatio=@KRatio,Description=@Description,Parameters=@Parms,MMParameters=@MMParms,LastBarDate=@LastBarDate WHERE ID = @aID)")

				cmd.CommandText = "UPDATE Analysis SET Modified = GetDate(), [Name]=@Name,ExecutionID=@ExecutionID,TotalReturn=@TotalReturn,NumTrades=@NumTrades,AvgTrade=@AvgTrade,AvgDrawdown=@AvgDrawdown,MaxDrawdown=@MaxDrawdown,Sharpe=@Sharpe,KRatio=@KRatio,Description=@Description,Parameters=@Parms,MMParameters=@MMParms,LastBarDate=@LastBarDate WHERE ID = @aID"
				PexErrorLog.write("dspAnalysis.Add() - Add Parameters List")
				cmd.Parameters.AddRange(parms.ToArray())
				PexErrorLog.write("dspAnalysis.Add() - Send Update")
				DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
			End Using
			PexErrorLog.write("dspAnalysis.Add() - Update analysis complete")
			' In VB, Nothing compares equal to "", so a null or empty CustomResultName skips this
			' update. The name is cut with Math.Min so shorter names are kept whole: a
			' 30-character name gives Substring(0, 30), and a 150-character name gives its first
			' 100 characters.
			If theAnalysisRecord.CustomResultName <> "" Then
				PexErrorLog.write("dspAnalysis.Add() - Update custom result")
				Using cmd As New SqlCeCommand("UPDATE Analysis Set CustomResultName=@CustomResultName,CustomResult=@CustomResult WHERE ID=@AnalysisID", Connection)
					cmd.Parameters.Add("@CustomResultName", SqlDbType.NVarChar, 100).Value = theAnalysisRecord.CustomResultName.Substring(0, Math.Min(100, theAnalysisRecord.CustomResultName.Length))
					cmd.Parameters.Add("@CustomResult", SqlDbType.Float).Value = theAnalysisRecord.CustomResult
					cmd.Parameters.Add("@AnalysisID", SqlDbType.Int).Value = theAnalysisRecord.ID
					DatabasePool.Instance("pmDB.sdf").ExecuteNonQueryCmd(cmd)
				End Using
				PexErrorLog.write("dspAnalysis.Add() - Update custom result complete")
			End If

		Catch ex As Exception
			' Wraps the failure in DatabaseOperationFailedException after logging the ID and the
			' full exception.
			PexErrorLog.Write("Save Analysis: Exception while updating the DB For AnalysisID = " & Convert.ToString(theAnalysisRecord.ID))
			PexErrorLog.write(ex)
			Throw New DatabaseOperationFailedException("Unable to save Analysis Record: ", ex.Message)
		End Try

		' Second stage: this copy goes to the result database selected by the record's
		' ExecutionID, not to pmDB.sdf.
		RaiseEvent SaveResults("Result Analysis")
		PexErrorLog.Write("dspAnalysis.Add() - Insert to result db")
		Try
               ' This is an INSERT rather than an UPDATE, and it writes the same ID as the main
               ' row, so the two databases share the key. The statement names its key @ID, which
               ' is not in the shared list, so it is added separately below.
               Dim sql As String = "INSERT INTO Analysis (ID,Modified,[Name],ExecutionID,TotalReturn,NumTrades,AvgTrade,AvgDrawdown,MaxDrawdown,Sharpe,KRatio,Description,Parameters,MMParameters,LastBarDate)" &
                 "VALUES (@ID, GetDate(),@Name,@ExecutionID,@TotalReturn,@NumTrades,@AvgTrade,@AvgDrawdown,@MaxDrawdown,@Sharpe,@KRatio,@Description,@Parms,@MMParms,@LastBarDate);"
               Using cmd As New SqlCeCommand
                   cmd.CommandText = sql
                   cmd.Parameters.AddRange(parms.ToArray())
                   cmd.Parameters.Add("@ID", SqlDbType.Int).Value = aID
                   DatabasePool.Instance.ResultDatabase(theAnalysisRecord.ExecutionID).ExecuteNonQueryCmd(cmd)
               End Using
               PexErrorLog.Write("dspAnalysis.Add() - Insert to result db complete")

               ' The custom result is written to the result database under the same
               ' Nothing-or-empty rule as the main-database update.
               If theAnalysisRecord.CustomResultName <> "" Then
                   PexErrorLog.Write("dspAnalysis.Add() - Update custom result in result db")
                   Using cmd As New SqlCeCommand("Update Analysis Set CustomResultName=@CustomResultName,CustomResult=@CustomResult where ID=@AnalysisID")
                       cmd.Parameters.Add("@CustomResultName", SqlDbType.NVarChar, 100).Value = theAnalysisRecord.CustomResultName
                       cmd.Parameters.Add("@CustomResult", SqlDbType.Float).Value = theAnalysisRecord.CustomResult
                       cmd.Parameters.Add("@AnalysisID", SqlDbType.Int).Value = aID
                       DatabasePool.Instance.ResultDatabase(theAnalysisRecord.ExecutionID).ExecuteNonQueryCmd(cmd)
                   End Using
                   PexErrorLog.write("dspAnalysis.Add() - Update custom result in result db complete")
               End If

               ' When mSaveAnalysisRecordOnly is set, only the Analysis row is written and every
               ' detail stage below is skipped.
               If Not mSaveAnalysisRecordOnly Then

				PexErrorLog.write("dspAnalysis.Add() - add trades")
				RaiseEvent SaveResults("Trades")

				PexErrorLog.write("dspAnalysis.Add() - add equity curve")
				RaiseEvent SaveResults("Equity Curve")
				PexErrorLog.write("dspAnalysis.Add() - saveEquityCurveStream")
				saveEquityCurveStream(aID, 1, 0)

				PexErrorLog.write("dspAnalysis.Add() - save positions")
				RaiseEvent SaveResults("Positions")
				SavePositions(aID)

				PexErrorLog.write("dspAnalysis.Add() - save settings")
				RaiseEvent SaveResults("Settings")
				' Settings are stored as one serialized XML table in ResultsTables under the name
				' "Settings", not as one row per setting.
				SaveResultsTables(aID, "Settings", tblSettings)

				PexErrorLog.write("dspAnalysis.Add() - save runup")
				RaiseEvent SaveResults("Runup")
				SaveRunup(aID)

				PexErrorLog.write("dspAnalysis.Add() - save drawdown")
				RaiseEvent SaveResults("Drawdown")
				SaveDrawdown(aID)

				PexErrorLog.write("dspAnalysis.Add() - save orders")
				RaiseEvent SaveResults("Orders")
				SaveOrders(aID)

				PexErrorLog.write("dspAnalysis.Add() - save activities")
				RaiseEvent SaveResults("Activities")
				SaveActivities(aID)

				PexErrorLog.write("dspAnalysis.Add() - save equity results")
				RaiseEvent SaveResults("Equity Results")
				SaveResultsTables(aID, "EquityResults", tblEqResults)

				PexErrorLog.write("dspAnalysis.Add() - save trade results")
				RaiseEvent SaveResults("Trade Results")
				SaveResultsTables(aID, "TradeResults", tblTradeResult)

				PexErrorLog.write("dspAnalysis.Add() - save summary")
				RaiseEvent SaveResults("Summary")
				SaveResultsTables(aID, "Summary", tblSummary)

				RaiseEvent SaveResults("TraceLog")
				PexErrorLog.write("dspAnalysis.Add() - save trace log")
                   ' Each of the four trace-log kinds is saved by its own call under the same
                   ' analysis ID.
                   saveTraceLogMemoryStream(aID, 1, pmData.enumTraceLogType.TRADELOG)
                   saveTraceLogMemoryStream(aID, 1, pmData.enumTraceLogType.WARNINGLOG)
                   saveTraceLogMemoryStream(aID, 1, pmData.enumTraceLogType.ERRORLOG)
                   saveTraceLogMemoryStream(aID, 1, pmData.enumTraceLogType.TRACELOG)
                   PexErrorLog.Write("dspAnalysis.Add() - save complete")
               End If
		Catch ex As Exception
			' Logs the message and the stack trace before rethrowing, because the new Exception
			' keeps only the message text.
			PexErrorLog.Write("Save Analysis: Error updating Results DB - " & ex.Message)
			PexErrorLog.write("========== Stack Trace of Save ============")
			PexErrorLog.write(ex.StackTrace)
			PexErrorLog.write("===========================================")
			Throw New Exception("Unable to save Results Analysis Record: " & ex.Message)
		Finally
			' Ensure a disconnect has been issued
			DatabasePool.Instance.ResultDatabase(theAnalysisRecord.ExecutionId).Disconnect()
		End Try
	End Sub

	''' <summary>
	''' The helpers below pick the result database through the ExecutionId member, not the record
	''' passed to Add, so ExecutionId must name the same execution as the record's ExecutionID.
	''' Otherwise rows land in a different database from the Analysis row.
	''' </summary>
	Private Sub SavePositions(aID As Integer)
		' The delete runs even when tblPositions is Nothing, so saving with no table clears any
		' positions stored earlier for this analysis.
		Dim sql As String = "DELETE FROM Position Where AnalysisId=" & aID.ToString()
		DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQuerySql(sql)

		If Not tblPositions Is Nothing Then
			sql = "INSERT INTO Position (AnalysisID,Symbol,InstrumentID,EntryDate,ExitDate,OpenProfit,IsOpen,Type,Price,Quantity,Strategy,[Group],CurrentDate,CurrentPrice,RollAmount) VALUES (@AnalysisID,@Symbol,@InstrumentID,@EntryDate,@ExitDate,@OpenProfit,@IsOpen,@Type,@Price,@Quantity,@Strategy,@Group,@CurrentDate,@CurrentPrice,@RollAmount)"
			' One command with typed parameters is built once and reused for every row; only the
			' parameter values change on each pass, giving one INSERT per DataRow.
			Using cmd As New SqlCeCommand(sql)
				cmd.Parameters.Add("@AnalysisID", SqlDbType.Int)
				cmd.Parameters.Add("@Symbol", SqlDbType.NVarChar, 50)
				cmd.Parameters.Add("@InstrumentID", SqlDbType.Int)
				cmd.Parameters.Add("@EntryDate", SqlDbType.DateTime)
				cmd.Parameters("@EntryDate").IsNullable = True
				cmd.Parameters.Add("@ExitDate", SqlDbType.DateTime)
				cmd.Parameters("@ExitDate").IsNullable = True
				cmd.Parameters.Add("@OpenProfit", SqlDbType.Float)
				cmd.Parameters.Add("@IsOpen", SqlDbType.Bit)
				cmd.Parameters.Add("@Type", SqlDbType.NVarChar, 50)
				cmd.Parameters.Add("@Price", SqlDbType.Float)
				cmd.Parameters.Add("@Quantity", SqlDbType.Float)
				cmd.Parameters.Add("@Strategy", SqlDbType.NVarChar, 100)
				cmd.Parameters.Add("@Group", SqlDbType.NVarChar, 100)
				cmd.Parameters.Add("@CurrentDate", SqlDbType.DateTime)
				cmd.Parameters.Add("@CurrentPrice", SqlDbType.Float)
				cmd.Parameters.Add("@RollAmount", SqlDbType.Float)
				cmd.CommandType = CommandType.Text
				Dim iVal As Integer = 0
				Dim lVal As New Date
				For Each rw As DataRow In tblPositions.Rows
					cmd.Parameters("@AnalysisID").Value = aID
					cmd.Parameters("@Symbol").Value = GetDBString(rw, "Symbol")
					cmd.Parameters("@InstrumentID").Value = GetDBInteger(rw, "InstrumentID")

					' A Date.MinValue result from GetDBDateOrNull is treated as "no date" and
					' stored as NULL. That is why these date parameters are marked nullable.
					lVal = GetDBDateOrNull(rw, "EntryDate")
					If lVal = Date.MinValue Then
						cmd.Parameters("@EntryDate").Value = DBNull.Value
					Else
						cmd.Parameters("@EntryDate").Value = lVal
					End If

					lVal = GetDBDateOrNull(rw, "ExitDate")
					If lVal = Date.MinValue Then
						cmd.Parameters("@ExitDate").Value = DBNull.Value
					Else
						cmd.Parameters("@ExitDate").Value = lVal
					End If


					cmd.Parameters("@OpenProfit").Value = GetDBDouble(rw, "OpenProfit")
					' The Boolean from GetDBBit is converted to 1 or 0 for the Bit parameter.
					If GetDBBit(rw, "IsOpen") = True Then
						iVal = 1
					Else
						iVal = 0
					End If

					cmd.Parameters("@IsOpen").Value = iVal
					cmd.Parameters("@Type").Value = GetDBString(rw, "Type")
					cmd.Parameters("@Price").Value = GetDBDouble(rw, "Price")
					cmd.Parameters("@Quantity").Value = GetDBDouble(rw, "Quantity")
					cmd.Parameters("@Strategy").Value = GetDBString(rw, "Strategy")
					cmd.Parameters("@Group").Value = GetDBString(rw, "Group")
                       ' CurrentDate is passed without the MinValue-to-NULL check that the entry
                       ' and exit dates get.
                       cmd.Parameters("@CurrentDate").Value = GetDBDate(rw, "CurrentDate")
					cmd.Parameters("@CurrentPrice").Value = GetDBDouble(rw, "CurrentPrice")
					cmd.Parameters("@RollAmount").Value = GetDBDouble(rw, "RollAmount")

					DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(cmd)
				Next
			End Using
		End If
	End Sub

	''' <summary>
	''' Stores a whole DataTable as one XML blob in ResultsTables, keyed by analysis ID and table
	''' name. The existing row for that pair is always deleted first, so when dt is Nothing the call
	''' only removes the earlier copy.
	''' </summary>
	Private Sub SaveResultsTables(ByVal aID As Integer, ByVal tblName As String, ByVal dt As DataTable)
		Using delCmd As New SqlCeCommand("DELETE FROM ResultsTables Where AnalysisId=@AnalysisID and TableName=@TableName")
			delCmd.Parameters.Add("@AnalysisID", SqlDbType.Int).Value = aID
			delCmd.Parameters.Add("@TableName", SqlDbType.NVarChar, 50).Value = tblName
			DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(delCmd)
		End Using
		If Not IsNothing(dt) Then
			Using cmd As New SqlCeCommand("INSERT INTO ResultsTables (AnalysisID, TableName, ResultsXML) VALUES (@AnalysisID,@TableName,@ResultsXML)")
				cmd.Parameters.Add("@AnalysisID", SqlDbType.Int).Value = aID
				cmd.Parameters.Add("@TableName", SqlDbType.NVarChar, 50).Value = tblName
				Using ms As New IO.MemoryStream
					' WriteSchema puts the column definitions into the XML next to the data, so
					' the stored text describes its own column types.
					dt.WriteXml(ms, XmlWriteMode.WriteSchema)
					' The stream is rewound after writing; without this, the reader would start at
					' the end of the stream and see no XML.
					ms.Position = 0
					Dim xmlr As XmlReader = XmlReader.Create(ms)
					' SqlXml wraps the reader, and its Value is read as a string inside the Using
					' block, before the MemoryStream is disposed.
					Dim sqlxml As New System.Data.SqlTypes.SqlXml(xmlr)
					cmd.Parameters.Add("@ResultsXML", SqlDbType.NText).Value = sqlxml.Value
				End Using
				cmd.CommandType = CommandType.Text
				DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(cmd)
			End Using
		End If
	End Sub

	''' <summary>
	''' Writes settings one row per name/value pair after clearing this analysis's existing rows.
	''' Values are taken from the NAME and VALUE columns, with parameter sizes of 50 and 255.
	''' </summary>
	Private Sub SaveSettings(ByVal aID As Integer)
		Dim sql As String = "DELETE FROM Settings Where AnalysisId=" & Convert.ToString(aID)
		DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQuerySql(sql)
		If Not tblSettings Is Nothing Then
			sql = "INSERT INTO Settings (AnalysisID,[Name],[Value]) VALUES (@AnalysisID,@SettingsName,@SettingsValue)"
			Using cmd As New SqlCeCommand(sql)
				cmd.Parameters.Add("@AnalysisID", SqlDbType.Int)
				cmd.Parameters.Add("@SettingsName", SqlDbType.NVarChar, 50)
				cmd.Parameters.Add("@SettingsValue", SqlDbType.NVarChar, 255)


				For Each rw As DataRow In tblSettings.Rows
					cmd.Parameters("@AnalysisID").Value = aID
					cmd.Parameters("@SettingsName").Value = GetDBString(rw, "NAME")
					cmd.Parameters("@SettingsValue").Value = GetDBString(rw, "VALUE")
					DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(cmd)
				Next
			End Using
		End If
	End Sub

	''' <summary>
	''' Uses the same delete-then-insert pattern as SavePositions. The Integer aID is joined into
	''' the DELETE text by string concatenation, while the inserts use parameters.
	''' </summary>
	Private Sub SaveRunup(ByVal aID As Integer)
		DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQuerySql("DELETE FROM Runup Where AnalysisId=" & aID)
		If Not tblRunup Is Nothing Then
			Using cmd As New SqlCeCommand("INSERT INTO Runup (AnalysisID,StartDate,EndDate,RecoveryDate,High,Low) VALUES (@AnalysisID,@StartDate,@EndDate,@RecoveryDate,@High,@Low)")
				cmd.Parameters.Add("@AnalysisID", SqlDbType.Int)
				cmd.Parameters.Add("@StartDate", SqlDbType.DateTime)
				cmd.Parameters("@StartDate").IsNullable = True
				cmd.Parameters.Add("@EndDate", SqlDbType.DateTime)
				cmd.Parameters("@EndDate").IsNullable = True
				cmd.Parameters.Add("@RecoveryDate", SqlDbType.DateTime)
				cmd.Parameters("@RecoveryDate").IsNullable = True
				cmd.Parameters.Add("@High", SqlDbType.Float)
				cmd.Parameters.Add("@Low", SqlDbType.Float)

				Dim lVal As New Date
				For Each rw As DataRow In tblRunup.Rows
					cmd.Parameters("@AnalysisID").Value = aID

					' Each of the three runup dates maps Date.MinValue to NULL on its own, so a
					' row can have a start date but no recovery date.
					lVal = GetDBDateOrNull(rw, "StartDate")
					If lVal = Date.MinValue Then
						cmd.Parameters("@StartDate").Value = DBNull.Value
					Else
						cmd.Parameters("@StartDate").Value = lVal
					End If

					lVal = GetDBDateOrNull(rw, "EndDate")
					If lVal = Date.MinValue Then
						cmd.Parameters("@EndDate").Value = DBNull.Value
					Else
						cmd.Parameters("@EndDate").Value = lVal
					End If

					lVal = GetDBDateOrNull(rw, "RecoveryDate")
					If lVal = Date.MinValue Then
						cmd.Parameters("@RecoveryDate").Value = DBNull.Value
					Else
						cmd.Parameters("@RecoveryDate").Value = lVal
					End If

					cmd.Parameters("@High").Value = GetDBDouble(rw, "High")
					cmd.Parameters("@Low").Value = GetDBDouble(rw, "Low")
					DatabasePool.Instance.ResultDatabase(ExecutionId).ExecuteNonQueryCmd(cmd)

				Next
			End Using
		End If
	End Sub

#End Region

#Region "Save Instruments..."

	''' <summary>
	''' A Nothing array returns early without saving. The data is keyed by DetailId and the
	''' instrument ID, with the type code "EP".
	''' </summary>
	Public Sub SaveInstrumentPriceChanges(ByVal instID As Integer, ByVal prcChg() As Double)
		If prcChg Is Nothing Then Return                 'handle the nothing case
		saveInstrumentEquityCurveStream(DetailId, 1, instID, prcChg, "EP")
	End Sub
	''' <summary>
	''' Reads back the price changes saved under "EP" through the INSTRUMENT_PRICE_CHG result type,
	''' for the same DetailId and instrument.
	''' </summary>
	Public Function LoadInstrumentPriceChanges(ByVal instID As Integer) As Double()
		Return loadResDataArrayExternal(DetailId, ResDataType.INSTRUMENT_PRICE_CHG, instID)
	End Function
	''' <summary>
	''' The equity curve uses the type code "E" and is read back through INSTRUMENTEQUITYCURVE.
	''' Unlike the price-change save, there is no Nothing check before the call.
	''' </summary>
	Public Sub SaveInstrumentEquityCurve(ByVal instID As Integer, ByVal instEqChg() As Double)
		saveInstrumentEquityCurveStream(DetailId, 1, instID, instEqChg, "E")
	End Sub
	Public Function LoadInstrumentEquityCurve(ByVal instID As Integer) As Double()
		Return loadResDataArrayExternal(DetailId, ResDataType.INSTRUMENTEQUITYCURVE, instID)
	End Function
	''' <summary>
	''' Group curves reuse the instrument stream writer, with the group ID in the instrument
	''' position and the type code "EG".
	''' </summary>
	Public Sub SaveGroupEquityCurve(ByVal grpID As Integer, ByVal grpEqChg() As Double)
		saveInstrumentEquityCurveStream(DetailId, 1, grpID, grpEqChg, "EG")
	End Sub
	Public Function LoadGroupEquityCurve(ByVal grpID As Integer) As Double()
		Return loadResDataArrayExternal(DetailId, ResDataType.GROUPEQUITYCURVE, grpID)
	End Function
#End Region

#Region "Save Walk Forward Data..."

	''' <summary>
	''' ResultsID is assigned before InitResultsConnection runs. ResultsConnection is then opened
	''' explicitly for this one insert and closed in Finally, on both success and failure.
	''' </summary>
	Public Sub AddExecWFSettings(ByVal execID As Integer, ByVal wfperiodID As Integer, ByVal startdate As Date, ByVal enddate As Date, ByVal parms As String)
		ResultsID = execID
		InitResultsConnection()
		Dim sql As String

		' cmd is given an instance before the Try so that the Dispose in Finally has an object
		' even if the code fails before the command is built.
		Dim cmd As New SqlCeCommand
		Try
			sql = "INSERT INTO WalkForwardTradingSettings (WFPeriodID,PeriodStartDate,PeriodEndDate,ParmSettings) "
			sql += "VALUES (@WFPeriodID,@PeriodStartDate,@PeriodEndDate,@ParmSettings)"
			ResultsConnection.Open()
			cmd = New SqlCeCommand(sql, ResultsConnection)

			cmd.CommandType = CommandType.Text
			cmd.Parameters.Add("@WFPeriodID", SqlDbType.Int).Value = wfperiodID
			cmd.Parameters.Add("@PeriodStartDate", SqlDbType.DateTime).Value = startdate
			cmd.Parameters.Add("@PeriodEndDate", SqlDbType.DateTime).Value = enddate
			cmd.Parameters.Add("@ParmSettings", SqlDbType.NVarChar, 1024).Value = parms

			cmd.ExecuteNonQuery()

		Catch ex As Exception
			Throw ex

		Finally
			cmd.Dispose()
			CloseResultsConnection()
		End Try

	End Sub

#End Region

End Class
