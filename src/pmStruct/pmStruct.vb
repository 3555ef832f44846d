Namespace Global.pmStruct

    ''' <summary>
    ''' How limit orders are filled (StrategyGroup_Config LimitOrderFillType).
    ''' </summary>
    Public NotInheritable Class pmOrderFillType

        ''' <summary>Fill when the price is touched.</summary>
        Public Shared ReadOnly Legacy As New pmOrderFillType(1)
        ''' <summary>Fill once enough volume traded at the price.</summary>
        Public Shared ReadOnly VolumeBased As New pmOrderFillType(2)
        ''' <summary>Fill once enough trades occurred at the price.</summary>
        Public Shared ReadOnly TradeBased As New pmOrderFillType(3)

        Private ReadOnly mValue As Integer

        Private Sub New(ByVal value As Integer)
            mValue = value
        End Sub

        ''' <summary>
        ''' The stored number.
        ''' </summary>
        Public ReadOnly Property Value() As Integer
            Get
                Return mValue
            End Get
        End Property

        ''' <summary>
        ''' The fill type of a stored number; Legacy for an unknown one.
        ''' </summary>
        Public Shared Function FromNumeric(ByVal value As Integer) As pmOrderFillType
            If value = VolumeBased.Value Then Return VolumeBased
            If value = TradeBased.Value Then Return TradeBased
            Return Legacy
        End Function

        ''' <summary>
        ''' Each value has one instance, so equal values are the same object.
        ''' </summary>
        Public Shared Operator =(ByVal a As pmOrderFillType, ByVal b As pmOrderFillType) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As pmOrderFillType, ByVal b As pmOrderFillType) As Boolean
            Return a IsNot b
        End Operator

    End Class

    ''' <summary>
    ''' Configuration keys (lower case).
    ''' </summary>
    Public NotInheritable Class pmConstants
        ''' <summary>Strategy group key of the per-trade commission.</summary>
        Public Const ConfigTxtCommission As String = "commissionpertrade"
        ''' <summary>Strategy group key of the per-contract commission.</summary>
        Public Const ConfigCommission As String = "commissionpercontract"
    End Class

End Namespace

Namespace Global.pmStruct.Data

    ''' <summary>
    ''' Length of a report period.
    ''' </summary>
    Public NotInheritable Class PeriodType

        ''' <summary>One day.</summary>
        Public Shared ReadOnly Daily As New PeriodType(0, "Daily")
        ''' <summary>One week.</summary>
        Public Shared ReadOnly Weekly As New PeriodType(1, "Weekly")
        ''' <summary>One month.</summary>
        Public Shared ReadOnly Monthly As New PeriodType(2, "Monthly")
        ''' <summary>One year.</summary>
        Public Shared ReadOnly Annual As New PeriodType(3, "Annual")

        Private ReadOnly mValue As Integer
        Private ReadOnly mName As String

        Private Sub New(ByVal value As Integer, ByVal name As String)
            mValue = value
            mName = name
        End Sub

        ''' <summary>
        ''' The period of a stored number; Daily for an unknown one.
        ''' </summary>
        Public Shared Function FromInt(ByVal value As Integer) As PeriodType
            For Each p As PeriodType In {Daily, Weekly, Monthly, Annual}
                If p.mValue = value Then Return p
            Next
            Return Daily
        End Function

        ''' <summary>
        ''' Display name of the period.
        ''' </summary>
        Public Function ToLocalizedString() As String
            Return mName
        End Function

        Public Overrides Function ToString() As String
            Return mName
        End Function

        ''' <summary>
        ''' Each value has one instance, so equal values are the same object.
        ''' </summary>
        Public Shared Operator =(ByVal a As PeriodType, ByVal b As PeriodType) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As PeriodType, ByVal b As PeriodType) As Boolean
            Return a IsNot b
        End Operator

    End Class

End Namespace

Namespace Global.pmStruct.Ranking

    ''' <summary>
    ''' How a ranking selects instruments.
    ''' </summary>
    Public Enum enumRankingType
        RANK_BY_PERCENTILE = 1
    End Enum

End Namespace

Namespace Global.pmStruct.CommonEnumerations

    ''' <summary>
    ''' Shared enumerations.
    ''' </summary>
    Public NotInheritable Class Enumerations

        ''' <summary>
        ''' Asset classes as stored for a strategy group.
        ''' </summary>
        Public Enum AssetType
            Futures = 1
            Equities = 3
        End Enum

    End Class

End Namespace
