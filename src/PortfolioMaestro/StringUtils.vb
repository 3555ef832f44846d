Imports System.Globalization
Imports System.Text
Imports pmResources.Properties

Namespace PortfolioMaestro

    ''' <summary>
    ''' This module contains functions that manipulate strings.
    ''' </summary>
    Public Module StringUtils

        ''' <summary>
        ''' Any number whose tens digit is 1 takes the generic suffix, so 11, 12 and 113 use it,
        ''' while 21, 22 and 103 take the first, second and third suffixes. Negative numbers always
        ''' take the generic suffix because Mod gives them a non-positive remainder.
        ''' </summary>
        Public Function Ordinal(number As Integer) As String

            Dim hundredValue = number Mod 10
            Dim tensValue As Integer = Convert.ToInt32(Math.Floor(number / 10.0F)) Mod 10
            Dim ordinalValue As String
            If tensValue = 1 Then
                ordinalValue = CStr(number) & Resources.STR_ORDINAL_SUFFIX_GENERIC
            Else
                Select Case number Mod 10
                    Case 1
                        ordinalValue = CStr(number) & Resources.STR_ORDINAL_SUFFIX_FIRST
                    Case 2
                        ordinalValue = CStr(number) & Resources.STR_ORDINAL_SUFFIX_SECOND
                    Case 3
                        ordinalValue = CStr(number) & Resources.STR_ORDINAL_SUFFIX_THIRD
                    Case Else
                        ordinalValue = CStr(number) & Resources.STR_ORDINAL_SUFFIX_GENERIC
                End Select
            End If
            Return ordinalValue
        End Function


        ''' <summary>
        ''' Test is source string matches Alpha Numeric Test 
        ''' (is made of digits, letters, underscore, dot)
        ''' </summary>
        ''' <param name="theString">the string to test</param>
        ''' <returns>True if theString satisfied the Alpha Numeric test</returns>
        Public Function IsAlphaNumeric(theString As String) As Boolean

            ' The current culture's decimal separator is accepted rather than a fixed dot, so a
            ' comma passes under cultures that use it. Char.IsLetter and Char.IsNumber accept any
            ' Unicode letter or numeric character, not only ASCII.
            Dim decimalSeparator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            ' Null or empty input counts as valid here, unlike TestAlphaNumericExpression, which
            ' rejects it.
            If Not String.IsNullOrEmpty(theString) Then
                For Each chr As Char In theString
                    If Not Char.IsLetter(chr) AndAlso
                       Not Char.IsNumber(chr) AndAlso
                       chr <> "_" AndAlso
                       Not decimalSeparator.Contains(chr) Then
                        Return False
                    End If
                Next
            End If
            Return True
        End Function

        ''' <summary>
        ''' Test is source string matches Alpha Numeric Expression Test
        ''' (is made of digits, letters, math symbols, braces, underscore, dot)
        ''' </summary>
        ''' <param name="theString">the string to test</param>
        ''' <returns>True if theString satisfied the Alpha Numeric Expression test</returns>
        Public Function IsAlphaNumericExpression(theString As String) As Boolean
            Dim numberDecimalSeparators = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator &
                                          Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator
            Dim signs = Globalization.CultureInfo.CurrentCulture.NumberFormat.NegativeSign &
                        Globalization.CultureInfo.CurrentCulture.NumberFormat.PositiveSign

            Return TestAlphaNumericExpression(theString, numberDecimalSeparators, signs)

        End Function

        ''' <summary>
        ''' Test is source string matches Alpha Numeric Expression Test in InvariantCulture
        ''' (is made of digits, letters, math symbols, braces, underscore, dot)
        ''' </summary>
        ''' <param name="theString">the string to test</param>
        ''' <returns>True if theString satisfied the Alpha Numeric Expression test</returns>
        Public Function IsAlphaNumericExpressionInvariant(theString As String) As Boolean
            ' Only the dot is added here, but a comma still passes through the bracket and comma
            ' list in TestAlphaNumericExpression.
            Dim numberDecimalSeparators = Globalization.CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator
            Dim signs = Globalization.CultureInfo.InvariantCulture.NumberFormat.NegativeSign &
                        Globalization.CultureInfo.InvariantCulture.NumberFormat.PositiveSign

            Return TestAlphaNumericExpression(theString, numberDecimalSeparators, signs)

        End Function
        ''' <summary>
        ''' Test source string to see if matches Alpha Numeric Expression Test
        ''' </summary>
        ''' <param name="theString">the string to test</param>
        ''' <param name="theNumberDecimalSeparators">string listing character that separate integer from decimal pard in number display</param>
        ''' <param name="theSigns">string listing signs</param>
        ''' <returns></returns>
        Private Function TestAlphaNumericExpression(theString As String, theNumberDecimalSeparators As String, theSigns As String) As Boolean
            ' Null, empty or whitespace-only input fails the test; whitespace between other
            ' characters is allowed.
            If Not String.IsNullOrWhiteSpace(theString) Then

                For Each chr As Char In theString
                    If Not Char.IsLetter(chr) AndAlso
                       Not Char.IsNumber(chr) AndAlso
                       Not chr = "_" AndAlso
                       Not Char.IsWhiteSpace(chr) AndAlso
                       Not theNumberDecimalSeparators.Contains(chr) AndAlso
                       Not "+-/*".Contains(chr) AndAlso
                       Not "=<>".Contains(chr) AndAlso
                       Not "()[],".Contains(chr) AndAlso
                       Not theSigns.Contains(chr) Then
                        Return False
                    End If
                Next
                Return True
            End If
            Return False

        End Function
        ''' <summary>
        ''' Test if theString represent an Integer number
        ''' </summary>
        ''' <param name="theString"></param>
        ''' <returns></returns>
        Public Function IsIntegralNumber(theString As String) As Boolean
            Dim n As Integer = 0
            ' TryParse uses the current culture, allows surrounding whitespace and a leading sign,
            ' and returns False for values outside the Integer range.
            Return Not String.IsNullOrWhiteSpace(theString) AndAlso Integer.TryParse(theString, n)
        End Function
        ''' <summary>
        ''' Test if theString represent an Decimal number
        ''' </summary>
        ''' <param name="theString"></param>
        ''' <returns></returns>
        Public Function IsDecimalNumber(theString As String) As Boolean
            Dim n As Double = 0.0
            ' Parsing uses the current culture and also accepts group separators and exponents,
            ' e.g. "1,000.5" or "1E3" under en-US.
            Return Not String.IsNullOrWhiteSpace(theString) AndAlso
                Double.TryParse(theString, n)
        End Function

        '
        ' removes special characters from string
        ' admissible characters are
        ' 0 - 9, a - z, A - Z, ., -, _
        '
        Public Function RemoveSpecialCharacters(str As String) As String


            ' Keeps only ASCII digits and letters plus dot, underscore and hyphen, so accented
            ' letters are dropped, e.g. "AB C/é1.5" becomes "ABC1.5". Passing Nothing throws,
            ' since For Each cannot enumerate it.
            Dim sb As New StringBuilder()
            For Each c As Char In str

                If (c >= "0"c AndAlso c <= "9"c) OrElse
                        (c >= "A"c AndAlso c <= "Z"c) OrElse
                        (c >= "a"c AndAlso c <= "z"c) OrElse
                        c = "."c OrElse
                        c = "_"c OrElse
                        c = "-"c Then

                    sb.Append(c)

                End If
            Next
            Return sb.ToString()

        End Function

    End Module

End Namespace
