''' <summary>
''' Defines the program's custom exception types, some nested inside dspExceptions and the rest at
''' top level. Several keep constructor arguments in fields and override Message to build their text
''' from resource strings in pmResources each time it is read. Others pass a message straight to
''' Exception or carry extra data, such as an integer code or an operation description, for handlers
''' to read.
''' </summary>
Public Class dspExceptions

#Region "Exceptions"

    Public Class DetailNotFoundException
        Inherits Exception
        Dim mType As String
        Dim mId As Integer

        Public Sub New(ByVal type As String, ByVal id As Integer)
            mType = type
            mId = id
        End Sub

        ''' <summary>
        ''' The constructor passes nothing to the base class, so this override is the only source of
        ''' the text: the resource format gets the type as its first argument and the id as its
        ''' second.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_OBJECT_NOT_FOUND, mType, mId)
            End Get
        End Property

    End Class

    Public Class DuplicateDetailName
        Inherits Exception
        Dim mType As String
        Dim mName As String

        Public Sub New(ByVal type As String, ByVal name As String)
            mType = type
            mName = name
        End Sub

        ''' <summary>
        ''' Built the same way as DetailNotFoundException's message, with the duplicate name in
        ''' place of an id.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Return String.Format(pmResources.Properties.Resources.ERROR_DUPLICATE_OBJECT_NAME, mType, mName)
            End Get
        End Property
    End Class

    Public Class PexMoneyManagementException
        Inherits Exception
        Public Sub New(ByVal msg As String)
            MyBase.new(msg)
        End Sub
    End Class

    Public Class MissingItemException
        Inherits Exception

        Private mType As MissingItemType
        Private mParent As String

        Public Sub New(ByVal typ As MissingItemType, ByVal parentName As String)
            mType = typ
            mParent = parentName
        End Sub

        ''' <summary>
        ''' Only InstrumentList, RollRateSymbol and ExchangeRateSymbol format mParent into the text;
        ''' the other cases ignore it. Strategy and Margin have no case, so for example
        ''' MissingItemType.Margin falls to Case Else and yields the unknown-error resource.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Dim retval As String
                Select Case mType
                    Case MissingItemType.Group : retval = pmResources.Properties.Resources.ERROR_BACKTEST_MISSING_STRATEGY_GROUPS
                    Case MissingItemType.InstrumentList : retval = String.Format(pmResources.Properties.Resources.ERROR_BACKTEST_MISSING_INSTRUMENT_LISTS, mParent)
                    Case MissingItemType.Instrument : retval = pmResources.Properties.Resources.ERROR_BACKTEST_NO_INSTRUMENTS
                    Case MissingItemType.StrategyInstance : retval = pmResources.Properties.Resources.ERROR_BACKTEST_MISSING_STRATEGIES
                    Case MissingItemType.PriceBar : retval = pmResources.Properties.Resources.ERROR_BACKTEST_MISSING_PRICES
                    Case MissingItemType.RollRate : retval = pmResources.Properties.Resources.ERROR_BACKTEST_MISSING_ROLLOVER_RATES
                    Case MissingItemType.ExchangeRate : retval = pmResources.Properties.Resources.ERROR_BACKTEST_MISSING_EXCHANGE_RATES
                    Case MissingItemType.RollRateSymbol : retval = String.Format(pmResources.Properties.Resources.ERROR_BACKTEST_FAILED_RETRIEVE_ROLLOVER_RATE, mParent)
                    Case MissingItemType.ExchangeRateSymbol : retval = String.Format(pmResources.Properties.Resources.ERROR_BACKTEST_FAILED_RETRIEVE_EXCHANGE_RATE, mParent)
                    Case Else : retval = pmResources.Properties.Resources.ERROR_BACKTEST_UNKNOWN
                End Select
                Return retval
            End Get
        End Property

        ''' <summary>
        ''' Members take implicit values from zero in declaration order, so Group is 0 and Margin is
        ''' 10; inserting or reordering members changes these numbers.
        ''' </summary>
        Enum MissingItemType
            Group
            StrategyInstance
            Strategy
            InstrumentList
            Instrument
            PriceBar
            RollRate
            ExchangeRate
            RollRateSymbol
            ExchangeRateSymbol
            Margin
        End Enum

    End Class


    Public Class UserCancellation
        Inherits Exception
        Dim mType As String

        Public Sub New(ByVal type As String)
            mType = type
        End Sub

        Public Overrides ReadOnly Property Message() As String
            Get
                ' Assigning to the property's own name inside Get sets its return value, the same
                ' as a Return statement.
                Message = String.Format(pmResources.Properties.Resources.ERROR_OPERATION_CANCELLED, mType)
            End Get
        End Property
    End Class

#End Region

End Class


Public Class XMLAccessException
    Inherits Exception

    Public Sub New()
        MyBase.new()
    End Sub
End Class

Public Class dspNotAuthorized
    Inherits Exception
    ''' <summary>
    ''' Holds the integer code given to the constructor; the Code property can also replace it after
    ''' the exception is created.
    ''' </summary>
    Dim m_AutorizationErrorCode As Integer

    ''' <summary>
    ''' Initializes the exception
    ''' </summary>
    ''' <param name="theMessage">Gets the message</param>
    ''' <param name="theCode">Sets the return errror code</param>
    Public Sub New(ByVal theMessage As String, ByVal theCode As Integer)
        MyBase.New(theMessage)
        m_AutorizationErrorCode = theCode
    End Sub

    Public Property Code() As Integer
        Get
            Return m_AutorizationErrorCode
        End Get
        Set(ByVal Value As Integer)
            m_AutorizationErrorCode = Value
        End Set
    End Property
End Class

Public Class dspDataLoadException
    Inherits Exception
    Public Sub New(ByVal theMessage As String)
        MyBase.New(theMessage)
    End Sub
End Class

''' <summary>
''' Inheriting from dspDataLoadException lets a handler that catches the general data-load exception
''' also catch this market-data case.
''' </summary>
Public Class dspDataLoadExceptionMarketData
    Inherits dspDataLoadException
    Public Sub New(ByVal theMessage As String)
        MyBase.New(theMessage)
    End Sub
End Class



 Public Class BacktestExecutionException
     Inherits Exception
     Public Sub New(ByVal theMessage As String)
         MyBase.New(theMessage)
     End Sub
 End Class

Public Class DatabaseOperationFailedException
    Inherits Exception

    Private mOperationDescr As String
    Private mErrorMessage As String

    ''' <summary>
    ''' Neither string goes to the base constructor, so Message keeps the default Exception text;
    ''' handlers must read OperationDescr and ErrorMessage to get the details.
    ''' </summary>
    Public Sub New(ByVal theOperationDescription As String, ByVal theErrorMessage As String)
        mOperationDescr = theOperationDescription
        mErrorMessage = theErrorMessage
    End Sub

    Public ReadOnly Property OperationDescr() As String
        Get
            Return mOperationDescr
        End Get
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return mErrorMessage
        End Get
    End Property

End Class
