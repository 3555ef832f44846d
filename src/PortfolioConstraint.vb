' Models one portfolio constraint: a constraint type plus a list of named parameter records, which
' in practice holds one value that is either a whole-number limit or a ratio. The constructors and
' SetConstraintType pick the type and rebuild the list through InitializeParameters, while Ratio,
' Description and the validation and format helpers read or change that first record. Shared
' helpers convert between constraint types, their display strings and default values. Save writes
' the type and its parameters to the Portfolio_Constraint and Portfolio_ConstraintParameter
' tables. Load reads the rows back and rebuilds an instance with only the stored parameters.
Imports pmResources.Properties
Imports pmStruct.pmData
Imports System.Data.SqlServerCe
Imports pmDataSetProviders.Data

Public Class PortfolioConstraint

    ''' <summary>
    ''' Starts as None; every constructor replaces it through SetConstraintType.
    ''' </summary>
    Private mConstraintType As enumConstraintType = enumConstraintType.None
    ''' <summary>
    ''' Rebuilt with a single record by each type or ratio change; Load fills it with one record per
    ''' stored row instead.
    ''' </summary>
    Private mParameters As List(Of ConstraintParameterRecord)

    Public Sub New(ByVal typ As enumConstraintType)
        ' Uses the type's default value, for example 10 for PositionLimit and 0.5 for
        ' MarginToEquity.
        Dim value As Double = GetDefaultConstraintParmValue(typ)
        SetConstraintType(typ, value)
    End Sub

    ''' <summary>
    ''' The value is stored as given: unlike the Ratio setter, it is neither rounded nor checked for
    ''' being positive.
    ''' </summary>
    Public Sub New(ByVal typ As enumConstraintType, ByVal dRatio As Double)
        SetConstraintType(typ, dRatio)
    End Sub

    Public ReadOnly Property ConstraintType() As enumConstraintType
        Get
            Return mConstraintType
        End Get
    End Property

    Public ReadOnly Property DisplayType() As String
        Get
            Return ConstraintTypeNameToString(mConstraintType)
        End Get
    End Property

    Public ReadOnly Property DisplayParameterName() As String
        Get
            Dim paramName As String
            ' The two count-based types are labelled as a limit; every other type, None included,
            ' is labelled as a ratio.
            If Me.mConstraintType = enumConstraintType.PositionLimit OrElse Me.mConstraintType = enumConstraintType.MaxPositionPerSymbol Then
                paramName = Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT
            Else
                paramName = Resources.STR_PORTFOLIO_CONSTRAINT_RATIO
            End If
            Return paramName
        End Get
    End Property

    Public Property Ratio() As Double
        Get
            ' Reads only the first record. A loaded constraint with no stored rows has an empty
            ' list and returns 0.
            If Not (IsNothing(mParameters) Or mParameters.Count = 0) Then
                Return Convert.ToDouble(mParameters(0).Value)
            End If
            Return 0
        End Get
        Set(ByVal Value As Double)
            ' Limit types are rounded before the sign check. Math.Round rounds halves to the even
            ' neighbour, so 2.5 becomes 2 and 0.4 becomes 0, which is then rejected.
            If Me.mConstraintType = enumConstraintType.PositionLimit OrElse Me.mConstraintType = enumConstraintType.MaxPositionPerSymbol Then
                Value = Math.Round(Value)
            End If

            If Value <= 0 Then
                Throw New ArgumentException("Parameter must be positive value")
            End If
            ' Replaces the whole parameter list with one record rather than updating the existing
            ' one.
            SetConstraintParameter(Value)
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            If Me.mConstraintType = enumConstraintType.None Then Return String.Empty
            ' For example, a PositionLimit with value 10 fills the advanced format with the type
            ' name, the limit label and "10".
            Dim prevTyp As String = GetConstraintTypeName()
            Dim prevLimDescr As String = GetConstraintLimitDescription()

            Dim prevValSt As String = ""
            Dim prevDescription As String = ""

            If mParameters IsNot Nothing AndAlso mParameters.Count > 0 Then
                prevValSt = Convert.ToString(mParameters(0).Value)
            End If

            ' An empty or blank first value falls back to the short format, which shows only the
            ' type name.
            If String.IsNullOrWhiteSpace(prevValSt) Then
                prevDescription = String.Format(Resources.STR_PORTFOLIO_CONSTRAINT, prevTyp)
            Else
                prevDescription = String.Format(Resources.STR_PORTFOLIO_CONSTRAINT_ADVANCED, prevTyp, prevLimDescr, prevValSt)
            End If
            Return prevDescription
        End Get
    End Property

    Public Function IsValidParameter(ByVal value As Double) As Boolean
        If Me.mConstraintType = enumConstraintType.PositionLimit OrElse Me.mConstraintType = enumConstraintType.MaxPositionPerSymbol Then

            ' A limit must be a positive whole number: 3 passes, 3.5 fails because 3.5 Mod 1 is
            ' 0.5, and 0.4 fails because it rounds to 0. The Ratio setter would instead round 3.5
            ' and accept it.
            If Math.Round(value) <= 0 OrElse value Mod 1 <> 0 Then
                Return False
            End If
            Return True
        Else
            ' Ratio types only need to be above zero, so 0.001 passes and 0 fails.
            If value <= 0 Then
                Return False
            End If
        End If
        Return True
    End Function

    Public Function GetParameterFormatString() As String
        ' Limits show no decimals; ratios show three, so 0.5 displays as "0.500".
        If Me.mConstraintType = enumConstraintType.PositionLimit OrElse Me.mConstraintType = enumConstraintType.MaxPositionPerSymbol Then
            Return "0"
        End If
        Return "0.000"
    End Function

    ''' <summary>
    ''' Keeps the current type and discards every existing record, leaving one record named for a
    ''' limit or a ratio depending on that type.
    ''' </summary>
    Public Sub SetConstraintParameter(ByVal theRatio As Double)
        Select Case mConstraintType
            Case enumConstraintType.None
                InitializeParameters(Resources.STR_PORTFOLIO_CONSTRAINT_RATIO, theRatio)
            Case enumConstraintType.MaxPositionPerSymbol, enumConstraintType.PositionLimit
                InitializeParameters(Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT, theRatio)
            Case Else
                InitializeParameters(Resources.STR_PORTFOLIO_CONSTRAINT_RATIO, theRatio)
        End Select
    End Sub

    ''' <summary>
    ''' The type must be set before InitializeParameters runs, because the record name depends on
    ''' the chosen branch. None and every ratio type end up with the same ratio-named record.
    ''' </summary>
    Public Sub SetConstraintType(ByVal theConstraintType As enumConstraintType, ByVal theRatio As Double)
        Select Case theConstraintType
            Case enumConstraintType.None
                mConstraintType = enumConstraintType.None
                InitializeParameters(Resources.STR_PORTFOLIO_CONSTRAINT_RATIO, theRatio)
            Case enumConstraintType.MaxPositionPerSymbol, enumConstraintType.PositionLimit
                mConstraintType = theConstraintType
                InitializeParameters(Resources.STR_PORTFOLIO_CONSTRAINT_LIMIT, theRatio)
            Case Else
                mConstraintType = theConstraintType
                InitializeParameters(Resources.STR_PORTFOLIO_CONSTRAINT_RATIO, theRatio)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the object's own list, so changes a caller makes to it also change this constraint
    ''' and what Save writes.
    ''' </summary>
    Public Function GetConstraintParameters() As IList(Of ConstraintParameterRecord)
        Return (mParameters)
    End Function

    Private Sub InitializeParameters(ByVal pName As String, ByVal dRatio As Double)
        ' A new list is created on each call, so any earlier records, including ones added by
        ' Load, are dropped.
        mParameters = New List(Of ConstraintParameterRecord)
        AddConstraintParameter(pName, enumParamType.ParamTypeDouble, dRatio)
    End Sub

    Private Sub AddConstraintParameter(ByVal sName As String, ByVal typ As enumParamType, ByVal val As Double)
        mParameters.Add(SetParameterRecord(sName, typ, val))
    End Sub

    ''' <summary>
    ''' Matches names without regard to case and changes only the first match; an unknown name
    ''' leaves the list unchanged.
    ''' </summary>
    Public Sub SetConstraintParameter(ByVal sName As String, ByVal value As Double)
        For i As Integer = 0 To mParameters.Count - 1
            Dim constraintParameterRecord As ConstraintParameterRecord = mParameters(i)
            If String.Compare(constraintParameterRecord.Name, sName, True) = 0 Then
                constraintParameterRecord.Value = value
                ' The changed record is stored back at the same position in the list.
                mParameters(i) = constraintParameterRecord
                Exit For
            End If
        Next
    End Sub

    Public Function GetConstraintTypeName() As String
        Return ConstraintTypeNameToString(mConstraintType)
    End Function

    ''' <summary>
    ''' Maps each of the twelve named types to its resource string; any other value, None included,
    ''' maps to the "none" string.
    ''' </summary>
    Public Shared Function ConstraintTypeNameToString(ByVal ConType As enumConstraintType) As String
        Select Case ConType
            Case enumConstraintType.MaximumPositiveToEquity
                Return Resources.STR_PORTFOLIO_CONSTRAINT_LONG_TO_EQUITY
            Case enumConstraintType.MaximumPositiveToFixedCapital
                Return Resources.STR_PORTFOLIO_CONSTRAINT_LONG_TO_FIXED_CAPITAL
            Case enumConstraintType.MarginToEquity
                Return Resources.STR_PORTFOLIO_CONSTRAINT_MARGIN_TO_EQUITY
            Case enumConstraintType.MarginToFixedCapital
                Return Resources.STR_PORTFOLIO_CONSTRAINT_MARGIN_TO_FIXED_CAPITAL
            Case enumConstraintType.PositionLimit
                Return Resources.STR_PORTFOLIO_CONSTRAINT_MAX_NUMBER_OPEN_POSITIONS
            Case enumConstraintType.NetOpenPositionToEquity
                Return Resources.STR_PORTFOLIO_CONSTRAINT_NET_OPEN_POSITION_TO_EQUITY
            Case enumConstraintType.NetOpenPositionToFixedCapital
                Return Resources.DISPLAY_CONSTRAINT_NET_OPEN_POSITION_TO_FIXED_CAPITAL
            Case enumConstraintType.ShortPosConstraint
                Return Resources.STR_PORTFOLIO_CONSTRAINT_SHORT_POSITION_TO_EQUITY
            Case enumConstraintType.ShortPosConstraintFixedCap
                Return Resources.STR_PORTFOLIO_CONSTRAINT_SHORT_POSITION_TO_FIXED_CAPITAL
            Case enumConstraintType.GrossOpenToEquity
                Return Resources.STR_PORTFOLIO_CONSTRAINT_GROSS_OPEN_POS_TO_EQUITY
            Case enumConstraintType.GrossOpenToFixedCapital
                Return Resources.STR_PORTFOLIO_CONSTRAINT_GROSS_OPEN_TO_FIXED_CAPITAL
            Case enumConstraintType.MaxPositionPerSymbol
                Return Resources.STR_PORTFOLIO_CONSTRAINT_MAX_OPEN_POSITIONS_PER_SYMBOL
            Case Else
                Return Resources.STR_PORTFOLIO_CONSTRAINT_NONE
        End Select
    End Function

    ''' <summary>
    ''' Reverses ConstraintTypeNameToString. Any unmatched text, including the "none" string, gives
    ''' None, so types round-trip through their display names.
    ''' </summary>
    Public Shared Function StringToConstraintType(ByVal theConstraintNameStr As String) As enumConstraintType
        Select Case theConstraintNameStr
            Case Resources.STR_PORTFOLIO_CONSTRAINT_LONG_TO_EQUITY
                Return enumConstraintType.MaximumPositiveToEquity
            Case Resources.STR_PORTFOLIO_CONSTRAINT_LONG_TO_FIXED_CAPITAL
                Return enumConstraintType.MaximumPositiveToFixedCapital
            Case Resources.STR_PORTFOLIO_CONSTRAINT_MARGIN_TO_EQUITY
                Return enumConstraintType.MarginToEquity
            Case Resources.STR_PORTFOLIO_CONSTRAINT_MARGIN_TO_FIXED_CAPITAL
                Return enumConstraintType.MarginToFixedCapital
            Case Resources.STR_PORTFOLIO_CONSTRAINT_MAX_NUMBER_OPEN_POSITIONS
                Return enumConstraintType.PositionLimit
            Case Resources.STR_PORTFOLIO_CONSTRAINT_NET_OPEN_POSITION_TO_EQUITY
                Return enumConstraintType.NetOpenPositionToEquity
            Case Resources.DISPLAY_CONSTRAINT_NET_OPEN_POSITION_TO_FIXED_CAPITAL
                Return enumConstraintType.NetOpenPositionToFixedCapital
            Case Resources.STR_PORTFOLIO_CONSTRAINT_SHORT_POSITION_TO_EQUITY
                Return enumConstraintType.ShortPosConstraint
            Case Resources.STR_PORTFOLIO_CONSTRAINT_SHORT_POSITION_TO_FIXED_CAPITAL
                Return enumConstraintType.ShortPosConstraintFixedCap
            Case Resources.STR_PORTFOLIO_CONSTRAINT_GROSS_OPEN_POS_TO_EQUITY
                Return enumConstraintType.GrossOpenToEquity
            Case Resources.STR_PORTFOLIO_CONSTRAINT_GROSS_OPEN_TO_FIXED_CAPITAL
                Return enumConstraintType.GrossOpenToFixedCapital
            Case Resources.STR_PORTFOLIO_CONSTRAINT_MAX_OPEN_POSITIONS_PER_SYMBOL
                Return enumConstraintType.MaxPositionPerSymbol
            Case Else
                Return enumConstraintType.None
        End Select
    End Function


    ''' <summary>
    ''' Ratio types default to 0.5 and PositionLimit to 10. MaxPositionPerSymbol, None and any other
    ''' value fall through to 1.
    ''' </summary>
    Public Shared Function GetDefaultConstraintParmValue(ByVal ConType As enumConstraintType) As Double
        Select Case ConType
            Case enumConstraintType.MaximumPositiveToEquity
                Return 0.5
            Case enumConstraintType.MaximumPositiveToFixedCapital
                Return 0.5
            Case enumConstraintType.MarginToEquity
                Return 0.5
            Case enumConstraintType.MarginToFixedCapital
                Return 0.5
            Case enumConstraintType.PositionLimit
                Return 10
            Case enumConstraintType.NetOpenPositionToEquity, enumConstraintType.GrossOpenToEquity
                Return 0.5
            Case enumConstraintType.NetOpenPositionToFixedCapital, enumConstraintType.GrossOpenToFixedCapital
                Return 0.5
            Case enumConstraintType.ShortPosConstraint
                Return 0.5
            Case enumConstraintType.ShortPosConstraintFixedCap
                Return 0.5
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Gives the label Description inserts after the type name: limit, ratio, or empty for None.
    ''' </summary>
    Public Function GetConstraintLimitDescription() As String
        If ConstraintType = enumConstraintType.PositionLimit OrElse ConstraintType = enumConstraintType.MaxPositionPerSymbol Then
            Return Resources.STR_CONSTRAINT_TYPE_LIMIT
        ElseIf ConstraintType = enumConstraintType.None Then
            Return String.Empty
        Else
            Return Resources.STR_CONSTRAINT_TYPE_RATIO
        End If
    End Function

    ''' <summary>
    ''' Without a database name, the default database file is used. The header row in
    ''' Portfolio_Constraint is created once per portfolio and type, and the parameter rows are then
    ''' fully replaced.
    ''' </summary>
    Public Sub Save(ByVal thePortfolioID As Integer, Optional ByVal theDatabase As String = Nothing)
        If String.IsNullOrEmpty(theDatabase) Then _
            theDatabase = "pmDB.sdf"

        ' A non-zero count means the header row exists, so only its old parameter rows need
        ' clearing; otherwise the header is inserted and there are no old parameters to remove.
        Dim sql = String.Format("SELECT COUNT(*) FROM Portfolio_Constraint WHERE PortfolioID={0} AND ConstraintType={1}", thePortfolioID, CInt(ConstraintType))
        Dim iExists As Integer = Convert.ToInt32(DatabasePool.Instance(theDatabase).ExecuteScalar(sql))
        If iExists <> 0 Then
            sql = "DELETE FROM Portfolio_ConstraintParameter Where PortfolioID=" & Convert.ToString(thePortfolioID) & " AND ConstraintType=" & Convert.ToString(CInt(ConstraintType))
            DatabasePool.Instance(theDatabase).ExecuteNonQuerySql(sql)
        Else
            sql = String.Format("Insert Into Portfolio_Constraint (PortfolioID,ConstraintType) Values ({0},{1})", thePortfolioID, CInt(ConstraintType))

            Using cmd As New SqlCeCommand(sql)
                DatabasePool.Instance(theDatabase).ExecuteNonQueryCmd(cmd)
            End Using
        End If

        ' Runs after the delete or header insert, so the table ends up holding exactly the records
        ' currently in mParameters.
        sql = "Insert Into Portfolio_ConstraintParameter (PortfolioID,ConstraintType,Name,ParamType,ParamValue) Values (@PortfolioID,@ConstraintType,@Name,@ParamType,@ParamValue)"

        ' The parameter objects are declared once and only their values change for each record
        ' before the command runs again.
        Using cmd1 As New SqlCeCommand(sql)
            cmd1.Parameters.Add("@PortfolioID", SqlDbType.Int)
            cmd1.Parameters.Add("@ConstraintType", SqlDbType.Int)
            cmd1.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
            cmd1.Parameters.Add("@ParamType", SqlDbType.Int)
            ' The value column is text, so each double is stored as its string form, and Load has
            ' to parse it back.
            cmd1.Parameters.Add("@ParamValue", SqlDbType.NVarChar, 100)

            For Each constraintParameterRecord As ConstraintParameterRecord In GetConstraintParameters()
                cmd1.Parameters("@PortfolioID").Value = thePortfolioID
                cmd1.Parameters("@ConstraintType").Value = CInt(ConstraintType)
                cmd1.Parameters("@Name").Value = constraintParameterRecord.Name
                cmd1.Parameters("@ParamType").Value = constraintParameterRecord.Type
                cmd1.Parameters("@ParamValue").Value = constraintParameterRecord.Value
                DatabasePool.Instance(theDatabase).ExecuteNonQueryCmd(cmd1)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Without a database name, the same default file as Save is used. Missing rows are not an
    ''' error: the result then has the requested type and an empty parameter list.
    ''' </summary>
    Public Shared Function Load(ByVal thePortfolioID As Integer, ByVal theConstraintType As enumConstraintType, Optional ByVal theDatabase As String = Nothing) As PortfolioConstraint
        If String.IsNullOrEmpty(theDatabase) Then _
            theDatabase = "pmDB.sdf"

        Dim sql = "SELECT Portfolio_ConstraintParameter.Name, Portfolio_ConstraintParameter.ParamType, Portfolio_ConstraintParameter.ParamValue " & _
            " FROM Portfolio_ConstraintParameter" & _
            " WHERE ConstraintType=" & Convert.ToString(CInt(theConstraintType)) & " AND PortfolioID=" & Convert.ToString(thePortfolioID)

        ' The constructor adds a default record, which the next two lines replace with an empty
        ' list so that only stored rows remain.
        Dim retVal As New PortfolioConstraint(theConstraintType)
        retVal.mConstraintType = theConstraintType
        retVal.mParameters = New List(Of ConstraintParameterRecord)

        DatabasePool.Instance(theDatabase).ExecuteReader(sql, _
        Function(reader)
            ' Called once per returned row. ParamType is read as text and converted to the enum,
            ' and ParamValue is parsed under the regional number settings.
            retVal.AddConstraintParameter(dspBase.GetDBString(reader, "Name"), _
            dspConverter.ToParamTypeEnum(dspBase.GetDBString(reader, "ParamType")), _
            dspBase.GetDBDoubleUsingRegionalSettings(reader, "ParamValue"))
            Return True
        End Function)
        Return retVal

    End Function

    ''' <summary>
    ''' Packs the three values into a new record for AddConstraintParameter.
    ''' </summary>
    Private Function SetParameterRecord(ByVal name As String, ByVal typ As enumParamType, ByVal val As Double) As ConstraintParameterRecord
        Dim rec As New ConstraintParameterRecord
        rec.Name = name
        rec.Type = typ
        rec.Value = val
        Return rec
    End Function

End Class
