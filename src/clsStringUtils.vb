Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic

''' <summary>
''' All members are Shared and hold no state.
''' </summary>
Public Class clsStringUtils

    ''' <summary>
    ''' Tests whether a text string contains one of a list of strings
    ''' </summary>
    ''' <param name="strTextToSearch">Text to search</param>
    ''' <param name="strHitList">List of strings to look for</param>
    ''' <param name="strHitDelim">Delimiter used in strHitList (defaults to a comma)</param>
    ''' <param name="bCaseSense">Set to True to make the search case-sensitive</param>
    ''' <returns>The matching string if successful, otherwise an empty string</returns>
    ''' <remarks></remarks>
    Public Shared Function HitTest(ByVal strTextToSearch As String, ByVal strHitList As String, Optional ByVal strHitDelim As String = ",", Optional ByVal bCaseSense As Boolean = False) As String
        Dim strHit As String = ""
        Dim strHits() As String

        Dim sHit As String
        Dim bHit As Boolean = False

        strHits = Split(strHitList, strHitDelim)

        ' Empty text never matches anything.
        If strTextToSearch = "" Then
            Return ""
        End If

        If bCaseSense = False Then
            strTextToSearch = strTextToSearch.ToUpper
        End If

        ' Empty entries, as from ",," or a trailing delimiter, are skipped. The first entry in
        ' list order that matches wins, and it is returned as written in the list.
        For Each sHit In strHits
            If sHit <> "" Then

                If bCaseSense Then
                    If strTextToSearch.Contains(sHit) Then
                        bHit = True
                    End If
                Else
                    If strTextToSearch.Contains(sHit.ToUpper) Then
                        bHit = True
                    End If
                End If

                If bHit Then
                    strHit = sHit
                    Exit For
                End If

            End If
        Next

        Return strHit

    End Function
    ''' <summary>
    ''' Converts a TimeSpan to a string formatted as '#d ##h ##m ##s'
    ''' </summary>
    ''' <param name="tsTimespan">Timespan object to convert</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TimeSpanString(ByVal tsTimespan As System.TimeSpan) As String
        Dim strTemp As String = ""

        If tsTimespan.Days > 0 Then
            strTemp = strTemp & tsTimespan.Days & "d "
        End If

        If tsTimespan.Hours > 0 Then
            strTemp = strTemp & tsTimespan.Hours & "h "
        End If

        If tsTimespan.Minutes > 0 Then
            strTemp = strTemp & tsTimespan.Minutes & "m "
        End If

        ' Seconds are always added for a non-negative span, so a zero span gives "0s". Zero parts
        ' before them are skipped, so 1 day, 0 h, 5 min, 3 s gives "1d 5m 3s".
        If tsTimespan.Seconds >= 0 Then
            strTemp = strTemp & tsTimespan.Seconds & "s "
        End If

        If strTemp.Length > 0 Then
            strTemp = strTemp.TrimEnd(CChar(" "))
        End If

        Return strTemp
    End Function
    ''' <summary>
    ''' Strip one or more specific characters from a string
    ''' </summary>
    ''' <param name="strInput">String to strip from</param>
    ''' <param name="strStripChars">Characters to strip out</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function StripChars(ByVal strInput As String, ByVal strStripChars As String) As String
        Dim i As Integer
        Dim strEdit As String

        strEdit = strInput

        ' Every occurrence of each listed character is removed. An empty list returns the input
        ' unchanged.
        For i = 0 To strStripChars.Length - 1
            strEdit = strEdit.Replace(strStripChars.Chars(i), "")
        Next i

        Return strEdit
    End Function
    Public Shared Function StringContains(ByVal strTarget As String, ByVal strFind As String, Optional ByVal bCaseSense As Boolean = True) As Boolean

        ' IndexOf(String) compares with the current culture. An empty strFind is found at 0, so
        ' the result is True.
        If bCaseSense Then
            If strTarget.IndexOf(strFind) = -1 Then
                Return False
            Else
                Return True
            End If
        End If

        If strTarget.ToLower.IndexOf(strFind.ToLower) = -1 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Chop string at intChop characters, adding strAddWhenChopped to the end of the string
    ''' </summary>
    ''' <param name="strSource"></param>
    ''' <param name="intChop"></param>
    ''' <param name="strAddWhenChopped"></param>
    ''' <param name="bFromEnd">If true, keep the last intChop characters and put strAddWhenChopped in front of them</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function StringChopAt(ByVal strSource As String, Optional ByVal intChop As Integer = 20, Optional ByVal strAddWhenChopped As String = "...", Optional ByVal bFromEnd As Boolean = False) As String
        Dim strEdit As String

        If strSource Is Nothing Then Return Nothing

        ' The result is intChop plus the marker length: "abcdefghij" with 4 gives "abcd..." or,
        ' from the end, "...ghij". Text no longer than intChop comes back unchanged, with no
        ' marker.
        If strSource.Length > intChop Then
            If bFromEnd Then
                strEdit = strAddWhenChopped & strSource.Substring(strSource.Length - intChop)
            Else
                strEdit = strSource.Substring(0, intChop) & strAddWhenChopped
            End If
        Else
            strEdit = strSource
        End If

        Return strEdit

    End Function
    Public Shared Function StringBefore(ByVal strSource As String, ByVal strChopBefore As String, Optional ByVal bSearchFromEnd As Boolean = False, Optional ByVal intInstance As Integer = 1) As String
        Dim intPos As Integer

        If bSearchFromEnd Then
            intPos = strSource.Length
        Else
            ' The first occurrence may be at index 0, so it is found here and counts as one.
            intPos = strSource.IndexOf(strChopBefore)
            intInstance -= 1
        End If

        ' Each pass moves on to the next occurrence, so intInstance picks the nth: "a.b.c" split
        ' at "." gives "a" for instance 1 and "a.b" for instance 2, and "a.b" for instance 1 from
        ' the end.
        While intInstance > 0 And intPos <> -1

            If bSearchFromEnd Then
                ' Nothing lies before index 0, where LastIndexOf would throw.
                intPos = If(intPos = 0, -1, strSource.LastIndexOf(strChopBefore, intPos - 1))
            Else
                intPos = strSource.IndexOf(strChopBefore, intPos + 1)
            End If

            intInstance -= 1

        End While

        ' With fewer than intInstance occurrences, the whole source comes back, not an empty
        ' string.
        If intPos = -1 Then Return strSource

        Return strSource.Substring(0, intPos)

    End Function
    ''' <summary>
    ''' Given a string, returns a string between the last set of parentheses
    ''' </summary>
    ''' <param name="strThis">String to examine</param>
    ''' <returns>String within the last set of parentheses or null</returns>
    ''' <remarks></remarks>
    Public Shared Function GetParenthizedValueFromEnd(ByVal strThis As String) As String
        Dim intPos As Integer
        Dim strEdit As String = strThis

        If strEdit Is Nothing Then Return Nothing

        intPos = strEdit.LastIndexOf("(")

        ' No "(" gives an empty string; Nothing comes back only for Nothing input.
        If intPos = -1 Then
            strEdit = ""
        Else
            strEdit = strEdit.Substring(intPos + 1)

            intPos = strEdit.IndexOf(")")

            ' Without a closing ")", the rest after the last "(" is returned. Both "a (b) (c)" and
            ' "a (b) (c" give "c".
            If intPos <> -1 Then
                strEdit = strEdit.Substring(0, intPos)
            End If
        End If

        Return strEdit
    End Function
    ''' <summary>
    ''' Expand system environment variables within a string
    ''' </summary>
    ''' <param name="strThis">String to expand</param>
    ''' <returns></returns>
    ''' <remarks>Examples, %HOMEPATH%, %1%, %username%, etc</remarks>
    Public Shared Function ExpandEnvVars(ByVal strThis As String) As String
        Dim strBefore As String
        Dim strAfter As String
        Dim strEnvName As String
        Dim strEditOrig As String
        Dim strEdit As String
        Dim strEnvValue As String

        strEditOrig = strThis

        ' Each pass replaces the first %name% pair and then rescans the edited string from the
        ' start, so "%A%\%B%" takes two passes plus one that finds no pair. Environ gives an empty
        ' string for an undefined name, so unknown variables are removed, not kept.
        Do
            strEdit = strEditOrig
            strBefore = SplitAtString(strEdit, "%", True, False)
            strEnvName = SplitAtString(strEdit, "%", False, False)
            ' No % left, or a % with no closing one (plain text, as in "100% sure"), ends expansion,
            ' and the text is returned as it stands.
            If strEnvName.IndexOf("%") = -1 Then Exit Do

            strAfter = SplitAtString(strEnvName, "%", False, False)
            strEnvName = SplitAtString(strEnvName, "%", True, False)

            ' An empty name, as in "%%", ends expansion, so any variables after it stay
            ' unexpanded.
            If strEnvName = "" Then
                Exit Do
            End If

            strEnvValue = Environ(strEnvName)

            strEdit = strBefore & strEnvValue & strAfter

            strEditOrig = strEdit

        Loop

        Return strEdit

    End Function
    ''' <summary>
    ''' Split a string at a given substring.  Default behaviour is to return the first half of the string.
    ''' </summary>
    ''' <param name="strString">String to split</param>
    ''' <param name="strSplit">Substring to split at</param>
    ''' <param name="bReturnFirstHalf">Set to false to return the second half of the string</param>
    ''' <param name="bSearchFromEnd">Set to true to search from the end of the string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SplitAtString(ByVal strString As String, ByVal strSplit As String, Optional ByVal bReturnFirstHalf As Boolean = True, Optional ByVal bSearchFromEnd As Boolean = False) As String
        Dim intPos As Integer
        Dim strReturn As String

        If bSearchFromEnd Then
            intPos = strString.LastIndexOf(strSplit)
        Else
            intPos = strString.IndexOf(strSplit)
        End If

        strReturn = SplitAtPos(strString, intPos, bReturnFirstHalf)

        ' The second half starts with the delimiter itself, so it is cut off here. The empty check
        ' covers a missing delimiter, where SplitAtPos has already returned "". "key=value" split
        ' at "=" gives "key" or "value".
        If Not bReturnFirstHalf And strReturn <> "" Then
            strReturn = strReturn.Substring(strSplit.Length, strReturn.Length - strSplit.Length)
        End If

        Return strReturn

    End Function
    ''' <summary>
    ''' Split a string at a given character position. Default behaviour is to return the first half of the string.
    ''' </summary>
    ''' <param name="strString">String to split</param>
    ''' <param name="intPos">Position to split at (must be > zero)</param>
    ''' <param name="bReturnFirstHalf">Set to false to return the second half of the string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SplitAtPos(ByVal strString As String, ByVal intPos As Integer, Optional ByVal bReturnFirstHalf As Boolean = True) As String
        ' -1 is the not-found value from IndexOf, so the first half is then the whole string and
        ' the second half is empty.
        If intPos = -1 Then
            If bReturnFirstHalf Then
                Return strString
            Else
                Return ""
            End If
        ElseIf intPos >= strString.Length Then
            If bReturnFirstHalf Then
                Return ""
            Else
                Return strString
            End If
        Else
            ' The character at intPos goes to the second half. Negative positions other than -1
            ' reach Substring and throw ArgumentOutOfRangeException.
            If bReturnFirstHalf Then
                Return strString.Substring(0, intPos)
            Else
                Return strString.Substring(intPos, strString.Length - intPos)
            End If
        End If
    End Function
    Public Shared Function ArrayFind(ByVal astrArray() As String, ByVal strFind As String, Optional ByVal bIgnoreCase As Boolean = True, Optional ByVal bStartsWith As Boolean = False) As Integer
        Dim intPos As Integer = -1
        Dim i As Integer
        ' This returns the first matching index, or -1. Without bStartsWith, the whole string must
        ' match under culture-aware String.Compare.
        For i = astrArray.GetLowerBound(0) To astrArray.GetUpperBound(0)

            If bStartsWith Then
                If bIgnoreCase Then
                    If astrArray(i).ToUpper.StartsWith(strFind.ToUpper) Then
                        intPos = i
                        Exit For
                    End If
                Else
                    If astrArray(i).StartsWith(strFind) Then
                        intPos = i
                        Exit For
                    End If
                End If
            Else
                If String.Compare(astrArray(i), strFind, bIgnoreCase) = 0 Then
                    intPos = i
                    Exit For
                End If
            End If

        Next i

        Return intPos

    End Function
    ''' <summary>
    ''' Sort a string by making an array of given delimited substrings, default CRLF
    ''' </summary>
    ''' <param name="strThis">String to sort</param>
    ''' <param name="strDelim">Delimiter between lines (default CRLF)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SortString(ByVal strThis As String, Optional ByVal strDelim As String = "") As String
        Dim astrValues() As String

        If strDelim = "" Then strDelim = Environment.NewLine

        astrValues = Split(strThis, strDelim)

        ' A trailing delimiter leaves an empty last element that sorts first: "b" & CRLF & "a" &
        ' CRLF becomes CRLF & "a" & CRLF & "b". Array.Sort compares with the current culture.
        Array.Sort(astrValues)

        strThis = Join(astrValues, strDelim)

        Return strThis

    End Function
    ''' <summary>
    ''' Escape XML special characters to and from string
    ''' </summary>
    ''' <param name="strOrig">String to escape</param>
    ''' <param name="bToXML">Convert to XML (true) or from XML (false)</param>
    ''' <returns></returns>
    ''' <remarks>Currently only escapes less than (&lt;) and greater than (&gt;)</remarks>
    Public Shared Function XMLEscape(ByVal strOrig As String, Optional ByVal bToXML As Boolean = True) As String

        Dim strEdit As String = strOrig

        ' Only < and > are mapped, in either direction. & and quotes pass through as they are.
        If bToXML Then
            'from VB
            strEdit = strEdit.Replace("<", "&lt;")
            strEdit = strEdit.Replace(">", "&gt;")

        Else
            'to VB
            strEdit = strEdit.Replace("&lt;", "<")
            strEdit = strEdit.Replace("&gt;", ">")

        End If

        Return strEdit

    End Function
    ''' <summary>
    ''' Convert a string from HTML to normal text and vice versa
    ''' </summary>
    ''' <param name="strOrig">String to convert</param>
    ''' <param name="bToHTML">Converting to HTML (true) or from HTML (false)</param>
    ''' <param name="bJustCRLF">Convert linefeeds/carriage returns to &lt;br&gt; and vice versa only.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function HTMLtoText(ByVal strOrig As String, Optional ByVal bToHTML As Boolean = True, Optional ByVal bJustCRLF As Boolean = False) As String
        Dim strEdit As String = strOrig

        If bToHTML Then
            'to html
            If Not bJustCRLF Then
                ' & is replaced first; done later, it would turn the & of each new &gt;, &lt;,
                ' &quot; and &apos; into &amp;gt; and so on.
                strEdit = strEdit.Replace("&", "&amp;")
                strEdit = strEdit.Replace(">", "&gt;")
                strEdit = strEdit.Replace("<", "&lt;")
                strEdit = strEdit.Replace(Chr(34), "&quot;")
                strEdit = strEdit.Replace("'", "&apos;")
            End If

            ' CRLF is replaced before lone CR and LF, so the pair becomes one <br>, not two: "a" &
            ' CRLF & "b" gives "a<br>b".
            strEdit = strEdit.Replace(Chr(13) & Chr(10), "<br>")
            strEdit = strEdit.Replace(Chr(13), "<br>")
            strEdit = strEdit.Replace(Chr(10), "<br>")

        Else
            'from html
            If Not bJustCRLF Then
                strEdit = strEdit.Replace("&quot;", Chr(34))
                strEdit = strEdit.Replace("&apos;", "'")

                ' & is restored last; done first, the text "&lt;", sent as "&amp;lt;", would come
                ' back as "<".
                strEdit = strEdit.Replace("&lt;", "<")
                strEdit = strEdit.Replace("&gt;", ">")
                strEdit = strEdit.Replace("&amp;", "&")

            End If

            ' Only the exact lower-case "<br>" is matched, and every one becomes CRLF, so a lone
            ' CR or LF turned into <br> comes back as CRLF.
            strEdit = strEdit.Replace("<br>", Chr(13) & Chr(10))
        End If

        Return strEdit

    End Function
    ''' <summary>
    ''' Test if a string is a substring of another string
    ''' </summary>
    ''' <param name="strBig">String to test substring of</param>
    ''' <param name="strLittle">Substring to compare</param>
    ''' <param name="bIgnoreCase">True for case-insensitive comparison</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsSubstring(ByVal strBig As String, ByVal strLittle As String, Optional ByVal bIgnoreCase As Boolean = True) As Boolean
        ' Both branches compare with the current culture, and an empty strLittle counts as found.
        If bIgnoreCase Then
            If strBig.IndexOf(strLittle, 0, StringComparison.CurrentCultureIgnoreCase) = -1 Then
                Return False
            Else
                Return True
            End If
        End If

        If strBig.IndexOf(strLittle, 0) = -1 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Makes the first letter of every word in a string upper case
    ''' </summary>
    ''' <param name="strName">String to change to initcaps</param>
    ''' <returns>String with initial caps applied</returns>
    ''' <remarks>
    ''' All existing capitalisation is stripped from the original string, so macdonald becomes Macdonald and JACK becomes Jack etc
    ''' </remarks>
    Public Shared Function InitCaps(ByVal strName As String) As String
        Dim strName2 As String = ""
        Dim strNameWords() As String

        Dim strNameWord As String

        ' Only single spaces split words, so a tab does not start one. A run of spaces gives empty
        ' words that each still add a space, so inner spacing is kept, and Trim drops the space
        ' added before the first word: "macDONALD  jr" gives "Macdonald  Jr".
        strNameWords = strName.Split(" "c)

        For Each strNameWord In strNameWords
            If strNameWord.Length > 1 Then
                strName2 &= " " & strNameWord.Substring(0, 1).ToUpper & strNameWord.Substring(1).ToLower
            Else
                strName2 &= " " & strNameWord.ToUpper
            End If
        Next

        strName2 = strName2.Trim
        Return strName2
    End Function
    ''' <summary>
    ''' Adds a string to the end of a string array (passed byref)
    ''' </summary>
    ''' <param name="strString">String to append</param>
    ''' <param name="strStringArray">String array to append the string to</param>
    ''' <remarks></remarks>
    Public Shared Sub ArrayAppend(ByVal strString As String, ByRef strStringArray() As String)

        ' A Nothing array starts as a zero-length array, so the first append gives one element.
        If strStringArray Is Nothing Then
            Dim astrStrings(-1) As String
            strStringArray = astrStrings
        End If

        ' ReDim Preserve allocates a new array and copies every element on each call.
        ReDim Preserve strStringArray(0 To strStringArray.Length)

        strStringArray(strStringArray.Length - 1) = strString
    End Sub
    ''' <summary>
    ''' Deletes the intItem item of a string array (passed byref)
    ''' </summary>
    ''' <param name="intItem">Index of item to delete</param>
    ''' <param name="strStringArray">String array to delete item from</param>
    ''' <remarks></remarks>
    Public Shared Sub ArrayDeleteItem(ByVal intItem As Integer, ByRef strStringArray() As String)
        Dim i As Integer

        If Not strStringArray Is Nothing Then
            ' A one-item array becomes empty whatever intItem is.
            If strStringArray.Length = 1 Then
                Dim astrStrings(-1) As String
                strStringArray = astrStrings

                Exit Sub
            Else
                For i = intItem To strStringArray.Length - 2
                    strStringArray(i) = strStringArray(i + 1)
                Next i

                ReDim Preserve strStringArray(0 To strStringArray.Length - 2)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sort a string array, then deletes any duplicates
    ''' </summary>
    ''' <param name="strStringArray">String array to remove duplicates from</param>
    ''' <remarks></remarks>
    Public Shared Sub ArrayUnique(ByRef strStringArray() As String)
        Dim i As Integer

        If Not strStringArray Is Nothing Then
            If strStringArray.Length = 1 Then
                Exit Sub
            Else
                ' Sorting in place puts duplicates next to each other, and it also reorders the
                ' caller's array.
                Array.Sort(strStringArray)
                ' Walking down from the end means a deletion only shifts items that are already
                ' checked. Each delete copies the tail, so many duplicates cost quadratic time.
                i = strStringArray.Length - 1
                Do While i >= 1
                    If strStringArray(i) = strStringArray(i - 1) Then
                        ArrayDeleteItem(i, strStringArray)
                    End If
                    i -= 1
                Loop
            End If
        End If
    End Sub
    Public Shared Function TimeRemaining(ByVal dtStart As System.DateTime, ByVal intItemsSoFar As Integer, ByVal intItemsTotal As Integer, Optional ByVal bIncludeEstFinishTime As Boolean = False) As String
        Dim strTime As String = ""
        Dim dblElapsedSecs As Double = 0
        Dim intRemainSecs As Integer = 0
        Dim dtNow As System.DateTime

        dtNow = Now
        dblElapsedSecs = dtNow.Subtract(dtStart).TotalSeconds

        ' Before the first item there is no rate, so the estimate is "0s".
        If intItemsSoFar = 0 Then
            intRemainSecs = 0
        Else
            ' This assumes a steady rate: 30 s for 10 of 40 items gives 30 * 30 / 10 = 90 s, shown
            ' as "1m 30s". CInt rounds to whole seconds and throws OverflowException past
            ' Integer.MaxValue.
            intRemainSecs = CInt((dblElapsedSecs * (intItemsTotal - intItemsSoFar) / intItemsSoFar))
        End If

        strTime = TimeSpanString(New System.TimeSpan(0, 0, intRemainSecs))

        If bIncludeEstFinishTime Then
            ' Now is read again here, a little later than dtNow.
            strTime = strTime & " [" & Now.AddSeconds(intRemainSecs).ToShortTimeString & "]"
        End If

        Return strTime
    End Function
End Class
