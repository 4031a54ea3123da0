' Converts numeric text between the current culture and the invariant culture, and splits values
' that carry a unit of measure into a number and a unit. The two public converters pick a path
' from a scope string. Double and unit-list scopes go through SplitUoM, which marks mixed
' fractions, cuts the unit off at a '~' or after the leading run of number characters, and checks
' that the number parses. FormatNumber then rewrites the group and decimal separators, and the
' unit is added back after one space. The grouping validators, the query-criteria splitter and the
' small text helpers share no state; each culture-dependent member reads the culture current at
' the time of the call.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports SPF.Utilities.ConvertUtilties

Namespace SPF
    Public Class NumberFormat
        ''' <summary>
        ''' Characters allowed in the numeric prefix of a value, 19 in all. They are '-', ',' and
        ''' '.', the first character of thirteen current-culture symbols, 'e' and 'E' for exponents,
        ''' and '/' for fractions. The array is rebuilt on every read, so it follows the culture
        ''' current at that moment; NumericalPartFromWhole uses it to find where the number ends.
        ''' </summary>
        Shared ReadOnly Property ValidChars As Char()
            Get
                Dim parrValidChars(18) As Char

                'Using NumberFormatInfo will enable having localised number formats, however 
                'this will nature of parsing will only work where number formats are similar between cultures. 
                parrValidChars(0) = "-"
                parrValidChars(1) = ","
                parrValidChars(2) = "."
                parrValidChars(3) = NumberFormatInfo.CurrentInfo.CurrencyDecimalSeparator.ElementAt(0)
                parrValidChars(4) = NumberFormatInfo.CurrentInfo.CurrencyGroupSeparator.ElementAt(0)
                parrValidChars(5) = NumberFormatInfo.CurrentInfo.CurrencySymbol.ElementAt(0)
                parrValidChars(6) = NumberFormatInfo.CurrentInfo.NegativeSign.ElementAt(0)
                parrValidChars(7) = NumberFormatInfo.CurrentInfo.NegativeInfinitySymbol.ElementAt(0)
                parrValidChars(8) = NumberFormatInfo.CurrentInfo.NumberDecimalSeparator.ElementAt(0)
                parrValidChars(9) = NumberFormatInfo.CurrentInfo.NumberGroupSeparator.ElementAt(0)
                parrValidChars(10) = NumberFormatInfo.CurrentInfo.PercentDecimalSeparator.ElementAt(0)
                parrValidChars(11) = NumberFormatInfo.CurrentInfo.PercentGroupSeparator.ElementAt(0)
                parrValidChars(12) = NumberFormatInfo.CurrentInfo.PercentSymbol.ElementAt(0)
                parrValidChars(13) = NumberFormatInfo.CurrentInfo.PerMilleSymbol.ElementAt(0)
                parrValidChars(14) = NumberFormatInfo.CurrentInfo.PositiveInfinitySymbol.ElementAt(0)
                parrValidChars(15) = NumberFormatInfo.CurrentInfo.PositiveSign.ElementAt(0)
                parrValidChars(16) = [Char].ToLower("E")
                parrValidChars(17) = [Char].ToUpper("E")
                parrValidChars(18) = "/"

                Return parrValidChars
            End Get
        End Property
        Shared ReadOnly Property InvariantCulture_NumberFormat As NumberFormatInfo
            Get
                Return System.Globalization.CultureInfo.InvariantCulture.NumberFormat
            End Get
        End Property
        Shared ReadOnly Property CurrentCulture_NumberFormat As NumberFormatInfo
            Get
                Return System.Globalization.CultureInfo.CurrentCulture.NumberFormat
            End Get
        End Property
        ''' <summary>
        ''' Leading or trailing sign, decimal point and exponent, plus group separators unless False
        ''' is passed. No whitespace style is included, so text with leading or trailing spaces
        ''' fails to parse under these styles.
        ''' </summary>
        Shared ReadOnly Property NumberStyles(Optional ByVal pblnAllowThousands As Boolean = True) As NumberStyles
            Get
                Dim pobjNumberStyles As NumberStyles = NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowExponent
                If pblnAllowThousands = False Then Return pobjNumberStyles
                Return pobjNumberStyles Or NumberStyles.AllowThousands
            End Get
        End Property

        ''' <summary>
        ''' Rewrites current-culture text into invariant form. 'DOUBLE' and 'DOUBLETYPE' values go
        ''' whole to FormatNumber, and 'INTEGER' and 'INTTYPE' go there directly. A 'UOMLISTTYPE'
        ''' value is first split from its unit using current-culture rules, and a value that cannot
        ''' be split is returned unchanged. Case is ignored; any other scope returns String.Empty,
        ''' and a Nothing scope throws.
        ''' </summary>
        Public Shared Function ToInvariantCulture_NumberFormat(pstrValue As String, pstrScopedBy As String, pblnIncludeThousandSeparator As Boolean) As String
            ToInvariantCulture_NumberFormat = String.Empty

            Select Case pstrScopedBy.ToUpperInvariant
                Case "UOMLISTTYPE", "DOUBLE", "DOUBLETYPE"
                    Dim pdblValue As Double = 0
                    Dim pstrUnParsedValue As String = pstrValue
                    Dim pstrNumberPart As String = pstrValue
                    Dim pstrUoMPart As String = ""
                    If pstrScopedBy.ToUpperInvariant = "UOMLISTTYPE" Then
                        Dim blnSplitUoMResult As Boolean = False
                        ' The raw numeric text comes back through the last ByRef argument into
                        ' pstrNumberPart, so FormatNumber converts the number as it was written,
                        ' not as reparsed. With de-DE current, '1.234,5 mm' splits into '1.234,5'
                        ' and 'mm'.
                        blnSplitUoMResult = SplitUoM(pstrValue, pstrUnParsedValue, pstrUoMPart, NumberFormat.NumberStyles(pblnIncludeThousandSeparator), CultureInfo.CurrentCulture, pstrNumberPart)
                        If blnSplitUoMResult = False Then
                            'OK This is weird, should not really happen
                            Return pstrValue
                        End If
                    End If

                    If Not String.IsNullOrEmpty(pstrUoMPart) Then
                        ' In that example, with thousands allowed, FormatNumber turns '1.234,5'
                        ' into '1,234.5', and the unit is added back after one space, giving
                        ' '1,234.5 mm'.
                        Return FormatNumber(NumberFormat.CurrentCulture_NumberFormat, NumberFormat.InvariantCulture_NumberFormat, pstrNumberPart, pstrScopedBy, pblnIncludeThousandSeparator) & " " & pstrUoMPart
                    Else
                        Return FormatNumber(NumberFormat.CurrentCulture_NumberFormat, NumberFormat.InvariantCulture_NumberFormat, pstrNumberPart, pstrScopedBy, pblnIncludeThousandSeparator)
                    End If
                Case "INTEGER", "INTTYPE"
                    Return FormatNumber(NumberFormat.CurrentCulture_NumberFormat, NumberFormat.InvariantCulture_NumberFormat, pstrValue, pstrScopedBy, pblnIncludeThousandSeparator)
            End Select
        End Function
        ''' <summary>
        ''' Mirror of ToInvariantCulture_NumberFormat: the unit split uses invariant rules and the
        ''' separators are mapped from invariant to current. With de-DE current, '1,234.5 mm'
        ''' becomes '1.234,5 mm'. The same scope handling applies, and a failed split again returns
        ''' the input unchanged.
        ''' </summary>
        Public Shared Function ToCurrentCulture_NumberFormat(pstrValue As String, pstrScopedBy As String, pblnIncludeThousandSeparator As Boolean) As String
            ToCurrentCulture_NumberFormat = String.Empty

            Select Case pstrScopedBy.ToUpperInvariant
                Case "UOMLISTTYPE", "DOUBLE", "DOUBLETYPE"
                    Dim pdblValue As Double = 0
                    Dim pstrUnParsedValue As String = pstrValue
                    Dim pstrNumberPart As String = pstrValue
                    Dim pstrUoMPart As String = ""
                    If pstrScopedBy.ToUpperInvariant = "UOMLISTTYPE" Then
                        Dim blnSplitUoMResult As Boolean = False
                        blnSplitUoMResult = SplitUoM(pstrValue, pstrUnParsedValue, pstrUoMPart, NumberFormat.NumberStyles(pblnIncludeThousandSeparator), CultureInfo.InvariantCulture, pstrNumberPart)
                        If blnSplitUoMResult = False Then
                            'OK This is weird, should not really happen
                            Return pstrValue
                        End If
                    End If

                    If Not String.IsNullOrEmpty(pstrUoMPart) Then
                        Return FormatNumber(NumberFormat.InvariantCulture_NumberFormat, NumberFormat.CurrentCulture_NumberFormat, pstrNumberPart, pstrScopedBy, pblnIncludeThousandSeparator) & " " & pstrUoMPart
                    Else
                        Return FormatNumber(NumberFormat.InvariantCulture_NumberFormat, NumberFormat.CurrentCulture_NumberFormat, pstrNumberPart, pstrScopedBy, pblnIncludeThousandSeparator)
                    End If
                Case "INTEGER", "INTTYPE"
                    Return FormatNumber(NumberFormat.InvariantCulture_NumberFormat, NumberFormat.CurrentCulture_NumberFormat, pstrValue, pstrScopedBy, pblnIncludeThousandSeparator)
            End Select
        End Function
        ''' <summary>
        ''' When the text has no group separator of the source format, only the decimal separator is
        ''' swapped, without parsing, so '1234.5' becomes '1234,5' for de-DE. With a group separator
        ''' the value is parsed and regrouped in the target format. If that parse fails, for example
        ''' because pblnIncludeThousandSeparator is False, the text is returned unchanged.
        ''' </summary>
        Private Shared Function FormatNumber(FromNumberFormat As NumberFormatInfo, ToNumberFormat As NumberFormatInfo, pstrNumber As String, pstrScopedBy As String, pblnIncludeThousandSeparator As Boolean) As String
            'Note this function will aslo strip leading 0, or trialing zeros after '.'
            If pstrNumber.Contains(FromNumberFormat.NumberGroupSeparator) Then
                Dim pblnResult As Boolean = False
                ' Only 'INTEGER' and 'INTTYPE' take the integer path; every other scope,
                ' 'UOMLISTTYPE' included, is handled as a double.
                If pstrScopedBy.ToUpperInvariant = "INTEGER" Or pstrScopedBy.ToUpperInvariant = "INTTYPE" Then
                    'Group handling for Integer
                    Dim pintValue As Integer = 0

                    pblnResult = Integer.TryParse(pstrNumber, NumberFormat.NumberStyles(pblnIncludeThousandSeparator), FromNumberFormat, pintValue)
                    If pblnResult = False Then Return pstrNumber
                    ' Format 'N' adds group separators and the target's default decimal digits, so
                    ' only the text before the decimal separator is kept. For example, invariant
                    ' '1,234' parses to 1234, renders in de-DE as '1.234,00', and returns '1.234'.
                    Return pintValue.ToString("N", ToNumberFormat).Split(ToNumberFormat.NumberDecimalSeparator.ToCharArray)(0)
                Else
                    'Group handling for other doubles
                    Dim pdblValue As Double = 0
                    Dim pstrTrailing As String
                    pblnResult = Double.TryParse(pstrNumber, NumberFormat.NumberStyles(pblnIncludeThousandSeparator), FromNumberFormat, pdblValue)
                    If pblnResult = False Then Return pstrNumber

                    If pstrNumber.Contains(FromNumberFormat.NumberDecimalSeparator) = False Then
                        Return pdblValue.ToString("N", ToNumberFormat).Split(ToNumberFormat.NumberDecimalSeparator.ToCharArray)(0)
                    Else
                        ' The fraction digits are copied from the input as written, and only the
                        ' truncated whole part is regrouped. Invariant '1,234.50' gives '1.234,50'
                        ' for de-DE. Math.Truncate keeps the sign, so '-1,234.5' gives '-1.234,5'.
                        pstrTrailing = pstrNumber.Split(FromNumberFormat.NumberDecimalSeparator.ToCharArray)(1)
                        Return Math.Truncate(pdblValue).ToString("N", ToNumberFormat).Split(ToNumberFormat.NumberDecimalSeparator.ToCharArray)(0) & ToNumberFormat.NumberDecimalSeparator & pstrTrailing
                    End If
                End If
            Else
                'Simple replace the seperator
                Return pstrNumber.Replace(FromNumberFormat.NumberDecimalSeparator, ToNumberFormat.NumberDecimalSeparator)
            End If
        End Function

        ''' <summary>
        ''' Passing Nothing gives NumberStyles its zero value, None, and leaves the culture as
        ''' Nothing. On success the number part is then rendered with the current culture.
        ''' </summary>
        Public Shared Function SplitUoM(pstrValue As String, ByRef rstrNumberPart As String, ByRef rstrUoMPart As String) As Boolean
            Return SplitUoM(pstrValue, rstrNumberPart, rstrUoMPart, Nothing, Nothing)
        End Function

        Public Shared Function SplitUoM(pstrValue As String, ByRef rstrNumberPart As String, ByRef rstrUoMPart As String, pobjNumberStyles As NumberStyles, pobjCultureInfo As CultureInfo) As Boolean
            Return SplitUoM(pstrValue, rstrNumberPart, rstrUoMPart, pobjNumberStyles, pobjCultureInfo, Nothing)
        End Function

        ''' <summary>
        ''' Splits the value into it's numerical and UoM parts. Note that UoMs do not need to adhere to the current culture settings.
        ''' </summary>
        ''' <param name="pstrValue"></param>
        ''' <param name="rstrNumberPart"></param>
        ''' <param name="rstrUoMPart"></param>
        ''' <param name="pobjNumberStyles"></param>
        ''' <param name="pobjCultureInfo"></param>
        ''' <param name="rstrUnParsed">The value prior to Parsing the value. 
        ''' This DOES account for the current UI Culture, e.g. DE-de</param>
        Public Shared Function SplitUoM(pstrValue As String,
                                        ByRef rstrNumberPart As String,
                                        ByRef rstrUoMPart As String,
                                        pobjNumberStyles As NumberStyles,
                                        pobjCultureInfo As CultureInfo,
                                        ByRef rstrUnParsed As String) As Boolean

            Dim obtainedResult As Boolean
            ' Null, empty or whitespace-only input returns False at once and leaves all ByRef
            ' outputs as the caller set them.
            If String.IsNullOrWhiteSpace(pstrValue) Then Return False

            ' pre-parse the value so as to accomodate client-side display values with mixed fractions.
            Dim sValue = PreProcessUoMValueForMixedFractions(pstrValue)

            ' Obtain the two main numeric and UoM parts that originally came from the Numeric with UoM attribute on the SP Database.
            Dim arrstrUnParsed = sValue.Split("~")

            ' Text with more than one '~' cannot be mapped to one number and one unit, so it is
            ' rejected and the outputs stay untouched.
            If arrstrUnParsed.Count > 2 Then
                Return False
            End If
            ' A single '~' separates number from unit exactly, and neither piece is trimmed: '1
            ' 1/2~in' gives '1 1/2' and 'in'. Without '~', the number is the leading run of digits
            ' and ValidChars, and the unit is the trimmed rest: '12.5 mm' gives '12.5' and 'mm'.
            If arrstrUnParsed.Count = 2 Then
                rstrUnParsed = arrstrUnParsed.First
                rstrUoMPart = arrstrUnParsed.Last
            Else
                rstrUnParsed = NumericalPartFromWhole(sValue, ValidChars)
                rstrUoMPart = RemainingUoMPartFromWhole(sValue, rstrUnParsed)
            End If

            Dim dblNumberPart As Double = 0.0
            obtainedResult = False

            ' On success, the number part is the parsed Double rendered again in the given
            ' culture's format (or the current culture's when none is given). Its text can
            ' therefore differ from the input; for example, '12.50' comes back as '12.5'.
            If TryConvertStringToDouble(rstrUnParsed, dblNumberPart, pobjNumberStyles, pobjCultureInfo) Then
                rstrNumberPart = If(pobjCultureInfo Is Nothing, dblNumberPart.ToString(), dblNumberPart.ToString(pobjCultureInfo.NumberFormat))
                obtainedResult = True

            End If
            ' On failure the number part keeps its earlier value. The unit is cleared only when it
            ' was taken from the text after the number; a unit from a '~' split is kept.
            If Not obtainedResult AndAlso Not (arrstrUnParsed.Count = 2) Then
                rstrUoMPart = String.Empty
            End If
            Return obtainedResult
        End Function

        ''' <summary>
        ''' Splits text into the characters before its first numeric character and everything from
        ''' that character on. Once a digit is seen, every later character goes to the number part,
        ''' so '&lt;=100' gives '&lt;=' and '100', and '&lt;10 mm' gives '&lt;' and '10 mm'. Null or
        ''' empty input leaves both outputs unchanged.
        ''' </summary>
        Public Shared Sub SplitQueryCriteria(pstrValue As String, ByRef rstrQueryCriteriaPart As String, ByRef rstrNumberPart As String)
            If String.IsNullOrEmpty(pstrValue) = False Then
                Dim pEnumChars As IEnumerator = pstrValue.ToCharArray.GetEnumerator
                Dim pobjQueryCriteriaPart As New System.Text.StringBuilder
                Dim pobjNumberPart As New System.Text.StringBuilder
                Dim pblnNumberPartFound As Boolean = False

                Do While pEnumChars.MoveNext
                    Dim pchrChar As Char = pEnumChars.Current
                    If Not IsNumeric(pchrChar.ToString) Then
                        If Not pblnNumberPartFound Then
                            pobjQueryCriteriaPart.Append(pchrChar)
                        Else
                            pobjNumberPart.Append(pchrChar)
                        End If
                    Else
                        pobjNumberPart.Append(pchrChar)
                        pblnNumberPartFound = True
                    End If
                Loop
                rstrQueryCriteriaPart = pobjQueryCriteriaPart.ToString
                rstrNumberPart = pobjNumberPart.ToString
                pobjQueryCriteriaPart = Nothing
                pobjNumberPart = Nothing
                pEnumChars = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Grouped text passes only if its whole part matches the truncated number rendered with
        ''' 'N'. With the invariant format, 1234.5 passes as '1,234.5' and fails as '12,34.5'. Text
        ''' with no group separator always passes; null or empty text fails.
        ''' </summary>
        Public Shared Function ValidateNumberGrouping(pdblNumber As Double, pstrNumber As String, pobjNumberFormat As NumberFormatInfo) As Boolean
            If String.IsNullOrEmpty(pstrNumber) Then Return False

            If pstrNumber.Contains(pobjNumberFormat.NumberGroupSeparator) Then
                Dim pstrNumberOutput As String = Math.Truncate(pdblNumber).ToString("N", pobjNumberFormat)
                If pstrNumber.Split(pobjNumberFormat.NumberDecimalSeparator.ToCharArray)(0) <> pstrNumberOutput.Split(pobjNumberFormat.NumberDecimalSeparator.ToCharArray)(0) Then
                    'Grouping is wrong
                    Return False
                End If
            End If

            Return True
        End Function
        ''' <summary>
        ''' The input must equal the rendered whole part exactly. '1,234' passes for 1234, but
        ''' grouped text with a decimal part, such as '1,234.00', fails.
        ''' </summary>
        Public Shared Function ValidateNumberGrouping(pintNumber As Integer, pstrNumber As String, pobjNumberFormat As NumberFormatInfo) As Boolean
            If String.IsNullOrEmpty(pstrNumber) Then Return False

            If pstrNumber.Contains(pobjNumberFormat.NumberGroupSeparator) Then
                Dim pstrNumberOutput As String = pintNumber.ToString("N", pobjNumberFormat)
                If pstrNumberOutput.Split(pobjNumberFormat.NumberDecimalSeparator.ToCharArray)(0) <> pstrNumber Then
                    'Grouping is wrong
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Takes the longest prefix of digits and the given characters and stops at the first other
        ''' character. '12.5kg' gives '12.5', and text that starts with a letter gives an empty
        ''' string.
        ''' </summary>
        Public Shared Function NumericalPartFromWhole(pstrOriginalValue As String, parrValidNumericalChars As Char()) As String
            NumericalPartFromWhole = New String(pstrOriginalValue.TakeWhile(Function(x As Char) Char.IsDigit(x) OrElse parrValidNumericalChars.Contains(x)).ToArray)
        End Function

        ''' <summary>
        ''' Skips as many characters as the numeric part has, which assumes that part is a prefix of
        ''' the original, then trims spaces and '~' from both ends.
        ''' </summary>
        Public Shared Function RemainingUoMPartFromWhole(pstrOriginalValue As String, pstrNumericalPart As String) As String
            Return ((pstrOriginalValue.Substring(pstrNumericalPart.Length))).Trim({" "c, "~"c})
        End Function

        ''' <summary>
        ''' Inserts '~' between a mixed fraction and the unit after it, so '1 1/2 in' becomes '1
        ''' 1/2~in'. The input is trimmed first, and text that already contains '~' is returned as
        ''' it is.
        ''' </summary>
        Public Shared Function PreProcessUoMValueForMixedFractions(pstrValue As String) As String
            Dim sValue As String = pstrValue.Trim
            If sValue.Contains("~") Then Return sValue
            Dim slash_index As Integer = sValue.IndexOf("/")
            ' A mixed fraction needs a digit, a space and a digit before the slash, so the slash
            ' can be no earlier than index 3, as in '1 1/2'.
            If slash_index >= 3 Then
                Dim space As Integer = sValue.IndexOf(" "c)
                If space < slash_index Then
                    Dim mixedFraction = GetMixedFractionFromString(sValue)
                    If Not String.IsNullOrEmpty(mixedFraction) AndAlso mixedFraction <> sValue Then
                        Dim theLeftPart As String = sValue.Substring(0, sValue.IndexOf(mixedFraction))
                        Dim theRightPart As String = sValue.Substring(sValue.IndexOf(mixedFraction) + mixedFraction.Length)
                        ' Text before the fraction is kept, and the trimmed remainder is joined on
                        ' with '~'. A fraction that makes up the whole value, such as '1 1/2', is
                        ' left as it is.
                        sValue = theLeftPart + mixedFraction + (If(String.IsNullOrEmpty(theRightPart), "", "~" + theRightPart.Trim))
                    End If
                End If
            End If
            Return sValue
        End Function

        ''' <summary>
        ''' Returns the first 'digits space digits/digits' match, such as '10 1/2' in '10 1/2 in',
        ''' or an empty string when nothing matches.
        ''' </summary>
        Public Shared Function GetMixedFractionFromString(lstrUoMandValue As String) As String
            Return Regex.Match(lstrUoMandValue, "(\d+) (\d+)/(\d+)").Value
        End Function
    End Class
End Namespace
