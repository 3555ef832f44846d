' Describes how bars are compressed, as a unit type plus a count that matters only for minutes,
' ticks and seconds. The Type and Value setters keep the count at 1 for the daily, weekly and
' monthly types, so the order of assignments matters. Because of this, set Type before Value:
' setting Value while the type is still Daily is ignored. ToString builds the display text, and
' ConvertType and TryConvertType check integers against the six known types.
Imports pmStruct.pmData
Imports pmResources.Properties

Public Class dspCompression

    Private m_Type As enumCompressionTypes = enumCompressionTypes.Daily

    ''' <summary>
    ''' The count of units per bar; it stays 1 for the daily, weekly and monthly types.
    ''' </summary>
    Private m_Value As Integer = 1

    Sub New()

    End Sub

    Sub New(ByVal theType As enumCompressionTypes)
        Me.m_Type = theType
    End Sub

    Sub New(ByVal theType As enumCompressionTypes, ByVal theValue As Integer)
        ' The value is assigned before the Type property so the setter can reset it; New(Weekly,
        ' 5) ends with a value of 1, while New(Minutes, 5) keeps 5.
        Me.m_Value = theValue
        Me.Type = theType
    End Sub

    Public Overrides Function ToString() As String
        Select Case Me.m_Type
            Case enumCompressionTypes.Daily
                Return Resources.GENERIC_UNITS_COMPRESSION_DAILY
            Case enumCompressionTypes.Minutes
                ' Only minutes, ticks and seconds include the count, for example 5 minutes fills
                ' the format with 5.
                Return String.Format(Resources.GENERIC_UNITS_COMPRESSION_MINUTES, Me.m_Value)
            Case enumCompressionTypes.Ticks
                Return String.Format(Resources.GENERIC_UNITS_COMPRESSION_TICKS, Me.m_Value)
            Case enumCompressionTypes.Weekly
                Return Resources.GENERIC_UNITS_COMPRESSION_WEEKLY
            Case enumCompressionTypes.Monthly
                Return Resources.GENERIC_UNITS_COMPRESSION_MONTHLY
            Case enumCompressionTypes.Seconds
                Return String.Format(Resources.GENERIC_UNITS_COMPRESSION_SECONDS, Me.m_Value)
            Case Else
                Return Resources.GENERIC_UNITS_COMPRESSION_UNDEFINED
        End Select
    End Function

    Public Shared Function ConvertType(ByVal theType As Integer) As enumCompressionTypes
        ' Throws on any integer outside the six known types instead of returning a value.
        Dim retVal As enumCompressionTypes = -1
        If Not TryConvertType(theType, retVal) Then Throw New ArgumentOutOfRangeException("CompressionType")
        Return retVal
    End Function

    Public Shared Function TryConvertType(ByVal theType As Integer, ByRef theValue As enumCompressionTypes) As Boolean
        Select Case theType
            Case enumCompressionTypes.Daily
                theValue = enumCompressionTypes.Daily
            Case enumCompressionTypes.Minutes
                theValue = enumCompressionTypes.Minutes
            Case enumCompressionTypes.Weekly
                theValue = enumCompressionTypes.Weekly
            Case enumCompressionTypes.Monthly
                theValue = enumCompressionTypes.Monthly
            Case enumCompressionTypes.Ticks
                theValue = enumCompressionTypes.Ticks
            Case enumCompressionTypes.Seconds
                theValue = enumCompressionTypes.Seconds
            Case Else
                ' On failure the output is set to -1 and False is returned.
                theValue = -1
                Return False
        End Select
        Return True
    End Function

    Public Property Type() As enumCompressionTypes
        Get
            Return Me.m_Type
        End Get
        Set(ByVal value As enumCompressionTypes)
            Me.m_Type = value
            If Me.m_Type = enumCompressionTypes.Daily OrElse _
                Me.m_Type = enumCompressionTypes.Weekly OrElse Me.m_Type = enumCompressionTypes.Monthly Then
                Me.m_Value = 1
            End If
        End Set
    End Property

    Public Property Value() As Integer
        Get
            Return Me.m_Value
        End Get
        Set(ByVal value As Integer)
            ' For the daily, weekly and monthly types the incoming value is ignored and the count
            ' becomes 1.
            If Me.m_Type = enumCompressionTypes.Daily OrElse _
                Me.m_Type = enumCompressionTypes.Weekly OrElse Me.m_Type = enumCompressionTypes.Monthly Then
                Me.m_Value = 1
            Else
                Me.m_Value = value
            End If
        End Set
    End Property

End Class
