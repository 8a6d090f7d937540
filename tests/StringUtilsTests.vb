''' <summary>
''' Pins down clsStringUtils by example: searching, cutting and splitting text, expanding %NAME%
''' variables, XML and HTML escaping, capitals, sorting lines, string arrays and time spans. Most
''' methods take optional flags for case, direction or which occurrence to use, and each assertion
''' shows one combination with its result.
''' </summary>
Public Class StringUtilsTests

    <Fact>
    Public Sub SearchInText()
        ' HitTest returns the first list item found in the text, spelled as in the list. Empty
        ' items never match, case is ignored unless the fourth argument is True, and no hit gives
        ' "".
        Assert.Equal("FOX", clsStringUtils.HitTest("The quick fox", "dog,,FOX,quick"))
        Assert.Equal("quick", clsStringUtils.HitTest("The quick fox", "dog;FOX;quick", ";", True))
        Assert.Equal("", clsStringUtils.HitTest("", "a"))
        Assert.Equal("", clsStringUtils.HitTest("abc", "x,y"))
        ' The defaults are opposite: StringContains respects case unless False is passed, while
        ' IsSubstring ignores case unless False is passed.
        Assert.False(clsStringUtils.StringContains("Hello", "ELL"))
        Assert.True(clsStringUtils.StringContains("Hello", "ELL", False))
        Assert.True(clsStringUtils.IsSubstring("Hello", "ELL"))
        Assert.False(clsStringUtils.IsSubstring("Hello", "ELL", False))
        Dim astrFruit() As String = {"apple", "Banana", "cherry"}
        ' ArrayFind ignores case by default. The fourth argument allows partial matches, so "CH"
        ' finds "cherry" at index 2.
        Assert.Equal(1, clsStringUtils.ArrayFind(astrFruit, "banana"))
        Assert.Equal(-1, clsStringUtils.ArrayFind(astrFruit, "banana", False))
        Assert.Equal(2, clsStringUtils.ArrayFind(astrFruit, "CH", True, True))
        Assert.Equal(-1, clsStringUtils.ArrayFind(astrFruit, "CH", False, True))
    End Sub

    <Fact>
    Public Sub CutText()
        ' StringChopAt keeps the first n characters followed by a marker, "..." by default. With
        ' True it keeps the last n characters with the marker in front. Text no longer than n, and
        ' Nothing, pass through unchanged.
        Assert.Equal("abcd...", clsStringUtils.StringChopAt("abcdefghij", 4))
        Assert.Equal("~ghij", clsStringUtils.StringChopAt("abcdefghij", 4, "~", True))
        Assert.Equal("abc", clsStringUtils.StringChopAt("abc", 4))
        Assert.Null(clsStringUtils.StringChopAt(Nothing))
        Assert.Equal("a", clsStringUtils.StringBefore("a.b.c", "."))
        ' StringBefore cuts at the nth separator, the first by default, and True picks the last
        ' one. Asking for the third of two dots returns the whole text, and a leading separator
        ' gives "".
        Assert.Equal("a.b", clsStringUtils.StringBefore("a.b.c", ".", False, 2))
        Assert.Equal("a.b", clsStringUtils.StringBefore("a.b.c", ".", True))
        Assert.Equal("a.b.c", clsStringUtils.StringBefore("a.b.c", ".", False, 3))
        Assert.Equal("", clsStringUtils.StringBefore(".a.b", "."))
        Assert.Equal(".a", clsStringUtils.StringBefore(".a", ".", True, 2))
        ' SplitAtString returns the part before the separator, or the part after it with False. A
        ' fourth True splits at the last occurrence, and a missing separator gives "" as the part
        ' after.
        Assert.Equal("key", clsStringUtils.SplitAtString("key=value", "="))
        Assert.Equal("value", clsStringUtils.SplitAtString("key=value", "="c, False))
        Assert.Equal("c", clsStringUtils.SplitAtString("a=>b=>c", "=>", False, True))
        Assert.Equal("", clsStringUtils.SplitAtString("abc", "=", False))
        ' SplitAtPos splits after n characters: "abcdef" at 2 gives "ab" and "cdef". At -1 the
        ' whole text is the left part.
        Assert.Equal("ab", clsStringUtils.SplitAtPos("abcdef", 2))
        Assert.Equal("cdef", clsStringUtils.SplitAtPos("abcdef", 2, False))
        Assert.Equal("abcdef", clsStringUtils.SplitAtPos("abcdef", -1))
        Assert.Equal("", clsStringUtils.SplitAtPos("abcdef", 6))
        Assert.Equal("abcdef", clsStringUtils.SplitAtPos("abcdef", 6, False))
        ' Returns the last value in parentheses. A missing closing bracket still yields the text
        ' after the last "(", text without brackets gives "", and Nothing gives Nothing.
        Assert.Equal("c", clsStringUtils.GetParenthizedValueFromEnd("a (b) (c)"))
        Assert.Equal("c", clsStringUtils.GetParenthizedValueFromEnd("a (b) (c"))
        Assert.Equal("", clsStringUtils.GetParenthizedValueFromEnd("abc"))
        Assert.Null(clsStringUtils.GetParenthizedValueFromEnd(Nothing))
        ' Every character in the second argument is removed wherever it occurs.
        Assert.Equal("abc", clsStringUtils.StripChars("a-b_c-", "-_"))
    End Sub

    <Fact>
    Public Sub ExpandEnvironmentVariables()
        ' Set for this process only, so the expansion below sees them.
        Environment.SetEnvironmentVariable("RALVOVEX_A", "x")
        Environment.SetEnvironmentVariable("RALVOVEX_B", "y")
        Assert.Equal("x/y!", clsStringUtils.ExpandEnvVars("%RALVOVEX_A%/%RALVOVEX_B%!"))
        ' An unset name expands to nothing, and a % with no closing partner stays as it is, as in
        ' "100%".
        Assert.Equal("[]", clsStringUtils.ExpandEnvVars("[%RALVOVEX_UNSET%]"))
        Assert.Equal("100%", clsStringUtils.ExpandEnvVars("100%"))
        Assert.Equal("x: 100% sure", clsStringUtils.ExpandEnvVars("%RALVOVEX_A%: 100% sure"))
        ' Text that starts with "%%" comes back unchanged, the named variable included.
        Assert.Equal("%%x%RALVOVEX_A%", clsStringUtils.ExpandEnvVars("%%x%RALVOVEX_A%"))
    End Sub

    <Fact>
    Public Sub XmlAndHtmlEscaping()
        ' XMLEscape replaces < and > but leaves & as it is. False reverses the replacement.
        Assert.Equal("&lt;a & b&gt;", clsStringUtils.XMLEscape("<a & b>"))
        Assert.Equal("<a & b>", clsStringUtils.XMLEscape("&lt;a & b&gt;", False))
        Dim strText As String = "a<b & ""c"" 'd'" & vbCrLf & "e>"
        Dim strHtml As String = "a&lt;b &amp; &quot;c&quot; &apos;d&apos;<br>e&gt;"
        ' By default HTMLtoText encodes the five special characters and turns CRLF into <br>, and
        ' False decodes. Decoding undoes exactly one layer of encoding, so "&lt;" survives a round
        ' trip.
        Assert.Equal(strHtml, clsStringUtils.HTMLtoText(strText))
        Assert.Equal(strText, clsStringUtils.HTMLtoText(strHtml, False))
        Assert.Equal("&lt;", clsStringUtils.HTMLtoText(clsStringUtils.HTMLtoText("&lt;"), False))
        ' The third argument limits the job to line breaks. Encoding turns a lone LF or CR into
        ' <br> and leaves tags alone, and decoding turns <br> into CRLF and leaves entities alone.
        Assert.Equal("<b><br>x<br>", clsStringUtils.HTMLtoText("<b>" & vbLf & "x" & vbCr, True, True))
        Assert.Equal("&lt;" & vbCrLf, clsStringUtils.HTMLtoText("&lt;<br>", False, True))
    End Sub

    <Fact>
    Public Sub InitialCapitals()
        ' Each word gets one capital with the rest in lower case, and runs of spaces are kept.
        Assert.Equal("Macdonald  Jr", clsStringUtils.InitCaps("macDONALD  jr"))
        Assert.Equal("A B", clsStringUtils.InitCaps("a b"))
    End Sub

    <Fact>
    Public Sub SortLines()
        Dim NL As String = Environment.NewLine
        ' Lines are split on Environment.NewLine unless another separator is given, and joined
        ' back with the same separator.
        Assert.Equal("a" & NL & "b" & NL & "c", clsStringUtils.SortString("b" & NL & "c" & NL & "a"))
        Assert.Equal("a,b,c", clsStringUtils.SortString("c,a,b", ","))
    End Sub

    <Fact>
    Public Sub StringArrays()
        Dim astr() As String = Nothing
        For Each str As String In {"b", "a", "b", "c", "a"}
            ' ArrayAppend grows the array by one each call, starting from Nothing.
            clsStringUtils.ArrayAppend(str, astr)
        Next
        Assert.Equal({"b", "a", "b", "c", "a"}, astr)
        ' Index 1 removes the second item. An index past the end of a one-item array empties it.
        clsStringUtils.ArrayDeleteItem(1, astr)
        Assert.Equal({"b", "b", "c", "a"}, astr)
        ' ArrayUnique drops duplicates and leaves the items sorted.
        clsStringUtils.ArrayUnique(astr)
        Assert.Equal({"a", "b", "c"}, astr)
        Dim astrOne() As String = {"x"}
        clsStringUtils.ArrayDeleteItem(5, astrOne)
        Assert.Empty(astrOne)
    End Sub

    <Fact>
    Public Sub TimeSpansAndTimeRemaining()
        ' Zero units are left out, but seconds are shown even at zero, so 2 hours is "2h 0s".
        Assert.Equal("1d 5m 3s", clsStringUtils.TimeSpanString(New TimeSpan(1, 0, 5, 3)))
        Assert.Equal("2h 0s", clsStringUtils.TimeSpanString(TimeSpan.FromHours(2)))
        Assert.Equal("0s", clsStringUtils.TimeSpanString(TimeSpan.Zero))
        ' One of two items done in an hour leaves about an hour.
        Assert.StartsWith("1h ", clsStringUtils.TimeRemaining(Now.AddHours(-1), 1, 2))
        ' With nothing done the result is "0s", and True appends a bracketed part.
        Assert.Equal("0s", clsStringUtils.TimeRemaining(Now.AddHours(-1), 0, 2))
        Assert.Matches("^0s \[.+\]$", clsStringUtils.TimeRemaining(Now, 0, 2, True))
    End Sub

End Class
