Public Module Strings

    Public Function LetterOfAlphabet(ByVal i As Integer) As String

        ' Values above 26 wrap round to the alphabet, so 27 gives "a" and 28 gives "b". Values
        ' below 1 are not wrapped.
        Do While i > 26

            i = i - 26

        Loop

        ' Adding 96 maps 1 to 26 onto the lowercase letters: 1 is "a" and 26 is "z".
        Return Chr(i + 96)

    End Function

    Public Function CommaInString(ByVal strToSearch As String) As Boolean

        Dim intCharPtr As Integer
        intCharPtr = 1

        ' Mid is 1-based, so the pointer runs from 1 to the length. An empty string skips the loop
        ' and returns False.
        Do While intCharPtr <= Len(strToSearch)

            If Mid(strToSearch, intCharPtr, 1) = Chr(44) Then

                Return True

            Else

                intCharPtr = intCharPtr + 1

            End If

        Loop

        Return False

    End Function

    ''' <summary>
    ''' Consumes the first token from CompleteString in place and hands it back through FirstString.
    ''' Each Junk argument may be one of the names SPACE, TAB, FSLASH, BSLASH, QUOTE, COMMA, COLON
    ''' or LINEFEED, or a literal one-character string. Any other value is compared as it stands,
    ''' and an empty one never matches.
    ''' </summary>
    Public Sub Strings_GetNextString(ByRef CompleteString As String, ByRef FirstString As String, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "")

        'This module takes the first string, and all characters leading up to the string terminator
        'found in the complete string, and makes that the first string. It then takes the complete string
        'and removes the first string, including the terminator character.

        'For instance, before running this module you have the following variables:
        ' CompleteString = "TEXT8:Southern Scenario"
        ' FirstString = ""

        'After running this module, you will have:
        ' CompleteString = "Southern Scenario"
        ' FirstString = "TEXT8"

        Dim strCharacter As String
        Dim intCharPtr As Integer
        Dim intDelim As Integer

        Dim STR_CR As String

        Dim intTemp As Integer
        Dim strTemp As String

        'Get rid and return the original CompleteString any jnk is at the beginning of the string
        'Note that this only does junk if there is a non-junk character in the string.

        CompleteString = Strings_StringWithoutJunk(CompleteString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)


        'If the string is empty, then set it so. Else, if all we have is a carriage return,
        'then delete it. Remember that we're moving through the string left to right.
        'Note: sldir is a delimeter of characters and CR is carriage return.
        'So the string is supposed to be like 'west,east,north,up,down', so the last
        'direction would be followed by a CR, but no sldir

        Select Case Junk1
            ' Names are turned into their characters only after the trim above.
            ' Strings_StringWithoutJunk does its own name mapping, so it receives the raw names.
            ' LINEFEED also makes a carriage return end a token.
            Case "SPACE"
                Junk1 = Chr(32)
            Case "TAB"
                Junk1 = Chr(9)
            Case "FSLASH"
                Junk1 = Chr(47)
            Case "BSLASH"
                Junk1 = Chr(92)
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = Chr(44)
            Case "COLON"
                Junk1 = Chr(58)
            Case "LINEFEED"
                Junk1 = Chr(10)
                STR_CR = Chr(13)

        End Select

        Select Case Junk2
            Case "SPACE"
                Junk2 = Chr(32)
            Case "TAB"
                Junk2 = Chr(9)
            Case "FSLASH"
                Junk2 = Chr(47)
            Case "BSLASH"
                Junk2 = Chr(92)
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = Chr(44)
            Case "COLON"
                Junk2 = Chr(58)
            Case "LINEFEED"
                Junk2 = Chr(10)
                STR_CR = Chr(13)
            Case ""

        End Select

        Select Case Junk3
            Case "SPACE"
                Junk3 = Chr(32)
            Case "TAB"
                Junk3 = Chr(9)
            Case "FSLASH"
                Junk3 = Chr(47)
            Case "BSLASH"
                Junk3 = Chr(92)
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = Chr(44)
            Case "COLON"
                Junk3 = Chr(58)
            Case "LINEFEED"
                Junk3 = Chr(10)
                STR_CR = Chr(13)
            Case ""

        End Select

        Select Case Junk4
            Case "SPACE"
                Junk4 = Chr(32)
            Case "TAB"
                Junk4 = Chr(9)
            Case "FSLASH"
                Junk4 = Chr(47)
            Case "BSLASH"
                Junk4 = Chr(92)
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = Chr(44)
            Case "COLON"
                Junk4 = Chr(58)
            Case "LINEFEED"
                Junk4 = Chr(10)
                STR_CR = Chr(13)
            Case ""

        End Select

        Select Case Junk5
            Case "SPACE"
                Junk5 = Chr(32)
            Case "TAB"
                Junk5 = Chr(9)
            Case "FSLASH"
                Junk5 = Chr(47)
            Case "BSLASH"
                Junk5 = Chr(92)
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = Chr(44)
            Case "COLON"
                Junk5 = Chr(58)
            Case "LINEFEED"
                Junk5 = Chr(10)
                STR_CR = Chr(13)
            Case ""

        End Select

        Select Case Junk6
            Case "SPACE"
                Junk6 = Chr(32)
            Case "TAB"
                Junk6 = Chr(9)
            Case "FSLASH"
                Junk6 = Chr(47)
            Case "BSLASH"
                Junk6 = Chr(92)
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = Chr(44)
            Case "COLON"
                Junk6 = Chr(58)
            Case "LINEFEED"
                Junk6 = Chr(10)
                STR_CR = Chr(13)
            Case ""

        End Select

        ' The first match in any case ends the scan, so the order of the cases does not matter. If
        ' no delimiter is found, intDelim ends up equal to the length: the whole string becomes
        ' FirstString and CompleteString becomes "".
        For intCharPtr = 1 To Len(CompleteString)

            strCharacter = Mid(CompleteString, intCharPtr, 1)

            Select Case strCharacter
                Case Junk1 : Exit For
                Case Junk2 : Exit For
                Case Junk3 : Exit For
                Case Junk4 : Exit For
                Case Junk5 : Exit For
                Case Junk6 : Exit For
                Case STR_CR : Exit For
            End Select

            intDelim = intDelim + 1

        Next intCharPtr

        'Get the next string and return it as the FirstString
        FirstString = Left(CompleteString, intDelim)
        'Remove the first string
        CompleteString = Right(CompleteString, Len(CompleteString) - intDelim)

        'So far, we've made the next string the original 'FirstString', and
        'removed it from the complete string. Next, delete the delimiter
        'characters, if any

        intTemp = 0
        ' Removes the whole run of delimiters after the token, so "a,,b" yields "a" and then "b".
        ' Empty tokens are never returned.
        For intCharPtr = 1 To Len(CompleteString)

            strTemp = Mid(CompleteString, intCharPtr, 1)

            Select Case strTemp
                Case Junk1 : intTemp = intTemp + 1
                Case Junk2 : intTemp = intTemp + 1
                Case Junk3 : intTemp = intTemp + 1
                Case Junk4 : intTemp = intTemp + 1
                Case Junk5 : intTemp = intTemp + 1
                Case Junk6 : intTemp = intTemp + 1
                Case STR_CR : intTemp = intTemp + 1
                Case Else : Exit For
            End Select

        Next intCharPtr

        CompleteString = Right(CompleteString, Len(CompleteString) - intTemp)


    End Sub

    ''' <summary>
    ''' Delimiters left at their default of Chr(0) match a NUL character, so a NUL in the input also
    ''' splits. Each Char is passed on to Strings_GetNextString as a one-character string. None of
    ''' them equals a name, so they are used literally.
    ''' </summary>
    Public Function Strings_SplitStringIntoArray(ByRef CompleteString As String, Optional ByVal Delimiter1 As Char = Chr(0), Optional ByVal Delimiter2 As Char = Chr(0), Optional ByVal Delimiter3 As Char = Chr(0), Optional ByVal Delimiter4 As Char = Chr(0), Optional ByVal Delimiter5 As Char = Chr(0), Optional ByVal Delimiter6 As Char = Chr(0)) As String()

        Dim inString As Boolean, wasInString As Boolean, intNumStrings As Integer, index As Integer
        Dim cCharacter As Char

        Dim length As Integer = CompleteString.Length

        'Count the strings, one for each run of non-delimiter characters
        wasInString = False

        'For all of the chars in the complete string
        For index = 0 To length - 1

            'Get the char
            cCharacter = CompleteString.Substring(index, 1)

            Select Case cCharacter

                Case Delimiter1 : inString = False
                Case Delimiter2 : inString = False
                Case Delimiter3 : inString = False
                Case Delimiter4 : inString = False
                Case Delimiter5 : inString = False
                Case Delimiter6 : inString = False
                Case Else
                    inString = True

            End Select

            'SInce this isn't really building the array, don't add dups
            If inString = True And wasInString = False Then

                ' A count is added only when a run of non-delimiter characters starts, which gives
                ' one string per run. Input with no such run gives a zero-length array, and the
                ' copy loop does not run.
                intNumStrings += 1

            End If

            wasInString = inString

        Next index

        'Declare an array to hold them
        Dim astrReturn(intNumStrings - 1) As String

        'Get the first string and store it in the array. Then copy the second, then third,
        'etc.
        For index = 0 To intNumStrings - 1

            ' Each call takes one run off the caller's string, which is ByRef, so on return
            ' CompleteString has been consumed. For "west,east,,north" with ",", the count is 3
            ' and the result is {"west","east","north"}.
            Strings_GetNextString(CompleteString, astrReturn(index), Delimiter1, Delimiter2, Delimiter3, Delimiter4, Delimiter5, Delimiter6)

        Next index

        Return astrReturn
    End Function

    ''' <summary>
    ''' index is 0-based and is updated in place. Delimiters that are left as "" never equal a
    ''' one-character substring. A token must be followed by a delimiter inside longstring;
    ''' otherwise Substring is called at the end of the string and raises
    ''' ArgumentOutOfRangeException. The same happens in the first loop if only delimiters remain.
    ''' </summary>
    Public Function Strings_ReadNextString(ByRef longstring As String, ByRef index As Integer, ByRef delimiter1 As String, Optional ByRef delimiter2 As String = "", Optional ByRef delimiter3 As String = "", Optional ByRef delimiter4 As String = "", Optional ByRef delimiter5 As String = "", Optional ByRef delimiter6 As String = "") As String

        'This sub Is different from the other GetNextString. This module does Not remove junk found between strings

        'This module takes the first string, and all characters leading up to the string terminator
        'found in the complete string, and makes that the first string
        'It returns the first string that it finds in longstring, not deleting it
        'from the longstring
        'It does advance index to the beginning of the returned string

        'Follow up call to the routine with the 'MoveIndextoNext' routine
        'to find the string after the delimiter
        'Note that you should use an if statement to test index to make sure it isn't
        'greater than length. If it is, then there are no more strings/delimiters


        Dim substringlength As Integer
        Dim returnstring As String

        Dim fStillOK As Boolean
        Dim index1 As Integer


        'Advance index to the next char until it finds a char that is not a delimiter
        Do
            fStillOK = True
            If (longstring.Substring(index, 1) = delimiter1) Then fStillOK = False
            If (longstring.Substring(index, 1) = delimiter2) Then fStillOK = False
            If (longstring.Substring(index, 1) = delimiter3) Then fStillOK = False
            If (longstring.Substring(index, 1) = delimiter4) Then fStillOK = False
            If (longstring.Substring(index, 1) = delimiter5) Then fStillOK = False
            If (longstring.Substring(index, 1) = delimiter6) Then fStillOK = False

            If fStillOK = True Then
                index1 = index
                Exit Do
            End If
            index = index + 1
        Loop

        Do
            'Use this routine to find the length of the string
            'First, get the !'th character
            fStillOK = True
            If longstring.Substring(index, 1) = delimiter1 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter2 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter3 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter4 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter5 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter6 Then fStillOK = False
            If fStillOK = True Then substringlength = substringlength + 1
            If fStillOK = False Then Exit Do
            index = index + 1

        Loop

        ' On return, index sits on the delimiter that ended the token, not on its start. For
        ' example, "a,bb,c," with index 1 returns "bb" and leaves index at 4.
        returnstring = longstring.Substring(index1, substringlength)

        Return returnstring

    End Function



    ''' <summary>
    ''' Moves index forward past a run of delimiters and stops on the first character that is not
    ''' one. It raises ArgumentOutOfRangeException if only delimiters remain up to the end of
    ''' longstring.
    ''' </summary>
    Public Function Strings_MoveIndexToNext(ByRef longstring As String, ByRef index As Integer, ByRef delimiter1 As String, Optional ByRef delimiter2 As String = "", Optional ByRef delimiter3 As String = "", Optional ByRef delimiter4 As String = "", Optional ByRef delimiter5 As String = "", Optional ByRef delimiter6 As String = "") As String

        'Begin by using the Strings_ReadNextString module to read each consecutive
        'string until you have found the desired string
        'Ex:  When trying to find the pClass fields in player.txt files, you do the following:
        '
        '  Strings_MoveIndexToNext(strMakeString, intIndex, ",")
        '
        '  strMove = (pID) Strings_ReadNextString(strMakeString, intIndex, ",")
        '
        '  Strings_MoveIndexToNext(strMakeString, intIndex, ",")
        '
        '  strItemPtr = Strings_ReadNextString(strMakeString, intIndex, ",")
        '
        '  Strings_MoveIndexToNext(strMakeString, intIndex, ",")
        '  rHeight = Strings_ReadNextString(strMakeString, intIndex, ",")
        '
        'As you can see, in this example the ", " is the delimiter
        '
        'This process now moves you to the 4th ", "

        Dim fStillOK As Boolean

        'Advance index past any delimiters until it finds a char that is not a delimiter
        Do
            fStillOK = True
            If longstring.Substring(index, 1) = delimiter1 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter2 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter3 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter4 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter5 Then fStillOK = False
            If longstring.Substring(index, 1) = delimiter6 Then fStillOK = False

            If fStillOK = True Then Exit Do

            index = index + 1

        Loop


    End Function
    Public Function Strings_StringBetween(ByRef strToSearch As String, ByRef str1 As String, ByRef str2 As String, Optional ByRef blnIncludeBeginningString As Boolean = False, Optional ByRef blnIncludeEndString As Boolean = False) As String

        'Use this function to find things like tags in a document
        'For instance, returns the text contained in html tags except HTML itself
        '
        'MsgBox Strings_StringBetween(Me.wbSample.DocumentText, "<", ">")
        '
        'Second and third examples:
        '
        'MsgBox Strings_StringBetween(Me.wbSample.DocumentText, "<TITLE>", "</TITLE>")
        'MsgBox Strings_StringBetween(Me.wbSample.DocumentText, "<title>", "</title>", True, True)
        '
        'Currently, the string return does not include the vbCrLf, so you would have
        'to add it back before adding it to the string again.
        'This is a very easy way to get at the values between strings.
        'The order of testing is important. The strings in the test occur in the order in which
        'you pass them to this module.
        '
        'Parameters
        '   strToSearch The string that you are searching
        '   str1        The first (i.e. '<') string that you are searching
        '   str2        The second (i.e. '>') string that you are searching
        '   blnInclude  If true, includes the first/last string tag with the returned value (Optional)


        'Find the first occurrence of str1
        Dim tagStart As Integer = strToSearch.IndexOf(str1)
        'Now find the next occurrence of str2, after the end of str1
        Dim tagEnd As Integer = If(tagStart = -1, -1, strToSearch.IndexOf(str2, tagStart + Len(str1)))

        'If either is not found, then there isn't a string between
        If tagStart = -1 Then Return ""
        ' tagEnd is searched from the end of str1. With "<title>Hi</title>", tagStart
        ' is 0 and tagEnd is 9. Excluding both tags returns Substring(7, 2) = "Hi"; including both
        ' returns Substring(0, 17).
        If tagEnd = -1 Then Return ""

        'If including neither the beginning string nor the end string
        If blnIncludeBeginningString = False And blnIncludeEndString = False Then Return strToSearch.Substring(tagStart + Len(str1), tagEnd - tagStart - Len(str1))

        'If including the end string but not the beginning string
        If blnIncludeBeginningString = False And blnIncludeEndString = True Then Return strToSearch.Substring(tagStart + Len(str1), tagEnd - tagStart - Len(str1) + Len(str2))

        'If including the beginning string but not the end string
        If blnIncludeBeginningString = True And blnIncludeEndString = False Then Return strToSearch.Substring(tagStart, tagEnd - tagStart)

        'If including both the beginning and end strings
        If blnIncludeBeginningString = True And blnIncludeEndString = True Then Return strToSearch.Substring(tagStart, tagEnd - tagStart + Len(str2))

    End Function


    Public Function Strings_StringBeforeDelimiter(ByVal CompleteString As String, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "") As String

        'Returns the string before the delimiter, not
        'removing any characters from the complete string

        Dim strCharacter As String
        Dim intCharPtr As Integer
        Dim intDelim As Integer

        'Get rid of any junk at the beginning of the string
        CompleteString = Strings_StringWithoutJunk(CompleteString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)

        'If the string is empty, then set it so. Else, if all we have is a carriage return,
        'then delete it. Remember that we're moving through the string left to right.
        'Note: sldir is a delimeter of characters and CR is carriage return.
        'So the string is supposed to be like 'west,east,north,up,down', so the last
        'direction would be followed by a CR, but no sldir

        Select Case Junk1
            ' Unlike the other Junk arguments, Junk1 has no empty case. The default "" or a
            ' literal character such as "," raises error 9999, so Junk1 must be one of the names.
            ' Junk2 to Junk6 accept "" or a name.
            Case "SPACE"
                Junk1 = Chr(32)
            Case "TAB"
                Junk1 = Chr(9)
            Case "FSLASH"
                Junk1 = Chr(47)
            Case "BSLASH"
                Junk1 = Chr(92)
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = Chr(44)
            Case "COLON"
                Junk1 = Chr(58)
            Case "LINEFEED"
                Junk1 = Chr(10)
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk2
            Case "SPACE"
                Junk2 = Chr(32)
            Case "TAB"
                Junk2 = Chr(9)
            Case "FSLASH"
                Junk2 = Chr(47)
            Case "BSLASH"
                Junk2 = Chr(92)
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = Chr(44)
            Case "COLON"
                Junk2 = Chr(58)
            Case "LINEFEED"
                Junk2 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk3
            Case "SPACE"
                Junk3 = Chr(32)
            Case "TAB"
                Junk3 = Chr(9)
            Case "FSLASH"
                Junk3 = Chr(47)
            Case "BSLASH"
                Junk3 = Chr(92)
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = Chr(44)
            Case "COLON"
                Junk3 = Chr(58)
            Case "LINEFEED"
                Junk3 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk4
            Case "SPACE"
                Junk4 = Chr(32)
            Case "TAB"
                Junk4 = Chr(9)
            Case "FSLASH"
                Junk4 = Chr(47)
            Case "BSLASH"
                Junk4 = Chr(92)
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = Chr(44)
            Case "COLON"
                Junk4 = Chr(58)
            Case "LINEFEED"
                Junk4 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk5
            Case "SPACE"
                Junk5 = Chr(32)
            Case "TAB"
                Junk5 = Chr(9)
            Case "FSLASH"
                Junk5 = Chr(47)
            Case "BSLASH"
                Junk5 = Chr(92)
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = Chr(44)
            Case "COLON"
                Junk5 = Chr(58)
            Case "LINEFEED"
                Junk5 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        Select Case Junk6
            Case "SPACE"
                Junk6 = Chr(32)
            Case "TAB"
                Junk6 = Chr(9)
            Case "FSLASH"
                Junk6 = Chr(47)
            Case "BSLASH"
                Junk6 = Chr(92)
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = Chr(44)
            Case "COLON"
                Junk6 = Chr(58)
            Case "LINEFEED"
                Junk6 = Chr(10)
            Case ""
            Case Else
                Err.Raise(9999, , "Module: GetNextString")
        End Select

        ' A carriage return is not a delimiter here, unlike in Strings_GetNextString. With no
        ' delimiter found, the whole trimmed string is returned.
        For intCharPtr = 1 To Len(CompleteString)

            strCharacter = Mid(CompleteString, intCharPtr, 1)

            Select Case strCharacter
                Case Junk1 : Exit For
                Case Junk2 : Exit For
                Case Junk3 : Exit For
                Case Junk4 : Exit For
                Case Junk5 : Exit For
                Case Junk6 : Exit For
            End Select

            intDelim = intDelim + 1

        Next intCharPtr


        'Get the next string
        Return Left(CompleteString, intDelim)

    End Function

    Public Function Strings_StringAfterString(ByVal CompleteString As String, ByVal FirstString As String, Optional ByVal blnIgnoreCase As Boolean = False) As String

        'Gets the string after FirstString, not removing any characters from
        'the string, and not including any junk

        Dim i As Integer
        Dim tempstring1 As String, tempstring2 As String

        ' The match is found in uppercased copies, and that position is then applied to the
        ' original string.
        If blnIgnoreCase = True Then

            tempstring1 = UCase(CompleteString)
            tempstring2 = UCase(FirstString)

            i = tempstring1.IndexOf(tempstring2)

        Else

            i = CompleteString.IndexOf(FirstString)

        End If

        If i = -1 Then Return ""

        ' Returns everything after the first match, with no trimming. A match at the very end
        ' gives "", and no match also gives "".
        Return CompleteString.Substring(i + Len(FirstString))

    End Function

    Public Function Strings_StringContainsString(ByVal strLong As String, ByVal strShort As String) As Boolean

        'Scans strLong looking for strShort. If it finds it, it returns true
        'Else it returns false

        Dim ii As Integer
        Dim lenstrShort As Integer
        Dim iiend As Integer

        lenstrShort = Len(strShort)

        ' If strShort is longer than strLong, iiend is negative and the loop does not run, so the
        ' result is False.
        iiend = Len(strLong) - lenstrShort

        For ii = 0 To iiend

            If strLong.Substring(ii, lenstrShort) = strShort Then Return True

        Next ii

        Return False

    End Function

    Public Function Strings_FirstStringAfterString(ByVal CompleteString As String, ByVal FirstString As String, ByVal blnIgnoreCase As Boolean, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "") As String

        'Gets the string after FirstString, not removing any characters from
        'the string

        Dim i As Integer
        Dim tempstring1 As String, tempstring2 As String
        Dim tempstring3 As String
        Dim strReturnString As String

        If blnIgnoreCase = True Then

            tempstring1 = UCase(CompleteString)
            tempstring2 = UCase(FirstString)

            i = tempstring1.IndexOf(tempstring2)

        Else

            i = CompleteString.IndexOf(FirstString)

        End If

        ' Returns "" if FirstString is not found. Otherwise the text after it is trimmed and split
        ' as in Strings_GetNextString. For "name: Bob Smith" with "name:" and "SPACE", the result
        ' is "Bob".
        If i = -1 Then Return ""

        'Get the string after the string
        tempstring3 = CompleteString.Substring(i + Len(FirstString))

        'Get the first string after tempstring
        Strings_GetNextString(tempstring3, strReturnString, Junk1, Junk2, Junk3, Junk4, Junk5, Junk6)

        Return strReturnString

    End Function

    Public Function Strings_StringBeforeString(ByVal CompleteString As String, ByVal FirstString As String, blnIgnoreCase As Boolean) As String

        Dim i As Integer
        Dim tempstring1 As String, tempstring2 As String

        If blnIgnoreCase = True Then

            tempstring1 = UCase(CompleteString)
            tempstring2 = UCase(FirstString)

            i = tempstring1.IndexOf(tempstring2)

        Else

            i = CompleteString.IndexOf(FirstString)

        End If

        ' Returns "" both when FirstString is missing and when it starts the string.
        If i = -1 Then Return ""

        Return Left(CompleteString, i)

    End Function

    Public Function Strings_StringWithoutJunk(ByVal strInput As String, Optional ByVal Junk1 As String = "", Optional ByVal Junk2 As String = "", Optional ByVal Junk3 As String = "", Optional ByVal Junk4 As String = "", Optional ByVal Junk5 As String = "", Optional ByVal Junk6 As String = "") As String

        'Returns a string without the chars passed in

        Dim STR_CR As String

        Dim strCharacter As String
        Dim intCharPtr As Integer
        Dim intJunk As Integer

        'Get rid of any junk at the beginning of the string

        Select Case Junk1
            ' LINEFEED also makes STR_CR a carriage return, so a CRLF pair is trimmed as junk.
            ' When STR_CR is left unset it is Nothing, which never equals a one-character string.
            Case "SPACE"
                Junk1 = Chr(32)
            Case "TAB"
                Junk1 = Chr(9)
            Case "FSLASH"
                Junk1 = Chr(47)
            Case "BSLASH"
                Junk1 = Chr(92)
            Case "QUOTE"
                Junk1 = Chr(34)
            Case "COMMA"
                Junk1 = Chr(44)
            Case "COLON"
                Junk1 = Chr(58)
            Case "LINEFEED"
                Junk1 = Chr(10)
                STR_CR = Chr(13)
        End Select

        Select Case Junk2
            Case "SPACE"
                Junk2 = Chr(32)
            Case "TAB"
                Junk2 = Chr(9)
            Case "FSLASH"
                Junk2 = Chr(47)
            Case "BSLASH"
                Junk2 = Chr(92)
            Case "QUOTE"
                Junk2 = Chr(34)
            Case "COMMA"
                Junk2 = Chr(44)
            Case "COLON"
                Junk2 = Chr(58)
            Case "LINEFEED"
                Junk2 = Chr(10)
                STR_CR = Chr(13)
            Case ""
        End Select

        Select Case Junk3
            Case "SPACE"
                Junk3 = Chr(32)
            Case "TAB"
                Junk3 = Chr(9)
            Case "FSLASH"
                Junk3 = Chr(47)
            Case "BSLASH"
                Junk3 = Chr(92)
            Case "QUOTE"
                Junk3 = Chr(34)
            Case "COMMA"
                Junk3 = Chr(44)
            Case "COLON"
                Junk3 = Chr(58)
            Case "LINEFEED"
                Junk3 = Chr(10)
                STR_CR = Chr(13)
            Case ""
        End Select

        Select Case Junk4
            Case "SPACE"
                Junk4 = Chr(32)
            Case "TAB"
                Junk4 = Chr(9)
            Case "FSLASH"
                Junk4 = Chr(47)
            Case "BSLASH"
                Junk4 = Chr(92)
            Case "QUOTE"
                Junk4 = Chr(34)
            Case "COMMA"
                Junk4 = Chr(44)
            Case "COLON"
                Junk4 = Chr(58)
            Case "LINEFEED"
                Junk4 = Chr(10)
                STR_CR = Chr(13)
            Case ""
        End Select

        Select Case Junk5
            Case "SPACE"
                Junk5 = Chr(32)
            Case "TAB"
                Junk5 = Chr(9)
            Case "FSLASH"
                Junk5 = Chr(47)
            Case "BSLASH"
                Junk5 = Chr(92)
            Case "QUOTE"
                Junk5 = Chr(34)
            Case "COMMA"
                Junk5 = Chr(44)
            Case "COLON"
                Junk5 = Chr(58)
            Case "LINEFEED"
                Junk5 = Chr(10)
                STR_CR = Chr(13)
            Case ""
        End Select

        Select Case Junk6
            Case "SPACE"
                Junk6 = Chr(32)
            Case "TAB"
                Junk6 = Chr(9)
            Case "FSLASH"
                Junk6 = Chr(47)
            Case "BSLASH"
                Junk6 = Chr(92)
            Case "QUOTE"
                Junk6 = Chr(34)
            Case "COMMA"
                Junk6 = Chr(44)
            Case "COLON"
                Junk6 = Chr(58)
            Case "LINEFEED"
                Junk6 = Chr(10)
                STR_CR = Chr(13)
            Case ""
        End Select

        ' Empty input skips both passes and is returned unchanged.
        If Len(strInput) > 0 Then

            intJunk = 0
            For intCharPtr = 1 To Len(strInput)

                strCharacter = Mid(strInput, intCharPtr, 1)

                Select Case strCharacter
                    Case Junk1 : intJunk = intJunk + 1
                    Case Junk2 : intJunk = intJunk + 1
                    Case Junk3 : intJunk = intJunk + 1
                    Case Junk4 : intJunk = intJunk + 1
                    Case Junk5 : intJunk = intJunk + 1
                    Case Junk6 : intJunk = intJunk + 1
                    Case STR_CR : intJunk = intJunk + 1
                    Case Else : Exit For
                End Select

            Next intCharPtr

            ' The result drops the leading run of junk. For example, "  ab " with "SPACE" gives
            ' "ab " here and "ab" after the trailing pass.
            strInput = Right(strInput, Len(strInput) - intJunk)

        End If

        'Now do it again, going from right to left
        'to get rid of any junk at the end of the string

        intJunk = 0
        If Len(strInput) > 0 Then
            ' This loop never reaches 0, so Mid never gets a start of 0. After the leading pass,
            ' the first character is not junk under a wider set than this pass uses, so the loop
            ' stops there at the latest.
            For intCharPtr = Len(strInput) To 0 Step -1

                strCharacter = Mid(strInput, intCharPtr, 1)

                ' Only the leading pass counts a carriage return as junk; a CR at the end of the
                ' string is kept.
                Select Case strCharacter
                    Case Junk1 : intJunk = intJunk + 1
                    Case Junk2 : intJunk = intJunk + 1
                    Case Junk3 : intJunk = intJunk + 1
                    Case Junk4 : intJunk = intJunk + 1
                    Case Junk5 : intJunk = intJunk + 1
                    Case Junk6 : intJunk = intJunk + 1
                    Case Else : Exit For
                End Select

            Next intCharPtr

            strInput = Left(strInput, Len(strInput) - intJunk)

        End If

        Return strInput

    End Function

    Public Function Strings_Line(ByVal N As Integer) As String

        Dim ii As Integer

        ' N = 3 gives "---". For N below 1 the loop does not run and the result is Nothing, not
        ' "".
        For ii = 1 To N

            Strings_Line = Strings_Line & "-"

        Next ii

    End Function

    Public Function Strings_FileNameFromPath(ByVal strPath As String) As String

        'Returns just the filename of the file passed in
        'Ex: If you pass in C:\vbexpress\2008\Projects\GoodOne\Character.vb
        'The routine would return Character.vb
        '
        'Use this to build entries in the status bar or titlebar of a window.
        'Ex:  If a user opens prescription.txt, then set the tile of the window to
        '       "Prescription.txt - Medical Program

        Dim strTemp As String
        Dim intTemp As Integer

        'Does the path contain a '\'?
        intTemp = strPath.IndexOf("\")

        ' Only a backslash separates folders; a path that uses only forward slashes is returned
        ' whole.
        If intTemp > -1 Then

            'Get just the filename
            strTemp = Right(strPath, strPath.Length - strPath.LastIndexOfAny("\") - 1)

            ' "C:\a\b.txt" has length 10 and its last "\" at 4, so Right takes 10 - 4 - 1 = 5
            ' characters: "b.txt". A path ending in "\" gives "".
            Return strTemp

        Else

            Return strPath

        End If

    End Function

End Module
