' Writes the records that define a strategy group for execution into a SQL Server Compact
' database, and reads back the distinct price and instrument IDs as comma-separated lists. The
' records are the group row, its ranking and money-management parameters, its strategies with
' their parameters, its price and trading-instrument rows, and its configuration key/value rows.
' The parameter writers multiply a shared ByRef count by each ranged parameter's iteration count,
' so callers get the number of parameter combinations the group spans. Configuration rows depend
' on LoadDefaultSettings having filled mDefaultSGConfigSettings, mDefCS and ConfigDSP before
' LoadSGOverrides builds mSGConfig for a group. mProcessOrder is reset for each group and numbers
' the group's strategy rows 1, 2, 3 in the order of its StrategyInstances.
#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports pmData = pmStruct.pmData 'Needs to follow PMStruct definition
Imports pmCore = pmStruct.pmCore 'Needs to follow PMStruct definition
Imports System.Data.SqlServerCe
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.IO
Imports System.Xml.Serialization
Imports pmError
Imports pmErrorCode

#End Region

#Region " dspExecution "
Partial Public Class dspExecution
	Inherits dspBase
#Region " Members "

       'holds the default settings load from the configuration file
       'holds the settings for the Strategy Group being optimized
       'holds the process order of the last strategy instance written for the current group
       Private mProcessOrder As Integer = 0
