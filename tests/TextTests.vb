''' <summary>
''' Jobs 4 to 10: charset conversions, the spelling file, text and italic helpers, writing and
''' reading text files, and encoding names.
''' </summary>
Public Class TextTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so no writer state carries over between
    ''' tests.
    ''' </summary>
    Private ReadOnly ctl As New InteropConvert()

    Private Shared Function TempFile() As String
        ' Only a path is returned; the file does not exist until a test writes it.
        Return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    End Function

    <Fact>
    Public Sub CharsetTextRoundTripsThroughTheAnsiCodePage()
        Const japanese As String = "日本"
        ' Per the comment below, each byte of the encoded text becomes one character read as
        ' Windows-1252, so 93 comes out as U+201C.
        Dim charsetText As String = ctl.UnicodeToCharsetText(japanese, 128)
        ' Shift-JIS 93 FA 96 7B, one Windows-1252 character a byte.
        Assert.Equal(ChrW(&H201C) & ChrW(&HFA) & ChrW(&H2013) & "{", charsetText)
        ' The UTF8 and Unicode entry points must agree, both when encoding and when decoding.
        Assert.Equal(charsetText, ctl.UTF8ToCharsetText(japanese, 128))
        Assert.Equal(japanese, ctl.CharsetTextToUnicode(charsetText, 128))
        Assert.Equal(japanese, ctl.CharsetTextToUTF8(charsetText, 128))
        Assert.Equal(japanese, ctl.CodepageToUnicode(charsetText, 128))
        ' With charset 161, Ω becomes the single byte D9, shown as Ù; ReadingTextFiles decodes the
        ' same byte back to Ω through code page 1253.
        Assert.Equal("Ù", ctl.UnicodeToCharsetText("Ω", 161))
        Assert.Equal(japanese, ctl.UnicodeBytesToString(ctl.UnicodeStringToBytes(japanese)))
    End Sub

    <Fact>
    Public Sub ACharsetWithNoCaseFallsToTheAnsiCodePage()
        ' Charset 1 has no code page of its own, so the ANSI page is used: é survives and Ω, which
        ' it lacks, becomes "?".
        Assert.Equal("é?", ctl.UnicodeToCharsetText("éΩ", 1))
        Assert.Equal("é", ctl.CharsetTextToUnicode("é", 1))
        Assert.Equal("", ctl.UnicodeToCharsetText("", 128))
        Assert.Equal("", ctl.CharsetTextToUnicode("", 128))
        ' Empty and Nothing input both give an empty string.
        Assert.Equal("", ctl.CharsetTextToUnicode(Nothing, 128))
    End Sub

    <Fact>
    Public Sub TheSpellingFileIsUtf16()
        Dim file As String = TempFile()
        ctl.FileWriteSpellingTextFile(file, "Ωmega")
        ' FF FE is the UTF-16 little-endian byte order mark, followed by Ω (U+03A9) low byte
        ' first.
        Assert.Equal({CByte(&HFF), CByte(&HFE), CByte(&HA9), CByte(&H3)}, IO.File.ReadAllBytes(file).Take(4))
        Assert.Equal("Ωmega", ctl.FileReadSpellingTextFile(file))
    End Sub

    <Fact>
    Public Sub TextHelpers()
        ' StringLen counts text elements, so e plus a combining acute is one.
        Assert.Equal(1, ctl.StringLen("e" & ChrW(&H301)))
        ' Splitting on single spaces keeps the empty entry between two spaces.
        Assert.Equal({"a", "", "b"}, ctl.ToStringArray("a  b"))
        ' Modes seen here: 1 upper, 2 lower, 3 each word capitalised, 4 sentence case restarting
        ' after "." and ":", and 5 leaves the text as it is.
        Assert.Equal("HELLO WORLD", ctl.ChangeCase("hELLO wORLD", 1))
        Assert.Equal("hello world", ctl.ChangeCase("hELLO wORLD", 2))
        Assert.Equal("Hello World", ctl.ChangeCase("hELLO wORLD", 3))
        Assert.Equal("Wait. No: Stop", ctl.ChangeCase("WAIT. NO: STOP", 4))
        Assert.Equal("hELLO", ctl.ChangeCase("hELLO", 5))
        Assert.Equal("a b c", ctl.RemoveInnerSpaces("a  b   c"))
        ' Runs of spaces shrink, the ends are trimmed, a lone CR becomes Environment.NewLine and
        ' spaces just inside the italic markers go.
        Assert.Equal("a b" & Environment.NewLine & "<c>", ctl.RemoveAllExtraSpaces("  a   b " & vbCr & " < c >", True))
        ' Words holding a digit are counted: "abc1", "x2y" and "3" give 3.
        Assert.Equal(3, ctl.ContainsDigit("abc1 x2y 3 z"))
        Assert.Equal("one", ctl.GetFirstWord("  one two  three "))
        Assert.Equal("three", ctl.GetLastWord("  one two  three "))
    End Sub

    <Fact>
    Public Sub FitsOnOneLineRules()
        ' "Hello world", 11 characters once the line break becomes one space, fits a width of 11
        ' but not 10.
        Assert.True(ctl.FitsOnOneLine("Hello" & vbCrLf & "world", 11))
        Assert.False(ctl.FitsOnOneLine("Hello" & vbCrLf & "world", 10))
        ' Text in capitals, dialogue lines opening with "-" and text already on one line are all
        ' refused.
        Assert.False(ctl.FitsOnOneLine("HELLO", 80))
        Assert.False(ctl.FitsOnOneLine("-Hi" & vbCrLf & "-There", 80))
        Assert.False(ctl.FitsOnOneLine("Hello world", 80))
    End Sub

    <Fact>
    Public Sub ItalicMarkers()
        ' Only the two marker characters are counted.
        Assert.Equal(2, ctl.ItalicCharCount("<Hi> there"))
        Assert.True(ctl.IsAllItalic("<Hi>"))
        ' Every line has to be wrapped on its own for the text to count as all italic.
        Assert.True(ctl.IsAllItalic("<Hi>" & vbCrLf & "<there>"))
        Assert.False(ctl.IsAllItalic("<Hi> there"))
        Assert.False(ctl.IsAllItalic("Hi"))
        ' A space is added on each side of a marker that touches a letter, but "<Hi>ok" at the
        ' start of the text is left as it is.
        Assert.Equal("Say <hi> there", ctl.AddItalicSpace("Say<hi>there"))
        Assert.Equal("<Hi>ok", ctl.AddItalicSpace("<Hi>ok"))
        Assert.Equal("Hi there", ctl.RemoveItalicFlags("<Hi> there"))
    End Sub

    <Fact>
    Public Sub WritingTextFiles()
        Dim file As String = TempFile()
        ctl.Filename = file
        ' True starts the file afresh as UTF-8 with a byte order mark, first byte EF; False
        ' appends after a line break.
        ctl.WriteText("a", True)
        ctl.WriteText("b", False)
        Assert.Equal("a" & Environment.NewLine & "b", IO.File.ReadAllText(file))
        Assert.Equal(&HEF, IO.File.ReadAllBytes(file)(0))

        ' A writer opened on code page 1253 writes no byte order mark, so the file is exactly the
        ' code-page bytes.
        ctl.OpenWriter(file, 1253)
        ctl.Write("Ω")
        ctl.WriteLine()
        ctl.CloseWriter()
        Assert.Equal(Encoding.GetEncoding(1253).GetBytes("Ω" & Environment.NewLine), IO.File.ReadAllBytes(file))
    End Sub

    <Fact>
    Public Sub ReadingTextFiles()
        Dim file As String = TempFile()
        IO.File.WriteAllBytes(file, {&HD9})
        ' A lone D9 with no byte order mark gives 0, GetFileEncoding reports 65001 for it, and
        ' reading it as code page 1253 gives Ω.
        Assert.Equal(0, ctl.GetTextFileEncoding(file))
        Assert.Equal(65001, ctl.GetFileEncoding(file))
        Assert.Equal("Ω", ctl.GetFileContents(file, 1253))
        IO.File.WriteAllText(file, "x", Encoding.Unicode)
        ' Codes by byte order mark: 1 is UTF-16 little-endian, 3 big-endian and 2 UTF-8.
        Assert.Equal(1, ctl.GetTextFileEncoding(file))
        Assert.Equal(1200, ctl.GetFileEncoding(file))
        IO.File.WriteAllText(file, "x", Encoding.BigEndianUnicode)
        Assert.Equal(3, ctl.GetTextFileEncoding(file))
        IO.File.WriteAllText(file, "x", Encoding.UTF8)
        Assert.Equal(2, ctl.GetTextFileEncoding(file))

        Dim missing As String = TempFile()
        ' A missing file gives 0 and an empty string instead of throwing.
        Assert.Equal(0, ctl.GetTextFileEncoding(missing))
        Assert.Equal("", ctl.GetFileContents(missing, 1253))
    End Sub

    <Fact>
    Public Sub EncodingNames()
        Dim greek As String = ctl.GetNameFromCodePage(1253)
        Assert.Equal(1253, ctl.GetCodePageFromName(greek))
        Dim names() As String = ctl.GetEncodings()
        Assert.Contains(greek, names)
        ' The list ends with a Nothing entry and leaves out every name containing "IBM".
        Assert.Null(names.Last())
        Assert.DoesNotContain(names, Function(n) n IsNot Nothing AndAlso n.Contains("IBM"))
        ' An unknown code page gives Nothing and an unknown name gives 0.
        Assert.Null(ctl.GetNameFromCodePage(-1))
        Assert.Equal(0, ctl.GetCodePageFromName("no such encoding"))
    End Sub

End Class
