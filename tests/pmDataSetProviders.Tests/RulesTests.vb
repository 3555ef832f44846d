Imports pmDataSetProviders
Imports pmDataSetProviders.PortfolioMaestro
Imports pmStruct.pmData

''' <summary>
''' Rules that need no database: string and file checks, conversions, compressions, look-inside-bar
''' fitting and session sorting.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' Ordinals 1, 22 and 103 take the first, second and third suffixes from their last digit. The
    ''' teens are the exception: 12 and 113 end in 2 and 3, but their last two digits fall in 11–13,
    ''' so both get the generic suffix.
    ''' </summary>
    <Fact>
    Public Sub OrdinalTakesTheGenericSuffixInTheTeens()
        Assert.Equal("1" & pmResources.Properties.Resources.STR_ORDINAL_SUFFIX_FIRST, StringUtils.Ordinal(1))
        Assert.Equal("22" & pmResources.Properties.Resources.STR_ORDINAL_SUFFIX_SECOND, StringUtils.Ordinal(22))
        Assert.Equal("103" & pmResources.Properties.Resources.STR_ORDINAL_SUFFIX_THIRD, StringUtils.Ordinal(103))
        Assert.Equal("12" & pmResources.Properties.Resources.STR_ORDINAL_SUFFIX_GENERIC, StringUtils.Ordinal(12))
        Assert.Equal("113" & pmResources.Properties.Resources.STR_ORDINAL_SUFFIX_GENERIC, StringUtils.Ordinal(113))
    End Sub

    <Fact>
    Public Sub StringChecksAcceptAndRejectAsDocumented()
        ' The empty string passes the alphanumeric check, but one embedded space is enough to make
        ' "a b" fail.
        Assert.True(StringUtils.IsAlphaNumeric(""))
        Assert.False(StringUtils.IsAlphaNumeric("a b"))
        ' The expression check accepts parentheses, arithmetic operators, spaces and a decimal
        ' point. It rejects input made only of spaces and any text containing a semicolon.
        Assert.True(StringUtils.IsAlphaNumericExpressionInvariant("(Close + 2.5) * Len"))
        Assert.False(StringUtils.IsAlphaNumericExpressionInvariant("   "))
        Assert.False(StringUtils.IsAlphaNumericExpressionInvariant("a;b"))
        ' Surrounding spaces and a minus sign are accepted. The 11-digit value, which is larger
        ' than a 32-bit integer can hold, is rejected.
        Assert.True(StringUtils.IsIntegralNumber(" -12 "))
        Assert.False(StringUtils.IsIntegralNumber("99999999999"))
        ' The expected output shows what is removed and what is kept. The space, the slash and the
        ' accented letter are dropped, while letters, digits, '.', '-' and '_' survive in their
        ' original order.
        Assert.Equal("ABC1.5-x_", StringUtils.RemoveSpecialCharacters("AB C/é1.5-x_"))
    End Sub

    <Fact>
    Public Sub FileOperationsReportWhatTheyDid()
        ' Path.GetTempFileName creates an empty file on disk. The first delete therefore reports
        ' True, the second finds nothing and reports False, and an empty path also yields False
        ' instead of an exception.
        Dim aFile As String = Path.GetTempFileName()
        Assert.True(pmFileOperations.SafeDeleteFile(aFile))
        Assert.False(pmFileOperations.SafeDeleteFile(aFile))
        Assert.False(pmFileOperations.SafeDeleteFile(""))
        Assert.True(pmFileOperations.IsValidPathName("prices.pb"))
        Assert.False(pmFileOperations.IsValidPathName("a/b"))
        Assert.False(pmFileOperations.IsValidPathName(" "))
    End Sub

    <Fact>
    Public Sub ConverterMapsCodesAndRejectsUnknownOnes()
        ' Numeric code 2 maps to Minute, and code 9 has no mapping, so it raises
        ' ArgumentOutOfRangeException.
        Assert.Equal(enumCompressionTypes.Minute, dspConverter.ToCompressionType(2))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() dspConverter.ToCompressionType(9))
        ' Second must survive a round trip through its interval string and back.
        Assert.Equal(enumCompressionTypes.Second, dspConverter.ToLIBCompressionType(dspConverter.ToLIBIntervalString(enumCompressionTypes.Second)))
        ' Each of the four parameter types must come back unchanged from its own localized
        ' description.
        For Each aType As enumParamType In {enumParamType.exNumeric, enumParamType.exCharacter, enumParamType.exTrueFalse, enumParamType.exExpression}
            Assert.Equal(aType, dspConverter.ToParamTypeEnum(dspConverter.LocalizedDescription(aType)))
        Next
        ' The parser also accepts the numeric code "3" for exTrueFalse. An unrecognised name such
        ' as "Date" throws.
        Assert.Equal(enumParamType.exTrueFalse, dspConverter.ToParamTypeEnum("3"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() dspConverter.ToParamTypeEnum("Date"))
        ' The first calendar day, with a time of 18:00, is expected to count as 1 day.
        Assert.Equal(1, dspConverter.ConvertDateToDays(New DateTime(1, 1, 1, 18, 0, 0)))
    End Sub

    <Fact>
    Public Sub CompressionKeepsCountsOnlyForIntradayTypes()
        ' Daily and weekly compressions ignore the count and report Value 1, while Minutes keeps
        ' its 5. Changing Type afterwards to Weekly resets Value to 1.
        Dim aCompression As New dspCompression(enumCompressionTypes.Daily, 5)
        Assert.Equal(1, aCompression.Value)
        aCompression = New dspCompression(enumCompressionTypes.Minutes, 5)
        Assert.Equal(5, aCompression.Value)
        aCompression.Type = enumCompressionTypes.Weekly
        Assert.Equal(1, aCompression.Value)
        Dim aType As enumCompressionTypes
        ' TryConvertType returns False for code 99 and leaves -1 in its output argument, whereas
        ' ConvertType throws for the same code.
        Assert.False(dspCompression.TryConvertType(99, aType))
        Assert.Equal(-1, CInt(aType))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() dspCompression.ConvertType(99))
    End Sub

    <Fact>
    Public Sub LookInsideBarIsFittedToTheChart()
        ' Enabled daily look-inside-bar on a daily chart is fitted down to 60-minute bars.
        Dim aSetting As New dspLookInsideBarSettings(True, enumCompressionTypes.eDaily, 1)
        aSetting.Trim(enumCompressionTypes.eDaily, 1)
        Assert.True(dspLookInsideBarSettings.IsEqual(New dspLookInsideBarSettings(True, enumCompressionTypes.eMinute, 60), aSetting))

        ' On a daily chart, a 50-minute resolution is trimmed to 48. On a 5-minute chart, it then
        ' drops to 1.
        aSetting = New dspLookInsideBarSettings(True, enumCompressionTypes.eMinute, 50)
        aSetting.Trim(enumCompressionTypes.eDaily, 1)
        Assert.Equal(48, aSetting.Resolution)

        aSetting.Trim(enumCompressionTypes.eMinute, 5)
        Assert.Equal(1, aSetting.Resolution)

        ' A 45-second resolution on a 5-minute chart becomes 30 seconds.
        aSetting = New dspLookInsideBarSettings(False, enumCompressionTypes.eSecond, 45)
        aSetting.Trim(enumCompressionTypes.eMinute, 5)
        Assert.Equal(30, aSetting.Resolution)

        ' A 15-minute setting on a 30-second chart becomes 1 second, and the type changes from
        ' minutes to seconds.
        aSetting = New dspLookInsideBarSettings(False, enumCompressionTypes.eMinute, 15)
        aSetting.Trim(enumCompressionTypes.eSecond, 30)
        Assert.True(dspLookInsideBarSettings.IsEqual(New dspLookInsideBarSettings(False, enumCompressionTypes.eSecond, 1), aSetting))

        ' Tick resolution is not refitted, so 7 stays 7 even on a daily chart.
        aSetting = New dspLookInsideBarSettings(True, enumCompressionTypes.eTick, 7)
        aSetting.Trim(enumCompressionTypes.eDaily, 1)
        Assert.Equal(7, aSetting.Resolution)
    End Sub

End Class
