Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports Controls
Imports W = iClassLibrary.icom_Win

''' <summary>iClassLibrary's text, number, date, ini-file and control helpers (icom_Win's Shared helpers), and the controls of Controls.</summary>
Public Class LibraryTests

    ''' <summary>
    ''' Exercises iClassLibrary's icom_Win Shared helpers and the ButtonExi and TextBoxEx controls.
    ''' There is one plain example per job, then tests that pin down edges, branches and error
    ''' paths. Private helpers build the inputs: Shift_JIS ini files, full-width digits, a form for
    ''' the by-name lookups, a button whose protected handlers can be raised, and a ja-JP culture
    ''' wrapper. Some helpers share state: iKin works on the Kins array, and Mk_Gen is called before
    ''' Gen is read, so call order within a test matters. SJis is used both to write and to read
    ''' back every ini file here.
    ''' </summary>
    Private Shared ReadOnly SJis As Encoding = Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' Shifts each character of the decimal text up by &amp;HFEE0, which moves ASCII digits into
    ''' the full-width block: 12 becomes "１２". There is no zero padding, so 9 gives "９".
    ''' </summary>
    Private Shared Function Wide(ByVal n As Integer) As String
        Return String.Concat(n.ToString().Select(Function(c) ChrW(AscW(c) + &HFEE0)))
    End Function

    ''' <summary>
    ''' Writes the lines, joined and ended by CRLF, in Shift_JIS to a uniquely named temp .ini file.
    ''' The caller deletes the file.
    ''' </summary>
    Private Shared Function IniFile(ByVal ParamArray lines() As String) As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "lib-" & Guid.NewGuid.ToString("N") & ".ini")
        File.WriteAllText(strPath, String.Join(vbCrLf, lines) & vbCrLf, SJis)
        Return strPath
    End Function

    ''' <summary>
    ''' Name1, Name2 and Name4 leave a gap at Name3. Mixed1 is a TextBox and Mixed2 is a Label, so
    ''' the two cannot share one TextBox array.
    ''' </summary>
    Private Class NamedForm : Inherits Form
        Public Name1 As New TextBox, Name4 As New TextBox, Mixed1 As New TextBox
        Friend WithEvents Name2 As New TextBox   ' a WithEvents field is found as a property
        Friend WithEvents Mixed2 As New Label
    End Class
    ''' <summary>
    ''' Declares nothing, so a lookup on it succeeds only if it reaches NamedForm's fields. The
    ''' tests show FindControlByFieldName does not.
    ''' </summary>
    Private Class SubForm : Inherits NamedForm : End Class

    ''' <summary>
    ''' The Finally restores the previous culture even when f throws, so later tests are not run
    ''' under ja-JP.
    ''' </summary>
    Private Shared Function InJapanese(ByVal f As Func(Of Double)) As Double
        Dim ci As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("ja-JP")
            Return f()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ci
        End Try
    End Function

    ''' <summary>
    ''' Raises ButtonExi's protected focus and mouse handlers directly, so colours change without
    ''' real focus or a mouse. Any unknown name falls to OnMouseLeave.
    ''' </summary>
    Private Class TestButton : Inherits ButtonExi
        Public Sub Fire(ByVal strEvent As String)
            Select Case strEvent
                Case "Got" : OnGotFocus(EventArgs.Empty)
                Case "Lost" : OnLostFocus(EventArgs.Empty)
                Case "Move" : OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, 1, 1, 0))
                Case Else : OnMouseLeave(EventArgs.Empty)
            End Select
        End Sub
    End Class

    ' ---- one example per job ----
    <Fact>
    Public Sub TextHelpers()
        Assert.Equal("ab", W.iLeft("abcde", 2))
        Assert.Equal("de", W.iRight("abcde", 2))
        ' The field number is 1-based: field 2 of "a,b,c" is "b".
        Assert.Equal("b", W.BwCut("a,b,c", ",", 2))
        Assert.Equal("x", W.iTrim("  x "))
        Assert.Equal("000", W.iString(3, "0"))
        ' The quote is doubled for SQL, and the upper bound appends Chr(255), so every key
        ' starting with A'B falls between the two bounds.
        Assert.Equal("c_key>='A''B' and c_key<='A''B" & Chr(255) & "'", W.keylike("c_key", "A'B"))
        Assert.Equal(2, W.StrCount("a,b,c", ","))
        ' "あ" counts as 2 and "A" as 1, giving 3.
        Assert.Equal(3, W.iLenB2("あA"))
        Assert.Equal("7", W.Sint(" 007"))
        Assert.Equal(12, W.Zn("12"))
        Assert.True(W.iIsNull("  "))
        ' Trims the text and left-pads it with the fill character to MaxLength, so "12" with
        ' MaxLength 5 gives "00012".
        Assert.Equal("00012", W.Figure(New TextBox With {.MaxLength = 5, .Text = " 12 "}, "0"))
    End Sub

    <Fact>
    Public Sub NumberHelpers()
        Assert.Equal("二十三", W.KanNo("23"))
        ' iKin reads its amount from Kins(0) and fills the rest of the array in place, so Kins(0)
        ' must be set first, and it keeps its value.
        W.Kins(0) = 16789
        W.iKin()
        Assert.Equal(New Integer() {16789, 4, 1, 3, 1, 2, 1, 1, 1, 1}, W.Kins)
        Assert.Equal(11, W.iDec("B"))
        Assert.Equal("999", W.iDec2("0TJ", 0))
        Assert.Equal("0TJ", W.iDec2("999", 1))
        Assert.Equal("AB", W.Xls_Yoko(28))
        Assert.Equal(3, W.iRound(2.5))
    End Sub

    <Fact>
    Public Sub DateTimeHelpers()
        Dim t As Date, s As String
        Do
            t = Date.Now : s = W.TimeNow("S", 1)
        Loop While Date.Now.ToString("HHmmss") <> t.ToString("HHmmss")  ' retried if the second moved
        Assert.Equal(t.ToString("HHmmss"), s)
        Assert.Equal("09:30:00", W.FD_Time("0930", "S:"))
        ' Counts whole years: on 2024/04/01 someone born 1989/08/23 is 34, because their August
        ' birthday has not yet come.
        Assert.Equal(34, W.gAge("20240401", "19890823"))
        W.Mk_Gen()
        Assert.Equal("1989/01/08", W.Gen(1, 4))
        ' The Shōwa date S64/8/23 is 1989, and "S" writes it as yyyyMMdd.
        Assert.Equal("19890823", W.Day_Conv("S64/8/23", "S"))
        Assert.Equal("水", W.day_of_the_week("H010823"))
        ' iDateDiff reads the day from CStr(date), which ends in the day in a yyyy/MM/dd culture such as ja-JP
        Assert.Equal(1.15, InJapanese(Function() W.iDateDiff(#1/31/2024#, #3/15/2024#)), 10)
    End Sub

    <Fact>
    Public Sub IniFiles()
        Dim f As String = IniFile("Key=old", "名前:山田")
        ' Rewrites the value of an existing key in place, and INF_Get reads it back.
        W.INF_Put(f, "Key", "new")
        Assert.Equal("new", W.INF_Get(f, "Key"))
        ' The third argument is the separator, here a colon instead of =.
        Assert.Equal("山田", W.INF_Get2(f, "名前", ":"))
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub ControlsByNameAndLabelPaint()
        Dim fm As New NamedForm
        Dim arr As TextBox() = W.GetControlArrayByName(fm, "Name")   ' Name3 is missing, so Name4 is not reached
        ' Name2 is a WithEvents field but is still collected, in numeric order after Name1.
        Assert.Equal(New TextBox() {fm.Name1, fm.Name2}, arr)
        Assert.Same(fm.Name4, W.FindControlByFieldName(fm, "Name4"))
        Dim lbl As New Label With {.Size = New Size(20, 10)}
        Using bmp As New Bitmap(20, 10), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Red)
            ' The surface is painted red first so untouched pixels show. The light colour lies
            ' along y=1 (out to x=19) and x=1, the dark colour along x=19 and y=9, and (0,0) stays
            ' red.
            W.Label_Paint(lbl, lbl, New PaintEventArgs(g, New Rectangle(0, 0, 20, 10)))
            Dim light As Integer = SystemColors.ControlLightLight.ToArgb, dark As Integer = SystemColors.ControlDarkDark.ToArgb
            Assert.Equal({Color.Red.ToArgb, light, light, light, dark, dark, dark},
                         {bmp.GetPixel(0, 0).ToArgb, bmp.GetPixel(10, 1).ToArgb, bmp.GetPixel(1, 5).ToArgb, bmp.GetPixel(19, 1).ToArgb,
                          bmp.GetPixel(19, 5).ToArgb, bmp.GetPixel(10, 9).ToArgb, bmp.GetPixel(19, 9).ToArgb})
        End Using
    End Sub

    <Fact>
    Public Sub ButtonExi_FocusAndHoverColours()
        ' Got and Move set BackColorFocusOn, while Leave and Lost set BackColorFocusOff. Each
        ' event replaces the last colour, whatever the real focus is.
        Dim b As New TestButton With {.BackColorFocusOn = Color.Yellow, .BackColorFocusOff = Color.Gray}
        b.Fire("Got") : Assert.Equal(Color.Yellow, b.BackColor)
        b.Fire("Leave") : Assert.Equal(Color.Gray, b.BackColor)   ' even though it still has focus
        b.Fire("Move") : Assert.Equal(Color.Yellow, b.BackColor)
        b.Fire("Lost") : Assert.Equal(Color.Gray, b.BackColor)
        ' The designer writes a colour into the form's code only when it differs from the starting SystemColors.Control.
        Dim props As ComponentModel.PropertyDescriptorCollection = ComponentModel.TypeDescriptor.GetProperties(b)
        ' Each property is checked on its own, so a serialization rule on one cannot hide a
        ' missing rule on the other.
        For Each strName As String In {"BackColorFocusOn", "BackColorFocusOff"}
            props(strName).SetValue(b, SystemColors.Window) : Assert.True(props(strName).ShouldSerializeValue(b))
            props(strName).SetValue(b, SystemColors.Control) : Assert.False(props(strName).ShouldSerializeValue(b))
        Next
    End Sub

    <Fact>
    Public Sub TextBoxEx_FocusColour()
        ' The second box o gives focus somewhere to go, and the form must be shown before Focus
        ' takes effect.
        Using fm As New Form, t As New TextBoxEx With {.BackColor = Color.LightBlue, .BackColorFocusOn = Color.Yellow}, o As New TextBox With {.Top = 40}
            fm.Controls.AddRange({t, o})
            fm.Show()
            t.Focus()
            Assert.True(WaitFor(Function() t.Focused, 5))
            Assert.Equal(Color.Yellow, t.BackColor)
            t.BackColor = Color.Red                     ' changed while focused: the saved colour wins
            o.Focus()
            Assert.True(WaitFor(Function() o.Focused, 5))
            ' On leaving, the box restores the colour it saved on entry, LightBlue, not the Red
            ' set while it was focused.
            Assert.Equal(Color.LightBlue, t.BackColor)
        End Using
    End Sub

    ' ---- rules, branches and error paths ----
    <Fact>
    Public Sub TextHelpers_EdgesAndQuirks()
        ' Nothing, a negative count and an over-long count all give "" or the whole text instead
        ' of throwing.
        Assert.Equal({"", "", "abc"}, {W.iLeft(Nothing, 2), W.iRight("abc", -1), W.iLeft("abc", 9)})
        Assert.Equal("", W.BwCut("a,b", ",", 3))
        ' Nothing gives a single space, not "".
        Assert.Equal(" ", W.iTrim(Nothing))
        Assert.Equal("ab", W.iString(0, "ab"))                  ' zero copies give the text itself
        Assert.Equal(0, W.StrCount("abab", "ab"))               ' compares one character at a time
        Dim s As String = "a,b,c"
        ' With 2 and 3 this overload counts only the second comma and rewrites it to ";" in s. s
        ' is changed, so the string must be passed ByRef.
        Assert.Equal(1, W.StrCount(s, ",", ";", 2, 3))
        Assert.Equal("a,b;c", s)
        Assert.Equal({"abc", "0", "2"}, {W.Sint("abc"), CStr(W.Zn("x")), CStr(W.Zn(2.5))})   ' Zn rounds halves to even
        Assert.Equal({True, False}, {W.iIsNull(Nothing), W.iIsNull(" a")})
        ' Whitespace-only text gives "" rather than a row of fill characters.
        Assert.Equal("", W.Figure(New TextBox With {.MaxLength = 5, .Text = "  "}, "0"))
    End Sub

    <Fact>
    Public Sub KanNo_DropsOnesAndZerosByPlace()
        ' 一 is dropped before 十 and 千 but kept before 万. Zero digits write nothing, except a lone
        ' 0, which gives 零. Empty input gives "".
        Assert.Equal({"十", "零", "一万", "千二十一", ""}, {W.KanNo("10"), W.KanNo("0"), W.KanNo("10000"), W.KanNo("1021"), W.KanNo("")})
    End Sub

    <Fact>
    Public Sub NumberHelpers_Branches()
        Assert.Equal({2, -2, -4}, {W.iRound(2.49), W.iRound(-2.5), W.iRound(-3.5)})
        Assert.Equal({9, 0}, {W.iDec("9"), W.iDec("a")})
        Assert.Throws(Of InvalidCastException)(Function() W.iDec(""))  ' "" sorts below "9"
        ' Direction 0 reads full-width characters like ASCII; direction 1 gives Nothing, not "",
        ' for "1000".
        Assert.Equal({"42874", "999", Nothing}, {W.iDec2("ZZZ", 0), W.iDec2("０ＴＪ", 0), W.iDec2("1000", 1)})
        ' Base 26 with no zero digit: 27 gives AA, 53 (2×26+1) gives BA, 702 (26×26+26) gives ZZ,
        ' and 0 gives "".
        Assert.Equal({"", "Z", "AA", "BA", "ZZ"}, {W.Xls_Yoko(0), W.Xls_Yoko(26), W.Xls_Yoko(27), W.Xls_Yoko(53), W.Xls_Yoko(702)})
    End Sub

    <Fact>
    Public Sub TimeHelpers_OtherForms()
        Dim t As Date, s1, s2 As String
        Do
            t = Date.Now : s1 = W.TimeNow("S:", 1) : s2 = W.TimeNow("G", 0)
        Loop While Date.Now.ToString("HHmmss") <> t.ToString("HHmmss")
        Assert.Equal(t.ToString("HH:mm:ss"), s1)
        ' "G" gives unpadded full-width hours and minutes with 時 and 分, and no seconds.
        Assert.Equal(Wide(t.Hour) & "時" & Wide(t.Minute) & "分", s2)
        ' An unknown form gives Nothing.
        Assert.Null(W.TimeNow("X", 1))
        Assert.Equal({"09:00:00", "09:30:15", "093015", ""},   ' "S" goes through the culture's long time (invariant: HH:mm:ss)
                     {W.FD_Time("09", "S:"), W.FD_Time("093015", "S:"), W.FD_Time("9:30:15", "S"), W.FD_Time("0930", "X")})
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() W.FD_Time("9", "S:"))   ' no pair: Substring(1) of ""
    End Sub

    <Fact>
    Public Sub gAge_LeapDayBirthAndEitherOrder()
        ' A 02/29 birthday is reached on 03/01 of a non-leap year, not on 02/28, and swapping the
        ' two dates gives the same age.
        Assert.Equal({22, 23, 23}, {W.gAge("20230228", "20000229"), W.gAge("20230301", "20000229"), W.gAge("20000229", "20230301")})
    End Sub

    <Fact>
    Public Sub gAge_OrdersDatesNotTheirText()
        ' Born S40 (1965/01/01), 28 on H05/01/01 (1993); gAge compares the raw strings ("H" < "S").
        Assert.Equal(28, W.gAge("H050101", "S400101"))
    End Sub

    <Fact>
    Public Sub BwCut_SplitsOnTheWholeSeparatorString()
        ' wk.Split(wk2) turns the String into its first Char, so "ab" splits on "a" only ("b2").
        Assert.Equal("2", W.BwCut("1ab2ab3", "ab", 2))
    End Sub

    <Fact>
    Public Sub Day_Conv_ReadsEveryInputFormAndWritesEveryOutputForm()
        ' These are era kanji, era letter with two-digit fields, lowercase letter with slashes,
        ' Gregorian with slashes, compact Gregorian, and a leading era digit; all name the same
        ' day.
        For Each strIn As String In {"平成1年8月23日", "H010823", "h1/8/23", "1989/8/23", "19890823", "3640823"}
            Assert.Equal("19890823", W.Day_Conv(strIn, "S"))
        Next
        ' "G" gives the era letter with two-digit fields, "N" puts a digit in place of the letter,
        ' and "WK" spells the whole date in kanji numerals.
        Assert.Equal({"S640107", "3640107", "昭和六十四年一月七日"},
                     {W.Day_Conv("19890107", "G"), W.Day_Conv("1989/01/07", "N"), W.Day_Conv("S640107", "WK")})
        ' For H1/1/8 only "X" pads to two digits; "G/", "G.", "W", "W." and "S." do not.
        Assert.Equal({"H1/1/8", "H1.1.8", "平成1年1月8日", "平1.1.8", "1989.1.8", "1989/01/08"},
                     {W.Day_Conv("H010108", "G/"), W.Day_Conv("H010108", "G."), W.Day_Conv("H010108", "W"),
                      W.Day_Conv("H010108", "W."), W.Day_Conv("H010108", "S."), W.Day_Conv("H010108", "X")})
        ' Blank input, or an empty output form, returns the input unchanged.
        Assert.Equal({" ", "H010108"}, {W.Day_Conv(" ", "S"), W.Day_Conv("H010108", "")})
        Assert.Equal("R010501", W.Day_Conv("20190501", "G"))   ' the era after 平成 (before it, its input shows a dialog)
        ' Reiwa 2 is 2020, so 02/29 exists and converts in each direction.
        Assert.Equal({"20200229", "令和2年2月29日", "5020229"}, {W.Day_Conv("R020229", "S"), W.Day_Conv("令和2年2月29日", "W"), W.Day_Conv("2020/02/29", "N")})
    End Sub

    <Fact>
    Public Sub iDateDiff_BackwardsAndOnTheSameDay()
        ' Reversing the dates flips the sign, and day 15 to day 15 gives whole months (2.0).
        Assert.Equal(-1.15, InJapanese(Function() W.iDateDiff(#3/15/2024#, #1/31/2024#)), 10)
        Assert.Equal(2.0, InJapanese(Function() W.iDateDiff(#1/15/2024#, #3/15/2024#)), 10)
    End Sub

    <Fact>
    Public Sub IniFiles_SkipCommentsAndOddLinesAndMissingThings()
        Dim f As String = IniFile("'Key=comment", "", "A=b=c", " Key = v1 ", "Key=v2", "名前;山田")
        ' The first matching key is read, trimmed, and lines starting with ' are skipped. "A=b=c"
        ' gives "" rather than "b=c", a line with no = gives "", and a missing file gives "".
        Assert.Equal({"v1", "", "", "", ""}, {W.INF_Get(f, "Key"), W.INF_Get(f, "A"), W.INF_Get(f, "None"), W.INF_Get2(f, "名前", " "), W.INF_Get(f & ".no", "Key")})
        W.INF_Put(f, "Key", "v3")
        W.INF_Put(f, "None", "x")
        ' Every line with the key is rewritten, and the text before = keeps its spaces. An unknown
        ' key adds no line, and comments and the blank line stay.
        Assert.Equal("'Key=comment||A=b=c| Key =v3|Key=v3|名前;山田|", File.ReadAllText(f, SJis).Replace(vbCrLf, "|"))
        W.INF_Put(f & ".no", "Key", "x")
        ' Writing to a missing file does not create it.
        Assert.False(File.Exists(f & ".no"))
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub ControlsByName_StopsAtGapsAndSeesOnlyItsOwnClass()
        Dim fm As New SubForm
        Assert.Null(W.FindControlByFieldName(fm, "Name1"))           ' declared in the base form
        Dim nf As New NamedForm
        ' A prefix with no first match gives Nothing, not an empty array.
        Assert.Null(W.GetControlArrayByName(nf, "Nothing"))
        ' Mixed2 is a Label, so it cannot go into the TextBox array.
        Assert.Throws(Of InvalidCastException)(Function() W.GetControlArrayByName(nf, "Mixed"))
    End Sub

End Class