#End Region

       ''' <summary>
       ''' Builds an ascending, comma-separated list of distinct PriceIDs from SystemGroupPrices.
       ''' For example, rows with PriceIDs 12, 3, 7 and 3 give "3,7,12", and an empty result gives
       ''' "". A sysGrpID of zero or below, including the default -1, adds no WHERE clause, so the
       ''' prices of every group are listed.
       ''' </summary>
       Private Function GetExecPriceIDS(rConn As SqlCeConnection, Optional sysGrpID As Integer = -1) As String
           Dim cmd As New SqlCeCommand
           Dim rs As SqlCeDataReader = Nothing
           Dim ret As String = ""
           Dim InstrumentID As Integer = 0
           Dim Bardata As New dspPrice(True, 400, 250)

           Try
               Dim strSQL As String = "SELECT Distinct PriceID " & _
                                      "FROM SystemGroupPrices "
               ' The filter goes between FROM and ORDER BY, and the trailing space on each
               ' fragment keeps the clauses apart when they are concatenated.
               If sysGrpID > 0 Then strSQL += String.Format("WHERE SystemGroupID={0} ", sysGrpID)
               strSQL += "Order by PriceId "
               cmd = New SqlCeCommand(strSQL, rConn)
               rs = cmd.ExecuteReader()
               Dim dayCount As Integer
               Dim barDates(dayCount) As Date

               Do While rs.Read() = True
                   ' The comma is added only when something already precedes it, so the list has
                   ' no leading or trailing separator.
                   If ret <> "" Then ret &= ","
                   InstrumentID = dspBase.GetDBInteger(rs, "PriceID")
                   ret &= InstrumentID.ToString
               Loop

           Catch ex As Exception
               Throw ex
           Finally
               ' rs is still Nothing if the command failed before ExecuteReader returned, so the
               ' check keeps Finally from throwing over the original exception.
               If rs IsNot Nothing Then rs.Close()
               cmd.Dispose()
           End Try

           Return ret

       End Function

       ''' <summary>
       ''' Same list building as GetExecPriceIDS, but over distinct InstrumentIDs of all groups with
       ''' no group filter. For example, instruments 5 and 2 give "2,5".
       ''' </summary>
       Private Function GetExecInstrumentIDS(rConn As SqlCeConnection) As String
           Dim cmd As New SqlCeCommand
           Dim rs As SqlCeDataReader = Nothing
           Dim ret As String = ""
           Dim InstrumentID As Integer = 0

           Try
               cmd = New SqlCeCommand("SELECT Distinct InstrumentID " & _
                                      "FROM SystemGroupPrices " & _
                                      "Order by InstrumentID ", rConn)
               rs = cmd.ExecuteReader()

               Do While rs.Read() = True
                   If ret <> "" Then ret &= ","
                   InstrumentID = dspBase.GetDBInteger(rs, "InstrumentID")
                   ret &= InstrumentID.ToString
               Loop

           Catch ex As Exception
               Throw ex
           Finally
               If rs IsNot Nothing Then rs.Close()
               cmd.Dispose()
           End Try

           Return ret

       End Function

       ''' <summary>
       ''' Writes a group's SystemGroups row first, then its ranking parameters, then its
       ''' money-management parameters, and returns the product of the iteration counts of their
       ''' ranged parameters. For example, if one ranking parameter yields 5 iterations and one
       ''' money-management parameter yields 3, the result is 15.
       ''' </summary>
       Private Function AddExecSystemGroup(ByVal rConn As SqlCeConnection, _
                                           ByVal sysGrpID As Integer, _
                                           ByVal sysGrpName As String, _
                                           ByVal compressionID As Integer, _
                                           ByVal barInterval As Integer, _
                                           ByVal barsRequired As Integer, _
                                           ByVal TradingOrder As Integer, _
                                           ByVal volType As Integer, _
                                           ByVal mmtype As Integer, _
                                           ByVal execMMParams As pmData.PortfolioParameterRecord(), _
                                           ByVal rs As pmData.RankingStrategy, _
                                           ByVal execRankingParams As pmData.PortfolioParameterRecord(), _
                                           ByVal iAssetClass As Integer) As Integer

           ' Starting at 1 makes the product neutral, so a group with no ranged parameters returns
           ' 1.
           Dim IterationCount As Integer = 1

           ' Insert the new SystemGroup record
           InsertStrategyGroup(rConn, sysGrpID, sysGrpName, compressionID, barInterval, barsRequired, TradingOrder, volType, mmtype, rs, iAssetClass)

           ' Insert any new RankingParameters
           If execRankingParams IsNot Nothing AndAlso execRankingParams.Length > 0 Then
               ' IterationCount is passed ByRef, so the helper multiplies it in place and the
               ' money-management call continues from that value.
               InsertRankingParams(rConn, sysGrpID, execRankingParams, IterationCount)
           End If
           ' Insert any new money management parameters
           If execMMParams IsNot Nothing AndAlso execMMParams.Length > 0 Then
               InsertMoneyManagementParams(rConn, sysGrpID, execMMParams, IterationCount)
           End If

           Return IterationCount

       End Function

       ''' <summary>
       ''' Inserts one SystemGroups row. The fields of the RankingStrategy are spread over the
       ''' Ranking* columns, and mmtype is stored as MoneyManagementComponentID.
       ''' </summary>
       Private Sub InsertStrategyGroup(rConn As SqlCeConnection, _
                                       ByVal sysGrpID As Integer, _
                                       ByVal sysGrpName As String, _
                                       ByVal compressionID As Integer, _
                                       ByVal barInterval As Integer, _
                                       ByVal barsRequired As Integer, _
                                       ByVal TradingOrder As Integer, _
                                       ByVal volType As Integer, _
                                       ByVal mmtype As Integer, _
                                       ByVal rs As pmData.RankingStrategy, _
                                       ByVal iAssetClass As Integer)
           Const cmdText As String = "INSERT INTO SystemGroups (SystemGroupID, SGName, DataCompression, BarInterval, BarsRequired, TradingOrder, VolumeType,RankingComponentID, RankingCompression, RankingMinuteBars, RankingCalcCompression,RankingCalcMinuteBars, RankingFilterMethod, RankingFilterLimit,RankingBarsRequired,AssetClass,MoneyManagementComponentID) VALUES (@SystemGroupID, @SGName, @DataCompression, @BarInterval, @BarsRequired, @TradingOrder, @VolumeType,@RankingComponentID, @RankingCompression, @RankingMinuteBars, @RankingCalcCompression,@RankingCalcMinuteBars, @RankingFilterMethod, @RankingFilterLimit, @RankingBarsRequired, @AssetClass, @MoneyManagementComponentID)"
           Try
               Using dmCmd As New SqlCeCommand(cmdText, rConn)

                   ' Parameters are given by name, so the order of the Add calls does not have to
                   ' follow the column order in the statement.
                   dmCmd.Parameters.Add("@SystemGroupId", SqlDbType.Int).Value = sysGrpID
                   dmCmd.Parameters.Add("@SGName", SqlDbType.NVarChar, 100).Value = sysGrpName
                   dmCmd.Parameters.Add("@DataCompression", SqlDbType.Int).Value = compressionID
                   dmCmd.Parameters.Add("@BarInterval", SqlDbType.Int).Value = barInterval
                   dmCmd.Parameters.Add("@BarsRequired", SqlDbType.Int).Value = barsRequired
                   dmCmd.Parameters.Add("@TradingOrder", SqlDbType.Int).Value = TradingOrder
                   dmCmd.Parameters.Add("@VolumeType", SqlDbType.Int).Value = volType
                   dmCmd.Parameters.Add("@RankingComponentID", SqlDbType.Int).Value = rs.ComponentID
                   dmCmd.Parameters.Add("@RankingCompression", SqlDbType.Int).Value = rs.Compression
                   dmCmd.Parameters.Add("@RankingMinuteBars", SqlDbType.Int).Value = rs.MinuteBars
                   dmCmd.Parameters.Add("@RankingCalcCompression", SqlDbType.Int).Value = rs.CalcCompression
                   dmCmd.Parameters.Add("@RankingCalcMinuteBars", SqlDbType.Int).Value = rs.CalcMinuteBars
                   dmCmd.Parameters.Add("@RankingFilterMethod", SqlDbType.Int).Value = rs.FilterMethod
                   ' The column is Int, so CInt converts FilterLimit first. If FilterLimit holds a
                   ' fraction, VB's rounding applies, for example 2.5 becomes 2 and 3.5 becomes 4.
                   dmCmd.Parameters.Add("@RankingFilterLimit", SqlDbType.Int).Value = CInt(rs.FilterLimit)
                   dmCmd.Parameters.Add("@RankingBarsRequired", SqlDbType.Int).Value = rs.BarsRequired
                   dmCmd.Parameters.Add("@MoneyManagementComponentID", SqlDbType.Int).Value = mmtype
                   dmCmd.Parameters.Add("@AssetClass", SqlDbType.Int).Value = iAssetClass
                   dmCmd.ExecuteNonQuery()

               End Using
           Catch ex As SqlCeException
               ' Only SqlCeException is logged here, and the bare Throw rethrows the same
               ' exception. Other exception types reach the caller without a log entry.
               PexErrorLog.Write("dspExecution.InsertStrategyGroup - SQL exception " & ex.Message)
               Throw
           End Try

       End Sub

       ''' <summary>
       ''' Inserts one SystemGroup_RankingParameter row for each record whose SystemGroupId equals
       ''' sysGrpID, and silently skips records of other groups. iIterations is multiplied by the
       ''' iteration count of each ranged parameter that has a nonzero step.
       ''' </summary>
       Private Sub InsertRankingParams(ByVal rConn As SqlCeConnection, _
                                       ByVal sysGrpID As Integer, _
                                       ByVal execRankingParams As IEnumerable(Of pmData.PortfolioParameterRecord), _
                                       ByRef iIterations As Integer)
           Const cmdText As String = "Insert Into SystemGroup_RankingParameter " & _
                                     "(SystemGroupId,Name,Descr,ParamType,Ranged,MinValue,MaxValue,Step,ParamValue,Iterations) " & _
                                     "VALUES (@SystemGroupId,@Name,@Descr,@ParamType,@Ranged,@MinValue,@MaxValue,@Step,@ParamValue,@Iterations)"

           Try

               ' The command and its typed parameters are created once and reused for every row,
               ' and only the values change inside the loop.
               Using cmd As New SqlCeCommand(cmdText, rConn)

                   ' Now cmd.Parameters can be set and reset at will...
                   cmd.Parameters.Add("@SystemGroupId", SqlDbType.Int)
                   cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                   cmd.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
                   cmd.Parameters.Add("@ParamType", SqlDbType.Int)
                   cmd.Parameters.Add("@Ranged", SqlDbType.Bit)
                   cmd.Parameters.Add("@MinValue", SqlDbType.Float)
                   cmd.Parameters.Add("@MaxValue", SqlDbType.Float)
                   cmd.Parameters.Add("@Step", SqlDbType.Float)
                   cmd.Parameters.Add("@ParamValue", SqlDbType.NVarChar, 100)
                   cmd.Parameters.Add("@Iterations", SqlDbType.Int)

                   For Each prec As pmData.PortfolioParameterRecord In execRankingParams

                       ' Only records of this group are written, so the same array can carry the
                       ' parameters of several groups.
                       If prec.SystemGroupId = sysGrpID Then

                           ' Insert the new parameter value for this strategy
                           With cmd
                               .Parameters("@SystemGroupId").Value = sysGrpID
                               .Parameters("@Name").Value = prec.Parm.Name
                               .Parameters("@Descr").Value = prec.Parm.Description
                               .Parameters("@ParamType").Value = pmData.ParameterTypeToInt(prec.Parm.Type)
                               ' A fixed parameter, or a ranged one with a zero step, counts as
                               ' one iteration and leaves the running product unchanged.
                               Dim iParamIterations As Integer = 1

                               If prec.Parm.Ranged Then
                                   .Parameters("@Ranged").Value = 1
                                   ' A zero step is never passed to
                                   ' GetNumberOfParameterIterations, so a ranged parameter with
                                   ' step 0 is stored with Iterations = 1.
                                   If prec.Parm.ParmStep <> 0 Then
                                       iParamIterations = GetNumberOfParameterIterations(prec.Parm.Min, prec.Parm.Max, prec.Parm.ParmStep)
                                       ' The running product accumulates across rows. For example,
                                       ' counts of 4 and 10 turn an incoming 1 into 40.
                                       iIterations *= iParamIterations
                                   End If
                               Else
                                   .Parameters("@Ranged").Value = 0
                               End If

                               .Parameters("@MinValue").Value = prec.Parm.Min
                               .Parameters("@MaxValue").Value = prec.Parm.Max
                               .Parameters("@Step").Value = prec.Parm.ParmStep
                               .Parameters("@ParamValue").Value = prec.Parm.Value
                               ' The row stores this parameter's own count, not the running
                               ' product.
                               .Parameters("@Iterations").Value = iParamIterations
                               .ExecuteNonQuery()
                           End With

                       End If

                   Next

               End Using

           Catch ex As SqlCeException
               ' Logs the SQL error and rethrows it unchanged.
               PexErrorLog.Write("dspExecution.InsertMoneyManagementParams - SQL exception " & ex.Message)
               Throw
           End Try

       End Sub 'InsertRankingParams

       ''' <summary>
       ''' Uses the same filtering and counting as InsertRankingParams, but writes
       ''' StrategyGroup_MMParameter rows, which key on StrategyGroupId and store the value in
       ''' InstanceValue. It takes an array, so the caller must pass a non-null one, as
       ''' AddExecSystemGroup does.
       ''' </summary>
       Private Sub InsertMoneyManagementParams(rConn As SqlCeConnection, _
                                               ByVal sysGrpID As Integer, _
                                               ByVal execMMParams() As pmData.PortfolioParameterRecord, _
                                               ByRef iIterations As Integer)
           Const cmdText As String = "Insert Into StrategyGroup_MMParameter " & _
                                     "(StrategyGroupId,Name,Descr,ParamType,Ranged,MinValue,MaxValue,Step,InstanceValue,Iterations) " & _
                                     "VALUES (@StrategyGroupId,@Name,@Descr,@ParamType,@Ranged,@MinValue,@MaxValue,@Step,@InstanceValue,@Iterations)"

           Try

               Using cmd As New SqlCeCommand(cmdText, rConn)

                   ' Now cmd.Parameters can be set and reset at will...
                   cmd.Parameters.Add("@StrategyGroupId", SqlDbType.Int)
                   cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
                   cmd.Parameters.Add("@Descr", SqlDbType.NVarChar, 100)
                   cmd.Parameters.Add("@ParamType", SqlDbType.Int)
                   cmd.Parameters.Add("@Ranged", SqlDbType.Bit)
                   cmd.Parameters.Add("@MinValue", SqlDbType.Float)
                   cmd.Parameters.Add("@MaxValue", SqlDbType.Float)
                   cmd.Parameters.Add("@Step", SqlDbType.Float)
                   cmd.Parameters.Add("@InstanceValue", SqlDbType.NVarChar, 100)
                   cmd.Parameters.Add("@Iterations", SqlDbType.Int)

                   ' An empty array runs no iterations, writes nothing and leaves iIterations
                   ' unchanged.
                   For i As Integer = 0 To execMMParams.Length - 1

                       If execMMParams(i).SystemGroupId = sysGrpID Then

                           ' Insert the new money management parameters for this strategy group
                           With cmd
                               .Parameters("@StrategyGroupId").Value = sysGrpID
                               .Parameters("@Name").Value = execMMParams(i).Parm.Name
                               .Parameters("@Descr").Value = execMMParams(i).Parm.Description
                               .Parameters("@ParamType").Value = pmData.ParameterTypeToInt(execMMParams(i).Parm.Type)
                               Dim iParamIterations As Integer = 1

                               If execMMParams(i).Parm.Ranged Then
                                   .Parameters("@Ranged").Value = 1
                                   If execMMParams(i).Parm.ParmStep <> 0 Then
                                       ' As in InsertRankingParams, only ranged parameters with a
                                       ' nonzero step reach this call, and their count multiplies
                                       ' the caller's total.
                                       iParamIterations = GetNumberOfParameterIterations(execMMParams(i).Parm.Min, execMMParams(i).Parm.Max, execMMParams(i).Parm.ParmStep)
                                       iIterations *= iParamIterations
                                   End If
                               Else
                                   .Parameters("@Ranged").Value = 0
                               End If

                               .Parameters("@MinValue").Value = execMMParams(i).Parm.Min
                               .Parameters("@MaxValue").Value = execMMParams(i).Parm.Max
                               .Parameters("@Step").Value = execMMParams(i).Parm.ParmStep
                               .Parameters("@InstanceValue").Value = execMMParams(i).Parm.Value
                               .Parameters("@Iterations").Value = iParamIterations
                               .ExecuteNonQuery()
                           End With

                       End If

                   Next i

               End Using

           Catch ex As SqlCeException
               ' Logs the SQL error and rethrows it unchanged.
               PexErrorLog.Write("dspExecution.InsertMoneyManagementParams - SQL exception " & ex.Message)
               Throw
           End Try

       End Sub 'InsertMoneyManagementParams

       ''' <summary>
       ''' Writes the group's configuration rows, then one SystemGroupStrategy row per strategy
       ''' instance, each followed by the parameters that match both the group's DetailId and that
       ''' instance's DetailId. It returns the product of the values returned by
       ''' AddExecSystemGroupStrategyParameter. For example, two matching parameters returning 4 and
       ''' 10 give 40.
       ''' </summary>
       Private Function AddExecSystemGroupInfo(rConn As SqlCeConnection, dSG As dspSystemGroup, execParams() As pmData.PortfolioParameterRecord) As Integer
           ' Starting at 1 means a group with no matching parameters, or with execParams set to
           ' Nothing, returns 1.
           Dim IterationCount As Integer = 1
           ' The configuration rows need mSGConfig, which LoadSGOverrides builds from the
           ' defaults, so LoadDefaultSettings must already have run.
           AddExecStrategyGroupConfig(rConn, dSG.DetailId, dSG.AssetClass)
           ' Resetting here restarts ProcessOrder numbering at 1 for each group written.
           mProcessOrder = 0
           For Each dSI As dspStrategyInstance In dSG.StrategyInstances

               AddExecSystemGroupStrategy(rConn, dSG.DetailId, dSI)

               ' Insert the new parameter value for this strategy
               If execParams IsNot Nothing Then

                   For Each param As pmData.PortfolioParameterRecord In execParams

                       ' Both the group ID and the strategy instance ID must match, so each
                       ' parameter is written once, under its own strategy.
                       If dSG.DetailId = param.SystemGroupId And dSI.DetailId = param.StrategyInstanceId Then
                           IterationCount *= AddExecSystemGroupStrategyParameter(rConn, param)
                       End If

                   Next

               End If

           Next

           Return IterationCount

       End Function

       ''' <summary>
       ''' Always inserts a SystemGroupPrices row. When isTradingInstrument is true, it also inserts
       ''' a SystemGroupTradingInstruments row that reuses iSGPriceIdx as SystemGroupTradingInstIDX
       ''' and records sSessionName, which is used only on that path.
       ''' </summary>
       Private Sub AddExecSystemGroupPrices(rConn As SqlCeConnection, _
                                            sysGrpID As Integer, _
                                            priceID As Integer, _
                                            instrumentID As Integer, _
                                            isTradingInstrument As Boolean, _
                                            iSGPriceIdx As Integer, _
                                            sSessionName As String)
           Dim sSQL As String, sSQL1 As String
           Dim cmd As New SqlCeCommand
           ' Both commands are created before the Try, so the Finally block can dispose cmd1 even
           ' when the second insert is skipped.
           Dim cmd1 As New SqlCeCommand

           Try

               ' The values are integers turned into text with ToString, so the statement holds no
               ' quoted strings.
               sSQL = "INSERT INTO SystemGroupPrices (SystemGroupID, PriceID, InstrumentID, PriceIdx) "
               sSQL &= "VALUES (" & sysGrpID.ToString & ","
               sSQL &= priceID.ToString & ","
               sSQL &= instrumentID.ToString & ","
               sSQL &= iSGPriceIdx.ToString & ")"

               cmd = New SqlCeCommand(sSQL, rConn)
               cmd.ExecuteNonQuery()

               If isTradingInstrument Then

                   sSQL1 = "INSERT INTO SystemGroupTradingInstruments (SystemGroupID, SystemGroupTradingInstIDX, PriceID, SessionName) "
                   sSQL1 &= "VALUES (@SystemGroupID, @SystemGroupTradingInstIDX, @PriceID, @SessionName)"
                   cmd1 = New SqlCeCommand(sSQL1, rConn)
                   cmd1.CommandType = CommandType.Text
                   cmd1.Parameters.Add("@SystemGroupID", SqlDbType.Int).Value = sysGrpID
                   ' The trading-instrument index is the same value as the PriceIdx of the price
                   ' row written above, which links the two rows.
                   cmd1.Parameters.Add("@SystemGroupTradingInstIDX", SqlDbType.Int).Value = iSGPriceIdx
                   cmd1.Parameters.Add("@PriceID", SqlDbType.Int).Value = priceID
                   cmd1.Parameters.Add("@SessionName", SqlDbType.NVarChar, 100).Value = sSessionName
                   cmd1.ExecuteNonQuery()

               End If

           Catch ex As Exception
               Throw ex
           Finally
               cmd.Dispose()
               cmd1.Dispose()
           End Try

       End Sub

       ''' <summary>
       ''' Inserts one SystemGroupStrategy row for a strategy instance and assigns it the next
       ''' mProcessOrder value. StrategyVersion is always written as "1.0".
       ''' </summary>
       Private Sub AddExecSystemGroupStrategy(rconn As SqlCeConnection, SysGrpID As Integer, dspSi As dspStrategyInstance)
           Dim cmdText As String
           Dim cmd As New SqlCeCommand

           cmdText = "INSERT INTO SystemGroupStrategy (SystemGroupID, StrategyInstID, Name, Modified, StrategyType, StrategyVersion, StrategyText, StrategyDLLName, StrategyDLLClass, MMType, ProcessOrder) "
           cmdText += "VALUES (@SystemGroupID, @StrategyInstID, @Name, @Modified, @StrategyType, @StrategyVersion, @StrategyText, @StrategyDLLName, @StrategyDLLClass, @MMType, @ProcessOrder)"
           cmd = New SqlCeCommand(cmdText, rconn)

           cmd.Parameters.Add("@SystemGroupID", SqlDbType.Int)
           cmd.Parameters.Add("@StrategyInstID", SqlDbType.Int)
           cmd.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
           cmd.Parameters.Add("@Modified", SqlDbType.DateTime)
           cmd.Parameters.Add("@StrategyType", SqlDbType.NVarChar, 50)
           cmd.Parameters.Add("@StrategyVersion", SqlDbType.NVarChar, 20)
           cmd.Parameters.Add("@StrategyText", SqlDbType.NText)
           ' StrategyText is marked nullable so a strategy without source text can still be
           ' written.
           cmd.Parameters("@StrategyText").IsNullable = True
           cmd.Parameters.Add("@StrategyDLLName", SqlDbType.NVarChar, 256)
           cmd.Parameters.Add("@StrategyDLLClass", SqlDbType.NVarChar, 50)
           cmd.Parameters.Add("@MMType", SqlDbType.Int)
           cmd.Parameters.Add("@ProcessOrder", SqlDbType.Int)

           cmd.CommandType = CommandType.Text

           Try
               With dspSi
                   cmd.Parameters("@SystemGroupID").Value = SysGrpID
                   cmd.Parameters("@StrategyInstID").Value = .DetailId
                   cmd.Parameters("@Name").Value = .DetailName
                   ' CDate parses the instance's "MODIFIED" info value. A value that is not a
                   ' valid date throws before the insert, so no row is written.
                   cmd.Parameters("@Modified").Value = CDate(.GetInfoValue("MODIFIED"))
                   cmd.Parameters("@StrategyType").Value = .StrategyType
                   cmd.Parameters("@StrategyVersion").Value = "1.0"
                   cmd.Parameters("@StrategyText").Value = .StrategyText
                   cmd.Parameters("@StrategyDLLName").Value = .DLLPath
                   cmd.Parameters("@StrategyDLLClass").Value = .DLLClass
                   cmd.Parameters("@MMType").Value = .MoneyMgmtType
                   ' The increment comes before the assignment, so the first strategy of a group
                   ' gets 1. A failed insert still uses up its number, and the next strategy gets
                   ' the following one.
                   mProcessOrder += 1
                   cmd.Parameters("@ProcessOrder").Value = mProcessOrder
               End With

               cmd.ExecuteNonQuery()
           Catch ex As Exception
               ' Rethrows after Finally has disposed the command.
               Throw ex
           Finally
               cmd.Dispose()
           End Try

       End Sub

       ''' <summary>
       ''' Creates a new dspConfig, reads each listed setting into a new mDefaultSGConfigSettings
       ''' dictionary, and loads the commission and slippage list into mDefCS. Any failure is logged
       ''' and rethrown, leaving the defaults partly built.
       ''' </summary>
       Private Sub LoadDefaultSettings()
           Try
               ConfigDSP = New dspConfig
               ' A new dictionary on each call keeps a second call from failing on keys that are
               ' already present.
               mDefaultSGConfigSettings = New Dictionary(Of String, String)
               'add the default settings

               ' Position Limit
               AddConfigSetting(mDefaultSGConfigSettings, "PosLimAllowPyramid")
               AddConfigSetting(mDefaultSGConfigSettings, "PosLimMaxOrders")
               AddConfigSetting(mDefaultSGConfigSettings, "PosLimPyramidType")
               AddConfigSetting(mDefaultSGConfigSettings, "PosLimMax")

               ' Look inside bar
               AddConfigSetting(mDefaultSGConfigSettings, "EnableLookInsideBar")
               AddConfigSetting(mDefaultSGConfigSettings, "LookInsideBarInterval")
               AddConfigSetting(mDefaultSGConfigSettings, "LookInsideBarTickCount")
               AddConfigSetting(mDefaultSGConfigSettings, "LookInsideBarSecondCount")
               AddConfigSetting(mDefaultSGConfigSettings, "LookInsideBarMinuteCount")

               ' Bars Referenced
               AddConfigSetting(mDefaultSGConfigSettings, "MaxBarsReferenced")

               ' Qty
               AddConfigSetting(mDefaultSGConfigSettings, "OrderQtyTypeStocks")
               AddConfigSetting(mDefaultSGConfigSettings, "DefaultQtyStocks")
               AddConfigSetting(mDefaultSGConfigSettings, "RoundedQtyStocks")
               AddConfigSetting(mDefaultSGConfigSettings, "MinimumQtyStocks")

               AddConfigSetting(mDefaultSGConfigSettings, "OrderQtyTypeCurrency")
               AddConfigSetting(mDefaultSGConfigSettings, "DefaultQtyCurrency")
               AddConfigSetting(mDefaultSGConfigSettings, "RoundedQtyCurrency")
               AddConfigSetting(mDefaultSGConfigSettings, "MinimumQtyUnits")


               AddConfigSetting(mDefaultSGConfigSettings, "OrderQtyTypeFutures")
               AddConfigSetting(mDefaultSGConfigSettings, "DefaultQtyFutures")
               AddConfigSetting(mDefaultSGConfigSettings, "RoundedQtyFutures")
               AddConfigSetting(mDefaultSGConfigSettings, "MinimumQtyFutures")

               ' Limit Orders
               AddConfigSetting(mDefaultSGConfigSettings, "LimitOrderFillType")
               AddConfigSetting(mDefaultSGConfigSettings, "LimitOrderFillReqShares")
               AddConfigSetting(mDefaultSGConfigSettings, "LimitOrderFillReqTrades")

               ' Market Orders
               AddConfigSetting(mDefaultSGConfigSettings, "NoMarketOrderFillOutsideBar")
               AddConfigSetting(mDefaultSGConfigSettings, "MarketOrderFillAmt")

               ' Intrabar optimization
               AddConfigSetting(mDefaultSGConfigSettings, "IntraBarOptimization")

               ' mDefCS is later searched by asset class in LoadSGOverrides to add the commission
               ' and slippage keys.
               mDefCS = ConfigDSP.CommissionSlippageList()

           Catch ex As Exception
               PexErrorLog.Write("LoadDefaultSettings - Failed to get the defaults from the config file.")
               PexErrorLog.Write(ex)
               Throw
           End Try
       End Sub
       ''' <summary>
       ''' Reads one setting from ConfigDSP and adds it under its own name. Dictionary.Add throws
       ''' ArgumentException if the name is already present, so each setting may be listed only
       ''' once.
       ''' </summary>
       Private Sub AddConfigSetting(ByRef cfg As Dictionary(Of String, String), sSetting As String)
           Dim val As String
           val = CStr(ConfigDSP.GetInfoValue(sSetting))
           cfg.Add(sSetting, val)
       End Sub

       ''' <summary>
       ''' Builds mSGConfig for one group in three layers. It starts from a copy of the defaults,
       ''' adds the five commission and slippage keys for entries whose CSCategory equals the asset
       ''' class, and then applies the group's overrides. If two entries share a category, the
       ''' second Add throws on a duplicate key, so at most one entry per category may match.
       ''' </summary>
       Private Sub LoadSGOverrides(ByRef iSGID As Integer, ByRef iSGAssetClass As Integer)
           'get the values from the default config
           mSGConfig = mDefaultSGConfigSettings.ToDictionary(Function(entry) entry.Key, Function(entry) entry.Value)
           'add the commission settings
           For i = 0 To mDefCS.Length - 1
               ' Only entries for this asset class contribute. With no match, the commission and
               ' slippage keys are absent unless an override supplies them.
               If mDefCS(i).CSCategory = iSGAssetClass Then
                   mSGConfig.Add("CommissionMethod", mDefCS(i).CommissionCalculationMethod.ToString)
                   mSGConfig.Add("CommissionAmount", mDefCS(i).CommissionAmount.ToString)
                   mSGConfig.Add("CommissionPercent", mDefCS(i).CommissionPercent.ToString)
                   mSGConfig.Add("SlippagePerTrade", mDefCS(i).SlippageTradeAmount.ToString)
                   mSGConfig.Add("SlippagePerContract", mDefCS(i).SlippageContractAmount.ToString)
               End If
           Next

           'get the overrides
           Dim [overrides] As Dictionary(Of String, String)
           ' Gets this group's override settings, keyed like the defaults.
           [overrides] = ConfigDSP.GetStrategyGroupConfigList(iSGID)
           'apply the overrides
           For Each entry As KeyValuePair(Of String, String) In [overrides]
               ' The Item setter replaces an existing key or adds a new one, so an override can
               ' change a default or add a key that was not in the defaults.
               mSGConfig.Item(entry.Key) = entry.Value
           Next
       End Sub
       ''' <summary>
       ''' Loads the group's merged configuration through LoadSGOverrides, then inserts one
       ''' StrategyGroup_Config row for each entry of mSGConfig, reusing one parameterized command.
       ''' With 22 defaults, 5 commission keys and no added overrides, that is 27 rows.
       ''' </summary>
       Private Sub AddExecStrategyGroupConfig(ByRef rconn As SqlCeConnection, ByRef sgID As Integer, ByRef sgAssetClass As Integer)
           Dim sSql As String
           Dim cmd As New SqlCeCommand

           Try
               'Load the values applicable to the Strategy Group
               LoadSGOverrides(sgID, sgAssetClass)

               ' LoadSGOverrides has just replaced mSGConfig, so the rows below reflect this group
               ' only and nothing from a group written earlier.
               sSql = "Insert into StrategyGroup_Config (StrategyGroupID, ConfigKey, ConfigValue) Values (@StrategyGroupID,@ConfKey,@ConfVal)"
               cmd = New SqlCeCommand(sSql, rconn)
               cmd.Parameters.Add("@StrategyGroupID", SqlDbType.Int)
               cmd.Parameters.Add("@ConfKey", SqlDbType.NVarChar, 50)
               cmd.Parameters.Add("@ConfVal", SqlDbType.NVarChar, 200)
               cmd.CommandType = CommandType.Text

               ' ConfigValue is declared with size 200 and ConfigKey with size 50, so entries are
               ' expected to fit those sizes.
               For Each setting As KeyValuePair(Of String, String) In mSGConfig
                   cmd.Parameters("@StrategyGroupID").Value = sgID
                   cmd.Parameters("@ConfKey").Value = setting.Key
                   cmd.Parameters("@ConfVal").Value = setting.Value
                   cmd.ExecuteNonQuery()
               Next

           Catch ex As Exception
               ' The bare Throw keeps the original stack trace, and Finally still disposes the
               ' command.
               Throw
           Finally
               cmd.Dispose()
           End Try

       End Sub

   End Class 'dspExecution

#End Region
