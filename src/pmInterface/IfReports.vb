Namespace Global.pmInterface.IfReports

    ''' <summary>
    ''' Field IDs of the report tables.
    ''' </summary>
    Public NotInheritable Class ReportEnums

        ''' <summary>
        ''' Field IDs of the Settings table of a result file.
        ''' </summary>
        Public Enum PortfolioSettings
            ''' <summary>
            ''' Unknown is 0, the value of an unset field ID, and each later member takes the next
            ''' integer, so PortfolioName is 1 and NapName is 2.
            ''' </summary>
            Unknown = 0
            PortfolioName
            NapName
            StartDate
            EndDate
            InitialCapital
            BaseCurrency
            UseIntradayData
            ReverseSignals
            RiskFreeRate
            SharpePeriod
            ConstraintString
            ConstraintInstList
            ConstraintStop
            ConstraintRanking
            RuleSignalStrategyGroup
            RuleSignalGroupName
            RuleSignalGroupAssetType
            RuleSignalGroupMaxBarCount
            RuleSignalLIBSettings
            RuleSignalGroupCommissions
            RuleSignalGroupSlippage
            RuleSignalGroupPyramiding
            RuleSignalGroupPyramidingMaxPosition
            RuleSignalGroupSizeFixedSize
            RuleSignalGroupSizeDollars
            RuleSignalStrategy
            RuleSignalStrategyName
            RuleMoneyManagement
            RuleMoneyManagementName
            ''' <summary>
            ''' By that counting, DataSeries is 30 and RankingScalingGroup is 38.
            ''' </summary>
            DataSeries
            DataSeriesValue
            DataSeriesFixedData1
            InstrumentList
            InstrumentListName
            InstrumentSymbol
            Interval
            InstrumentLiquidity
            RankingScalingGroup
            RankingMethodName
            RankingSelection
            RankingMethodDLL
            RankingMethodClass
            RankingFrequency
            RankingCalcBasisInterval
            RankingParameter
            ScalingGroup
            ScalingFieldEnabled
            ''' <summary>
            ''' These two come last, at 48 and 49, rather than beside ConstraintInstList at 12,
            ''' because inserting a member anywhere above them would shift the value of every member
            ''' after it.
            ''' </summary>
            ConstraintInstListHeader
            ConstraintInstListSuffix
        End Enum

        ''' <summary>
        ''' The private constructor stops the class from being instantiated, so it serves only to
        ''' group the nested enum.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

End Namespace
