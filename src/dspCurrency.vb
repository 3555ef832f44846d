' Handles currencies and exchange rates for the program. It reads currency and conversion-rate
' rows from a SQL Server Compact database, and it builds, reads and scans binary exchange-rate
' files. CalculateExchangeRateDates builds a file: SetExchRateID picks the file name, the date
' range common to the bid and ask price files is worked out, and PriceBar.LoadPriceExchangeRates
' fills the rates, using two temp files that MergeExchangeRates combines when a second price file
' exists. Readers call InitializeExchangeRate to load a window of records into mERBars, then call
' GetEffectiveRatesForDate once per date and read WinningExchangeRate and LosingExchangeRate. The
' main-file methods share one set of stream fields (fs with bw or br), so SetExchRateID must run
' before any file is opened. Each record is 24 bytes: an Int64 date followed by two Doubles.
Option Explicit On
Option Strict On

Imports System.IO
Imports pmStruct.pmData
Imports System.Globalization
Imports pmEngineWrapper.EngineWrapper
Imports pmError
Imports pmResources

''' <summary>
''' Connection and the GetDBString, GetDBInteger and GetDBBit readers used throughout are not
''' declared here, so they come from dspBase.
''' </summary>
Public Class dspCurrency
  Inherits dspBase

  ''' <summary>
  ''' The one currency LoadCurrency fills. DetailName, Description, Symbol and FormatString read
  ''' through it, and FormatString actually holds the CurrencyCulture column.
  ''' </summary>
  Private CurrentRecord As CurrencyRecord = New CurrencyRecord()
  Public Const CURRENCY_CATEGORY As Integer = 12

  ''' <summary>
  ''' Maps an ISO currency code such as "USD" to a display symbol. It is filled once per process by
  ''' the shared constructor and returned as-is by CurrencyCodeToSymbolMap.
  ''' </summary>
  Private Shared mCurrencyCodeToSymbolMap As IDictionary(Of String, String)

  Shared Sub New()
    ' Neutral cultures and the invariant culture are dropped because no RegionInfo can be built
    ' from them. The regions are then grouped by ISO code, and the symbol of the first region in
    ' each group wins. For example, EUR is used by many regions and keeps only one symbol.
    mCurrencyCodeToSymbolMap =
      CultureInfo.GetCultures(CultureTypes.AllCultures) _
      .Where(Function(c) Not c.IsNeutralCulture AndAlso Not c.LCID = CultureInfo.InvariantCulture.LCID) _
      .Select(Function(culture) As RegionInfo
                ' Some LCIDs cannot produce a RegionInfo. Those cultures become Nothing here and
                ' are filtered out by the next Where.
                Try
                  Return New RegionInfo(culture.LCID)
                Catch
                  Return Nothing
                End Try
              End Function) _
      .Where(Function(ri) ri IsNot Nothing) _
      .GroupBy(Function(ri) ri.ISOCurrencySymbol).ToDictionary(Function(x) x.Key, Function(x) x.First.CurrencySymbol)
  End Sub

  ''' <summary>
  ''' Returns False and sets symbol to Nothing when the code is absent. The dictionary uses the
  ''' default comparer, so "usd" does not match "USD", and a Nothing key throws
  ''' ArgumentNullException.
  ''' </summary>
  Public Shared Function TryGetCurrencySymbol(ISOCurrencySymbol As String, ByRef symbol As String) As Boolean
    Return mCurrencyCodeToSymbolMap.TryGetValue(ISOCurrencySymbol, symbol)
  End Function


  Public Overrides ReadOnly Property Type() As String
    Get
      Return "Currency"
    End Get
  End Property

  Public Overrides Function PrettyType(Optional plural As Boolean = False) As String
    Return "Currency"
  End Function

  Public Overrides Function DeleteDetailItem(Optional prompt As Boolean = True, Optional ID As Integer = -1) As DataSet
    Return Nothing
  End Function
  ''' <summary>
  ''' Always reads 0 and ignores writes. Currencies here are addressed by Name, as in LoadCurrency.
  ''' </summary>
  Public Overrides Property DetailId() As Integer
    Get
      Return 0
    End Get
    Set(value As Integer)
    End Set
  End Property
  Public Overrides Property DetailName() As String
    Get
      Return CurrentRecord.Name
    End Get
    Set(ByVal Value As String)
      CurrentRecord.Name = Value
    End Set
  End Property

  Public Overrides Function GetInfoValue(ByVal sColumn As String) As Object
    Return Nothing
  End Function
  ''' <summary>
  ''' Writes to the Config table, not to a currency row: sColumn is the ConfigKey and sValue is
  ''' stored as text. The method returns True whenever the update runs without an exception,
  ''' including when no row matches. Exceptions are rethrown after Finally closes the connection.
  ''' </summary>
  Public Overrides Function SetInfoValue(ByVal sColumn As String, ByVal sValue As Object) As Boolean
    Dim bReturn As Boolean = False
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Dim cm As New SqlServerCe.SqlCeCommand
    Try
      cn.Open()


      Dim sSQL As String = "Update Config Set ConfigValue=@ConfigValue WHERE ConfigKey=@ConfigKey"

      cm = New SqlServerCe.SqlCeCommand(sSQL, cn)
      cm.Parameters.AddWithValue("@ConfigValue", sValue.ToString)
      cm.Parameters.AddWithValue("@ConfigKey", If(sColumn, String.Empty))
      cm.ExecuteNonQuery()

      bReturn = True

    Catch ex As Exception

      Throw
    Finally
      cm.Dispose()
      cn.Close()
      cn.Dispose()
    End Try

    Return bReturn
  End Function
  Public Overrides Sub LoadDetails(Optional ByVal id As Integer = -1, Optional ByVal forceReload As Boolean = False, Optional ByVal supressDetailLoadEvent As Boolean = False)

  End Sub
  Public Overrides Function SaveDetails(ByVal Optional prompt As Boolean = False, ByVal Optional savingOnLeave As Boolean = False) As Boolean
  End Function
  Public Overrides Sub InitializeCurrentRecord()

  End Sub
  Public Overrides Sub CheckNameForDupe(ByVal sName As String)

  End Sub
  Public Overrides Function DetailList(Optional ByVal id As Integer = -1) As DataSet
    Return Nothing
  End Function

  ''' <summary>
  ''' Reading this forces the lazy name list, so it runs one query on first use. Later calls on the
  ''' same instance return that cached count, even if currencies were added since.
  ''' </summary>
  Public Overrides ReadOnly Property DetailCount As Integer
    Get
      Return sCurrencyNameList.Value.Count
    End Get
  End Property

  Public Overrides Function DetailExists(Optional ByVal id As Integer = -1) As Boolean
    Return False
  End Function

  Public Overrides Property Description() As String
    Get
      Return CurrentRecord.Description
    End Get
    Set(value As String)
      CurrentRecord.Description = value
    End Set
  End Property

  Public ReadOnly Property Symbol() As String
    Get
      Return CurrentRecord.Symbol
    End Get
  End Property

  Public ReadOnly Property FormatString() As String
    Get
      Return CurrentRecord.FormatString
    End Get
  End Property

  ''' <summary>
  ''' True only when a ConversionRate row exists for the pair and its ID is above 0. Only the first
  ''' matching row is read.
  ''' </summary>
  Public Function ExchangeRateExists(ByVal baseCur As String, ByVal exchCur As String) As Boolean
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Dim cm As New SqlServerCe.SqlCeCommand
    Dim dr As SqlServerCe.SqlCeDataReader = Nothing
    Dim sSQL As String
    Dim query As Integer = 0
    ' A currency converted to itself needs no rate row, so the database is not queried.
    If baseCur = exchCur Then
      Return False
    End If
    Try
      sSQL = "SELECT ConversionRate.ID FROM ConversionRate "
      sSQL += "Where ExchangeCurrency=@ExchangeCurrency and BaseCurrency=@BaseCurrency "
      cn.Open()
      cm = New SqlServerCe.SqlCeCommand(sSQL, cn)
      cm.Parameters.AddWithValue("@ExchangeCurrency", If(exchCur, String.Empty))
      cm.Parameters.AddWithValue("@BaseCurrency", If(baseCur, String.Empty))
      dr = cm.ExecuteReader
      If dr.Read Then
        query = dspCurrency.GetDBInteger(dr, "ID")
      End If

    Catch ex As Exception
      Throw
    Finally
      If dr IsNot Nothing Then
        dr.Close()
      End If
      cm.Dispose()
      cn.Close()
      cn.Dispose()
    End Try
    Return query > 0
  End Function

  Public Shared ReadOnly Property CurrencyCodeToSymbolMap As IDictionary(Of String, String)
    Get
      Return mCurrencyCodeToSymbolMap
    End Get
  End Property

  ''' <summary>
  ''' Builds a map from currency Name to CurrencyFormat. A Name that appears twice makes
  ''' Dictionary.Add throw, and the connection is still closed in Finally.
  ''' </summary>
  Public Function GetCurrencyFormats() As IDictionary(Of String, String)
    Dim retDictionary As New Dictionary(Of String, String)
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Dim cm As New SqlServerCe.SqlCeCommand
    Dim dr As SqlServerCe.SqlCeDataReader = Nothing
    Try
      Dim sSQL As String = "SELECT * FROM config_Currency Order By [Name]"
      cn.Open()
      cm = New SqlServerCe.SqlCeCommand(sSQL, cn)
      dr = cm.ExecuteReader
      Dim name As String
      Dim format As String
      While dr.Read
        name = dspCurrency.GetDBString(dr, "Name")
        format = dspCurrency.GetDBString(dr, "CurrencyFormat")
        retDictionary.Add(name, format)
      End While

    Catch ex As Exception

      Throw
    Finally
      If dr IsNot Nothing Then
        dr.Close()
      End If
      cm.Dispose()
      cn.Close()
      cn.Dispose()
    End Try

    Return retDictionary
  End Function

  ''' <summary>
  ''' Same query and duplicate-name rule as GetCurrencyFormats, but each Name maps to its
  ''' CurrencyCulture column.
  ''' </summary>
  Public Function GetCurrencyCultures() As IDictionary(Of String, String)
    Dim retDictionary As New Dictionary(Of String, String)
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Dim cm As New SqlServerCe.SqlCeCommand
    Dim dr As SqlServerCe.SqlCeDataReader = Nothing
    Try
      Dim sSQL As String = "SELECT * FROM config_Currency Order By [Name]"
      cn.Open()
      cm = New SqlServerCe.SqlCeCommand(sSQL, cn)
      dr = cm.ExecuteReader
      Dim name As String
      Dim currencyCulture As String
      While dr.Read
        name = dspCurrency.GetDBString(dr, "Name")
        currencyCulture = dspCurrency.GetDBString(dr, "CurrencyCulture")
        retDictionary.Add(name, currencyCulture)
      End While

    Catch ex As Exception

      Throw
    Finally
      If dr IsNot Nothing Then
        dr.Close()
      End If
      cm.Dispose()
      cn.Close()
      cn.Dispose()
    End Try

    Return retDictionary
  End Function

  ''' <summary>
  ''' Maps each currency Name to a CultureInfo built from its CurrencyCulture column. Rows are read
  ''' through the shared DatabasePool reader, and the callback returns True for each row.
  ''' </summary>
  Public Function GetCurrencyCultureInfos() As Dictionary(Of String, CultureInfo)
    Dim currencyCultures = New Dictionary(Of String, CultureInfo)()

    Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader("SELECT Name, CurrencyCulture FROM config_Currency Order By [Name] ",
                                                         Function(reader As IDataReader)
                                                           Dim description As CultureInfo

                                                           ' GetCultureInfo returns a cached, read-only culture
                                                           ' for the stored name.
                                                           description = CultureInfo.GetCultureInfo(dspCurrency.GetDBString(reader, "CurrencyCulture"))

                                                           If description Is Nothing Then
                                                             ' Falls back to the user culture held by the
                                                             ' customization singleton.
                                                             description = teldeviaCustomization.Instance().UserCulture
                                                           End If

                                                           ' A duplicate Name makes Add throw, which ends the
                                                           ' read.
                                                           currencyCultures.Add(dspCurrency.GetDBString(reader, "Name"), description)
                                                           Return True
                                                         End Function)

    Return currencyCultures
  End Function


  ''' <summary>
  ''' Looks up the rate row by its numeric ID, formatted straight into the SQL. It returns the same
  ''' two-element array as the pair overload, with two empty strings when no row is found.
  ''' </summary>
  Public Function ExchangeRateSymbols(ByVal prID As Integer, Optional includeInverseFlag As Boolean = False) As String()
    Dim sSQL As String = "SELECT * FROM ConversionRate Where ID=" & prID.ToString
    Return GetExchangeRateSymbols(sSQL, includeInverseFlag)
  End Function
  ''' <summary>
  ''' Single quotes in the codes are doubled before the codes are embedded in the SQL text.
  ''' </summary>
  Public Function ExchangeRateSymbols(ByVal baseCur As String, ByVal exchCur As String, Optional includeInverseFlag As Boolean = False) As String()
    Dim sSQL As String = "SELECT * FROM ConversionRate Where ExchangeCurrency='" & Replace(exchCur, "'", "''") & "' and BaseCurrency='" & Replace(baseCur, "'", "''") & "'"
    Dim ret = GetExchangeRateSymbols(sSQL, includeInverseFlag)
    ' An empty first symbol covers both a missing row and a row whose Symbol is blank. The message
    ' is logged before the exception is raised.
    If String.IsNullOrEmpty(ret(0)) Then
      Dim msg = "Conversion of the Trading Symbol Currency " & baseCur & vbNewLine & "to the Portfolio Currency " & exchCur & " is not defined."
      PexErrorLog.Write(msg)
      Throw New Exception(msg)
    End If

    Return ret
  End Function

  ''' <summary>
  ''' Returns {Symbol, Symbol2} from the rate row, each decorated for the engine. For example,
  ''' Symbol "EURUSD" with Inverse set and PriceSourceID 3 becomes "!EURUSD,3" when
  ''' includeInverseFlag is True, and "EURUSD,3" when it is False. Both slots start as empty
  ''' strings, so a missing row or a blank symbol stays empty.
  ''' </summary>
  Private Function GetExchangeRateSymbols(sSQL As String, Optional includeInverseFlag As Boolean = False) As String()
    Dim value = New String(1) {String.Empty, String.Empty}

    Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader(sSQL,
                                                         Function(reader As IDataReader)
                                                           Dim priceSourceId = dspCurrency.GetDBInteger(reader, "PriceSourceID")

                                                           value(0) = dspCurrency.GetDBString(reader, "Symbol")
                                                           value(1) = dspCurrency.GetDBString(reader, "Symbol2")

                                                           If includeInverseFlag Then
                                                             ' "!" marks a symbol whose Inverse bit is set. It is
                                                             ' added only when the symbol is not empty, so an
                                                             ' empty slot stays detectable by callers.
                                                             If Not String.IsNullOrEmpty(value(0)) AndAlso dspCurrency.GetDBBit(reader, "Inverse") = True Then value(0) = "!" & value(0)
                                                             If Not String.IsNullOrEmpty(value(1)) AndAlso dspCurrency.GetDBBit(reader, "Inverse2") = True Then value(1) = "!" & value(1)
                                                           End If

                                                           ' The price-source suffix is appended after the "!"
                                                           ' prefix, so the prefix always comes first.
                                                           For i As Integer = 0 To 1
                                                             If Not String.IsNullOrEmpty(value(i)) Then
                                                               value(i) += "," & priceSourceId.ToString()
                                                             End If
                                                           Next

                                                           Return False
                                                         End Function)

    Return value
  End Function

  ''' <summary>
  ''' Returns the ConversionRate ID for the pair. It returns 0 when both currencies are the same or
  ''' when no row matches.
  ''' </summary>
  Public Function GetExchangeRateID(ByVal baseCur As String, ByVal exchCur As String) As Integer
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Dim cm As New SqlServerCe.SqlCeCommand
    Dim dr As SqlServerCe.SqlCeDataReader = Nothing
    Dim sSQL As String
    Dim query As Integer = 0
    If baseCur = exchCur Then
      Return 0
    End If
    Try
      sSQL = "SELECT ID FROM ConversionRate Where ExchangeCurrency=@ExchangeCurrency and BaseCurrency=@BaseCurrency "
      cn.Open()
      cm = New SqlServerCe.SqlCeCommand(sSQL, cn)
      cm.Parameters.AddWithValue("@ExchangeCurrency", If(exchCur, String.Empty))
      cm.Parameters.AddWithValue("@BaseCurrency", If(baseCur, String.Empty))
      dr = cm.ExecuteReader
      If dr.Read Then
        query = dspCurrency.GetDBInteger(dr, "ID")
      End If

    Catch ex As Exception

      Throw
    Finally
      If dr IsNot Nothing Then
        dr.Close()
      End If
      cm.Dispose()
      cn.Close()
    End Try

    Return query
  End Function

  'This calculates the exchange rates and saves them to file.
  Public Sub CalculateExchangeRateDates(ByRef cEx As CurrencyExchangeRecord, _
                                        ByVal startDate As DateTime, _
                                        ByVal endDate As DateTime)


    Dim instrument As New dspInstrument

    Dim prices As New dspPrice(True, 400, 250)

    ' Sets mFileName (daily or not) and clears the search window. This must come before the file
    ' is opened, or the previous rate's file would be used.
    SetExchRateID(cEx.ExchangeRateID, cEx.IsDailyRate)

    ' An existing file opens for writing and is emptied below before the rates are built. A
    ' missing file is created empty.
    If OpenExchangeRateFile(False) = False Then
      ' The file cannot be created, so the rate cannot be built. The error is logged and raised
      ' with the exchange and base symbols.
      If CreateExchangeRateFile() = False Then
        Dim sMessage = String.Format(Properties.Resources.ERROR_EXCHANGE_RATE_UNDEFINED, cEx.ExchangeSymbol, cEx.BaseSymbol)
        pmError.PexErrorLog.Write(sMessage)
        Throw New Exception(sMessage)
      End If
    End If

    ' A zero PriceID1 means no price file backs this rate. The else branch closes the file and
    ' throws.
    If cEx.PriceID1 <> 0 Then
      ' Emptied, so the rebuilt file holds only the new records.
      fs.SetLength(0)

      'Find the range that applies to both price files and then use it for both.
      Dim startRateDate As DateTime = DateTime.MinValue, endRateDate As DateTime = DateTime.MinValue
      Dim StartPrice As DateTime = DateTime.MinValue, EndPrice As DateTime = DateTime.MinValue

      Dim pb As New PriceBar()
      ' The usable range is the latest start and the earliest end across the bid and ask files,
      ' and across the second pair if there is one. For example, a bid file spanning days 2 to 300
      ' and an ask file spanning days 5 to 290 give days 5 to 290.
      pb.GetPriceFileDateRange(cEx.PriceID1, startRateDate, endRateDate)
      pb.GetPriceFileDateRange(cEx.PriceAskID1, StartPrice, EndPrice)

      If StartPrice > startRateDate Then startRateDate = StartPrice
      If EndPrice < endRateDate Then endRateDate = EndPrice

      If cEx.PriceID2 <> 0 Then
        pb.GetPriceFileDateRange(cEx.PriceID2, StartPrice, EndPrice)
        If StartPrice > startRateDate Then startRateDate = StartPrice
        If EndPrice < endRateDate Then endRateDate = EndPrice

        pb.GetPriceFileDateRange(cEx.PriceAskID2, StartPrice, EndPrice)
        If StartPrice > startRateDate Then startRateDate = StartPrice
        If EndPrice < endRateDate Then endRateDate = EndPrice
      End If

      Dim openedSecondTempFile As Boolean = False
      ' With a second price source, each source first writes its own temp file,
      ' pm-<PriceID>-temp.erb. Those files are merged into the main file further down.
      If cEx.PriceID2 > 0 Then
        openedSecondTempFile = True
        OpenTempExchangeRateFile(False, cEx.PriceID1, False)
        OpenTempExchangeRateFile(False, cEx.PriceID2, True)
      End If

      ' openedSecondTempFile tells the loader whether temp files were opened. With a single price
      ' source it is False, and the main file opened above is the one left open for writing.
      pb.LoadPriceExchangeRates(cEx.PriceID1, cEx.PriceAskID1, cEx.InversePrice1, startRateDate, endRateDate, Me, openedSecondTempFile, False)

      ' Both temp writers are closed before being reopened for reading, so everything written is
      ' flushed and the reader starts at byte 0.
      If cEx.PriceID2 <> 0 Then
        CloseTempExchangeRateFile(False)

        pb.LoadPriceExchangeRates(cEx.PriceID2, cEx.PriceAskID2, cEx.InversePrice2, startRateDate, endRateDate, Me, openedSecondTempFile, True)

        CloseTempExchangeRateFile(True)

        OpenTempExchangeRateFile(True, cEx.PriceID1, False)
        OpenTempExchangeRateFile(True, cEx.PriceID2, True)
        ' The merge writes through bw into the main file, which is still open for writing from the
        ' start of this method.
        MergeExchangeRates()
        CloseTempExchangeRateFile(False)
        CloseTempExchangeRateFile(True)
      End If

      pb = Nothing
    Else
      CloseExchangeRateFile()
      Dim sMessage = String.Format(Properties.Resources.ERROR_EXCHANGE_RATE_UNDEFINED, cEx.ExchangeSymbol, cEx.BaseSymbol)
      pmError.PexErrorLog.Write(sMessage)
      Throw New Exception(sMessage)
    End If
    ' Closing here flushes the main writer. Readers open the file again later through
    ' InitializeExchangeRate.
    CloseExchangeRateFile()
  End Sub

  ''' <summary>
  ''' Filled by ReadCurrencyNames on first access and then kept for the life of this instance.
  ''' </summary>
  Private ReadOnly sCurrencyNameList As Lazy(Of IList(Of String)) =
    New Lazy(Of IList(Of String))(Function() ReadCurrencyNames())

  Public ReadOnly Property CurrencyNames() As IEnumerable(Of String)
    Get
      Return sCurrencyNameList.Value
    End Get
  End Property

  ''' <summary>
  ''' Returns every column of config_Currency as a table named "Currencies", ordered by Name. The
  ''' Using blocks dispose the adapter, command and connection even when Fill throws.
  ''' </summary>
  Public Function getCurrencies() As DataSet
    Using cn As SqlServerCe.SqlCeConnection = Me.Connection
      cn.Open()

      Using cm As New SqlServerCe.SqlCeCommand("SELECT * FROM config_Currency Order By [Name] ", cn)
        Using da As New SqlServerCe.SqlCeDataAdapter(cm)
          Dim dsReturn As New DataSet
          da.Fill(dsReturn, "Currencies")
          Return dsReturn
        End Using
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Pairs each currency Name with its CurrencyDesc, in Name order.
  ''' </summary>
  Public Function GetCurrenciesInfo() As IEnumerable(Of CurrencyInfo)
    Dim currencyInfos = New List(Of CurrencyInfo)()

    Data.DatabasePool.Instance("pmDB.sdf").ExecuteReader("SELECT Name, CurrencyDesc FROM config_Currency Order By [Name] ",
                                                         Function(reader As IDataReader)
                                                           currencyInfos.Add(New CurrencyInfo(GetDBString(reader, "Name"), GetDBString(reader, "CurrencyDesc")))
                                                           Return True
                                                         End Function)

    Return currencyInfos
  End Function


  ''' <summary>
  ''' The fields are cleared first, so an unknown name leaves a blank record instead of the
  ''' previously loaded currency. A Nothing name is sent as an empty string.
  ''' </summary>
  Public Sub LoadCurrency(ByVal currencyName As String)
    Dim sSQL As String = "SELECT * FROM config_Currency Where [Name]=@Name"
    'Set the current record
    CurrentRecord.Name = String.Empty
    CurrentRecord.Description = String.Empty
    CurrentRecord.Symbol = String.Empty
    CurrentRecord.FormatString = String.Empty

    Using cn As SqlServerCe.SqlCeConnection = Connection
      cn.Open()

      Using cm = New SqlServerCe.SqlCeCommand(sSQL, cn)
        cm.Parameters.AddWithValue("@Name", If(currencyName, String.Empty))
        Using dr As SqlServerCe.SqlCeDataReader = cm.ExecuteReader
          ' Only the first matching row is used.
          If dr.Read() Then
            CurrentRecord.Name = GetDBString(dr, "Name")
            CurrentRecord.Description = GetDBString(dr, "CurrencyDesc")
            CurrentRecord.Symbol = GetDBString(dr, "CurrencySymbol")
            CurrentRecord.FormatString = GetDBString(dr, "CurrencyCulture")
          End If

        End Using
      End Using

    End Using
  End Sub

  ''' <summary>
  ''' Runs once, through sCurrencyNameList. Names come back in the table's Name order.
  ''' </summary>
  Private Function ReadCurrencyNames() As IList(Of String)
    Dim currencyNames As New List(Of String)()

    Using cn As SqlServerCe.SqlCeConnection = Connection
      cn.Open()

      Using cm As New SqlServerCe.SqlCeCommand("SELECT * FROM config_Currency Order By [Name]", cn)
        Using dr As SqlServerCe.SqlCeDataReader = cm.ExecuteReader
          While dr.Read()
            currencyNames.Add(GetDBString(dr, "Name"))
          End While

        End Using
      End Using
    End Using

    Return currencyNames
  End Function

  ''' <summary>
  '''   Returns whether or not the instrument is a Forex Major Currency Symbol
  '''   A string of length 6 that is comprised of the IsMajor value for two currencies out of our set of majors
  '''   (1=Major, 0=Minor).
  ''' </summary>
  Public Function IsMajorCurrency(ByVal sSymbol As String) As Boolean
    ' The count is set from a query that counts how many of the two three-letter halves are rows
    ' flagged MajorCurrency=1. For example, "EURUSD" splits into "EUR" and "USD", and is a major
    ' pair only when the count is 2.
    Dim iCount As Integer = 0
    Dim bRet As Boolean = False
    Dim sCurrency1 As String = "", sCurrency2 As String = ""

    ' Any symbol that is not exactly six characters is never a pair. A Nothing symbol throws here
    ' instead.
    If sSymbol.Length <> 6 Then
      Return False
    End If

    sCurrency1 = sSymbol.Substring(0, 3)
    sCurrency2 = sSymbol.Substring(3, 3)

    Dim sSQL As String = "SELECT Count(*) as MajorCount From config_Currency Where MajorCurrency=1 and Name in (@S1,@S2)"

    Using cn As SqlServerCe.SqlCeConnection = Connection
      cn.Open()

      Using cm As New SqlServerCe.SqlCeCommand(sSQL, cn)
        cm.Parameters.Add("@S1", SqlDbType.NVarChar, 50).Value = sCurrency1
        cm.Parameters.Add("@S2", SqlDbType.NVarChar, 50).Value = sCurrency2

        Using dr As SqlServerCe.SqlCeDataReader = cm.ExecuteReader

          If dr.Read() Then
            iCount = GetDBInteger(dr, "MajorCount")
          End If
        End Using
      End Using
    End Using

    ' A pair such as "EUREUR" matches one row at most, so it gives a count of 1 and returns False.
    If iCount = 2 Then
      bRet = True
    End If

    Return bRet
  End Function

  ''' <summary>
  ''' The flag is written as a literal 1 or 0 in the SQL, while the name goes in as a parameter.
  ''' </summary>
  Public Sub updateCurrencyMajorDesignation(ByVal sCurrency As String, ByVal bMajor As Boolean)
    Dim sSQL As String = "Update config_Currency Set MajorCurrency=" & If(bMajor, "1", "0") & " Where Name=@Name"

    Using cn As SqlServerCe.SqlCeConnection = Connection
      cn.Open()

      Using cm As New SqlServerCe.SqlCeCommand
        cm.Connection = cn
        cm.CommandType = CommandType.Text
        cm.CommandText = sSQL
        cm.Parameters.AddWithValue("@Name", If(sCurrency, String.Empty))
        cm.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Inserts one ConversionRate row. The two Boolean flags are stored as bits 1 or 0, and Modified
  ''' is set by the database's GetDate().
  ''' </summary>
  Public Sub addConversionRate(ByVal fromCur As String, ByVal toCur As String, ByVal rateSymbol As String, ByVal bDivide As Boolean,
    ByVal pricesourceID As Integer, ByVal rateSymbol2 As String, ByVal bDivide2 As Boolean)
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Dim cm As New SqlServerCe.SqlCeCommand
    Try
      cn.Open()
      Dim sSQL As String = "INSERT INTO ConversionRate (BaseCurrency,ExchangeCurrency,Symbol,Inverse,PriceSourceID,Symbol2,Inverse2,Modified)"
      sSQL += " VALUES(@BaseCurrency,@ExchangeCurrency,@Symbol,@Inverse,@PriceSourceID,@Symbol2,@Inverse2,GetDate())"
      cm = New SqlServerCe.SqlCeCommand(sSQL, cn)

      cm.Parameters.Add("@BaseCurrency", SqlDbType.NVarChar, 10).Value = fromCur
      cm.Parameters.Add("@ExchangeCurrency", SqlDbType.NVarChar, 10).Value = toCur
      cm.Parameters.Add("@Symbol", SqlDbType.NVarChar, 10).Value = rateSymbol
      If bDivide = True Then
        cm.Parameters.Add("@Inverse", SqlDbType.Bit).Value = 1
      Else
        cm.Parameters.Add("@Inverse", SqlDbType.Bit).Value = 0
      End If
      cm.Parameters.Add("@PriceSourceID", SqlDbType.Int).Value = pricesourceID
      cm.Parameters.Add("@Symbol2", SqlDbType.NVarChar, 10).Value = rateSymbol2
      If bDivide2 = True Then
        cm.Parameters.Add("@Inverse2", SqlDbType.Bit).Value = 1
      Else
        cm.Parameters.Add("@Inverse2", SqlDbType.Bit).Value = 0
      End If
      cm.ExecuteNonQuery()

    Catch ex As Exception
      Throw
    Finally
      cm.Dispose()
      cn.Close()
      cn.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Rewrites both symbols, both inverse flags and the price source of the row with the given ID,
  ''' and stamps Modified with GetDate().
  ''' </summary>
  Public Sub updateConversionRate(ByVal conversionrateID As Integer, ByVal rateSymbol As String, ByVal bDivide As Boolean,
    ByVal pricesourceID As Integer, ByVal rateSymbol2 As String, ByVal bDivide2 As Boolean)
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Dim cm As New SqlServerCe.SqlCeCommand
    Try
      cn.Open()
      Dim sSQL As String = "Update ConversionRate Set "
      sSQL += "Symbol=@Symbol,Inverse=@Inverse,PriceSourceID=@PriceSourceID,Symbol2=@Symbol2,Inverse2=@Inverse2,Modified=GetDate() "
      sSQL += "Where ID=@ConversionRateID"
      cm = New SqlServerCe.SqlCeCommand(sSQL, cn)
      cm.Parameters.Add("@ConversionRateID", SqlDbType.NVarChar, 10).Value = conversionrateID
      cm.Parameters.Add("@Symbol", SqlDbType.NVarChar, 10).Value = rateSymbol
      If bDivide = True Then
        cm.Parameters.Add("@Inverse", SqlDbType.Bit).Value = 1
      Else
        cm.Parameters.Add("@Inverse", SqlDbType.Bit).Value = 0
      End If
      cm.Parameters.Add("@PriceSourceID", SqlDbType.Int).Value = pricesourceID
      cm.Parameters.Add("@Symbol2", SqlDbType.NVarChar, 10).Value = rateSymbol2
      If bDivide2 = True Then
        cm.Parameters.Add("@Inverse2", SqlDbType.Bit).Value = 1
      Else
        cm.Parameters.Add("@Inverse2", SqlDbType.Bit).Value = 0
      End If

      cm.ExecuteNonQuery()

    Catch ex As Exception
      Throw
    Finally
      cm.Dispose()
      cn.Close()
      cn.Dispose()
    End Try

  End Sub

  Public Sub updateConversionRatesPriceSource(ByVal pricesourceID As Integer)
    'used by Price Source General Settings to adjust all conversion rates to that of the active Price Source.
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Try
      Dim cm As New SqlServerCe.SqlCeCommand
      ' No Where clause, so every conversion-rate row gets the given price source.
      Dim sSQL As String = "Update ConversionRate Set PriceSourceID=" & pricesourceID.ToString
      cm.Connection = cn
      cm.CommandType = CommandType.Text
      cm.CommandText = sSQL
      cn.Open()
      cm.ExecuteNonQuery()
    Catch ex As Exception
      Throw
    Finally
      cn.Close()
      cn.Dispose()
    End Try

  End Sub


  ''' <summary>
  ''' Returns every ConversionRate row as a table named "ConversionRates", sorted by base and then
  ''' exchange currency.
  ''' </summary>
  Public Function ConversionRates() As DataSet
    Dim dsReturn As New DataSet
    Dim cn As SqlServerCe.SqlCeConnection = Me.Connection
    Try
      Dim cm As New SqlServerCe.SqlCeCommand
      Dim da As New SqlServerCe.SqlCeDataAdapter

      Dim sSQL As String = "SELECT * From ConversionRate Order by BaseCurrency, ExchangeCurrency"
      cm.Connection = cn
      cm.CommandType = CommandType.Text
      cm.CommandText = sSQL

      da.SelectCommand = cm

      cn.Open()
      da.Fill(dsReturn, "ConversionRates")

    Catch ex As Exception

      Throw
    Finally
      cn.Close()
      cn.Dispose()
    End Try


    Return dsReturn
  End Function

#Region "ExchangeRate Calculation Stuff"
  ''' <summary>
  ''' The window of rate records loaded by GetRates. After InitializeExchangeRate, its indexes start
  ''' at 0 whatever file record the window began at.
  ''' </summary>
  Private mERBars() As ExchangeRateBarRecord = Nothing
  ''' <summary>
  ''' The 24 bytes are an 8-byte Int64 date from DateTime.ToBinary plus two 8-byte Doubles, the
  ''' winning and losing factors.
  ''' </summary>
  Private exchrateBarFileRecSize As Integer = 24  'Record length for currency factors file
  ''' <summary>
  ''' Set by the instance constructor to the DataFiles folder under the base data directory. Main
  ''' and temp file names are built inside it.
  ''' </summary>
  Private mFileDir As String
  Private mFileName As String = String.Empty     'Binary file for this exchange rate
  Private mExchRateID As Integer = 0  'ID to identify the exchange rate for file access and GetRates calls
  ''' <summary>
  ''' Chooses the "-daily" file name, and decides whether a bar dated exactly on the requested date
  ''' is used itself or the bar before it is used.
  ''' </summary>
  Private mIsDailyRate As Boolean = False
  ''' <summary>
  ''' The last date passed to GetEffectiveRatesForDate. A later date scans forward from mStart, and
  ''' an earlier or equal date scans backward from mRateBarProcessed.
  ''' </summary>
  Private mRateDateProcessed As DateTime = DateTime.MinValue
  ''' <summary>
  ''' The mERBars index where the last forward or backward scan stopped looking.
  ''' </summary>
  Private mRateBarProcessed As Integer = 0
  Private mCurrentRateDate As DateTime = DateTime.MinValue
  ''' <summary>
  ''' The first and last dates in the rate file, filled by GetExchangeRateDateRange. MaxValue means
  ''' they are not known yet.
  ''' </summary>
  Private mStartDate As DateTime = DateTime.MinValue
  Private mEndDate As DateTime = DateTime.MaxValue
  ''' <summary>
  ''' -1 means no window. FindIndex treats these as file record indexes bounding its search, while
  ''' GetEffectiveRatesForDate treats them as indexes into mERBars, and InitializeExchangeRate
  ''' switches them from one meaning to the other.
  ''' </summary>
  Private mStart As Integer = -1
  Private mEnd As Integer = -1
  ''' <summary>
  ''' Rates default to 1, which is also what GetEffectiveRatesForDate reports when no rates are
  ''' loaded.
  ''' </summary>
  Private mWinRate As Double = 1
  Private mLossRate As Double = 1
  ''' <summary>
  ''' One stream shared by every main-file method. Open mode decides whether bw or br wraps it; the
  ''' other is Nothing.
  ''' </summary>
  Private fs As FileStream = Nothing
  Private bw As BinaryWriter = Nothing
  Private br As BinaryReader = Nothing

  ''' <summary>
  ''' Tells FindIndex which side of the requested date the returned record must lie on.
  ''' </summary>
  Public Enum BarDateComparison
    EqualTo = 0
    LessThanOrEqualTo = 1
    LessThan = 2
    GreaterThanOrEqualTo = 3
    GreaterThan = 4
  End Enum

  ''' <summary>
  ''' Handles for the two temp files built from the first and second price sources. Each set is
  ''' opened and closed on its own, selected by the secondTempFile flag.
  ''' </summary>
  Private fsTmp1 As FileStream = Nothing
  Private bwTmp1 As BinaryWriter = Nothing
  Private brTmp1 As BinaryReader = Nothing
  Private fsTmp2 As FileStream = Nothing
  Private bwTmp2 As BinaryWriter = Nothing
  Private brTmp2 As BinaryReader = Nothing

  ''' <summary>
  ''' All exchange-rate file names are built under mFileDir.
  ''' </summary>
  Public Sub New()
    mFileDir = Path.Combine(dspDirectoryMapper.Instance().BaseDataDirectory, "DataFiles\")
  End Sub

  ''' <summary>
  ''' Closes whatever main file is open, removes any old file, creates the folder if needed and
  ''' opens a new empty file for writing. Errors are logged and reported as False, not thrown.
  ''' </summary>
  Private Function CreateExchangeRateFile() As Boolean
    Dim bReturn = False

    CloseExchangeRateFile()
    Try
      Dim f As New FileInfo(mFileName)
      If f.Exists Then
        f.Delete()
      End If
      If Not f.Directory.Exists Then f.Directory.Create()
      fs = New FileStream(mFileName, FileMode.Create)
      bw = New BinaryWriter(fs, System.Text.Encoding.UTF8)
      bReturn = True
    Catch e As Exception
      PexErrorLog.Write("CreateExchangeRateFile() - Error : " & e.Message)
      bReturn = False
    End Try

    Return bReturn
  End Function

  ''' <summary>
  ''' Opens the existing main file and wraps it with a reader or a writer, never both. A missing
  ''' file is logged and gives False without being created. Any file already open is closed first.
  ''' </summary>
  Private Function OpenExchangeRateFile(ByVal bReadOnly As Boolean) As Boolean
    CloseExchangeRateFile()
    Dim bReturn = False

    If File.Exists(mFileName) Then
      Try
        fs = New FileStream(mFileName, FileMode.Open)
        If bReadOnly Then
          br = New BinaryReader(fs, System.Text.Encoding.UTF8)
          bw = Nothing
        Else
          bw = New BinaryWriter(fs, System.Text.Encoding.UTF8)
          br = Nothing
        End If
        bReturn = True
      Catch e As Exception
        PexErrorLog.Write("OpenExchangeRateFile() Error: " & e.Message)
      End Try
    Else
      '  File does not exist.
      PexErrorLog.Write("OpenExchangeRateFile() Error: File Does Not Exist: " & mFileName)
    End If

    Return bReturn
  End Function

  ''' <summary>
  ''' Can be called with nothing open, because each field is checked and reset to Nothing. The
  ''' writer is closed first so its buffered data reaches the file.
  ''' </summary>
  Public Sub CloseExchangeRateFile()
    If bw IsNot Nothing Then
      bw.Close()
      bw = Nothing
    End If
    If br IsNot Nothing Then
      br.Close()
      br = Nothing
    End If
    If fs IsNot Nothing Then
      fs.Close()
      fs = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Temp files are named after the price ID, pm-&lt;prID&gt;-temp.erb. Opening for writing removes
  ''' any old copy, while opening for reading uses OpenOrCreate, so a missing file opens empty
  ''' instead of failing. It returns False only when opening throws.
  ''' </summary>
  Private Function OpenTempExchangeRateFile(ByVal bReadOnly As Boolean, ByVal prID As Integer, ByVal secondTempFile As Boolean) As Boolean
    Dim bReturn As Boolean = True
    Dim mFileNameTmp As String = Path.Combine(mFileDir, "pm-" & prID & "-temp.erb")

    If Not bReadOnly AndAlso File.Exists(mFileNameTmp) Then
      File.Delete(mFileNameTmp)
    End If
    Try
      If Not secondTempFile Then
        fsTmp1 = New FileStream(mFileNameTmp, If(bReadOnly, FileMode.OpenOrCreate, FileMode.Create))
        If bReadOnly Then
          brTmp1 = New BinaryReader(fsTmp1, System.Text.Encoding.UTF8)
          bwTmp1 = Nothing
        Else
          bwTmp1 = New BinaryWriter(fsTmp1, System.Text.Encoding.UTF8)
          brTmp1 = Nothing
        End If
      Else
        fsTmp2 = New FileStream(mFileNameTmp, If(bReadOnly, FileMode.OpenOrCreate, FileMode.Create))
        If bReadOnly Then
          brTmp2 = New BinaryReader(fsTmp2, System.Text.Encoding.UTF8)
          bwTmp2 = Nothing
        Else
          bwTmp2 = New BinaryWriter(fsTmp2, System.Text.Encoding.UTF8)
          brTmp2 = Nothing
        End If
      End If
    Catch e As Exception
      PexErrorLog.Write("OpenTempExchangeRateFile() - File (" & mFileNameTmp & "), Error: " & e.Message)
      bReturn = False
    End Try

    Return bReturn
  End Function

  ''' <summary>
  ''' Uses the same 24-byte layout as the main file, so ReadExchangeRateBarRecord can decode either.
  ''' The chosen temp writer must be open, or the Write call throws.
  ''' </summary>
  Public Sub AppendTempExchangeRate(ByVal erbRec As ExchangeRateBarRecord, ByVal secondTempFile As Boolean)
    'Writes to one of two temp files of exchange rates with the date as Int64 to save space and time used.
    If Not secondTempFile Then
      bwTmp1.Write(erbRec.RateDate.ToBinary())
      bwTmp1.Write(erbRec.WinningCF)
      bwTmp1.Write(erbRec.LosingCF)
    Else
      bwTmp2.Write(erbRec.RateDate.ToBinary())
      bwTmp2.Write(erbRec.WinningCF)
      bwTmp2.Write(erbRec.LosingCF)
    End If

  End Sub

  ''' <summary>
  ''' The chosen temp file must have been opened for reading, so that its reader is set.
  ''' </summary>
  Public Function ReadTempExchangeRateBarRecord(ByVal secondTempFile As Boolean) As ExchangeRateBarRecord
    'Reads temp rate file, either temp 1 or 2.
    Dim erb As ExchangeRateBarRecord
    If Not secondTempFile Then
      erb = ReadExchangeRateBarRecord(brTmp1)
    Else
      erb = ReadExchangeRateBarRecord(brTmp2)
    End If

    Return erb
  End Function

  ''' <summary>
  ''' Counts whole records: a 240-byte file gives 10.
  ''' </summary>
  Public Function GetTempExchangeRateRecordCount(ByVal secondTempFile As Boolean) As Integer
    Return Convert.ToInt32(If(secondTempFile, fsTmp2, fsTmp1).Length / exchrateBarFileRecSize)
  End Function

  ''' <summary>
  ''' Each pass writes one record dated by the first file's current record, with factors multiplied
  ''' across both files. It then advances the side with the earlier date, or both when the dates are
  ''' equal, but only while that side has records left. For example, dates 1,2,3 against 2,3 write
  ''' three records, and date 1 is combined with the second file's date-2 factors. The loop stops
  ''' once the side that should advance is exhausted.
  ''' </summary>
  Private Sub MergeExchangeRates()
    'Merges winning and losing factors from two sources since one or more price files could have different sets of rates.
    'This process creates a new combined rates file that has both winning and losing factors in one file using
    'only those dates present on both files.
    Dim erb1 As ExchangeRateBarRecord
    Dim erb2 As ExchangeRateBarRecord
    Dim numRates1 As Integer = 0
    Dim index1 As Integer = 0
    Dim numRates2 As Integer = 0
    Dim index2 As Integer = 0
    Dim bAdvance1 As Boolean
    Dim bAdvance2 As Boolean
    Dim newRate As ExchangeRateBarRecord

    numRates1 = GetTempExchangeRateRecordCount(False)
    numRates2 = GetTempExchangeRateRecordCount(True)
    bAdvance1 = True
    bAdvance2 = True

    ' If either temp file is empty, nothing is written and the main file stays empty.
    If numRates1 = 0 Or numRates2 = 0 Then Exit Sub

    While bAdvance1 Or bAdvance2

      If bAdvance1 Then
        erb1 = ReadTempExchangeRateBarRecord(False)
        index1 += 1
      End If

      If bAdvance2 Then
        erb2 = ReadTempExchangeRateBarRecord(True)
        index2 += 1
      End If

      bAdvance1 = False
      bAdvance2 = False
      'Merge dates common to both price files. CFs are multiplied together.
      newRate.RateDate = erb1.RateDate
      newRate.WinningCF = erb1.WinningCF * erb2.WinningCF

      newRate.LosingCF = erb1.LosingCF * erb2.LosingCF

      AppendExchangeRate(newRate)

      ' The advance flags are cleared above, so the loop ends when neither side may move.
      If erb1.RateDate = erb2.RateDate Then
        If index1 < numRates1 Then
          bAdvance1 = True
        End If
        If index2 < numRates2 Then
          bAdvance2 = True
        End If
      ElseIf erb1.RateDate < erb2.RateDate Then
        If index1 < numRates1 Then
          bAdvance1 = True
        End If
      Else
        If index2 < numRates2 Then
          bAdvance2 = True
        End If
      End If
    End While

  End Sub

  Public Sub CloseTempExchangeRateFile(ByVal secondTempFile As Boolean)
    If Not secondTempFile Then
      If bwTmp1 IsNot Nothing Then
        bwTmp1.Close()
        bwTmp1 = Nothing
      End If
      If brTmp1 IsNot Nothing Then
        brTmp1.Close()
        brTmp1 = Nothing
      End If
      If fsTmp1 IsNot Nothing Then
        fsTmp1.Close()
        fsTmp1 = Nothing
      End If
    Else
      If bwTmp2 IsNot Nothing Then
        bwTmp2.Close()
        bwTmp2 = Nothing
      End If
      If brTmp2 IsNot Nothing Then
        brTmp2.Close()
        brTmp2 = Nothing
      End If
      If fsTmp2 IsNot Nothing Then
        fsTmp2.Close()
        fsTmp2 = Nothing
      End If
    End If
  End Sub

  ''' <summary>
  ''' Needs the main file open for writing, either from CreateExchangeRateFile or from
  ''' OpenExchangeRateFile(False); otherwise bw is Nothing and Write throws.
  ''' </summary>
  Public Sub AppendExchangeRate(ByVal erbRec As ExchangeRateBarRecord)
    'Append a rate when pricebarFile isn't available at this time
    bw.Write(erbRec.RateDate.ToBinary())
    bw.Write(erbRec.WinningCF)
    bw.Write(erbRec.LosingCF)
  End Sub

  Public Sub InitializeExchangeRate(ByVal erID As Integer, ByVal isDailyRate As Boolean, ByVal startDate As DateTime, ByVal endDate As DateTime)
    'Retrieve winning and losing exchange rates given exchange rate ID, start, end date range.
    'Assumes ExchangeRateID is same as the PriceBarServer ID for that price file.
    Dim iStart As Integer
    Dim iEnd As Integer

    ' This resets mStart and mEnd to -1, so the FindIndex calls below search the whole file.
    SetExchRateID(erID, isDailyRate)

    If OpenExchangeRateFile(True) = False Then
      PexErrorLog.Write("InitializeExchangeRate - Failed because of OpenExchangeRateFile().")
      Exit Sub
    Else
      iStart = -1
      iEnd = -1
      mStart = -1
      mEnd = -1
      mStartDate = DateTime.MaxValue
      mEndDate = DateTime.MinValue
      Try
        Dim retDate As DateTime = DateTime.MinValue
        'Always retrieve the exchange rates one past the end of the requested range.
        iStart = FindIndex(startDate, BarDateComparison.GreaterThanOrEqualTo, retDate)
        ' In a non-daily file, an exact start match steps back one record so the bar before the
        ' start is loaded too. For example, records dated 10, 20 and 30 with startDate 20 give
        ' index 1, which becomes 0.
        If retDate = startDate And isDailyRate = False Then
          iStart -= 1
        End If
        ' With an endDate of 25, the last record on or before it is index 1 (date 20). Together
        ' with the step-back above, that loads file records 0 and 1.
        iEnd = FindIndex(endDate, BarDateComparison.LessThanOrEqualTo, retDate)
        If retDate = endDate And isDailyRate = False Then
          iEnd -= 1
        End If
        ' If either FindIndex call throws, the Catch is reached before this point and mStart stays
        ' -1, so GetEffectiveRatesForDate then reports rates of 1.
        mStart = iStart
        If mStart < 0 Then
          mStart = 0
        End If
        mEnd = iEnd
        ' A window always holds at least one record.
        If mEnd < mStart Then
          mEnd = mStart
        End If
        GetRates(mStart, mEnd)
        ' Indexes are rebased to mERBars. Example: mStart 3 and mEnd 7 load file records 3 to 7
        ' into mERBars(0..4). mEnd then becomes the count 5 and mStart 0, so the forward scan
        ' visits indexes 0 to 4.
        mEnd = mEnd - mStart + 1
        mStart = 0

      Catch ex As Exception
        PexErrorLog.Write("InitializeExchangeRate - Failed, no bars in range " & Convert.ToString(startDate) & " - " & Convert.ToString(endDate))
      Finally
        CloseExchangeRateFile()
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Loads file records iStart to iEnd inclusive into mERBars. If fs is not already open, the
  ''' method opens the file itself and closes it afterwards; a file the caller opened is left open.
  ''' </summary>
  Private Sub GetRates(ByVal iStart As Integer, ByVal iEnd As Integer)
    'Wrapper for pmEngine function that lets PES read the exchange rate file and return the arrays.
    mERBars = Nothing
    Dim bSelfOpened As Boolean = False
    If fs Is Nothing Then
      bSelfOpened = True
      If OpenExchangeRateFile(True) = False Then
        PexErrorLog.Write("GetRates - Failed because of OpenExchangeRateFile")
        Exit Sub
      End If
    End If

    ' For example, iStart 3 and iEnd 7 size the array to 5 records and the buffer to 120 bytes.
    ReDim mERBars(iEnd - iStart)
    Dim buf(((iEnd - iStart + 1) * exchrateBarFileRecSize) - 1) As Byte

    Try
      ' The buffer is filled with one read starting at byte iStart × 24, which is 72 for record 3.
      fs.Seek(iStart * exchrateBarFileRecSize, SeekOrigin.Begin)
      fs.Read(buf, 0, (iEnd - iStart + 1) * exchrateBarFileRecSize)
      Using ms As New MemoryStream(buf)
        ' This local br hides the field br, so records are decoded from the in-memory buffer and
        ' not from the file reader.
        Using br As New BinaryReader(ms)
          Dim n As Integer = 0
          ms.Seek(0, System.IO.SeekOrigin.Begin)
          For i As Integer = iStart To iEnd
            mERBars(n) = ReadExchangeRateBarRecord(br)
            n = n + 1
          Next
        End Using
      End Using

    Catch e As Exception
      PexErrorLog.Write("dspCurrency.GetRates caught an exception: " & e.Message)
    Finally
      If bSelfOpened Then CloseExchangeRateFile()
    End Try
  End Sub


  ''' <summary>
  ''' Records the rates at or before rateDate. Successive calls reuse mStart and mRateBarProcessed,
  ''' so dates passed in rising order cost only a short forward step each time.
  ''' </summary>
  Public Sub GetEffectiveRatesForDate(ByVal rateDate As DateTime)
    'Set the current winning and losing rates for the requested date.
    Try

      ' Exit Try also skips updating mRateDateProcessed.
      If (mStart = -1) Then
        ' no exchange rates available
        mCurrentRateDate = rateDate
        mRateBarProcessed = 0
        mWinRate = 1
        mLossRate = 1
        Exit Try
      End If
      ' Forward scan: each bar dated before rateDate is taken and the scan goes on. For example,
      ' with bars dated 10, 20 and 30 and rateDate 25, bar 20 is taken before bar 30 stops the
      ' loop, and mStart becomes 1. A rateDate past every bar ends on the last bar.
      If rateDate > mRateDateProcessed Then
        For i As Integer = mStart To mEnd - 1
          mRateBarProcessed = i
          ' If the very first bar scanned is already later than rateDate, i - 1 falls before the
          ' array. The Catch below logs it and the previous rates stay in place.
          If mERBars(i).RateDate > rateDate Then
            mCurrentRateDate = mERBars(i - 1).RateDate
            mWinRate = mERBars(i - 1).WinningCF
            mLossRate = mERBars(i - 1).LosingCF
            mStart = i - 1
            Exit For
          ElseIf mERBars(i).RateDate = rateDate Then
            ' A daily file uses the bar dated exactly rateDate. Other files use the bar before it,
            ' as the else branch shows.
            If mIsDailyRate Then
              mCurrentRateDate = mERBars(i).RateDate
              mWinRate = mERBars(i).WinningCF
              mLossRate = mERBars(i).LosingCF
              mStart = i
              Exit For
            Else 'use winning and losing forward for a rollback date, back off the index.
              mCurrentRateDate = mERBars(i - 1).RateDate
              mWinRate = mERBars(i - 1).WinningCF
              mLossRate = mERBars(i - 1).LosingCF
              mStart = i - 1
              Exit For
            End If
          Else
            mCurrentRateDate = mERBars(i).RateDate
            mWinRate = mERBars(i).WinningCF
            mLossRate = mERBars(i).LosingCF
            mStart = i
          End If
        Next
      Else
        ' Backward scan, used when dates go back in time. It walks down from the last bar visited
        ' until it finds a bar dated before rateDate, applying the same exact-match rule as the
        ' forward scan. For example, bars 10, 20, 30 with rateDate 20 in a non-daily file end on
        ' bar 10.
        For i As Integer = mRateBarProcessed To 0 Step -1
          If mERBars(i).RateDate < rateDate Then
            mCurrentRateDate = mERBars(i).RateDate
            mWinRate = mERBars(i).WinningCF
            mLossRate = mERBars(i).LosingCF
            mStart = i
            Exit For
          ElseIf mERBars(i).RateDate = rateDate Then
            If mIsDailyRate Then
              mCurrentRateDate = mERBars(i).RateDate
              mWinRate = mERBars(i).WinningCF
              mLossRate = mERBars(i).LosingCF
              mStart = i
              Exit For
            Else
              mCurrentRateDate = mERBars(i - 1).RateDate
              mWinRate = mERBars(i - 1).WinningCF
              mLossRate = mERBars(i - 1).LosingCF
              mStart = i - 1
              Exit For
            End If
          Else
            mCurrentRateDate = mERBars(i).RateDate
            mWinRate = mERBars(i).WinningCF
            mLossRate = mERBars(i).LosingCF
            mStart = i
          End If
        Next

      End If
      ' Not reached after an exception, so the next call picks its direction from the last date
      ' that succeeded.
      mRateDateProcessed = rateDate
    Catch ex As Exception
      PexErrorLog.Write("GetRates() - Failed, no bars in range " & Convert.ToString(rateDate) & ", Details " & ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Both values come from the latest GetEffectiveRatesForDate call and are 1 until rates are
  ''' found.
  ''' </summary>
  Public ReadOnly Property WinningExchangeRate() As Double
    Get
      Return mWinRate
    End Get
  End Property

  Public ReadOnly Property LosingExchangeRate() As Double
    Get
      Return mLossRate
    End Get
  End Property

  ''' <summary>
  ''' Releases the main file if a caller left it open, for example through FindIndex or GetRates
  ''' opened by someone else.
  ''' </summary>
  Public Sub TerminateExchangeRate()
    CloseExchangeRateFile()
  End Sub

  ''' <summary>
  ''' True only when the file starts strictly before startDate and ends on or after endDate. For
  ''' example, a file spanning days 5 to 300 fails for days 5 to 100 but passes for days 6 to 300.
  ''' </summary>
  Public Function ExchangeDataExistsForDateRange(ByVal erID As Integer, ByVal isDailyRate As Boolean, ByVal startDate As DateTime, ByVal endDate As DateTime) As Boolean
    SetExchRateID(erID, isDailyRate)

    GetExchangeRateDateRange()

    ' SetExchRateID set both dates to MaxValue. They stay that way when GetExchangeRateDateRange
    ' cannot open the file or finds it empty.
    If mStartDate = DateTime.MaxValue Then
      Return False
    ElseIf mEndDate = DateTime.MaxValue Then
      Return False
    ElseIf mStartDate >= startDate Then
      Return False
    ElseIf mEndDate < endDate Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Clears the log file ExchRate-&lt;id&gt;.txt, then writes a header and one tab-separated line
  ''' per record: date, winning rate and losing rate.
  ''' </summary>
  Public Sub LogExchangeRates()
    Dim erb As New ExchangeRateBarRecord
    Dim bSelfOpened As Boolean = False
    If fs Is Nothing Then
      bSelfOpened = True
      If OpenExchangeRateFile(True) = False Then
        Exit Sub
      End If
    End If

    Dim recordsMax As Integer
    ' The record count is the file length divided by 24, so a 240-byte file gives 10.
    recordsMax = CInt((fs.Length / exchrateBarFileRecSize))
    Dim lng As Integer = CInt(((recordsMax + 1) * exchrateBarFileRecSize))


    Dim buf((lng) - 1) As Byte
    Dim logFileName As String = "ExchRate-" & mExchRateID.ToString & ".txt"

    PexErrorLog.ClearLog(Nothing, logFileName)

    Dim columns As New List(Of String)
    columns.Clear()
    columns.Add("Date")
    columns.Add("Winning Rate")
    columns.Add("Losing Rate")
    PexErrorLog.WriteTabbedData(columns, logFileName)

    Try
      fs.Seek(0, SeekOrigin.Begin)
      fs.Read(buf, 0, (recordsMax + 1) * exchrateBarFileRecSize)
      Using ms As New MemoryStream(buf)
        Using br As New BinaryReader(ms)
          ms.Seek(0, System.IO.SeekOrigin.Begin)
          For i As Integer = 0 To recordsMax
            erb = ReadExchangeRateBarRecord(br)
            columns.Clear()
            Dim s As String = erb.RateDate.ToShortDateString()
            columns.Add(s)
            s = erb.WinningCF.ToString()
            columns.Add(s)
            s = erb.LosingCF.ToString()
            columns.Add(s)
            PexErrorLog.WriteTabbedData(columns, logFileName)
          Next
        End Using
      End Using

    Catch
    Finally
      ' Any read error is swallowed by the empty Catch. The file is still closed, but only when
      ' this method opened it.
      If bSelfOpened Then CloseExchangeRateFile()

    End Try
  End Sub

  Private Sub SetExchRateID(ByVal iExchRateID As Integer, ByVal bIsDailyRate As Boolean)
    'Specify exchange rate ID, used as part of filename for binary file access. File name is 
    'same as mExchRateID except if it is daily, then "-daily" is added (to distinguish it from the
    'associated Monthly exchange rate file that has the same ID. -daily files are built for long time periods and all bar types input price files.
    'This allows daily, weekly and monthly bar sizes to access the most appropriate exchange rates for the bar size selected at launch. 
    ' ExchangeRateID is the PriceBarServer ID of the associated price file from which the dates for the rate calcs are derived.

    mExchRateID = iExchRateID
    ' For example, ID 42 gives "pm-42-daily.erb" when the rate is daily and "pm-42.erb" otherwise,
    ' both in mFileDir.
    mIsDailyRate = bIsDailyRate
    If bIsDailyRate Then
      mFileName = Path.Combine(mFileDir, "pm-" & mExchRateID & "-daily.erb")
    Else
      mFileName = Path.Combine(mFileDir, "pm-" & mExchRateID & ".erb")
    End If

    ' These resets mean FindIndex searches the whole new file and the cached dates are treated as
    ' unknown.
    mStart = -1
    mEnd = -1
    mStartDate = DateTime.MaxValue
    mEndDate = DateTime.MaxValue

  End Sub

  Private Function GetExchangeRateDateRange() As Boolean
    'Sets the starting and ending dates for this exchange rate file for this instance. These dates are not necessarily the
    'same as the dates on the associated price file. The exchange rate file may be longer than that of the associated price file due
    'to initial overbuilding(allows for cross exchange price files of different lengths) or updates to a price file but not the associated exchange rate file.

    Dim bReturn As Boolean = True
    If OpenExchangeRateFile(True) Then
      ' After this, mStart is 0 and mEnd is the last record index. A 240-byte file holds 10
      ' records, so mEnd is 9, and later FindIndex calls search that full range.
      mStart = 0
      mEnd = 0

      Try
        If fs.Length > 0 Then
          ' The Return False in the else branch still runs Finally, so the file is closed either
          ' way.
          mEnd = CInt((fs.Length / exchrateBarFileRecSize)) - 1
          mStartDate = GetBarDateFromFile(mStart)
          mEndDate = GetBarDateFromFile(mEnd)
        Else
          PexErrorLog.Write("dspCurrency::GetExchangeRateDateRange failed to get exchange rate range because data file is empty: " & fs.Name)
          Return False
        End If
      Catch ex As Exception
        PexErrorLog.Write("dspCurrency::GetExchangeRateDateRange Error: No data in the range. Details: ", ex.Message)
        bReturn = False
      Finally
        CloseExchangeRateFile()
      End Try
    Else
      PexErrorLog.Write("dspCurrency::GetExchangeRateDateRange failed to Open exchange rate File")
      Return False
    End If

    Return bReturn
  End Function

  ''' <summary>
  ''' Returns the file record index of the record on the requested side of inDate, and sets
  ''' rateDateFound to that record's date. If fs is already open it must have a reader (br), because
  ''' every date is read through br.
  ''' </summary>
  Private Function FindIndex(ByVal inDate As Date, ByVal comparisonOperator As dspCurrency.BarDateComparison, ByRef rateDateFound As Date) As Integer
    Dim iStart As Long = 0
    Dim iEnd As Long = 0
    Dim iPos As Long = 0
    Dim dt As Date = DateTime.MinValue
    Dim bFound As Boolean = False
    Dim bSelfOpenedFile As Boolean = False

    ' A file opened here is closed in Finally, and also before each early return below.
    If fs Is Nothing Then
      If Not OpenExchangeRateFile(True) Then
        PexErrorLog.Write("FindIndex - Failed, no opened exchage rate file")
        Return 0
      End If
      bSelfOpenedFile = True
    End If
    'Return index at start of date range
    Dim lngStartPosition As Long = fs.Position
    'If we have an endDate less than or equal to mEndDate, use it, else default to mEnd
    If mEnd = -1 Then      ' not set in InitialzieExchangeRate, so make the search range the entire file
      iEnd = CLng(((fs.Length) / exchrateBarFileRecSize)) - 1
    Else                  ' use mEnd specified in InitialzieExchangeRate
      iEnd = mEnd
    End If

    'If mStart is set, and the given startDate is greater than or equal to mStartDate, use it as iStart
    If mStart >= 0 Then
      ' A window set by InitializeExchangeRate or GetExchangeRateDateRange narrows the search.
      ' Otherwise the search starts at record 0.
      iStart = mStart
    End If

    Try
      fs.Seek(iStart * exchrateBarFileRecSize, SeekOrigin.Begin)
      Dim d1 As Date = System.DateTime.FromBinary(br.ReadInt64)

      fs.Seek(iEnd * exchrateBarFileRecSize, SeekOrigin.Begin)
      Dim d2 As Date = System.DateTime.FromBinary(br.ReadInt64)

      ' Quick checks against the first and last records of the range. For example, a
      ' GreaterThanOrEqualTo search whose first record already qualifies returns that record
      ' without a binary search.
      Select Case comparisonOperator

        Case BarDateComparison.GreaterThanOrEqualTo
          If d1 >= inDate Then
            If bSelfOpenedFile Then CloseExchangeRateFile()
            rateDateFound = d1
            Return CInt(iStart)
          End If
        Case BarDateComparison.GreaterThan
          If d1 > inDate Then
            If bSelfOpenedFile Then CloseExchangeRateFile()
            rateDateFound = d1
            Return CInt(iStart)
          End If
        Case BarDateComparison.LessThanOrEqualTo
          If d2 <= inDate Then
            If bSelfOpenedFile Then CloseExchangeRateFile()
            rateDateFound = d2
            Return CInt(iEnd)
          End If
        Case BarDateComparison.LessThan
          If d2 < inDate Then
            If bSelfOpenedFile Then CloseExchangeRateFile()
            rateDateFound = d2
            Return CInt(iEnd)
          End If
        Case BarDateComparison.EqualTo
          If d1 = inDate Then
            If bSelfOpenedFile Then CloseExchangeRateFile()
            rateDateFound = d1
            Return CInt(iStart)
          ElseIf d2 = inDate Then
            If bSelfOpenedFile Then CloseExchangeRateFile()
            rateDateFound = d2
            Return CInt(iEnd)
          End If


      End Select

      ' Find the given date or closest date successfully
      fs.Seek(iStart, SeekOrigin.Begin)
      ' A binary search over record indexes. Each probe reads only the 8-byte date through
      ' GetBarDateFromFile.
      While iStart <= iEnd
        ' CInt rounds halves to even, so (0+1)/2 gives 0 and (1+2)/2 gives 2. Either result stays
        ' within iStart..iEnd.
        iPos = CInt(((iStart + iEnd) / 2))

        ' A probe past the end of the file is not read, so dt keeps its previous value.
        If (iPos * exchrateBarFileRecSize) < fs.Length Then
          dt = GetBarDateFromFile(iPos)
        End If

        If dt > inDate Then
          iEnd = iPos - 1
        ElseIf dt < inDate Then
          iStart = iPos + 1

        Else
          'Found record at position iPos. Return position of prior or same date
          bFound = True
          ' On an exact match, the strict comparisons move one record off the matching date.
          ' LessThan is held at index 0.
          Select Case comparisonOperator
            Case BarDateComparison.EqualTo
            Case BarDateComparison.LessThanOrEqualTo

            Case BarDateComparison.LessThan
              iPos -= 1
              If iPos < 0 Then iPos = 0
            Case BarDateComparison.GreaterThan
              iPos += 1
          End Select
          Exit While
        End If
      End While

      If Not bFound Then
        'Return index to requested date or the next greater record date
        Select Case comparisonOperator
          ' With no exact match, iPos is the last record probed, and it is moved to the requested
          ' side. For example, with dates 10, 20 and 30 and inDate 25, the last probe is index 2
          ' (date 30). GreaterThanOrEqualTo keeps index 2, while LessThanOrEqualTo moves to index
          ' 1 (date 20).
          Case BarDateComparison.LessThanOrEqualTo, BarDateComparison.LessThan
            If inDate < dt Then iPos -= 1
          Case BarDateComparison.GreaterThanOrEqualTo, BarDateComparison.GreaterThan
            If inDate > dt Then iPos += 1
          ' EqualTo with no exact match ends up here and throws.
          Case Else
            PexErrorLog.Write("FindIndex - Invalid comparison operator : ", Convert.ToString(CInt(comparisonOperator)))
            Throw New dspExceptions.MissingItemException(dspExceptions.MissingItemException.MissingItemType.ExchangeRate, "")
        End Select
      End If

      ' An index before the first record or past the last one is logged and raised as a missing
      ' exchange rate.
      If iPos < 0 Then
        PexErrorLog.Write("FindIndex - Negative Index " & Convert.ToString(iPos))
        Throw New dspExceptions.MissingItemException(dspExceptions.MissingItemException.MissingItemType.ExchangeRate, "")
      Else
        If (iPos * exchrateBarFileRecSize) >= fs.Length Then
          PexErrorLog.Write("FindIndex - Not enough rates, trying index " & Convert.ToString(iPos))
          Throw New dspExceptions.MissingItemException(dspExceptions.MissingItemException.MissingItemType.ExchangeRate, "")
        Else
          rateDateFound = GetBarDateFromFile(iPos)

          'restore file position if we found a position
          fs.Seek(lngStartPosition, SeekOrigin.Begin)

        End If
      End If


    Catch
      Throw
    Finally
      ' Runs on the exception paths too, so a file opened here never stays open.
      If bSelfOpenedFile Then
        CloseExchangeRateFile()
      End If
    End Try
    Return CInt(iPos)
  End Function

  ''' <summary>
  ''' Reads only the date of record iRecNo, at byte iRecNo × 24. It needs fs open with the br reader
  ''' set.
  ''' </summary>
  Private Function GetBarDateFromFile(ByVal iRecNo As Long) As DateTime
    fs.Seek(iRecNo * exchrateBarFileRecSize, SeekOrigin.Begin)
    Return DateTime.FromBinary(br.ReadInt64)
  End Function

  ''' <summary>
  ''' Reads the 24 bytes in the order the writers use: Int64 date, winning factor, losing factor.
  ''' Any change to that order must be made in AppendExchangeRate and AppendTempExchangeRate as
  ''' well.
  ''' </summary>
  Private Function ReadExchangeRateBarRecord(ByRef br As BinaryReader) As ExchangeRateBarRecord
    Dim mERBar As New ExchangeRateBarRecord
    mERBar.RateDate = DateTime.FromBinary(br.ReadInt64)
    mERBar.WinningCF = br.ReadDouble
    mERBar.LosingCF = br.ReadDouble

    Return mERBar
  End Function

#End Region


End Class
