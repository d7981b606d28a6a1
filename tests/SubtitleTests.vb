''' <summary>
''' Jobs 11 and 12: Timed Text and TMPG subtitle import.
''' </summary>
Public Class SubtitleTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets a fresh control.
    ''' </summary>
    Private ReadOnly ctl As New InteropConvert()

    Private Shared Function XmlFile(ByVal xml As String) As String
        ' The file gets a random name without a .xml extension, which the parsers accept.
        Dim file As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        IO.File.WriteAllText(file, xml)
        Return file
    End Function

    <Fact>
    Public Sub TimedTextGivesCuesAlignmentLineBreaksAndItalics()
        ' One file covers each case: a region with both alignments (textAlign padded with spaces),
        ' a region with neither, an unknown region and no region; italics by style reference, by
        ' inline attribute and a style with normal fontStyle.
        Dim file As String = XmlFile(
            "<tt xmlns='http://www.w3.org/ns/ttml' xmlns:tts='http://www.w3.org/ns/ttml#styling'><head>" &
            "<styling><style xml:id='it' tts:fontStyle='italic'/><style xml:id='up' tts:fontStyle='normal'/></styling>" &
            "<layout><region xml:id='top' tts:displayAlign='before' tts:textAlign=' left '/><region xml:id='bare'/></layout>" &
            "</head><body><div>" &
            "<p begin='00:00:01.000' end='00:00:02.000' region='top'>One<br/>Two</p>" &
            "<p region='bare'><span style='it'>Three</span> and <span style='up'>four</span></p>" &
            "<p region='nowhere'><span tts:fontStyle='italic'>Five <span>six</span></span></p>" &
            "<p>Seven</p>" &
            "</div></body></tt>")
        Dim szError As String = Nothing

        Dim subs() As InteropConvert.SUBTITLE = ctl.GetTTSubtitles(file, szError)

        ' szError stays Nothing when the file parses.
        Assert.Null(szError)
        Assert.Equal(4, subs.Length)
        ' Times pass through as the file's text, unparsed; br becomes Environment.NewLine and "
        ' left " is trimmed.
        Assert.Equal({"00:00:01.000", "00:00:02.000", "One" & Environment.NewLine & "Two", "left", "before"},
                     {subs(0).CueIn, subs(0).CueOut, subs(0).Text, subs(0).hAlign, subs(0).vAlign})
        ' A p with no begin gives a Nothing CueIn; the italic span is wrapped in angle brackets,
        ' the span whose style is normal is not, and a region without alignments falls back to
        ' center and after.
        Assert.Equal({Nothing, "<Three> and four", "center", "after"}, {subs(1).CueIn, subs(1).Text, subs(1).hAlign, subs(1).vAlign})
        ' The nested span inside the italic one sits inside a single pair of markers, and an
        ' unknown region gets the same defaults.
        Assert.Equal({"<Five six>", "center", "after"}, {subs(2).Text, subs(2).hAlign, subs(2).vAlign})
        Assert.Equal({"Seven", "center", "after"}, {subs(3).Text, subs(3).hAlign, subs(3).vAlign})
    End Sub

    <Fact>
    Public Sub PrefixedTimedTextKeepsLineBreaksAndItalics()
        ' Every element carries the tt prefix, so elements must be matched by namespace, not by a
        ' bare name.
        Dim xml As String =
            "<tt:tt xmlns:tt='http://www.w3.org/ns/ttml' xmlns:tts='http://www.w3.org/ns/ttml#styling'><tt:head>" &
            "<tt:styling><tt:style xml:id='it' tts:fontStyle='italic'/></tt:styling>" &
            "<tt:layout><tt:region xml:id='r' tts:textAlign='right' tts:displayAlign='before'/></tt:layout>" &
            "</tt:head><tt:body><tt:div>" &
            "<tt:p begin='1s' end='2s' region='r'>A<tt:br/><tt:span style='it'>B</tt:span></tt:p>" &
            "</tt:div></tt:body></tt:tt>"
        Dim szError As String = Nothing

        For Each subs() As InteropConvert.SUBTITLE In {ctl.GetTTSubtitles(XmlFile(xml), szError),
                                                       ctl.GetTTSubtitles(XmlFile(xml.Replace("tt:tt", "tt")), szError, True)}
            Assert.Equal({"1s", "2s", "A" & Environment.NewLine & "<B>", "right", "before"},
                         {subs(0).CueIn, subs(0).CueOut, subs(0).Text, subs(0).hAlign, subs(0).vAlign})
        Next
    End Sub

    <Fact>
    Public Sub AFileThatWillNotLoadSetsTheError()
        Dim szError As String = Nothing
        ' Unclosed XML fails to load: the result is Nothing and szError holds a message.
        Assert.Null(ctl.GetTTSubtitles(XmlFile("<tt><p>"), szError))
        Assert.NotEmpty(szError)
        szError = Nothing
        ' TMPG import keeps the same contract for a file that is not XML.
        Assert.Null(ctl.GetTMPGSubtitles(XmlFile("not xml"), szError))
        Assert.NotEmpty(szError)
    End Sub

    <Fact>
    Public Sub TmpgGivesCuesLineBreaksAndItalicLayouts()
        ' layoutindex picks a LayoutItem, and index 1 is the one with FontItalic 1.
        Dim file As String = XmlFile(
            "<Root><Layout><LayoutItem><FontItalic>0</FontItalic></LayoutItem><LayoutItem><FontItalic>1</FontItalic></LayoutItem></Layout>" &
            "<Subtitle>" &
            "<SubtitleItem layoutindex='1' starttime='00:00:01,000' endtime='00:00:02,000'><Text>A<br/> B </Text></SubtitleItem>" &
            "<SubtitleItem layoutindex='0' starttime='00:00:03,000' endtime='00:00:04,000'><Text>C</Text></SubtitleItem>" &
            "<SubtitleItem layoutindex='5'><Text>D</Text></SubtitleItem>" &
            "</Subtitle></Root>")
        Dim szError As String = Nothing

        Dim subs() As InteropConvert.SUBTITLE = ctl.GetTMPGSubtitles(file, szError)

        Assert.Equal(3, subs.Length)
        ' With the italic layout each line gets its own pair of markers, and the spaces around B
        ' are trimmed.
        Assert.Equal({"00:00:01,000", "00:00:02,000", "<A>" & Environment.NewLine & "<B>"}, {subs(0).CueIn, subs(0).CueOut, subs(0).Text})
        Assert.Equal("C", subs(1).Text)
        ' An index out of range is not italic; missing times keep the previous item's.
        Assert.Equal({"00:00:03,000", "00:00:04,000", "D"}, {subs(2).CueIn, subs(2).CueOut, subs(2).Text})
    End Sub

End Class
