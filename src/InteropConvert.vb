' A Windows Forms user control registered as a COM class, so that a non-.NET host can embed it and
' call a library of text, file and subtitle helpers through it. The first part passes clicks,
' focus and validation from the hosted window on to COM events and to the .NET focus and
' validation events. Most of the rest are helpers: they convert between charset numbers, code
' pages and .NET strings, reshape subtitle text that uses '<' and '>' as italic markers, and parse
' three XML subtitle layouts into SUBTITLE arrays. A few features keep state in fields and need
' calls in order: OpenWriter comes before Write, WriteLine and CloseWriter, and Filename must be
' set before WriteText. CheckOldBackups and DeleteOldBackups set the folder and age that their
' workers read. InitShortcutFile loads the list that the shortcut members query, edit, back up and
' save.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Security.Permissions

''' <summary>
''' ComClass takes the three constants below as the COM class, interface and events identities, so
''' changing any of them makes the control a different COM type to hosts that registered it.
''' </summary>
<ComClass(InteropConvert.ClassId, InteropConvert.InterfaceId, InteropConvert.EventsId)> _
Public Class InteropConvert
    Inherits System.Windows.Forms.UserControl

#Region "Interop user control standard code."

    Public Const ClassId As String = "76b8df02-d2f0-4079-a233-5b92603cb690"
    Public Const InterfaceId As String = "fcee3b4b-e37a-4034-bfb8-935b0d76a434"
    Public Const EventsId As String = "b93387d2-df04-45ec-bebe-b2c266c858da"

    ''' <summary>
    ''' Registration tools call this because of ComRegisterFunction, and it passes this type on to
    ''' ComRegistration.RegisterControl.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    ''' <summary>
    ''' Counterpart of Register, run when the assembly is unregistered from COM, and it hands the
    ''' type to ComRegistration.UnregisterControl.
    ''' </summary>
    <ComUnregisterFunction()> _
    <EditorBrowsable(EditorBrowsableState.Never)> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub

    ''' <summary>
    ''' Shadows the inherited Click with a parameterless event so COM hosts get a plain Click on the
    ''' events interface; the handler below re-raises it from the base Click.
    ''' </summary>
    Public Shadows Event Click()
    Public Event DblClick()

    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    ''' <summary>
    ''' The control's DoubleClick reaches COM hosts as the DblClick event.
    ''' </summary>
    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

    ''' <summary>
    ''' Visible and Enabled are redeclared with Overloads only to pass through to the base
    ''' properties, which makes them members declared on this class itself, the members ComClass
    ''' exposes.
    ''' </summary>
    Public Overloads Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property

    Public Overloads Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal value As Boolean)
            MyBase.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Colours cross COM as integers: the getter converts ForeColor to that integer form and the
    ''' setter converts back, both through ActiveXControlHelpers; BackgroundColor does the same for
    ''' BackColor.
    ''' </summary>
    Public Property ForegroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(Me.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            Me.ForeColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    Public Property BackgroundColor() As Integer
        Get
            Return ActiveXControlHelpers.GetOleColorFromColor(Me.BackColor)
        End Get
        Set(ByVal Value As Integer)
            Me.BackColor = ActiveXControlHelpers.GetColorFromOleColor(Value)
        End Set
    End Property

    ''' <summary>
    ''' Background images are refused: the getter always returns Nothing, and any set clears the
    ''' base image, showing an information box first when the value was not Nothing.
    ''' </summary>
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return Nothing
        End Get
        Set(ByVal Value As System.Drawing.Image)
            If Not (Value Is Nothing) Then
                MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' When focus leaves the control, ActiveXControlHelpers.HandleFocus is given this control to
    ''' deal with.
    ''' </summary>
    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    ''' <summary>
    ''' OnCreateControl is called straight after InitializeComponent, so creation-time handling runs
    ''' during construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        OnCreateControl()
    End Sub

    ''' <summary>
    ''' LinkDemand requires callers of WndProc to hold unmanaged-code permission. The override only
    ''' watches messages: whichever branch runs, the message still goes to MyBase.WndProc at the
    ''' end.
    ''' </summary>
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Const WM_SETFOCUS As Integer = &H7
        Const WM_PARENTNOTIFY As Integer = &H210

        ' Focus arriving from the host window raises Enter, so Enter fires even when the host, not
        ' WinForms, moves focus here.
        If m.Msg = WM_SETFOCUS Then
            OnEnter(New EventArgs)
        ElseIf m.Msg = WM_PARENTNOTIFY Then
            ' For parent-notify messages only two WParam values are acted on, and Enter is raised
            ' only when focus is not already inside the control, so it is not raised twice.
            If m.WParam.ToInt32 = 513 OrElse m.WParam.ToInt32 = 516 Then
                If Me.ContainsFocus Then
                    'Do nothing, as we are coming from the control getting focus
                Else
                    OnEnter(New EventArgs)
                End If
            End If
        ElseIf m.Msg = 2 Then
            If Not (Me.IsDisposed OrElse Me.Disposing) Then
                Me.Dispose()
            End If
        End If

        MyBase.WndProc(m)
    End Sub

    ''' <summary>
    ''' Every child control added here is wired through ActiveXControlHelpers to ValidationHandler,
    ''' so leaving a child can run this control's leave and validation sequence.
    ''' </summary>
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
        ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
    End Sub

    ''' <summary>
    ''' Raises this control's Leave, Validating and Validated, in that order, once focus has gone
    ''' from the control and all its children. A move between two children keeps ContainsFocus true,
    ''' so the method returns at once.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        If Me.ContainsFocus = True Then Exit Sub

        Me.OnLeave(e)

        ' With CausesValidation off, only Leave is raised and neither Validating nor Validated
        ' runs.
        If Me.CausesValidation = True Then
            Dim cancelArg As New System.ComponentModel.CancelEventArgs
            Me.OnValidating(cancelArg)

            'If validation failed (cancelArg will have been set to True inside
            'the Validating function if it failed validation)...
            If cancelArg.Cancel = True AndAlso Not (Me.ActiveControl Is Nothing) Then
                'Give focus back to the last control which had the focus
                Me.ActiveControl.Focus()
            Else
                Me.OnValidated(e)
            End If
        End If
    End Sub

#End Region

#Region "3.0 specific code to interop string conversions"

    ''' <summary>
    ''' Charset numbers accepted by the conversion functions below; CharsetToCodepage maps each one
    ''' to a Windows code page.
    ''' </summary>
    Private Const CHARSET_WESTERN As Integer = 0
    Private Const CHARSET_JAPANESE As Integer = 128
    Private Const CHARSET_KOREAN As Integer = 129
    Private Const CHARSET_JOHAB As Integer = 130
    Private Const CHARSET_CHINESE_SIMPLIFIED As Integer = 134
    Private Const CHARSET_CHINESE_TRADITIONAL As Integer = 136
    Private Const CHARSET_GREEK As Integer = 161
    Private Const CHARSET_TURKISH As Integer = 162
    Private Const CHARSET_VIETNAMESE As Integer = 163
    Private Const CHARSET_HEBREW As Integer = 177
    Private Const CHARSET_ARABIC As Integer = 178
    Private Const CHARSET_BALTIC As Integer = 186
    Private Const CHARSET_CYRILLIC As Integer = 204
    Private Const CHARSET_THAI As Integer = 222
    Private Const CHARSET_CENTRAL_EUROPEAN As Integer = 238

    ''' <summary>
    ''' Maps a charset number to the code page handed to Encoding.GetEncoding; for example, 161
    ''' (CHARSET_GREEK) gives 1253. An unlisted value leaves the function without a Return, so it
    ''' yields Integer's default 0, and GetEncoding(0) gives the system default code page. Passing a
    ''' code page such as 1252 here therefore also ends up as 0.
    ''' </summary>
    Private Function CharsetToCodepage(ByVal charset As Integer) As Integer
        Select Case charset
            Case CHARSET_WESTERN
                Return 1252
            Case CHARSET_JAPANESE
                Return 932
            Case CHARSET_KOREAN
                Return 949
            Case CHARSET_JOHAB
                Return 1361
            Case CHARSET_CHINESE_SIMPLIFIED
                Return 936
            Case CHARSET_CHINESE_TRADITIONAL
                Return 950
            Case CHARSET_GREEK
                Return 1253
            Case CHARSET_TURKISH
                Return 1254
            Case CHARSET_VIETNAMESE
                Return 1258
            Case CHARSET_HEBREW
                Return 1255
            Case CHARSET_ARABIC
                Return 1256
            Case CHARSET_BALTIC
                Return 1257
            Case CHARSET_CYRILLIC
                Return 1251
            Case CHARSET_THAI
                Return 874
            Case CHARSET_CENTRAL_EUROPEAN
                Return 1250
            Case Else ' Use the default system codepage
        End Select
    End Function

    ''' <summary>
    ''' Gives UTF-16 little-endian bytes, two per character and no byte-order mark, so "AB" becomes
    ''' four bytes; UnicodeBytesToString decodes the same form back.
    ''' </summary>
    Public Function UnicodeStringToBytes(ByVal text As String) As Byte()
        Return System.Text.Encoding.Unicode.GetBytes(text)
    End Function

    Public Function UnicodeBytesToString(ByRef bytes() As Byte) As String
        Return System.Text.Encoding.Unicode.GetString(bytes)
    End Function

    ''' <summary>
    ''' Reinterprets text whose characters each stand for a byte of charset-encoded data. The
    ''' characters are turned back into bytes with the system default code page, and those bytes are
    ''' decoded under the charset's code page; with charset 161, for example, they are read as code
    ''' page 1253.
    ''' </summary>
    Public Function CharsetTextToUnicode(ByVal text As String, ByVal encoding As Integer) As String
        ' In VB, comparing a String with = Nothing is true for both Nothing and empty text, so
        ' both return empty here; the same test in the other conversions below works the same way.
        If text = Nothing Then Return ""
        If text.Length = 0 Then Return ""

        Dim encDefault As System.Text.Encoding = System.Text.Encoding.Default
        Dim encCharset As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharsetToCodepage(encoding))

        Dim defaultBytes As Byte() = encDefault.GetBytes(text)
        Return encCharset.GetString(defaultBytes)
    End Function

    ''' <summary>
    ''' Reverse of CharsetTextToUnicode: the text is encoded into the charset's code page, and each
    ''' resulting byte is read back as a character of the system default code page, giving a string
    ''' that carries the charset bytes.
    ''' </summary>
    Public Function UnicodeToCharsetText(ByVal text As String, ByVal encoding As Integer) As String
        If text = Nothing Then Return ""
        If text.Length = 0 Then Return ""

        Dim unicodeBytes As Byte() = System.Text.Encoding.Unicode.GetBytes(text)

        Dim encCharset As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharsetToCodepage(encoding))
        ' Convert decodes the UTF-16 bytes and re-encodes them in the charset's code page, so "AB"
        ' turns into two single bytes under a single-byte charset such as 1253. Characters the
        ' charset cannot hold become the encoder's fallback character.
        Dim convertedBytes As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.Unicode, encCharset, unicodeBytes)

        ' GetEncoding(0) is the system default code page, the same one Encoding.Default gives in
        ' CharsetTextToUnicode.
        Dim encDefault As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
        Return encDefault.GetString(convertedBytes)
    End Function

    ''' <summary>
    ''' Overwrites the file with the text as UTF-16 little endian, and WriteAllText puts the Unicode
    ''' byte-order mark first; FileReadSpellingTextFile reads it back with the same encoding.
    ''' </summary>
    Public Sub FileWriteSpellingTextFile(ByVal FileName As String, ByVal fileText As String)
        System.IO.File.WriteAllText(FileName, fileText, System.Text.Encoding.Unicode)
    End Sub

    Public Function FileReadSpellingTextFile(ByVal FileName As String) As String
        Using StreamReader As New StreamReader(FileName, System.Text.Encoding.Unicode)
            Return StreamReader.ReadToEnd
        End Using
    End Function

    ''' <summary>
    ''' Same path as UnicodeToCharsetText, but it starts from the UTF-8 bytes of the string instead
    ''' of UTF-16 ones. For well-formed text both byte forms describe the same characters, so
    ''' Convert yields the same charset bytes.
    ''' </summary>
    Public Function UTF8ToCharsetText(ByVal text As String, ByVal encoding As Integer) As String
        If text = Nothing Then Return ""
        If text.Length = 0 Then Return ""

        Dim utf8Bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)

        Dim encCharset As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharsetToCodepage(encoding))
        Dim convertedBytes As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, encCharset, utf8Bytes)

        Dim encDefault As System.Text.Encoding = System.Text.Encoding.GetEncoding(0)
        Return encDefault.GetString(convertedBytes)
    End Function

    Public Function CharsetTextToUTF8(ByVal text As String, ByVal encoding As Integer) As String
        If text = Nothing Then Return ""
        If text.Length = 0 Then Return ""

        ' CHARSET_WESTERN maps to 1252, so here each input character is read as a Windows-1252
        ' byte, not through the system code page used by CharsetTextToUnicode and
        ' CodepageToUnicode. Those bytes are then decoded as the charset.
        Dim encWestern As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharsetToCodepage(CHARSET_WESTERN))
        Dim westernBytes As Byte() = encWestern.GetBytes(text)

        Dim encCharset As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharsetToCodepage(encoding))
        ' Convert decodes the bytes as the charset and re-encodes them as UTF-8, and GetString
        ' then decodes that UTF-8, so the returned string is simply the charset reading of the
        ' bytes.
        Dim utf8bytes As Byte() = System.Text.Encoding.Convert(encCharset, System.Text.Encoding.UTF8, westernBytes)

        Return System.Text.Encoding.UTF8.GetString(utf8bytes)
    End Function

    ''' <summary>
    ''' Gives the same result as CharsetTextToUnicode, done through Encoding.Convert: bytes from the
    ''' system default code page are decoded as the charset, re-encoded as UTF-16 and read back. The
    ''' encoding argument is a charset number passed through CharsetToCodepage, not a code page.
    ''' </summary>
    Public Function CodepageToUnicode(ByVal text As String, ByVal encoding As Integer) As String
        If text = Nothing Then Return ""
        If text.Length = 0 Then Return ""

        Dim encCharset As System.Text.Encoding = System.Text.Encoding.GetEncoding(CharsetToCodepage(encoding))
        Dim defaultBytes As Byte() = System.Text.Encoding.Default.GetBytes(text)
        Dim convertedBytes As Byte() = System.Text.Encoding.Convert(encCharset, System.Text.Encoding.Unicode, defaultBytes)
        Return System.Text.Encoding.Unicode.GetString(convertedBytes)
    End Function

    ''' <summary>
    ''' Counts text elements rather than Char values, so a base letter followed by a combining
    ''' accent counts as 1, where String.Length gives 2.
    ''' </summary>
    Public Function StringLen(ByVal textIn As String) As Integer
        Dim si As New StringInfo(textIn)
        Return si.LengthInTextElements
    End Function

    ''' <summary>
    ''' VB Split with no delimiter splits on single spaces and keeps empty entries, so "a  b" gives
    ''' three elements, the middle one empty.
    ''' </summary>
    Public Function ToStringArray(ByVal myString As String) As String()
        Return Split(myString)
    End Function

    ''' <summary>
    ''' Sends the text to one of the case functions below by number; any value outside 1 to 4
    ''' returns the text unchanged.
    ''' </summary>
    Public Function ChangeCase(ByVal sz As String, ByVal iCase As Integer) As String
        ' 1 = uppercase, 2 = lowercase, 3 = titlecase, 4 = sentence case

        Select Case iCase
            Case 1
                Return StringToUppercase(sz)
            Case 2
                Return StringToLowercase(sz)
            Case 3
                Return StringToTitlecase(sz)
            Case 4
                Return StringToSentenceCase(sz)
            Case Else
                Return sz
        End Select
    End Function

    ''' <summary>
    ''' ToLower and ToUpper follow the current culture's casing rules.
    ''' </summary>
    Public Function StringToLowercase(ByVal sz As String) As String
        Return sz.ToLower
    End Function

    Public Function StringToUppercase(ByVal sz As String) As String
        Return sz.ToUpper
    End Function

    ''' <summary>
    ''' StrConv with vbProperCase capitalises the first letter of each word and lowercases the rest,
    ''' so "hELLO wORLD" becomes "Hello World".
    ''' </summary>
    Public Function StringToTitlecase(ByVal sz As String) As String
        Return StrConv(sz, vbProperCase)
    End Function

    ''' <summary>
    ''' Lowercases everything, then uppercases the first letter of the text and the first character
    ''' after any of ? ! . : ; followed by whitespace. For "hello. WORLD" the lowered text is
    ''' "hello. world" and the result is "Hello. World". Without Multiline, ^ matches only at the
    ''' start of the whole string, and only a-z, so text opening with a digit or '&lt;' keeps its
    ''' first letter lower.
    ''' </summary>
    Public Function StringToSentenceCase(ByVal sz As String) As String
        Dim SentenceCaseRE As _
            New System.Text.RegularExpressions.Regex("(^[a-z])|[?!.:;]\s+(.)", RegexOptions.ExplicitCapture)
        Return SentenceCaseRE.Replace(sz.ToLower(), AddressOf RegExMatchToUpper)
    End Function

    ''' <summary>
    ''' The whole match is uppercased; punctuation and whitespace are not changed by ToUpper, so
    ''' only the letter changes.
    ''' </summary>
    Private Shared Function RegExMatchToUpper(ByVal s As System.Text.RegularExpressions.Match) As String
        Return s.Value.ToUpper
    End Function

    ''' <summary>
    ''' Collapses each run of two or more spaces into one; tabs and other whitespace stay as they
    ''' are.
    ''' </summary>
    Public Function RemoveInnerSpaces(ByVal sz As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(sz, " {2,}", " ")
    End Function

    ''' <summary>
    ''' Returns how many runs of word characters contain at least one digit, not a yes or no, so
    ''' callers can treat 0 as false; "abc 1x 22" gives 2, matching "1x" and "22".
    ''' </summary>
    Public Function ContainsDigit(ByVal sz As String) As Integer
        Dim theMatches As MatchCollection = Regex.Matches(sz, "\w*\d\w*", RegexOptions.None)
        Return theMatches.Count
    End Function

    ''' <summary>
    ''' Splits on spaces only and drops empty pieces, so leading or doubled spaces are ignored,
    ''' while tabs and line breaks stay inside words.
    ''' </summary>
    Public Function GetFirstWord(ByVal szText As String) As String
        Dim words() As String = szText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return words(0)
    End Function

    ''' <summary>
    ''' Uses the same splitting as GetFirstWord and returns the last piece.
    ''' </summary>
    Public Function GetLastWord(ByVal szText As String) As String
        Dim words() As String = szText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return words(words.Length - 1)
    End Function

    ''' <summary>
    ''' Decides whether a multi-line subtitle could be joined onto one line of at most maxChars.
    ''' Text made only of uppercase letters, a single line, or any line starting with '-' gives
    ''' False. Otherwise the trimmed line lengths are summed, plus one joining space per break:
    ''' "Hello" CR LF "world" with maxChars 11 gives 5 + 5 + 1 = 11, which fits.
    ''' </summary>
    Public Function FitsOnOneLine(ByVal szInput As String, ByVal maxChars As Integer) As Boolean

        Dim totalLineLength As Integer = 0

        ' Empty input also returns False here, since IsAllUpper counts it as all upper.
        If IsAllUpper(szInput) = True Then Return False

        ' Converting Environment.NewLine to a Char keeps only its first character, CR. Lines are
        ' therefore split at CR, and any LF stays at the start of the next piece, where the dash test
        ' skips it and Trim below drops it from the count.
        Dim lines() As String = szInput.Split(New Char() {Environment.NewLine}, StringSplitOptions.None)

        If lines.Length < 2 Then
            'Only 1 line so not applicable, should be false
            Return False
        End If

        For Each tempstring As String In lines
            If tempstring.TrimStart(ControlChars.Lf).StartsWith("-") Then
                'Line starts with '-' so is not applicable, should be false
                Return False
            End If

            totalLineLength += tempstring.Trim().Length
        Next

        ' lines.Length - 1 adds one space for each line break that joining the lines removes.
        If totalLineLength + lines.Length - 1 <= maxChars Then
            'It fits!
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True for an empty string, because the loop never runs; any character that is not an
    ''' uppercase letter, a space included, makes it False.
    ''' </summary>
    Private Function IsAllUpper(ByVal input As String) As Boolean
        For i As Integer = 0 To (input.Length - 1)
            If Not Char.IsUpper(input(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Splits on CR, then trims each line (which also drops the LF left at its start) and collapses
    ''' inner spaces. Lines are rejoined with AppendLine between them but not after the last one, so
    ''' " a  b " CR LF " c" becomes "a b", a newline, "c".
    ''' </summary>
    Public Function RemoveAllExtraSpaces(ByVal sz As String, Optional ByVal fixItalicSpaces As Boolean = False) As String
        'Removes spaces at start and end of lines, and also inside the line of text
        Dim aStr() As String = sz.Split(New Char() {Microsoft.VisualBasic.Chr(13)}, StringSplitOptions.None)
        Dim res As New System.Text.StringBuilder
        Dim line As String
        Dim i As Integer
        Dim total As Integer
        total = aStr.Length
        For Each line In aStr
            i += 1
            line = line.Trim()
            line = RemoveInnerSpaces(line)
            ' With fixItalicSpaces, a space just inside an italic marker is removed, so "< Hi >"
            ' becomes "<Hi>".
            If fixItalicSpaces Then
                line = line.Replace("< ", "<")
                line = line.Replace(" >", ">")
            End If
            If (i < total) Then
                res.AppendLine(line)
            Else
                res.Append(line)
            End If
        Next
        Return res.ToString
    End Function

    ''' <summary>
    ''' Counts '&lt;' and '&gt;' together, so one italic section such as "&lt;Hi&gt; there" gives 2;
    ''' Nothing gives 0.
    ''' </summary>
    Public Function ItalicCharCount(ByVal szInput As String) As Integer
        If szInput Is Nothing Then Return 0

        Dim total As Integer = 0

        For i As Integer = 0 To (szInput.Length - 1)
            If szInput.Substring(i, 1) = ">" Or szInput.Substring(i, 1) = "<" Then total += 1
        Next

        Return total
    End Function

    ''' <summary>
    ''' True when every line is one italic section: once trimmed, it starts with '&lt;', ends with
    ''' '&gt;' and has no marker in between. Text with no marker at all is never all italic.
    ''' </summary>
    Public Function IsAllItalic(ByVal szInput As String) As Boolean
        If Not (szInput.Contains("<")) AndAlso Not (szInput.Contains(">")) Then
            Return False
        End If

        If (szInput.StartsWith("<") AndAlso szInput.EndsWith(">")) AndAlso Not (szInput.Substring(1, szInput.Length - 2).Contains("<")) AndAlso Not (szInput.Substring(1, szInput.Length - 2).Contains(">")) Then
            ' If szInput starts with "<", ends with ">"
            '       and does not have "<" or ">" in the middle
            ' Then
            ' It only has one italic section and leave the rest scrolls to the case that
            ' has multiple italic sections.
            Return True
        End If

        ' Per-line check. "<a>" CR LF "<b>" fails the whole-string test above because of the inner
        ' markers, but each trimmed line passes, so it returns True; an empty line or a line such
        ' as "<a> b" returns False.
        Dim aStr() As String = szInput.Split(New Char() {Microsoft.VisualBasic.Chr(13)}, System.StringSplitOptions.None)
        Dim line As String
        Dim result As Boolean = True

        For Each line In aStr
            line = line.Trim()
            If line.StartsWith("<") _
               AndAlso line.EndsWith(">") Then
                ' A line with extra markers inside sets the result to False but the loop goes on;
                ' any later line that is not wrapped still returns False at once.
                If line.Substring(1, Len(line) - 2).Contains("<") _
                Or line.Substring(1, Len(line) - 2).Contains(">") Then
                    result = False
                End If
            Else
                Return False
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Puts a space before each '&lt;' and after each '&gt;' where one is missing, so italic
    ''' markers are set apart from neighbouring words; text without markers comes back as it was.
    ''' Each line is trimmed, and the lines are rejoined with CR LF.
    ''' </summary>
    Public Function AddItalicSpace(ByVal szInput As String) As String
        If Not (szInput.Contains("<")) AndAlso Not (szInput.Contains(">")) Then
            Return szInput
        End If

        Dim result As String
        Dim thisChar As Char
        Dim prevChar As Char
        Dim iIndex As Integer
        Dim linesWritten As Integer
        Dim iCurrentPosition As Integer

        Dim aStr() As String
        Dim line As String
        Dim total As Integer

        Try
            aStr = szInput.Split(New Char() {Microsoft.VisualBasic.Chr(13)}, StringSplitOptions.None)
            total = aStr.Length
            result = ""

            For Each line In aStr
                line = line.Trim()
                iCurrentPosition = 0
                iIndex = 0

                If line.Contains("<") Then
                    ' Scans for every '<' on the line. In "Hello<world>" the '<' at 5 follows 'o',
                    ' so the line becomes "Hello <world>" and the search resumes at 7.
                    Do While iCurrentPosition <> -1
                        iCurrentPosition = line.IndexOf("<", iIndex)
                        If iCurrentPosition = -1 Then Exit Do
                        ' Do nothing if < at start of line
                        If iCurrentPosition > 0 Then
                            ' Add space before < if it is not there already
                            prevChar = line.Chars(iCurrentPosition - 1)

                            ' Greek characters not considered here - need to be unicode versions
                            ' Also needed a hack for !Greek which appears as !Ã Have added Chr(161) manually
                            If prevChar <> " " _
                            AndAlso prevChar <> "-" _
                            AndAlso prevChar <> Chr(CHARSET_GREEK) Then
                                ' Remove then Insert replaces the '<' with " <", which moves the
                                ' marker one place to the right.
                                line = line.Remove(iCurrentPosition, 1).Insert(iCurrentPosition, " <")
                            End If
                        End If
                        ' After an insert the '<' sits at iCurrentPosition + 1, so adding 2
                        ' resumes the search just past it.
                        iIndex = iCurrentPosition + 2 ' Increase index by 2 i.e. added char
                    Loop
                End If

                iCurrentPosition = 0
                iIndex = 0

                If line.Contains(">") Then
                    Do While iCurrentPosition <> -1
                        iCurrentPosition = line.IndexOf(">", iIndex)
                        If iCurrentPosition = -1 Then Exit Do
                        ' Do nothing if > at end of line
                        ' But still add space at end of italic line!
                        If iCurrentPosition < line.Length - 3 Then
                            ' Add space after > if it is not there already
                            thisChar = line.Chars(iCurrentPosition + 1)

                            ' No space is added when '-' comes before the '>', or when the '>' is
                            ' already followed by a space, a punctuation mark, a hyphen or a quote
                            ' character.
                            If line.Chars(iCurrentPosition - 1) <> "-" _
                            AndAlso thisChar <> " " _
                            AndAlso thisChar <> "," _
                            AndAlso thisChar <> "." _
                            AndAlso thisChar <> "?" _
                            AndAlso thisChar <> "!" _
                            AndAlso thisChar <> "-" _
                            AndAlso thisChar <> ";" _
                            AndAlso thisChar <> ":" _
                            AndAlso thisChar <> "'" _
                            AndAlso thisChar <> Chr(34) Then
                                line = line.Remove(iCurrentPosition, 1).Insert(iCurrentPosition, "> ")
                            End If
                        End If
                        iIndex = iCurrentPosition + 2 ' Increase index by 2 i.e. added char
                        ' Without the following end loop, if the replaced italic mark '>' is the last character,
                        ' the loop will never end.
                        If iIndex >= line.Length Then Exit Do
                    Loop
                End If

                ' linesWritten counts the lines written so far, so CRLF goes between lines and never
                ' after the last one.
                linesWritten = linesWritten + 1
                result &= line & IIf(linesWritten < total, Chr(13) & Chr(10), "")
            Next

            AddItalicSpace = result
        Catch ex As Exception
            ' Revert to what we had at start
            AddItalicSpace = szInput
        End Try
    End Function

    ''' <summary>
    ''' Turns each marker into a space and lets RemoveAllExtraSpaces trim and collapse the result,
    ''' so "&lt;Hi&gt; there" becomes " Hi  there" and then "Hi there".
    ''' </summary>
    Public Function RemoveItalicFlags(ByVal szInput As String) As String
        If Not (szInput.Contains("<")) AndAlso Not (szInput.Contains(">")) Then
            Return szInput
        End If

        Return RemoveAllExtraSpaces(szInput.Replace("<", " ").Replace(">", " "))
    End Function

    ''' <summary>
    ''' Target file for WriteText; it must be set before WriteText is called.
    ''' </summary>
    Public Property Filename() As String
        Get
            Return m_Filename
        End Get
        Set(ByVal value As String)
            m_Filename = value
        End Set
    End Property
    Private m_Filename As String

    Public Property ConvertToUTF8() As Boolean
        Get
            Return m_ConvertToUTF8
        End Get
        Set(ByVal value As Boolean)
            m_ConvertToUTF8 = value
        End Set
    End Property
    Private m_ConvertToUTF8 As Boolean

    ''' <summary>
    ''' Opens the file in append mode on each call and closes it again, so repeated calls add to the
    ''' end; StreamWriter writes the UTF-8 byte-order mark only when the file starts out empty.
    ''' </summary>
    Public Sub WriteText(ByVal text As String, ByVal writeLine As Boolean)
        Dim sw As New StreamWriter(m_Filename, True, System.Text.Encoding.UTF8)

        If writeLine = True Then
            sw.WriteLine(text)
        Else
            sw.Write(text)
        End If

        sw.Close()
    End Sub


    ''' <summary>
    ''' Writer shared by OpenWriter, Write, WriteLine and CloseWriter; it is Nothing until
    ''' OpenWriter runs, so that call has to come first.
    ''' </summary>
    Private streamWriter As StreamWriter

    ''' <summary>
    ''' Creates or overwrites fileName. Code page 0 selects Encoding.Default, and any other value
    ''' goes to GetEncoding, so the default 65001 gives UTF-8.
    ''' </summary>
    Public Sub OpenWriter(ByVal fileName As String, Optional ByVal encodingCodePage As Integer = 65001)
        Dim encoding As System.Text.Encoding

        If encodingCodePage = 0 Then
            encoding = System.Text.Encoding.Default
        Else
            encoding = System.Text.Encoding.GetEncoding(encodingCodePage)
        End If

        streamWriter = New StreamWriter(fileName, False, encoding)
    End Sub

    Public Sub WriteLine(Optional ByVal text As String = "")
        streamWriter.WriteLine(text)
    End Sub

    Public Sub Write(ByVal text As String)
        streamWriter.Write(text)
    End Sub

    ''' <summary>
    ''' Close flushes any pending text to the file. The field still holds the closed writer
    ''' afterwards, so Write and WriteLine need a new OpenWriter.
    ''' </summary>
    Public Sub CloseWriter()
        streamWriter.Close()
        streamWriter.Dispose()
    End Sub

    ''' <summary>
    ''' Classifies a file by its first two bytes: 1 for the UTF-16 little-endian mark, 3 for big
    ''' endian, 2 when the bytes begin the UTF-8 mark, and 0 otherwise. Only two bytes are compared,
    ''' and a file shorter than two bytes leaves zeros in BOM and gives 0.
    ''' </summary>
    Public Function GetTextFileEncoding(ByVal textFile As String) As Integer
        Dim BOM(1) As Byte

        Try
            Using RawStream As New FileStream(textFile, FileMode.Open, FileAccess.Read)
                RawStream.Read(BOM, 0, 2)
            End Using

            If BOM(0) = 255 And BOM(1) = 254 Then Return 1 ' Unicode
            If BOM(0) = 254 And BOM(1) = 255 Then Return 3 ' Unicode big endian
            If BOM(0) = 239 And BOM(1) = 187 Then Return 2     ' UTF-8
            Return 0            ' Default
        Catch ex As Exception
            ' Any failure opening or reading the file, such as a missing path, also gives 0.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' GetEncoding runs outside the Try, so an unknown code page throws to the caller, while any
    ''' read failure returns empty text. StreamReader still follows a byte-order mark in the file
    ''' over the encoding given.
    ''' </summary>
    Public Function GetFileContents(ByVal fileName As String, ByVal encodingCodePage As Integer) As String
        Dim encoding As System.Text.Encoding
        encoding = System.Text.Encoding.GetEncoding(encodingCodePage)

        Try
            Using streamReader As StreamReader = New StreamReader(fileName, encoding)
                Return streamReader.ReadToEnd()
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' StreamReader detects a byte-order mark only once it reads, so one Read is needed before
    ''' CurrentEncoding means anything. Without a mark it reports its default UTF-8, which gives
    ''' 65001.
    ''' </summary>
    Public Function GetFileEncoding(ByVal filePath As String) As Integer
        Using streamReader As StreamReader = New StreamReader(filePath, True)
            streamReader.Read()
            Return streamReader.CurrentEncoding.CodePage
        End Using
    End Function

    ''' <summary>
    ''' Matches DisplayName exactly and case-sensitively; with no match the function ends without a
    ''' Return and yields 0.
    ''' </summary>
    Public Function GetCodePageFromName(ByVal encodingName As String) As Integer
        Dim item As EncodingInfo
        For Each item In Encoding.GetEncodings()
            If item.DisplayName = encodingName Then
                Return item.CodePage
            End If
        Next
    End Function

    ''' <summary>
    ''' Reverse lookup in which the first entry with the code page wins; with no match the function
    ''' yields Nothing.
    ''' </summary>
    Public Function GetNameFromCodePage(ByVal codePage As Integer) As String
        Dim item As EncodingInfo
        For Each item In Encoding.GetEncodings()
            If item.CodePage = codePage Then
                Return item.DisplayName
            End If
        Next
    End Function

    ''' <summary>
    ''' Collects the display names of the available encodings, skipping any whose name contains
    ''' "IBM". The array starts with one slot and grows by one after each name is stored.
    ''' </summary>
    Public Function GetEncodings() As String()
        Dim myStrings(0) As String
        Dim j As Integer = 0
        Dim item As EncodingInfo
        For Each item In Encoding.GetEncodings()
            If Not item.DisplayName.Contains("IBM") Then
                myStrings(j) = item.DisplayName
                j = j + 1
                ReDim Preserve myStrings(j)
            End If
        Next
        Return myStrings
    End Function

    ''' <summary>
    ''' Record handed to COM clients for one subtitle, with every field marshalled as a BSTR. The
    ''' parsers below fill CueIn, CueOut and Text, and the timed-text ones also fill hAlign and
    ''' vAlign; cue times are kept as the raw attribute strings.
    ''' </summary>
    Public Structure SUBTITLE
        <MarshalAs(UnmanagedType.BStr)> Public CueIn As String
        <MarshalAs(UnmanagedType.BStr)> Public CueOut As String
        <MarshalAs(UnmanagedType.BStr)> Public Text As String
        <MarshalAs(UnmanagedType.BStr)> Public hAlign As String
        <MarshalAs(UnmanagedType.BStr)> Public vAlign As String
        <MarshalAs(UnmanagedType.BStr)> Public fullItalic As String
    End Structure

    ''' <summary>
    ''' Parses a timed-text XML file into one SUBTITLE per p element, in document order. If the load
    ''' fails, szError gets the message and Nothing is returned; otherwise szError is left as it
    ''' was. Styles and regions are read into arrays first, then each paragraph's region gives its
    ''' alignment and its spans give italic markers.
    ''' </summary>
    Public Function GetTTSubtitles(fileName As String, ByRef szError As String, Optional ByVal UseTT As Boolean = False) As SUBTITLE()
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Normalize()
        ' With XmlResolver set to Nothing, Load resolves no external DTDs or entities.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(fileName)
        Catch ex As Exception
            szError = ex.Message
            Return Nothing
        End Try

        ' Japanese and Netflix scripts don't contain the prefix "tt:" on the nodes
        ' Instead they use tags like "<style>", "<region>", "<p>" throughout the document
        If xmlDoc.DocumentElement.Name = "tt:tt" Or UseTT = True Then
            xmlDoc = Nothing
            Return GetAmazonTTSubtitles(fileName, szError)
        End If

        Dim StyleNodes As XmlNodeList = xmlDoc.GetElementsByTagName("style")
        ' Styles(i) matches StyleNodes(i). A style without xml:id keeps id Nothing, and a
        ' fontStyle other than normal or italic (compared in lowercase) leaves italic False.
        Dim Styles(StyleNodes.Count - 1) As theStyles
        For i As Integer = 0 To StyleNodes.Count - 1
            For Each xa As XmlAttribute In StyleNodes(i).Attributes
                If xa.Name = "xml:id" Then
                    Styles(i).id = xa.Value
                End If
                If xa.Name = "tts:fontStyle" Then
                    If xa.Value.ToLower = "normal" Then
                        Styles(i).italic = False
                    ElseIf xa.Value.ToLower = "italic" Then
                        Styles(i).italic = True
                    End If
                End If
            Next
        Next

        Dim RegionNodes As XmlNodeList = xmlDoc.GetElementsByTagName("region")
        ' Regions use the same pattern; textAlign is trimmed, and displayAlign is kept as written.
        Dim Regions(RegionNodes.Count - 1) As theRegions
        For i As Integer = 0 To RegionNodes.Count - 1
            For Each xa As XmlAttribute In RegionNodes(i).Attributes
                If xa.Name = "xml:id" Then
                    Regions(i).id = xa.Value
                End If
                If xa.Name = "tts:displayAlign" Then
                    Regions(i).displayAlign = xa.Value
                End If
                If xa.Name = "tts:textAlign" Then
                    Regions(i).textAlign = Trim(xa.Value)
                End If
            Next
        Next

        Dim SubtitleNodes As XmlNodeList = xmlDoc.GetElementsByTagName("p")
        ' The array is sized to the number of p elements and each p fills the next slot, so every
        ' entry gets filled; a missing begin or end leaves that cue as Nothing.
        Dim subtitles(SubtitleNodes.Count - 1) As SUBTITLE
        Dim subIndex As Integer = 0

        For Each xNode As XmlNode In SubtitleNodes
            Dim sb As New System.Text.StringBuilder

            If xNode.Attributes("begin") IsNot Nothing Then
                subtitles(subIndex).CueIn = xNode.Attributes("begin").InnerText
            End If
            If xNode.Attributes("end") IsNot Nothing Then
                subtitles(subIndex).CueOut = xNode.Attributes("end").InnerText
            End If

            ' With a region attribute, alignment comes from the matching region, or falls back to
            ' center and after when the id is unknown; without one the defaults are set directly.
            If xNode.Attributes("region") IsNot Nothing Then
                subtitles(subIndex).hAlign = GetTextAlign(xNode.Attributes("region").InnerText, Regions)
                subtitles(subIndex).vAlign = GetDisplayAlign(xNode.Attributes("region").InnerText, Regions)
            Else
                subtitles(subIndex).hAlign = "center"
                subtitles(subIndex).vAlign = "after"
            End If

            ' Ensure that there are always entries in the align fields
            If subtitles(subIndex).hAlign = "" Then subtitles(subIndex).hAlign = "center"
            ' Since = "" is also true for Nothing, a region that lacks tts:textAlign or
            ' tts:displayAlign gets the default as well.
            If subtitles(subIndex).vAlign = "" Then subtitles(subIndex).vAlign = "after"
            ' Children are matched by qualified name: br adds a line break, span goes to ReadSpan
            ' for italic markers, and anything else, text or element, adds its InnerText. For
            ' <p>Hi<br/><span tts:fontStyle="italic">there</span></p> the Text is "Hi", a newline,
            ' then "<there>".
            For Each aNode As XmlNode In xNode.ChildNodes
                Select Case aNode.Name
                    Case "br"
                        sb.AppendLine()
                    Case "span"
                        ReadSpan(sb, aNode, Styles)
                    Case Else
                        sb.Append(aNode.InnerText)
                End Select
            Next

            subtitles(subIndex).Text = sb.ToString
            subIndex += 1
        Next

        xmlDoc = Nothing
        Return subtitles
    End Function

    ''' <summary>
    ''' Also reached from GetTTSubtitles when the root is "tt:tt" or UseTT is set, in which case the
    ''' file is loaded a second time here.
    ''' </summary>
    Public Function GetAmazonTTSubtitles(fileName As String, ByRef szError As String) As SUBTITLE()
        Dim xmlDoc As New XmlDocument()
        xmlDoc.Normalize()
        xmlDoc.XmlResolver = Nothing

        Try
            xmlDoc.Load(fileName)
        Catch ex As Exception
            szError = ex.Message
            Return Nothing
        End Try

        ' Parses the same way as GetTTSubtitles, but every tag is looked up by its "tt:"-prefixed
        ' name; br and span children, here and in ReadSpan, are matched by their local name.
        Dim StyleNodes As XmlNodeList = xmlDoc.GetElementsByTagName("tt:style")
        Dim Styles(StyleNodes.Count - 1) As theStyles
        For i As Integer = 0 To StyleNodes.Count - 1
            For Each xa As XmlAttribute In StyleNodes(i).Attributes
                If xa.Name = "xml:id" Then
                    Styles(i).id = xa.Value
                End If
                If xa.Name = "tts:fontStyle" Then
                    If xa.Value.ToLower = "normal" Then
                        Styles(i).italic = False
                    ElseIf xa.Value.ToLower = "italic" Then
                        Styles(i).italic = True
                    End If
                End If
            Next
        Next

        Dim RegionNodes As XmlNodeList = xmlDoc.GetElementsByTagName("tt:region")
        Dim Regions(RegionNodes.Count - 1) As theRegions
        For i As Integer = 0 To RegionNodes.Count - 1
            For Each xa As XmlAttribute In RegionNodes(i).Attributes
                If xa.Name = "xml:id" Then
                    Regions(i).id = xa.Value
                End If
                If xa.Name = "tts:displayAlign" Then
                    Regions(i).displayAlign = xa.Value
                End If
                If xa.Name = "tts:textAlign" Then
                    Regions(i).textAlign = Trim(xa.Value)
                End If
            Next
        Next

        ' GetElementsByTagName compares qualified names, so only p elements written with the tt:
        ' prefix are found.
        Dim SubtitleNodes As XmlNodeList = xmlDoc.GetElementsByTagName("tt:p")
        Dim subtitles(SubtitleNodes.Count - 1) As SUBTITLE
        Dim subIndex As Integer = 0

        For Each xNode As XmlNode In SubtitleNodes
            Dim sb As New System.Text.StringBuilder

            If xNode.Attributes("begin") IsNot Nothing Then
                subtitles(subIndex).CueIn = xNode.Attributes("begin").InnerText
            End If
            If xNode.Attributes("end") IsNot Nothing Then
                subtitles(subIndex).CueOut = xNode.Attributes("end").InnerText
            End If

            If xNode.Attributes("region") IsNot Nothing Then
                subtitles(subIndex).hAlign = GetTextAlign(xNode.Attributes("region").InnerText, Regions)
                subtitles(subIndex).vAlign = GetDisplayAlign(xNode.Attributes("region").InnerText, Regions)
            Else
                subtitles(subIndex).hAlign = "center"
                subtitles(subIndex).vAlign = "after"
            End If
            ' Ensure that there are always entries in the align fields
            If subtitles(subIndex).hAlign = "" Then subtitles(subIndex).hAlign = "center"
            If subtitles(subIndex).vAlign = "" Then subtitles(subIndex).vAlign = "after"
            For Each aNode As XmlNode In xNode.ChildNodes
                Select Case aNode.LocalName
                    Case "br"
                        sb.AppendLine()
                    Case "span"
                        ReadSpan(sb, aNode, Styles)
                    Case Else
                        sb.Append(aNode.InnerText)
                End Select
            Next

            subtitles(subIndex).Text = sb.ToString
            subIndex += 1
        Next

        xmlDoc = Nothing
        Return subtitles
    End Function

    ''' <summary>
    ''' Appends a span's text to sb, wrapped in '&lt;' and '&gt;' when the span is italic. Italic
    ''' comes from a tts:fontStyle of exactly "italic" (case-sensitive here, unlike the style
    ''' parsing), or else from its style id. Nested spans recurse and add their own markers, so an
    ''' italic span holding "a" and an inner italic span "b" gives "&lt;a&lt;b&gt;&gt;".
    ''' </summary>
    Private Sub ReadSpan(ByRef sb As System.Text.StringBuilder, ByVal innerNode As XmlNode, ByVal styles() As theStyles)
        Dim hasItalic As Boolean = False
        Dim typeItalic As XmlNode
        Dim typeStyle As XmlNode

        If innerNode.Attributes IsNot Nothing Then
            typeItalic = innerNode.Attributes.GetNamedItem("tts:fontStyle")
            If typeItalic IsNot Nothing AndAlso typeItalic.Value = "italic" Then
                hasItalic = True
                sb.Append("<")
            End If
            typeStyle = innerNode.Attributes.GetNamedItem("style")
            If typeStyle IsNot Nothing AndAlso Not hasItalic Then
                ' A style id not among the loaded styles counts as not italic. A span already
                ' italic by its fontStyle keeps its one opening marker.
                hasItalic = GetStyleItalic(typeStyle.Value, styles)
                If hasItalic Then
                    sb.Append("<")
                End If
            End If
        End If

        ' A span with no children adds only its InnerText, which for an empty element is empty
        ' text, between any markers.
        If innerNode.HasChildNodes Then
            For Each aNode As XmlNode In innerNode.ChildNodes
                Select Case aNode.LocalName
                    Case "br"
                        sb.AppendLine()
                    Case "span"
                        ReadSpan(sb, aNode, styles)
                    Case Else
                        sb.Append(aNode.InnerText)
                End Select
            Next
        Else
            sb.Append(innerNode.InnerText)
        End If

        If hasItalic = True Then
            sb.Append(">")
        End If
    End Sub

    ''' <summary>
    ''' Linear search by region id in which the first region with that id wins; an unknown id gives
    ''' "after". A region found without tts:displayAlign returns Nothing, which the callers replace
    ''' with the default.
    ''' </summary>
    Private Function GetDisplayAlign(ByVal id As String, ByVal reg() As theRegions) As String
        For i As Integer = 0 To reg.Length - 1
            If reg(i).id = id Then
                Return reg(i).displayAlign
            End If
        Next
        Return "after" ' if nothing found
    End Function

    ''' <summary>
    ''' The same lookup for horizontal alignment, falling back to "center" for an unknown id.
    ''' </summary>
    Private Function GetTextAlign(ByVal id As String, ByVal reg() As theRegions) As String
        For i As Integer = 0 To reg.Length - 1
            If reg(i).id = id Then
                Return reg(i).textAlign
            End If
        Next
        Return "center"
    End Function

    ''' <summary>
    ''' The first style with the id decides; an unknown id counts as not italic.
    ''' </summary>
    Private Function GetStyleItalic(ByVal id As String, ByVal styles() As theStyles) As Boolean
        For i As Integer = 0 To styles.Length - 1
            If styles(i).id = id Then
                Return styles(i).italic
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Parses a subtitle XML file whose root has Layout/LayoutItem and Subtitle/SubtitleItem
    ''' children. A layout item with FontItalic "1" marks that layout as italic, and a subtitle's
    ''' layoutindex picks its layout by position in that list. If the load fails, szError gets the
    ''' message and Nothing is returned.
    ''' </summary>
    Public Function GetTMPGSubtitles(fileName As String, ByRef szError As String) As SUBTITLE()

        Dim xmlDoc As New XmlDocument()
        xmlDoc.Normalize()
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.Load(fileName)
        Catch ex As Exception
            szError = ex.Message()
            Return Nothing
        End Try
        Dim checkItalics As New List(Of Boolean)
        For Each xNode As XmlNode In xmlDoc.DocumentElement.SelectNodes("Layout/LayoutItem")
            Dim fontItalic As XmlNode = xNode.SelectSingleNode("FontItalic")
            If fontItalic IsNot Nothing AndAlso fontItalic.InnerText = "1" Then
                checkItalics.Add(True)
            Else
                checkItalics.Add(False)
            End If
        Next
        Dim SubtitleNodes As XmlNodeList = xmlDoc.GetElementsByTagName("SubtitleItem")
        ' The array is sized from every SubtitleItem in the document, while the loop below fills
        ' entries only for the items directly under Subtitle.
        Dim subtitles(SubtitleNodes.Count - 1) As SUBTITLE
        Dim i As Integer = 0
        ' prevIn, prevOut and italicCheck carry over from item to item, so an item without
        ' starttime, endtime or a parsable layoutindex keeps the previous item's values.
        Dim prevIn As String = ""
        Dim prevOut As String = ""
        Dim italicCheck As Boolean = False
        For Each xNode As XmlNode In xmlDoc.DocumentElement.SelectNodes("Subtitle/SubtitleItem")
            Dim fullText As New StringBuilder()
            For Each tNode As XmlNode In xNode.SelectSingleNode("Text").ChildNodes
                Dim layoutIndex As Integer
                If xNode.Attributes("layoutindex") IsNot Nothing Then
                    If Int32.TryParse(xNode.Attributes("layoutindex").InnerText, layoutIndex) Then
                        ' An index outside the layout list counts as not italic.
                        If layoutIndex >= 0 AndAlso layoutIndex < checkItalics.Count AndAlso checkItalics(layoutIndex) = True Then
                            italicCheck = True
                        Else
                            italicCheck = False
                        End If
                    End If
                End If
                ' Each text child is trimmed and wrapped on its own, so an italic item holding
                ' "Hi", br, "there" gives "<Hi>", a newline, "<there>".
                Select Case tNode.Name
                    Case "br"
                        fullText.AppendLine()
                    Case Else
                        If italicCheck = False Then
                            fullText.Append(tNode.InnerText.Trim())
                        Else
                            fullText.Append("<" & tNode.InnerText.Trim() & ">")
                        End If
                End Select
                ' The times are read inside the child loop, so an item whose Text has no children
                ' also keeps the previous item's times.
                If xNode.Attributes("starttime") IsNot Nothing Then
                    prevIn = (xNode.Attributes("starttime").InnerText)
                End If
                If xNode.Attributes("endtime") IsNot Nothing Then
                    prevOut = (xNode.Attributes("endtime").InnerText)
                End If
            Next
            subtitles(i).CueIn = prevIn
            subtitles(i).CueOut = prevOut
            subtitles(i).Text = fullText.ToString
            i += 1

        Next
        Return subtitles
    End Function

    ''' <summary>
    ''' Stores the root and age in the fields that OldFoldersExist reads, then returns how many
    ''' direct subfolders are older than numDays.
    ''' </summary>
    Public Function CheckOldBackups(ByVal root As String, ByVal numDays As Integer) As Integer
        m_backupRootFolder = root
        m_numDays = numDays
        Return OldFoldersExist()
    End Function

    ''' <summary>
    ''' Stores the same fields, starts DeleteOldFolders as a task kept in tsk, and returns at once
    ''' while deletion goes on in the background.
    ''' </summary>
    Public Sub DeleteOldBackups(ByVal root As String, ByVal numDays As Integer)
        m_backupRootFolder = root
        m_numDays = numDays
        ' LongRunning hints to the scheduler that the work should get its own thread instead of a
        ' pool thread.
        tsk = New Task(AddressOf DeleteOldFolders, TaskCreationOptions.LongRunning)
        tsk.Start()
    End Sub

    Private tsk As Task
    Private m_backupRootFolder As String
    Private m_numDays As Integer

    ''' <summary>
    ''' Age runs from today's midnight back to each direct subfolder's LastWriteTime and counts only
    ''' when strictly greater than numDays. With numDays 30, a folder last written 31 days ago at
    ''' 10:00 is 30 days 14 hours old and counts; one written 30 days ago at 09:00 is 29 days 15
    ''' hours old and does not.
    ''' </summary>
    Private Function OldFoldersExist() As Integer
        Dim backupFolder As DirectoryInfo = Nothing
        Dim dt As Date = Nothing
        Dim dateNow As Date = Today.Date
        Dim maxDelta As TimeSpan = TimeSpan.FromDays(m_numDays)
        Dim delta As TimeSpan
        Dim iCount As Integer = 0

        Try
            For Each folder As String In Directory.GetDirectories(m_backupRootFolder)
                backupFolder = New DirectoryInfo(folder)
                dt = backupFolder.LastWriteTime
                delta = dateNow - dt
                If delta > maxDelta Then
                    iCount += 1
                End If
            Next
        Catch ex As Exception
        End Try

        ' Any error, such as a missing root, is swallowed, and the count reached so far is
        ' returned.
        Return iCount
    End Function

    ''' <summary>
    ''' Applies the same age rule as OldFoldersExist and deletes each matching folder with
    ''' everything inside it. There is no error handling, so the first failure ends the task, which
    ''' then holds the exception.
    ''' </summary>
    Private Sub DeleteOldFolders()
        Dim backupFolder As DirectoryInfo = Nothing
        Dim dt As Date = Nothing
        Dim dateNow As Date = Today.Date
        Dim maxDelta As TimeSpan = TimeSpan.FromDays(m_numDays)
        Dim delta As TimeSpan

        For Each folder As String In Directory.GetDirectories(m_backupRootFolder)
            backupFolder = New DirectoryInfo(folder)
            dt = backupFolder.LastWriteTime
            delta = dateNow - dt
            If delta > maxDelta Then
                backupFolder.Delete(True)
            End If
        Next
    End Sub

#Region "Shortcut Properties"

    Public ReadOnly Property ShortcutCount() As Integer
        Get
            Return shortcutList.Count
        End Get
    End Property

    ''' <summary>
    ''' Builds the display text in the fixed order Ctrl+, Shift+, Alt+, then the key's Keys enum
    ''' name: Ctrl with key 70 gives "Ctrl+F", and key 0 gives "None". Key 16777216 is shown as
    ''' "Enter (numpad)". An index outside the list throws from the List indexer.
    ''' </summary>
    Public ReadOnly Property ShortCutAsString(ByVal index As Integer) As String
        Get
            Dim strRes As New StringBuilder

            If shortcutList(index).Ctrl Then
                strRes.Append("Ctrl+")
            End If

            If shortcutList(index).Shift Then
                strRes.Append("Shift+")
            End If

            If shortcutList(index).Alt Then
                strRes.Append("Alt+")
            End If

            If shortcutList(index).Key = 16777216 Then
                strRes.Append("Enter (numpad)")
            Else
                ' Enum.GetName returns Nothing for a value that has no Keys name, and appending
                ' Nothing adds no text, which leaves only the modifier prefixes.
                strRes.Append([Enum].GetName(GetType(Windows.Forms.Keys), CType(shortcutList(index).Key, Windows.Forms.Keys)))
            End If

            Return strRes.ToString
        End Get
    End Property

    Public ReadOnly Property ShortCutAction(ByVal index As Integer) As String
        Get
            Return shortcutList(index).Action
        End Get
    End Property

    Public ReadOnly Property ShortCutAssigned(ByVal index As Integer) As Boolean
        Get
            Return shortcutList(index).Assigned
        End Get
    End Property

    ''' <summary>
    ''' One entry of the shortcut list saved with XmlSerializer; each property becomes an element
    ''' with the given name, so Ctrl is written as Control. KeyName holds the key text set by
    ''' AddShortcutKey or SetShortcutKey.
    ''' </summary>
    <Serializable()> _
    Public Class Shortcut
        <XmlElement("Control")> Public Property Ctrl As Boolean
        <XmlElement("Shift")> Public Property Shift As Boolean
        <XmlElement("Alt")> Public Property Alt As Boolean
        <XmlElement("Key")> Public Property Key As Integer
        <XmlElement("Action")> Public Property Action As String
        <XmlElement("KeyName")> Public Property KeyName As String
        <XmlElement("Assigned")> Public Property Assigned As Boolean
    End Class

#End Region

#Region "Shortcut Methods"


    ''' <summary>
    ''' Shortcut XML file under the user's roaming application-data folder, used by
    ''' InitShortcutFile, OpenShortcutFile and SaveShortcutFile.
    ''' </summary>
    Private shortcutFile As String = [Environment].GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\SolleLin\Spot\shortcuts.xml"
    ''' <summary>
    ''' The working list that every shortcut member reads and edits; backupShortcutList holds the
    ''' copy taken by BackupList.
    ''' </summary>
    Private shortcutList As New List(Of Shortcut)
    Private backupShortcutList As New List(Of Shortcut)

    ''' <summary>
    ''' Must run before the shortcut lookups. When no file exists yet, the defaults are built and
    ''' saved, and in either case the file is then read back into shortcutList.
    ''' </summary>
    Public Sub InitShortcutFile()
        If System.IO.File.Exists(shortcutFile) = False Then CreateDefaultShortcutFile()

        OpenShortcutFile()
    End Sub

    ''' <summary>
    ''' Replaces shortcutList with the deserialized file; on any failure it returns False and keeps
    ''' the current list, and InitShortcutFile ignores that result.
    ''' </summary>
    Private Function OpenShortcutFile() As Boolean
        Try
            Using reader As New StreamReader(shortcutFile)
                Dim serializer As New XmlSerializer(GetType(List(Of Shortcut)))
                shortcutList = CType(serializer.Deserialize(reader), List(Of Shortcut))
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on Action in which the first match wins, with -1 when there is
    ''' none.
    ''' </summary>
    Public Function IndexFromAction(ByVal action As String) As Integer
        For i As Integer = 0 To shortcutList.Count - 1
            If shortcutList(i).Action = action Then Return i
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Appends without checking for an existing action or key combination. KeyName is the Keys enum
    ''' name of key, and assigned defaults to False, which keeps the entry out of ShortcutGetAction.
    ''' </summary>
    Public Sub AddShortcutKey(ByVal ctrl As Boolean, ByVal shift As Boolean, ByVal alt As Boolean, ByVal key As Integer, ByVal action As String, Optional ByVal assigned As Boolean = False)
        Dim item = New Shortcut
        item.Ctrl = ctrl
        item.Shift = shift
        item.Alt = alt
        item.Key = key
        item.Action = action
        item.Assigned = assigned
        item.KeyName = [Enum].GetName(GetType(Windows.Forms.Keys), CType(key, Windows.Forms.Keys))
        shortcutList.Add(item)
    End Sub

    ''' <summary>
    ''' Edits the entry in place and leaves Action as it is. Key 16777216 is named "Enter (numpad)",
    ''' as in ShortCutAsString, and other keys get their Keys enum name.
    ''' </summary>
    Public Sub SetShortcutKey(ByVal index As Integer, ByVal ctrl As Boolean, ByVal shift As Boolean, ByVal alt As Boolean, ByVal key As Integer, ByVal assigned As Boolean)
        shortcutList(index).Ctrl = ctrl
        shortcutList(index).Shift = shift
        shortcutList(index).Alt = alt
        shortcutList(index).Key = key
        shortcutList(index).Assigned = assigned
        If key = 16777216 Then
            shortcutList(index).KeyName = "Enter (numpad)"
        Else
            shortcutList(index).KeyName = [Enum].GetName(GetType(Windows.Forms.Keys), CType(key, Windows.Forms.Keys))
        End If

    End Sub

    ''' <summary>
    ''' Overwrites the file with the whole current list as XML; StreamWriter does not create the
    ''' folder, so the folder has to exist already.
    ''' </summary>
    Public Sub SaveShortcutFile()
        Using writer As New StreamWriter(shortcutFile)
            Dim serializer As New XmlSerializer(GetType(List(Of Shortcut)))
            serializer.Serialize(writer, shortcutList)
        End Using
    End Sub

    ''' <summary>
    ''' Finds the action bound to a key combination. Only entries marked Assigned can match, the
    ''' first match in list order wins, and Nothing is returned when none matches.
    ''' </summary>
    Public Function ShortcutGetAction(ByVal ctrl As Boolean, ByVal shift As Boolean, ByVal alt As Boolean, ByVal key As Integer) As String
        For i As Integer = 0 To shortcutList.Count - 1
            If shortcutList(i).Ctrl = ctrl AndAlso shortcutList(i).Shift = shift AndAlso shortcutList(i).Alt = alt AndAlso
               shortcutList(i).Key = key AndAlso shortcutList(i).Assigned = True Then
                Return shortcutList(i).Action
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the index of the first entry with the same four key fields, assigned or not, or -1
    ''' when there is none; that index can belong to the very action being edited.
    ''' </summary>
    Public Function CheckForDuplicates(ByVal action As String, ByVal ctrl As Boolean, ByVal shift As Boolean, ByVal alt As Boolean, ByVal key As Integer) As Integer
        For i As Integer = 0 To shortcutList.Count - 1
            If shortcutList(i).Ctrl = ctrl AndAlso shortcutList(i).Shift = shift AndAlso shortcutList(i).Alt = alt AndAlso
               shortcutList(i).Key = key Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Fills shortcutList with the default bindings and saves them. Every entry here is added with
    ''' assigned False, so none of them answers ShortcutGetAction until SetShortcutKey assigns it;
    ''' the four entries with key 0 and no modifiers share one combination.
    ''' </summary>
    Private Sub CreateDefaultShortcutFile()
        AddShortcutKey(False, False, True, 107, "Cues.Quick Offset") 'Alt+Numpad Plus (+)
        AddShortcutKey(True, False, False, 87, "Edit.Add Word to AutoReplace") 'Ctrl+W
        AddShortcutKey(True, False, False, 70, "Edit.Find") 'Ctrl+F
        AddShortcutKey(False, False, False, 116, "Edit.Go To") 'F5
        AddShortcutKey(False, False, False, 0, "File.Append") 'None
        AddShortcutKey(False, False, False, 0, "File.Clean") 'None
        AddShortcutKey(True, False, False, 69, "File.Export") 'Ctrl+E
        AddShortcutKey(False, False, True, 122, "File.Import") 'Alt+F11
        AddShortcutKey(False, False, False, 0, "File.Multi-Format Export")
        AddShortcutKey(True, False, False, 78, "File.New") 'Ctrl+N
        AddShortcutKey(True, False, False, 79, "File.Open") 'Ctrl+O
        AddShortcutKey(False, False, False, 0, "File.Quick Batch Convert") 'None
        AddShortcutKey(False, False, True, 123, "File.Save As") 'ALt+F12
        AddShortcutKey(True, False, False, 83, "File.Save") 'Ctrl+S
        AddShortcutKey(False, False, False, 109, "In Time.Decrease") 'Numpad Minus (-)
        AddShortcutKey(False, False, False, 107, "In Time.Increase") 'Numpad Plus (+)
        AddShortcutKey(True, True, False, 122, "In Time.Lock In Time to Previous Out Time") 'Ctrl + Shift + F11
        AddShortcutKey(False, True, False, 122, "In Time.Lock Previous Out Time to In Time") 'Shift + F11
        AddShortcutKey(True, False, False, 122, "In Time.Recalculate") 'Ctrl+F11
        AddShortcutKey(True, False, False, 16777216, "In Time.Set and Lock Previous Out Time") 'Ctrl + Enter (numpad)
        AddShortcutKey(True, False, False, 97, "In Time.Set to Previous Shot Cut") 'Ctrl+Numpad 1
        AddShortcutKey(False, False, False, 122, "In Time.Set") 'F11
        AddShortcutKey(True, False, False, 109, "Out Time.Decrease") 'Ctrl+Numpad Minus (-)
        AddShortcutKey(True, False, False, 107, "Out Time.Increase") 'Ctrl+Numpad Plus (+)
        AddShortcutKey(False, True, False, 123, "Out Time.Lock Next In Time to Out Time") 'Shift+F12
        AddShortcutKey(True, True, False, 123, "Out Time.Lock Out Time to Next In Time") 'Ctrl+Shift+F12
        AddShortcutKey(True, False, False, 123, "Out Time.Recalculate") 'Ctrl+F12
        AddShortcutKey(True, False, False, 96, "Out Time.Set and Set Next In Cue") 'Ctrl + Numpad 0
        AddShortcutKey(True, False, False, 99, "Out Time.Set to Next Shot Cut") 'Ctrl+Numpad 3
        AddShortcutKey(False, False, False, 123, "Out Time.Set") 'F12
        AddShortcutKey(False, False, False, 113, "Subtitle.Align Left, Centre, Right") 'F2
        AddShortcutKey(True, False, False, 117, "Subtitle.Delete") 'Ctrl+F6
        AddShortcutKey(False, True, False, 116, "Subtitle.Insert After") 'Shift+F5
        AddShortcutKey(True, False, False, 116, "Subtitle.Insert Before") 'Ctrl+F5
        AddShortcutKey(True, False, False, 118, "Subtitle.Merge with Next") 'Ctrl+F7
        AddShortcutKey(False, True, False, 118, "Subtitle.Merge with Previous") 'Shift+F7
        AddShortcutKey(True, False, True, 51, "Subtitle.Position Bottom") 'Ctrl+Alt+Number 3
        AddShortcutKey(True, False, True, 50, "Subtitle.Position Middle") 'Ctrl+Alt+Number 2
        AddShortcutKey(True, False, True, 49, "Subtitle.Position Top") 'Ctrl+Alt+Number 1
        AddShortcutKey(True, False, True, 40, "Subtitle.Row Down") 'Ctrl+Alt+Down arrow
        AddShortcutKey(True, False, True, 38, "Subtitle.Row Up") 'Ctrl+Alt+Up arrow
        AddShortcutKey(True, False, False, 119, "Subtitle.Split") 'Ctrl+F8
        AddShortcutKey(True, False, False, 188, "Text.Insert Comma at End") 'Ctrl+Comma (,)
        AddShortcutKey(True, False, False, 190, "Text.Insert Full stop at End") 'Ctrl+Period (.)
        AddShortcutKey(True, False, False, 220, "Text.Insert Music Symbol") 'Ctrl+Back slash (\)
        AddShortcutKey(True, True, False, 115, "Text.Insert Round Brackets") 'Ctrl+Shift+F4
        AddShortcutKey(True, False, True, 190, "Text.Insert Smart Ellipsis at End") 'Ctrl+Alt+Period (.)
        AddShortcutKey(False, False, True, 190, "Text.Insert Smart Ellipsis") 'Alt+Period (.)
        AddShortcutKey(False, True, True, 115, "Text.Insert Square Brackets") 'Shift+Alt+F4 
        AddShortcutKey(False, False, True, 73, "Text.Remove All Italics") 'Alt+I
        AddShortcutKey(True, False, False, 111, "Timeline.Resize") 'Ctrl+Numpad Slash (/)
        AddShortcutKey(False, False, False, 19, "Timeline.Update Subtitles") 'Pause Break
        AddShortcutKey(True, False, True, 107, "Timeline.Zoom In") 'Ctrl+Alt+Numpad Plus (+)
        AddShortcutKey(True, False, True, 109, "Timeline.Zoom Out") 'Ctrl+Alt+Numpad Minus (-)
        AddShortcutKey(False, False, False, 100, "Video.Frame Back") 'Numpad 4
        AddShortcutKey(False, False, False, 102, "Video.Frame Forward") 'Numpad 6
        AddShortcutKey(False, False, False, 16777216, "Video.Go To In Time") 'Enter (numpad)
        AddShortcutKey(False, False, False, 99, "Video.Go To Next Shot Cut") 'Numpad 3
        AddShortcutKey(False, False, False, 96, "Video.Go To Out Time") 'Numpad 0
        AddShortcutKey(False, False, False, 97, "Video.Go To Previous Shot Cut") 'Numpad 1
        AddShortcutKey(True, False, False, 100, "Video.Jump Back Half a Second") 'Ctrl+Numpad 4
        AddShortcutKey(False, False, False, 103, "Video.Jump Back") 'Numpad 7
        AddShortcutKey(True, False, False, 102, "Video.Jump Forward Half a Second") 'Ctrl+Numpad 6
        AddShortcutKey(False, False, False, 105, "Video.Jump Forward") 'Numpad 9
        AddShortcutKey(False, False, False, 101, "Video.Play/Pause") 'Numpad 5
        AddShortcutKey(False, False, False, 98, "Video.Replay Sequence") 'Numpad 2
        AddShortcutKey(False, False, False, 104, "Video.Replay") 'Numpad 8
        AddShortcutKey(True, False, False, 81, "View.Quick View") 'Ctrl+Q
        SaveShortcutFile()
    End Sub

    ''' <summary>
    ''' Copies every entry into a new Shortcut object, so later SetShortcutKey edits to shortcutList
    ''' do not reach the backup.
    ''' </summary>
    Public Sub BackupList()
        backupShortcutList = shortcutList.ConvertAll(Function(s) New Shortcut With {.Ctrl = s.Ctrl, .Shift = s.Shift, .Alt = s.Alt, .Key = s.Key, .Action = s.Action, .KeyName = s.KeyName, .Assigned = s.Assigned})
    End Sub

    ''' <summary>
    ''' Puts the backup list itself back, not a copy: afterwards both fields refer to the same list
    ''' and objects, so any edit also changes the backup until BackupList runs again.
    ''' </summary>
    Public Sub RestoreList()
        shortcutList = backupShortcutList
    End Sub

    ''' <summary>
    ''' Region data read from timed-text files; a field whose attribute is absent stays Nothing.
    ''' </summary>
    Private Structure theRegions
        Public id As String
        Public textAlign As String
        Public displayAlign As String
    End Structure

    ''' <summary>
    ''' Style data read from timed-text files; italic stays False unless the style's fontStyle says
    ''' italic.
    ''' </summary>
    Private Structure theStyles
        Public id As String
        Public italic As Boolean
        Public textAlign As Integer
    End Structure
#End Region

#End Region

End Class
