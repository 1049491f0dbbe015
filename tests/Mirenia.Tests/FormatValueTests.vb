Imports Mirenia

''' <summary>Era dates and date input helpers of FormatValue.</summary>
Public Class FormatValueTests

    Private ReadOnly fv As FormatValue = AppGlobal.Format

    <Fact>
    Public Sub ToJP_WritesEraDatesWithTheirKinds()
        ' 1989-01-08 is the first day of Heisei and 1989-01-07 the last of Showa. Year 1 is
        ' written 元 by default and 01 when the third argument is False.
        Dim d As New Date(1989, 1, 8)
        Assert.Equal("平成元年01月08日", fv.ToJP(d, "gyy年MM月dd日"))
        Assert.Equal("平成01年01月08日", fv.ToJP(d, "gyy年MM月dd日", False))
        Assert.Equal("H01/01/08", fv.ToJP(d, "gyy/MM/dd", EraNameTextKind.UPPER))
        Assert.Equal("h01/01/08", fv.ToJP(d, "gyy/MM/dd", EraNameTextKind.LOWER))
        Assert.Equal("平01/01/08", fv.ToJP(d, "gyy/MM/dd", EraNameTextKind.ONE_CHAR))
        ' The NUMBER kind writes the era as one digit followed by yyMMdd. Heisei is 4, so
        ' 1989-01-08 becomes 4 01 01 08, that is 4010108.
        Assert.Equal("4010108", fv.ToJP(d, "gyyMMdd", EraNameTextKind.NUMBER))
        Assert.Equal("昭和64年01月07日", fv.ToJP(New Date(1989, 1, 7), "gyy年MM月dd日"))
    End Sub

    <Fact>
    Public Sub ToJP_KnowsTheEraAfterHeisei()
        Assert.Equal("令和元年05月01日", fv.ToJP(New Date(2019, 5, 1), "gyy年MM月dd日"))
        Assert.Equal("R07/12/15", fv.ToJP(New Date(2025, 12, 15), "gyy/MM/dd", EraNameTextKind.UPPER))
        Dim d As Date
        ' Reiwa 7 maps to 2025, with the year written without a leading zero.
        Assert.True(fv.TryParseDate("令和7年12月15日", d))
        Assert.Equal(New Date(2025, 12, 15), d)
        ' 29 February of a leap year in the new era, though the Heisei year it passes through is not one;
        ' the eras come from 和暦マスタ, as when the monitor starts.
        If AppGlobal.DB Is Nothing Then AppGlobal.DB = New Database
        If Not AppGlobal.DB.IsCreated Then AppGlobal.DB.CreatConnection(-1)
        fv.GetFormatData(AppGlobal.DB)
        Assert.Equal("令和2年2月29日", fv.ToJP(New Date(2020, 2, 29)))
        Dim fmt As Globalization.DateTimeFormatInfo = New Globalization.CultureInfo("ja-JP").DateTimeFormat
        fmt.Calendar = New Globalization.JapaneseCalendar
        Dim cul As New JapaneseCulture(fmt) With {.EraInfo = New List(Of JapaneseCulture.stEraInfo) From {
            New JapaneseCulture.stEraInfo With {.Number = "5", .Japanese = "令和", .Alphabetical = "R", .FirstDate = New Date(2019, 5, 1)}}}
        Assert.True(cul.TryParseEra2019("令和2年2月29日", d))
        ' The alphabetic form with R parses to the same date.
        Assert.Equal({New Date(2020, 2, 29), New Date(2020, 2, 29)}, {d, cul.ParseEra2019("R2/2/29")})
        Assert.False(cul.TryParseEra2019("令和3年2月29日", d))
    End Sub

    <Fact>
    Public Sub ParseDate_ReadsWesternAndEraTextAndRejectsOthers()
        Assert.Equal(New Date(1989, 1, 8), fv.ParseDate("1989/01/08"))
        Assert.Equal(New Date(1989, 1, 8), fv.ParseDate("平成元年1月8日"))
        ' An era year that cannot be read is rejected with ExceptionCommon.
        Assert.Throws(Of ExceptionCommon)(Function() fv.ParseDate("平成九十年"))
        Dim d As Date = #1/1/2000#
        Assert.False(fv.TryParseDate("abc", d))
        Assert.Equal(#1/1/2000#, d)
    End Sub

    <Fact>
    Public Sub ToGG_ConvertAndIntDateSprit()
        Assert.Equal("1989/01/08", fv.ToGG("平成元年1月8日"))
        Assert.Equal("19890108", fv.Convert("1989/01/08", "yyyy/MM/dd", "yyyyMMdd"))
        ' Text that does not match the source format converts to an empty string.
        Assert.Equal("", fv.Convert("1989-01-08", "yyyy/MM/dd", "yyyyMMdd"))
        Assert.Equal("1989/01/08", fv.IntDateSprit(19890108))
        Assert.Equal("1989/01/08", fv.IntDateSprit("19890108"))
        ' Too few digits for a full date give an empty string, whether the input is a number or
        ' text.
        Assert.Equal("", fv.IntDateSprit("0108"))
        Assert.Equal(12, fv.ParseInteger(" 12"))
        ' A thousands separator makes the text invalid, while leading spaces are accepted.
        Assert.Throws(Of ExceptionCommon)(Function() fv.ParseInteger("1,000"))
    End Sub

    <Fact>
    Public Sub DateInputHelpers_NormaliseWhatIsTyped()
        ' On focus, era text turns into the digit form: era digit, then two-digit year, month and
        ' day. Text with a year only stops after the year, as in 402.
        Assert.Equal("4010108", fv.ActionDateControlGotFocus("平成元年1月8日"))
        Assert.Equal("402", fv.ActionDateControlGotFocus("平成2年"))
        ' On leaving, the digit form turns back into era text. A letter era in either case and an
        ' eight-digit western date are accepted too, and text that cannot be read is returned
        ' unchanged.
        Assert.Equal("平成元年1月8日", fv.ActionDateControlLostFocus("H010108"))
        Assert.Equal("平成元年2月", fv.ActionDateControlLostFocus("h0102"))
        Assert.Equal("平成2年", fv.ActionDateControlLostFocus("402"))
        Assert.Equal("平成元年1月8日", fv.ActionDateControlLostFocus("19890108"))
        Assert.Equal("abc", fv.ActionDateControlLostFocus("abc"))
    End Sub

End Class
