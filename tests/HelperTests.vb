' Tests for the small helpers: reading settings files in code page 932 as text or as key/value
' pairs, fvInt's number parsing, AppendPath's separator handling, and conversion between strings
' and zero-terminated byte buffers.
Imports System.IO
Imports System.Text
Imports Xunit

Public Class HelperTests
    Inherits TestFolder

    <Fact>
    Public Sub SettingsFilesAreReadInCodePage932()
        Dim fileName As String = Path.Combine(dir, "settings.txt")
        File.WriteAllText(fileName, "name=録画" & vbCrLf & "fps=5", Encoding.GetEncoding(932))
        ' The text comes back unchanged, CRLF included, and a missing file gives an empty string
        ' instead of an error.
        Assert.Equal("name=録画" & vbCrLf & "fps=5", FVReadFileAsString(fileName))
        Assert.Equal("録画", FVReadFileAsNameValueCollection(fileName)("name"))
        Assert.Equal("", FVReadFileAsString(Path.Combine(dir, "missing.txt")))
    End Sub

    <Fact>
    Public Sub KeyValueLinesFollowTheirRules()
        Dim fileName As String = Path.Combine(dir, "settings.txt")
        ' Only ASCII is written, so code page 932 reads it the same. Lines end in CRLF or in a
        ' bare LF.
        File.WriteAllText(fileName, "a=b=c" & vbCrLf & "  key = value  " & vbCrLf & vbCrLf & "flag" & vbLf & "x=1" & vbLf & "x=2" & vbLf)
        Dim result As Specialized.NameValueCollection = FVReadFileAsNameValueCollection(fileName)
        ' There are four keys: a, "key ", flag and x. The empty line adds nothing, and the
        ' repeated x is counted once.
        Assert.Equal(4, result.Count)
        Assert.Equal("b=c", result("a"))
        ' The line is trimmed as a whole before the split at the first =, so the spaces next to =
        ' stay: "key " and " value".
        Assert.Equal(" value", result("key "))
        Assert.Equal("", result("flag"))
        ' The later x replaces the earlier one rather than being joined to it as "1,2".
        Assert.Equal("2", result("x"))
    End Sub

    <Fact>
    Public Sub FvIntReadsTheLeadingNumberRoundsAndGivesZeroForEmptyNonNumericOrTooLargeText()
        Assert.Equal(12, fvInt("12abc"))
        Assert.Equal(0, fvInt(Nothing))
        Assert.Equal(0, fvInt(""))
        Assert.Equal(0, fvInt("abc"))
        ' 2.6 rounds to 3. 99999999999 is above Integer's 2147483647 and gives 0 instead of
        ' failing.
        Assert.Equal(3, fvInt("2.6"))
        Assert.Equal(0, fvInt("99999999999"))
    End Sub

    <Fact>
    Public Sub AppendPathAddsOneSeparatorBetweenAndOneAtTheEnd()
        Assert.Equal("/a/log/", AppendPath("/a", "log"))
        Assert.Equal("/a/log/", AppendPath("/a/", "log"))
        Assert.Equal("/a/log/", AppendPath("/a", "/log"))
        ' Surrounding spaces are trimmed and separators on either side are merged, giving one
        ' separator between the parts and one at the end.
        Assert.Equal("/a/log/", AppendPath(" /a ", "log/"))
    End Sub

    <Fact>
    Public Sub ByteStringsStopAtTheZeroByteOrTheEnd()
        Assert.Equal("AB", ByteToString(New Byte() {&H41, &H42, 0, &H43}))
        Assert.Equal("ABC", ByteToString(New Byte() {&H41, &H42, &H43}))
        Assert.Equal("", ByteToString(New Byte() {0, &H41}))
        ' The string's bytes are followed by one zero terminator, so "" becomes a single zero
        ' byte.
        Assert.Equal(New Byte() {108, 111, 103, 0}, StringToByte("log"))
        Assert.Equal(New Byte() {0}, StringToByte(""))
    End Sub

End Class
