Imports System.Text
Namespace SPF.Utilities

    ''' <summary>
    ''' Utilities for text manipulation
    ''' </summary>
    Public NotInheritable Class TextUtilities

        ''' <summary>
        ''' Replace the "$#" style placeholders in a string with the values provided.
        ''' </summary>
        ''' <param name="pstrStringWithPlaceholders">string containing the placeholders</param>
        ''' <param name="pcolNewValues">values to put in place of the placeholders</param>
        ''' <returns>The mapped string including any specified values is successful, or an empty string
        ''' if mapping should not occur.</returns>
        ''' <remarks>An argument index (if present) must start with a '$' character followed by a series of decimal dgits.
        ''' Argument index one refers to the first argument value provided, two refers to the second argument value and so on.
        ''' Use double '$' characters to specify a literal '$' within the string. Examples show string and arguments
        ''' before the string to be mapped, and the results show the mapped string.
        ''' Example: I have $1, do you have $2? {"pens", "paper"} = 'I have pens, do you have paper?'
        ''' Example: What about $$$1? {"50"} = 'What about $50?'
        ''' Example: I have $4 and $9! - There are no elements for which to map $4, $9, results in an empty string.
        ''' Example: I have $2 and $1443! - If at least one element in the array should not be mapped, no mapping occurs.
        ''' </remarks>
        Public Function ReplaceDollarPlaceholders(ByVal pstrStringWithPlaceholders As String, ByVal ParamArray pcolNewValues As String()) As String
            ' Unlike the other members this one is not Shared, so callers need an instance.
            If (pstrStringWithPlaceholders IsNot Nothing AndAlso pstrStringWithPlaceholders.Length > 0) Then
                Dim arrChars As Char() = pstrStringWithPlaceholders.ToCharArray()
                'Track how many characters we examine so we do not process more characters than the string itself has.
                Dim intCharIndex As Integer = 0
                'Determine the number of "new values" for which we need to replace placeholders.
                Dim intNumNewValues As Integer = If(pcolNewValues Is Nothing, 0, pcolNewValues.Length)
                'Use a string builder to build the new mapped string
                Dim objMappedStringBuilder As StringBuilder = Nothing
                'Count the characters pending since the last start position
                Dim intStartIndex As Integer = 0
                'Maintain the indexed value of the output digits
                Dim intIndexValue As Integer = 0
                'Keep track of the position where the pending characters start
                Dim intLastIndexValue As Integer = 0
                'Track whether or not we have encountered a digit only placeholder
                Dim blnHaveProcessedDigit As Boolean = False
                'Track whether or not we have encountered a '$' character. Do not start processing digits until we have seen one.
                Dim blnHaveEncounteredDollar As Boolean = False
                'Track whether or not we are at the end of the character array (string)
                Dim blnEndOfString As Boolean = False

                'While there are more characters to process.
                Do
                    'Check to see if we are at the end of the array of characters
                    blnEndOfString = (intCharIndex = arrChars.Length)

                    ' In this branch a '$' has started a placeholder. intStartIndex counts the '$'
                    ' and the digits after it, and intLastIndexValue holds the position of the
                    ' '$'.
                    If (blnHaveProcessedDigit) Then
                        'If the character is a digit (and we are not at the end of the string) then increase the number of digits
                        ' the index has, and alter the index value.
                        If (blnEndOfString = False AndAlso (arrChars(intCharIndex) >= "0"c AndAlso arrChars(intCharIndex) <= "9"c)) Then
                            ' Digits stop adding to the index once it exceeds the number of
                            ' values, which keeps long digit runs from overflowing. With two
                            ' values, "$1443" stops at 14 and maps to nothing.
                            intStartIndex += 1

                            'If we have values for which to replace digit placeholders and the index value we are tracking has is valid
                            If (intNumNewValues > 0 AndAlso intIndexValue <= intNumNewValues) Then
                                'Increase the index value by order of magnuitude 
                                intIndexValue *= 10
                                'Add on the most recently processed digit.
                                intIndexValue += Asc(arrChars(intCharIndex)) - Asc("0")
                            End If
                        Else
                            'We are either at end of string, or the most recent character is a literal character (not '$')
                            Dim objNewValue As String = Nothing

                            'Determine whether or not the newly formed index could possible be a new value in our array of new values
                            '  intIndexValue > 0 can determine if we have started to analyze digits
                            If (intNumNewValues > 0 AndAlso intStartIndex > 1 AndAlso intIndexValue <= intNumNewValues AndAlso intIndexValue > 0) Then
                                'Determine if the object for a given index is valid (not null)
                                objNewValue = pcolNewValues(intIndexValue - 1)
                                'If the object is a valid object, determine if it has a string value.
                                If (objNewValue IsNot Nothing AndAlso objNewValue.Length > 0) Then
                                    'Create the mapped string builder if it does not yet exist
                                    If (objMappedStringBuilder Is Nothing) Then
                                        ' This is reached only for an index from 1 to the number
                                        ' of values whose value is non-empty. So "$1" takes the
                                        ' first value and "$0" never maps. A missing or empty
                                        ' value leaves nothing in place of the placeholder.
                                        objMappedStringBuilder = New StringBuilder(arrChars.Length)
                                    End If
                                    'Add the string representation of our element in thearray to our new string.
                                    objMappedStringBuilder.Append(pcolNewValues(intIndexValue - 1))
                                End If
                            End If

                            'Reset the value of index
                            blnHaveEncounteredDollar = True
                            intIndexValue = 0
                            ' A '$' straight after a placeholder with digits starts a new one, so "$1$2"
                            ' maps both. Any other character, or a '$' straight after a lone '$',
                            ' becomes the first pending literal character.
                            blnHaveProcessedDigit = If(blnEndOfString = False AndAlso arrChars(intCharIndex) = "$"c AndAlso intStartIndex > 1, True, False)
                            intStartIndex = 1
                            intLastIndexValue = intCharIndex
                        End If
                    Else
                        'If we have not seen a '$' then we technically have not seen an index value, so continue processing.
                        If (blnEndOfString = False AndAlso arrChars(intCharIndex) <> "$"c) Then
                            'If the character at the current character is not an index then increase the count
                            intStartIndex += 1
                        Else
                            'Determine if the we have been processing characters that are not meant to be replaced.
                            If (intStartIndex > 0 AndAlso (blnEndOfString = False OrElse intLastIndexValue > 0)) Then
                                'Create the mapped string builder if it does not yet exist
                                If (objMappedStringBuilder Is Nothing) Then
                                    ' Writes the literal run since the last placeholder. At the
                                    ' end of the string this is skipped while intLastIndexValue is
                                    ' still 0, meaning no '$' was seen, so the builder stays empty
                                    ' and the original string is returned.
                                    objMappedStringBuilder = New StringBuilder(arrChars.Length)
                                End If
                                'Output all characters that we examines that were not meant to be replaced.
                                objMappedStringBuilder.Append(arrChars, intLastIndexValue, intStartIndex)

                            End If
                            'A '$' has been encountered, but not index digits.
                            blnHaveProcessedDigit = True
                            'Restart the character count
                            intStartIndex = 1
                            'Keep track of the last '$' that started placeholder processing.
                            intLastIndexValue = intCharIndex
                        End If
                    End If
                    intCharIndex += 1
                Loop Until blnEndOfString

                ' No text was written, so either no placeholder ended (return the string
                ' unchanged) or every placeholder mapped to nothing (return "", as "$4" with no
                ' values does). Otherwise the mapped text is returned.
                If (objMappedStringBuilder Is Nothing) Then
                    If (Not blnHaveEncounteredDollar) Then
                        ' No '$s' were encountered and no replacements parameters, so return entire string.
                        Return pstrStringWithPlaceholders
                    Else
                        'Either an array with no elements was passed in, or the strings in the array were empty strings.
                        Return String.Empty
                    End If
                Else
                    'Build a string from our formed string 
                    Return objMappedStringBuilder.ToString
                End If
            End If
            ' Nothing or an empty string is returned as given.
            Return pstrStringWithPlaceholders
        End Function

        ''' <summary>
        ''' Convert string to url 
        ''' </summary>
        ''' <param name="lstrInput">string to be converted</param>
        ''' <returns>url-ready version</returns>
        Public Shared Function ConvertToURL(ByVal lstrInput As String) As String

            Dim x As Integer
            Dim y As Integer

            Dim lstrChar As String
            Dim lstrLine As String

            ' lstrInput must not be Nothing.
            y = lstrInput.Length

            lstrLine = ""

            ' Mid is 1-based, so x runs from 1 to the length.
            For x = 1 To y

                lstrChar = Mid(lstrInput, x, 1)

                Dim lblnText As Boolean = IsAlphaNum(lstrChar)
                If lblnText Then
                    lstrLine = lstrLine & lstrChar

                Else
                    ' Every character other than an ASCII letter or digit becomes '%' plus each of
                    ' its UTF-8 bytes as two hex digits. A space (32) gives "%20", and a
                    ' tab (9) gives "%09".
                    For Each lbytChar As Byte In Encoding.UTF8.GetBytes(lstrChar)
                        lstrLine = lstrLine & "%" & lbytChar.ToString("X2")
                    Next
                End If

            Next

            Return lstrLine

        End Function

        ''' <summary>
        ''' The input must not be Nothing. An empty string is returned as it is.
        ''' </summary>
        Public Shared Function toSentenceCapitalisation(ByVal pstrValue As String) As String

            Dim lstrValue As String = pstrValue.ToUpper

            Dim lstrKeyword As String = ""
            Dim lstrText As String = lstrValue

            ' The first keyword in this order that occurs as a separate word is used.
            ' "FRIENDS" contains "ENS", but it is not a separate word there, so the value falls
            ' through to plain sentence case, "Friends".
            If HasKeyword(lstrText, "ENS") Then
                lstrKeyword = "ENS"
            ElseIf HasKeyword(lstrText, "FTR") Then
                lstrKeyword = "FTR"
            ElseIf HasKeyword(lstrText, "API") Then
                lstrKeyword = "API"
            End If

            ' A value that is only the keyword stays upper case.
            If lstrValue = lstrKeyword Then
                Return lstrValue
            Else
                ' Examples: "API KEY" gives "API key", "MY API" gives "My API", and "THE API KEY"
                ' gives "The API key".
                If lstrText.StartsWith(lstrKeyword & " ") Then
                    Return lstrText.Substring(0, lstrKeyword.Length + 1).ToUpper & lstrText.Substring(lstrKeyword.Length + 1).ToLower
                ElseIf lstrText.EndsWith(" " & lstrKeyword) Then
                    Return lstrText.Substring(0, 1).ToUpper & lstrText.Substring(1, (lstrText.Length - (lstrKeyword.Length + 1))).ToLower & lstrText.Substring(lstrText.IndexOf(lstrKeyword), lstrKeyword.Length).ToUpper
                ElseIf lstrText.IndexOf(" " & lstrKeyword & " ") > -1 Then
                    Dim lintKeywordIndex As Integer = lstrText.IndexOf(" " & lstrKeyword & " ") + 1
                    Return lstrText.Substring(0, 1).ToUpper & lstrText.Substring(1, lintKeywordIndex - 1).ToLower & lstrText.Substring(lintKeywordIndex, lstrKeyword.Length).ToUpper & lstrText.Substring(lintKeywordIndex + lstrKeyword.Length).ToLower
                Else
                    ' With no keyword, the first character is upper case and the rest lower, e.g.
                    ' "HELLO WORLD" gives "Hello world".
                    Return lstrText.Substring(0, 1).ToUpper & lstrText.Substring(1).ToLower
                End If

            End If
        End Function

        Private Shared Function IsAlphaNum(ByVal lstrInput As String) As Boolean
            ' Only ASCII letters and digits count, so accented letters do not.
            Return InStr("ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz1234567890", lstrInput) <> 0
        End Function

        Private Shared Function HasKeyword(ByVal pstrText As String, ByVal pstrKeyword As String) As Boolean
            Return pstrText = pstrKeyword OrElse pstrText.StartsWith(pstrKeyword & " ") OrElse pstrText.EndsWith(" " & pstrKeyword) OrElse pstrText.IndexOf(" " & pstrKeyword & " ") > -1
        End Function

        ''' <summary>
        ''' basic function to replace %20 to spaces
        ''' 
        ''' should do more parsing in here, but leaving it for now
        ''' </summary>
        ''' <param name="pstrArgument">argument to be parsed</param>
        ''' <returns>parsed argument</returns>
        Public Shared Function ParseArgument(ByVal pstrArgument As String) As String
            ' Only "%20" is decoded; other escapes such as "%2F" stay as they are. pstrArgument
            ' must not be Nothing.
            If (pstrArgument.IndexOf("%20") > -1) Then
                pstrArgument = pstrArgument.Replace("%20", " ")
            End If

            Return pstrArgument
        End Function

        Public Shared Function EscapeString(ByVal str As String) As String
            Dim uri As SPFUri = New SPFUri(str)

            Return uri.EscapeString(str)
        End Function

        ''' <summary>
        ''' Strip out some invalid characters from a potential path to a file
        ''' </summary>
        ''' <param name="pstrName">the name to be validated</param>
        ''' <returns>valid file name</returns>
        Public Shared Function StripInvalidCharsFromName(ByVal pstrName As String) As String
            Dim lintCharLoopCounter As Integer
            Dim lstrInvalidChars As String = ":\/?*<>|#'()@${},!"
            StripInvalidCharsFromName = ""

            ' Nothing or an empty name gives an empty string. Path separators are removed too, so
            ' the result is a bare name. Spaces and periods are kept, so "a:b?.txt" becomes
            ' "ab.txt".
            If (Not pstrName Is Nothing AndAlso pstrName.Length > 0) Then
                StripInvalidCharsFromName = pstrName
                For lintCharLoopCounter = 1 To lstrInvalidChars.Length
                    StripInvalidCharsFromName = StripInvalidCharsFromName.Replace(lstrInvalidChars.Substring(lintCharLoopCounter - 1, 1), "")
                Next
                StripInvalidCharsFromName = StripInvalidCharsFromName.Replace(Chr(34), "")
            End If
        End Function

        Private Class SPFUri
            Inherits Uri

            Public Sub New(ByVal uriString As String)
                MyBase.New(uriString, UriKind.RelativeOrAbsolute)
            End Sub

            Public Function EscapeString(ByVal str As String) As String
                Return Uri.EscapeString(str)
            End Function

        End Class

    End Class

End Namespace
