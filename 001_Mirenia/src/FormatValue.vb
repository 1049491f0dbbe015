' Converts dates between Gregorian text and Japanese era text, and parses integers, for date entry
' controls and for general display. Two format objects do the work: FormatGG (en-US with a
' Gregorian calendar) and FormatJP (ja-JP with the Japanese calendar). Calls into culJP
' (ToJpEra2019, ParseEra2019, IsEra2019Date) add a further era formatting and parsing step. Era
' data sit in the index-aligned lists FormatDataJPI and FormatDataJPS, which the constructor seeds
' and GetFormatData may replace from the 和暦マスタ table. GetFormatData also builds culJP.EraInfo and
' the letter set that IsMatchDate and IsEraNameAlphabetical read. The focus handlers call the
' shared AppGlobal.Format instance rather than Me, so that instance must be set up before they
' run.
Imports System.Globalization
Imports System.String
Imports System.Text.RegularExpressions
Imports Mirenia.EraNameTextKind

#Region "定数定義&列挙子"

#End Region

#Region "共通設定クラス"
Partial Public Class FormatValue

#Region "定数定義"
    ''' <summary>和暦年月日(/)</summary>
    Public Const JPDATE_NORMAL As String = "gy年M月d日"
    ''' <summary>和暦年月日(/)</summary>
    Public Const JPDATE_SLASH As String = "gy/M/d"
    ''' <summary>西暦年月日(/)</summary>
    Public Const GGDATE_SLASH As String = "yyyy/MM/dd"
    ''' <summary>西暦年月日</summary>
    Public Const GGDATE_NUMBER As String = "yyyyMMdd"
    ''' <summary>時刻(:)</summary>
    Public Const TIME_COLON As String = "HH:mm:ss"
    ''' <summary>時刻</summary>
    Public Const TIME_NUMBER As String = "HHmmss"
    ''' <summary>時分(:)</summary>
    Public Const TIMES_COLON As String = "HH:mm"
    ''' <summary>時分</summary>
    Public Const TIMES_NUMBER As String = "HHmm"

#Region "Privateメンバ"
    ''' <summary>
    ''' Japanese-calendar format info, used to parse era text and to read era numbers, era names and
    ''' era years; culJP is built from it.
    ''' </summary>
    Private FormatJP As DateTimeFormatInfo
    ''' <summary>
    ''' Gregorian en-US format info, used for Gregorian parsing and formatting and for number
    ''' parsing. It also supplies the date separator that is inserted into date text built in this
    ''' class.
    ''' </summary>
    Public FormatGG As DateTimeFormatInfo
    ''' <summary>
    ''' Era table with one Integer() {era number, first day as yyyyMMdd} per era, in the same order
    ''' as FormatDataJPS; index i of both lists describes the same era.
    ''' </summary>
    Public FormatDataJPI As ArrayList
    ''' <summary>
    ''' Era names with one String() {name, alphabetic letter} per era, index-aligned with
    ''' FormatDataJPI.
    ''' </summary>
    Public FormatDataJPS As ArrayList
    Private culJP As JapaneseCulture
    ''' <summary>
    ''' Lower- and upper-case era letters concatenated by GetFormatData; for the four seeded eras it
    ''' starts "mMtTsShH". It stays Nothing until that method runs, so IsMatchDate and
    ''' IsEraNameAlphabetical need GetFormatData to have been called first.
    ''' </summary>
    Private eraNamesAlphabetical As String
#End Region

#Region "shared 定数"
    Private Const REPLACE_JP_FIRSTYEAR_FOOTER As Char = "年"c
    Private Const REPLACE_JP_FIRSTYEAR_TEXT As String = "元年"
    Private Const REPLACE_JP_FIRSTYEAR_NUMBER As String = "1年"
    ''' <summary>
    ''' Matches optional spaces (kept in group emp), an optional leading zero and "1年". The era name
    ''' is put in front before use, so "平成01年" and "平成 1年" become "平成元年" and "平成 元年".
    ''' </summary>
    Private Const REPLACE_JP_FIRSTYEAR_REGEX_OLD As String = "(?<emp>\s*)(0?)1年"
    Private Const REPLACE_JP_FIRSTYEAR_REGEX_NEW As String = "${emp}元年"
#End Region

#End Region

    ''' <summary>コンストラクタ</summary>
    Public Sub New()
        '西暦変換用情報（CurrentCultureの影響を受けにくいよう初期化）
        FormatGG = New Globalization.CultureInfo("en-US", False).DateTimeFormat
        FormatGG.Calendar = New GregorianCalendar

        '和暦変換用情報（CurrentCultureの影響を受けにくいよう初期化）
        FormatJP = New Globalization.CultureInfo("ja-JP", False).DateTimeFormat
        ' ja-JP defaults to the Gregorian calendar, so JapaneseCalendar must be assigned for the g
        ' and y specifiers to give era names and era years.
        FormatJP.Calendar = New JapaneseCalendar
        culJP = New JapaneseCulture(FormatJP)

        '和暦参照用テーブルの準備
        FormatDataJPI = New ArrayList
        FormatDataJPS = New ArrayList

        '標準の範囲を設定（まだテーブルが取得されていない段階なので）
        FormatDataJPI.Add(New Integer() {1, 18680125}) '明治   18680125
        FormatDataJPS.Add(New String() {"明治", "M"})
        FormatDataJPI.Add(New Integer() {2, 19120730}) '大正   19120730
        FormatDataJPS.Add(New String() {"大正", "T"})
        FormatDataJPI.Add(New Integer() {3, 19261225}) '昭和   19261225
        FormatDataJPS.Add(New String() {"昭和", "S"})
        FormatDataJPI.Add(New Integer() {4, 19890108}) '平成   19890108
        FormatDataJPS.Add(New String() {"平成", "H"})

        '現在の元号の終了日（誤った範囲にならないよう）
        If FormatDataJPI.Count < FormatJP.Calendar.Eras.Length Then
            Dim prev As Integer() = DirectCast(FormatDataJPI(FormatDataJPI.Count - 1), Integer())

            ' The stored integer, e.g. 19890108, becomes "1989/01/08" and is parsed with FormatGG.
            Dim datBasis As Date = ParseDate(IntDateSprit(prev(1)))
            Dim intPrevEra As Integer = prev(0)
            Dim datMax As Date = FormatJP.Calendar.MaxSupportedDateTime.Date

            Do While datBasis <= datMax
                datBasis = datBasis.AddDays(1)

                Dim intEra As Integer = FormatJP.Calendar.GetEra(datBasis)

                If intEra <> intPrevEra Then
                    Dim strName As String = FormatJP.GetAbbreviatedEraName(intEra)

                    ' The letter is found by trying A to Z until FormatJP.GetEra maps one to this
                    ' era; if none does, the abbreviated era name is kept as the second entry.
                    For i As Integer = 0 To 25
                        Dim c As Char = Chr(Asc("A"c) + i)
                        If FormatJP.GetEra(CStr(c)) = intEra Then
                            strName = CStr(c)
                            Exit For
                        End If
                    Next

                    ' The first day is formatted as yyyyMMdd and parsed back to an integer, so it
                    ' has the same shape as the seeded values such as 19890108.
                    FormatDataJPI.Add(New Integer() {intEra, ParseInteger(ToGG(datBasis, GGDATE_NUMBER))})
                    FormatDataJPS.Add(New String() {FormatJP.GetEraName(intEra), strName})

                    ' Count was below Eras.Length before this append, so the test holds right
                    ' after the first appended era and the walk stops there.
                    If FormatDataJPI.Count <= FormatJP.Calendar.Eras.Length Then Exit Do

                    intPrevEra = intEra
                End If
            Loop
        End If

    End Sub

#Region "入力関連"
    ''' <summary>入力コントロール入力時処理</summary>
    ''' <param name="strInput">入力値</param>
    ''' <returns>変更後の入力値</returns>
    Public Function ActionDateControlGotFocus(ByRef strInput As String) As String
        ' Nothing and empty input come back unchanged.
        If strInput Is Nothing Then
            Return strInput
        End If
        If strInput.Length < 1 Then
            Return strInput
        End If

        Dim strTo As String = strInput
        Dim datDate As Date = Nothing
        ' A parsable date is rewritten in a compact form for editing. NUMBER passes False for
        ' first-year text, so no 元年 appears, and the era name in the result is replaced by its
        ' table number (4 for 平成 in the seeded table).
        If AppGlobal.Format.TryParseDate(strInput, datDate) Then
            ' The last character keeps the precision the user typed: a trailing 年 keeps only the
            ' year, 月 keeps year and month, and anything else keeps the full date.
            Select Case strInput.Chars(strInput.Length - 1)
                Case "年"c
                    '（亅年）の場合は（亅年）のみにする
                    strTo = AppGlobal.Format.ToJP(datDate, "gyy", EraNameTextKind.NUMBER)
                Case "月"c
                    '（亅年月）の場合は（亅年月）のみにする
                    strTo = AppGlobal.Format.ToJP(datDate, "gyyMM", EraNameTextKind.NUMBER)
                Case Else
                    '（亅年月日）の場合は（亅年月日）のみにする
                    strTo = AppGlobal.Format.ToJP(datDate, "gyyMMdd", EraNameTextKind.NUMBER)
            End Select
        End If

        Return strTo
    End Function

    ''' <summary>入力コントロール退出時処理</summary>
    ''' <param name="strInput">入力値</param>
    ''' <returns>変更後の入力値</returns>
    Public Function ActionDateControlLostFocus(ByRef strInput As String) As String
        If strInput Is Nothing Then
            Return strInput
        End If
        If strInput.Length < 1 Then
            Return strInput
        End If

        Dim strTextOriginal As String = strInput
        Dim strTo As String = strInput
        Dim bolDateConvert As Boolean = False

        '基本的に、表示中の値を入力として、前後の条件を満たす最初の値で換算する

        '-----------------------------------------------------------
        '該当する値をデータテーブルから直接取得できるときはそのまま採用する。
        '-----------------------------------------------------------

        Dim i As Integer
        ' Each era is tried in table order with up to five prefix spellings: full name, first
        ' character, upper-case letter, lower-case letter, then era number as text. The first era
        ' and spelling that yield a date win, and that text is returned at once.
        For i = 0 To AppGlobal.Format.FormatDataJPI.Count - 1
            Dim intEra As Integer() = DirectCast(AppGlobal.Format.FormatDataJPI(i), Integer())
            Dim strEraName As String() = DirectCast(AppGlobal.Format.FormatDataJPS(i), String())

            Dim strText As String = String.Empty
            bolDateConvert = actionControlToDateText(strInput _
                                                    , strEraName(0) _
                                                    , strEraName(0) _
                                                    , strText)
            ' The one-character form is tried only for multi-character names, where it differs
            ' from the full name.
            If Not bolDateConvert AndAlso strEraName(0).Length > 1 Then
                bolDateConvert = actionControlToDateText(strInput _
                                                        , strEraName(0).Chars(0) _
                                                        , strEraName(0) _
                                                        , strText)
            End If
            If Not bolDateConvert Then
                bolDateConvert = actionControlToDateText(strInput _
                                                        , strEraName(1).ToUpper _
                                                        , strEraName(0) _
                                                        , strText)
            End If
            If Not bolDateConvert Then
                bolDateConvert = actionControlToDateText(strInput _
                                                        , strEraName(1).ToLower _
                                                        , strEraName(0) _
                                                        , strText)
            End If
            ' The era number is compared as text, so for era 4 any input starting with "4" is a
            ' candidate.
            If Not bolDateConvert Then
                bolDateConvert = actionControlToDateText(strInput _
                                                        , intEra(0).ToString _
                                                        , strEraName(0) _
                                                        , strText)
            End If
            If bolDateConvert Then
                Return strText
            End If
        Next

        '-----------------------------------------------------------
        '日付に変換できるときは他の書式にて整形する。
        '-----------------------------------------------------------
        If Not bolDateConvert Then
            ' Input that already parses as a date (Gregorian, or era text that may contain 元年) is
            ' reformatted in full kanji form. A trailing 年 or 月 trims the output to year, or to
            ' year and month, as in the got-focus handler.
            Dim datDate As Date = Nothing
            If AppGlobal.Format.TryParseDate(strInput, datDate) Then
                Select Case strInput.Chars(strInput.Length - 1)
                    Case "年"c
                        strTo = AppGlobal.Format.ToJP(datDate, "gy年", EraNameTextKind.NORMAL)
                    Case "月"c
                        strTo = AppGlobal.Format.ToJP(datDate, "gy年M月", EraNameTextKind.NORMAL)
                    Case Else
                        strTo = AppGlobal.Format.ToJP(datDate, JPDATE_NORMAL, EraNameTextKind.NORMAL)
                End Select
                bolDateConvert = True
            End If
        End If

        '-----------------------------------------------------------
        '日付ではないけれど、数値であり、８桁以下の値のときは日付として換算する。
        '-----------------------------------------------------------
        If Not bolDateConvert And (strInput.Length = 4 Or strInput.Length = 6 Or strInput.Length = 8) Then
            ' Bare 4, 6 or 8 digit input is read as Gregorian yyyy, yyyyMM or yyyyMMdd. The first
            ' four digits must exceed 1868, so 1868 and earlier years are left as typed.
            Dim intDate As Integer = Integer.MinValue
            If AppGlobal.Format.TryParseInteger(strInput, intDate) Then

                Dim intYear As Integer = Integer.MinValue
                If AppGlobal.Format.TryParseInteger(strInput.Substring(0, 4), intYear) AndAlso intYear > 1868 Then
                    Dim strSplitter As String = AppGlobal.Format.FormatGG.DateSeparator

                    Dim strDateTextGG As String = Nothing
                    Dim strDateFormatJP As String = Nothing
                    Select Case strInput.Length
                        Case 4    '（年）
                            ' Missing month and day default to 01 so the text parses as a full
                            ' date; e.g. "1989" becomes "1989/01/01" and is shown with the pattern
                            ' gy年.
                            strDateTextGG = strInput.Substring(0, 4) & strSplitter & "01" & strSplitter & "01"
                            strDateFormatJP = "gy年"
                        Case 6    '（年月）
                            strDateTextGG = strInput.Substring(0, 4) & strSplitter & strInput.Substring(4, 2) & strSplitter & "01"
                            strDateFormatJP = "gy年M月"
                        Case 8    '（年月日）
                            strDateTextGG = strInput.Substring(0, 4) & strSplitter & strInput.Substring(4, 2) & strSplitter & strInput.Substring(6, 2)
                            strDateFormatJP = JPDATE_NORMAL
                    End Select
                    ' This overload passes True for first-year text. When the string cannot be
                    ' parsed, ToJP returns it unchanged, so the inequality below serves as the
                    ' success test.
                    Dim strGengoText As String = AppGlobal.Format.ToJP(strDateTextGG, strDateFormatJP)

                    bolDateConvert = strGengoText <> strDateTextGG
                    If bolDateConvert Then
                        strTo = strGengoText
                    End If
                End If
            End If
        End If

        ' strTo still holds the input when no stage converted it.
        Return strTo
    End Function

    ''' <summary>入力コントロール用文字置換処理</summary>
    ''' <param name="strInput"></param>
    ''' <param name="strInputEraName"></param>
    ''' <param name="strBasisEraName"></param>
    ''' <param name="strTextJP"></param>
    ''' <returns>True=変換成立 / False=変換不成立</returns>
    ''' <remarks></remarks>
    Private Function actionControlToDateText(ByRef strInput As String _
                                            , ByRef strInputEraName As String _
                                            , ByRef strBasisEraName As String _
                                            , ByRef strTextJP As String) As Boolean
        ' Stays empty unless the input starts with the prefix, so a prefix that does not match
        ' ends in Case Else through length 0.
        Dim strDateText As String = String.Empty

        If strInput.IndexOf(strInputEraName) = 0 Then
            '不要な文字列を取り去る
            strDateText = strInput.Substring(strInputEraName.Length)
        End If

        ' The number of characters left after the prefix picks the precision: 2 is year, 4 is year
        ' and month, 6 is the full date, and parts that are missing default to 01.
        Dim intLength As Integer = strDateText.Length

        '日付に成型
        Select Case intLength
            Case 2 'nn
                ' e.g. prefix "H" and input "H01" leave "01", which becomes "01/01/01" using
                ' FormatGG's separator.
                strDateText = strDateText & AppGlobal.Format.FormatGG.DateSeparator & "01" & AppGlobal.Format.FormatGG.DateSeparator & "01"
            Case 4 'nnnn
                strDateText = strDateText.Substring(0, 2) & AppGlobal.Format.FormatGG.DateSeparator & strDateText.Substring(2, 2) & AppGlobal.Format.FormatGG.DateSeparator & "01"
            Case 6 'nnnnnn
                strDateText = strDateText.Substring(0, 2) & AppGlobal.Format.FormatGG.DateSeparator & strDateText.Substring(2, 2) & AppGlobal.Format.FormatGG.DateSeparator & strDateText.Substring(4, 2)
            Case Else
                ' On failure strTextJP receives the raw input, but the caller reads it only after
                ' a True result.
                strTextJP = strInput
                Return False
        End Select

        Dim datDate As Date = Nothing
        ' The full era name from the table is put in front so that TryParseDate reads the digits
        ' as era year, month and day, e.g. "平成01/02/03".
        If AppGlobal.Format.TryParseDate(strBasisEraName & strDateText, datDate) Then
            ' Formatted with the default JPDATE_NORMAL pattern and 元年 text, then cut after the
            ' last 年 or 月 so the output has the precision that was typed.
            strDateText = AppGlobal.Format.ToJP(datDate)
            '最後の年／月／日を切り捨てる
            Select Case intLength
                Case 2 'nn
                    strDateText = strDateText.Substring(0, strDateText.LastIndexOf("年"c) + 1)
                Case 4 'nnnn
                    strDateText = strDateText.Substring(0, strDateText.LastIndexOf("月"c) + 1)
            End Select

            strTextJP = strDateText
            Return True
        End If
        Return False
    End Function

    ''' <summary>文字列領域内での置き換え用処理</summary>
    ''' <param name="strValue"></param>
    ''' <param name="datValue"></param>
    ''' <param name="useFirstYearText"></param>
    ''' <returns></returns>
    Private Function convertJPText(ByRef strValue As String _
                                    , ByRef datValue As Date _
                                    , ByRef useFirstYearText As Boolean) As String
        ' Acts only when first-year text is wanted and the text contains "1年"; otherwise the input
        ' is returned unchanged.
        If Not useFirstYearText Then
            Return strValue
        End If

        If IsNullOrEmpty(strValue) _
            OrElse strValue.IndexOf(REPLACE_JP_FIRSTYEAR_NUMBER) < 0 Then
            Return strValue
        End If

        Dim regFrom As String = Nothing
        Dim regTo As String = Nothing
        Dim stZenkaiEra As New Mirenia.JapaneseCulture.stEraInfo
        Try
            ' In FormatJP's year 1, the era name comes from the gy output without its trailing 1,
            ' or from culJP's era info when IsEra2019Date reports a match. The name is needed
            ' because the regex rewrites 1年 only directly after that era name.
            If FormatJP.Calendar.GetYear(datValue) = 1 Then
                Dim strEraName As String = datValue.ToString("gy", FormatJP)
                If (culJP.IsEra2019Date(datValue, stZenkaiEra)) Then
                    strEraName = stZenkaiEra.Japanese & "1"
                End If
                ' If the gy text does not end in 1, the name cannot be split off and no
                ' replacement is made.
                If (strEraName.LastIndexOf("1"c) <> strEraName.Length - 1) Then
                    Exit Try
                End If
                strEraName = strEraName.Substring(0, strEraName.Length - 1)
                regFrom = strEraName & REPLACE_JP_FIRSTYEAR_REGEX_OLD
                regTo = strEraName & REPLACE_JP_FIRSTYEAR_REGEX_NEW
            Else
                ' Outside FormatJP's year 1, the replacement is still set up when
                ' culJP.IsEra2019Date reports a match, using the era name it fills in.
                If culJP.IsEra2019Date(datValue, stZenkaiEra) Then
                    Dim strEraName As String = stZenkaiEra.Japanese & "1"
                    strEraName = strEraName.Substring(0, strEraName.Length - 1)
                    regFrom = strEraName & REPLACE_JP_FIRSTYEAR_REGEX_OLD
                    regTo = strEraName & REPLACE_JP_FIRSTYEAR_REGEX_NEW
                End If
            End If
        Catch ex As Exception
            ' Any failure while building the pattern leaves the text unchanged.
            regFrom = Nothing
            regTo = Nothing
        End Try

        If Not IsNullOrEmpty(regTo) Then
            ' e.g. with era name 平成, the pattern 平成(?<emp>\s*)(0?)1年 turns "平成01年4月" into
            ' "平成元年4月".
            Return Regex.Replace(strValue, regFrom, regTo)
        End If

        Return strValue
    End Function
#End Region

#Region "データテーブル参照"

    ''' <summary>和暦テーブルの参照</summary>
    ''' <param name="dbOperate">データベース操作クラス</param>
    ''' <remarks></remarks>
    Public Sub GetFormatData(ByRef dbOperate As Database)
        ' A created Database is required; both checks throw ExceptionCommon before any query runs.
        If dbOperate Is Nothing Then Throw New ExceptionCommon("データベース接続用クラスが準備されていません。")
        If Not dbOperate.IsCreated Then Throw New ExceptionCommon("データベース接続が行われていません。")

        Dim errMessage As MessageDialogErrorException = Nothing
        Dim datJP As New ArrayList
        Dim datJPS As New ArrayList

        'SQL
        Dim strSelectSql As String _
                = "SELECT * " _
                & "FROM [和暦マスタ] " _
                & "ORDER BY [c_skey] ASC;"

        '参照データテーブル
        Dim tabIN As Data.DataTable = Nothing

        Try
            ' Rows come ordered by c_skey. c_key becomes the era number, c_skey the yyyyMMdd first
            ' day, c_data the era name and c_wk its letter, and rows whose c_key or c_skey is not
            ' an integer are skipped.
            tabIN = dbOperate.GetDataTable(strSelectSql)

            For i As Integer = 0 To tabIN.Rows.Count - 1
                Dim intKey As Integer = Nothing
                If TryParseInteger(getString(tabIN.Rows(i).Item("c_key")), intKey) Then
                    Dim intSKey As Integer = Nothing
                    If TryParseInteger(getString(tabIN.Rows(i).Item("c_skey")), intSKey) Then

                        Dim strGengoJP As String = getString(tabIN.Rows(i).Item("c_data"))
                        Dim strGengoS As String = getString(tabIN.Rows(i).Item("c_wk"))

                        datJP.Add(New Integer() {intKey, intSKey})
                        datJPS.Add(New String() {strGengoJP, strGengoS})

                    End If
                End If
            Next

        Catch ex As MessageDialogErrorException
            ' Dialog exceptions are kept as they are; any other failure is wrapped in
            ' ExceptionDbSelect.
            errMessage = ex

        Catch ex As Exception
            errMessage = New ExceptionDbSelect(ex.Message, ex)
        End Try

        ' The table is disposed before any rethrow, so it is released on both the error and the
        ' success path.
        If tabIN IsNot Nothing Then
            tabIN.Dispose() : tabIN = Nothing
        End If

        ' On error the current era lists are left untouched.
        If errMessage IsNot Nothing Then
            datJP.Clear()
            datJPS.Clear()

            Throw errMessage
        End If

        ' Loaded rows replace the current table only when there are more of them than current
        ' entries; with equal or fewer rows, the seeded or earlier data are kept.
        If datJP.Count > FormatDataJPI.Count Then
            If FormatDataJPI IsNot Nothing Then

                FormatDataJPI.Clear()
                FormatDataJPS.Clear()

            Else

                FormatDataJPI = New ArrayList
                FormatDataJPS = New ArrayList

            End If

            For i As Integer = 0 To datJP.Count - 1
                FormatDataJPI.Add(DirectCast(datJP(i), Integer()))
                FormatDataJPS.Add(DirectCast(datJPS(i), String()))
            Next
        End If

        datJP.Clear()
        datJPS.Clear()
        ' culJP.EraInfo is rebuilt from whichever table is now current, even when the loaded rows
        ' were not taken.
        culJP.EraInfo = GetEraInfo(FormatDataJPI, FormatDataJPS)

        ' Letters are appended to what the field already holds, so repeated calls add them again;
        ' duplicates do not change the IndexOf or regex class results.
        For i As Integer = 0 To FormatDataJPS.Count - 1
            eraNamesAlphabetical &= DirectCast(FormatDataJPS(i), String())(1).ToLower
            eraNamesAlphabetical &= DirectCast(FormatDataJPS(i), String())(1).ToUpper
        Next

    End Sub

    ''' <summary>和暦参照用テーブルから元号情報を作る</summary>
    ''' <remarks>Entry i of each list gives one stEraInfo; the first day comes from its yyyyMMdd integer.</remarks>
    Private Function GetEraInfo(ByVal datJP As ArrayList, ByVal datJPS As ArrayList) As List(Of JapaneseCulture.stEraInfo)
        Dim lstEraInfo As New List(Of JapaneseCulture.stEraInfo)
        For i As Integer = 0 To datJP.Count - 1
            Dim intEra As Integer() = DirectCast(datJP(i), Integer())
            Dim stEra As New JapaneseCulture.stEraInfo
            stEra.Number = intEra(0).ToString
            stEra.Japanese = DirectCast(datJPS(i), String())(0)
            stEra.Alphabetical = DirectCast(datJPS(i), String())(1)
            ' A stored first day that does not form a valid date makes ParseDate throw
            ' ExceptionCommon; e.g. a negative integer gives empty text, which no parser accepts.
            stEra.FirstDate = ParseDate(IntDateSprit(intEra(1)))
            lstEraInfo.Add(stEra)
        Next
        Return lstEraInfo
    End Function

    ''' <summary>
    ''' True when the text is all digits, or when its first character is one of the collected era
    ''' letters and the rest are digits; And binds tighter than Or. e.g. "H010203" passes when H is
    ''' in the set, a lone "H" passes because the rest is empty, "平成01" fails, and empty text
    ''' returns False.
    ''' </summary>
    Public Function IsMatchDate(ByVal strValue As String) As Boolean
        Dim bBolStart As Boolean = False
        If strValue.Length > 0 Then
            bBolStart = Not Regex.IsMatch(strValue, "[^0-9]+") _
                        Or Not Regex.IsMatch(strValue.Substring(1), "[^0-9]+") _
                        And Not Regex.IsMatch(strValue.Substring(0, 1), "[^" & eraNamesAlphabetical & "]+")
        End If
        Return bBolStart
    End Function

    ''' <summary>
    ''' Looks pChar up as a substring of the collected letters, so a single letter of either case
    ''' matches; Nothing or empty returns False.
    ''' </summary>
    Public Function IsEraNameAlphabetical(ByVal pChar As String) As Boolean
        If String.IsNullOrEmpty(pChar) OrElse eraNamesAlphabetical.IndexOf(pChar) < 0 Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "値型から文字列型への変換"

    ''' <summary>
    ''' ８桁の日付値をYYYY/MM/DD型へ変換する
    ''' </summary>
    ''' <param name="intDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IntDateSprit(ByRef intDate As Integer) As String
        ' Splits by integer division: 19890108 \ 10000 = 1989, (19890108 Mod 10000) \ 100 = 1 and
        ' 19890108 Mod 100 = 8, giving "1989/01/08". The year is not padded, and negatives give
        ' empty text.
        If (intDate < 0) Then Return String.Empty
        Dim intYear As Integer = intDate \ 10000
        Dim intMonth As Integer = (intDate Mod 10000) \ 100
        Dim intDay As Integer = intDate Mod 100

        Return intYear.ToString() & FormatGG.DateSeparator & intMonth.ToString().PadLeft(2, "0"c) & FormatGG.DateSeparator & intDay.ToString().PadLeft(2, "0"c)
    End Function

    ''' <summary>
    ''' ８桁（NNNNNNNN）の文字列をYYYY/MM/DD型へ変換する
    ''' </summary>
    ''' <param name="strDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IntDateSprit(ByRef strDate As String) As String
        ' The last four characters are taken as MMdd and everything before them as the year, so
        ' "19890108" gives "1989/01/08". Fewer than five characters give empty text, and the
        ' characters are not checked for digits.
        If IsNullOrEmpty(strDate) OrElse strDate.Length < 5 Then Return String.Empty
        Dim tmpYear As String = strDate.Substring(0, strDate.Length - 4)
        Dim tmpMonth As String = strDate.Substring(tmpYear.Length, 2)
        Dim tmpDay As String = strDate.Substring(tmpYear.Length + tmpMonth.Length, 2)

        Return tmpYear & FormatGG.DateSeparator & tmpMonth & FormatGG.DateSeparator & tmpDay

    End Function

#End Region

#Region "文字列型から値型への変換"
    ''' <summary>オブジェクトから西暦の時刻フォーマット（型を変換します。）</summary>
    ''' <param name="objValue">変換前（オブジェクト）</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ParseDate(ByRef objValue As Object) As Date
        Dim strValue As String = Nothing
        ' DBNull becomes empty text and Nothing stays Nothing; both then make ParseDate(String)
        ' throw ExceptionCommon.
        If objValue IsNot Nothing Then
            If IsDBNull(objValue) Then
                strValue = String.Empty
            Else
                Try
                    ' Strings are used as they are; other objects fall back to ToString.
                    strValue = DirectCast(objValue, String)
                Catch ex As Exception
                    strValue = objValue.ToString
                End Try
            End If
        End If
        Return ParseDate(strValue)
    End Function

    ''' <summary>文字列から時刻形式へ変換します。</summary>
    ''' <param name="strDate">文字列としての日付</param>
    ''' <returns></returns>
    ''' <remarks>例: 19890108</remarks>
    Public Function ParseDate(ByRef strDate As String) As Date
        Dim resDate As Date
        Dim strGG As String _
            , exFirst As Exception = Nothing

        Try
            ' Three attempts in order: Gregorian text with FormatGG, then era text with FormatJP
            ' after 元年 is turned into 1年, then culJP.ParseEra2019.
            resDate = Date.Parse(strDate, FormatGG)
            Return resDate
        Catch ex As Exception
            ' Nothing fails here with ArgumentNullException and is rethrown at once, since the
            ' Replace below could not run on it.
            If TypeOf ex Is ArgumentNullException Then
                Throw New ExceptionCommon("指定された値は日付として使用できません。", ex)
            End If
            'FormatGGの規定による変換に失敗した場合、和暦として変換できるか検証する
        End Try

        strGG = strDate.Replace(REPLACE_JP_FIRSTYEAR_TEXT, REPLACE_JP_FIRSTYEAR_NUMBER)

        Try
            resDate = Date.Parse(strGG, FormatJP)
            Return resDate
        Catch ex As Exception
            'FormatJPの規定による変換に失敗した場合、和暦として変換できるか検証する
            exFirst = ex
            Try
                Dim dateFromEra As Date = culJP.ParseEra2019(strGG)
                ' ParseEra2019 returning Date.MinValue counts as no match.
                If dateFromEra <> Date.MinValue Then
                    resDate = dateFromEra
                    Return resDate
                End If
            Catch exEra As Exception
                exFirst = exEra
            End Try
        End Try

        ' exFirst is set on every path that reaches here, so a value that none of the three
        ' parsers accepts raises ExceptionCommon rather than returning a default date.
        If exFirst IsNot Nothing Then
            Throw New ExceptionCommon("指定された値は日付として使用できません。", exFirst)
        End If

        Return resDate
    End Function

    ''' <summary>整数値への文字列としての値を変換する</summary>
    ''' <param name="strNumber">文字列としての番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ParseInteger(ByRef strNumber As String) As Integer
        Dim intValue As Integer = 0
        ' NumberStyles.Integer accepts surrounding white space and a leading sign but no group
        ' separators or decimals; failure throws ExceptionCommon instead of returning 0.
        If Integer.TryParse(strNumber, Globalization.NumberStyles.Integer, FormatGG, intValue) Then
            Return intValue
        End If
        Throw New ExceptionCommon("指定された値は整数値として使用できません。")
    End Function

    ''' <summary>整数値への文字列としての値を変換する</summary>
    ''' <param name="strNumber">文字列としての番号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ParseLong(ByRef strNumber As String) As Long
        Dim lngValue As Long = 0
        ' Same rules as ParseInteger, over the Long range.
        If Long.TryParse(strNumber, Globalization.NumberStyles.Integer, FormatGG, lngValue) Then
            Return lngValue
        End If
        Throw New ExceptionCommon("指定された値は整数値として使用できません。")
    End Function

#End Region

#Region "共通フォーマットへの変換"
    ''' <summary>
    ''' Reformats Gregorian text between two exact patterns using FormatGG; e.g. "19890108" read
    ''' with yyyyMMdd and written with yyyy/MM/dd gives "1989/01/08". Any parse failure gives empty
    ''' text.
    ''' </summary>
    Public Function Convert(ByRef strDate As String, ByRef strFormatFrom As String, ByRef strFormatTo As String) As String
        Dim strValue As String
        Try
            strValue = Date.ParseExact(strDate, strFormatFrom, FormatGG).ToString(strFormatTo, FormatGG)
        Catch ex As Exception
            strValue = String.Empty
        End Try
        Return strValue
    End Function

    ''' <summary>
    ''' Gregorian output defaults to the yyyy/MM/dd pattern.
    ''' </summary>
    Public Function ToGG(ByVal objDate As Object) As String
        Return ToGG(objDate, GGDATE_SLASH)
    End Function

    ''' <summary>
    ''' Dates are formatted directly. Strings are first parsed by TryParseDate, so era text also
    ''' comes out Gregorian, and other types or unparsable strings return ToString; Nothing is not
    ''' accepted because GetType is called on it.
    ''' </summary>
    Public Function ToGG(ByVal objDate As Object, ByRef strFormat As String) As String
        Select Case objDate.GetType
            Case GetType(Date)
                Dim datValue As Date = DirectCast(objDate, Date)
                Return datValue.ToString(strFormat, FormatGG)

            Case GetType(String)
                Dim datValue As Date = Nothing
                Dim strValue As String = DirectCast(objDate, String)
                If TryParseDate(strValue, datValue) Then
                    Return datValue.ToString(strFormat, FormatGG)
                End If
        End Select
        Return objDate.ToString
    End Function

    ''' <summary>
    ''' Defaults to the JPDATE_NORMAL pattern with 元年 substitution.
    ''' </summary>
    Public Function ToJP(ByVal objDate As Object) As String
        Return ToJP(objDate, JPDATE_NORMAL, True)
    End Function

    Public Function ToJP(ByVal objDate As Object, ByRef strFormat As String) As String
        Return ToJP(objDate, strFormat, True)
    End Function

    ''' <summary>
    ''' Era text comes from culJP.ToJpEra2019, and convertJPText then applies 元年 when asked; if
    ''' either throws, the same pattern is formatted with FormatGG instead. Unparsable strings and
    ''' other types come back as ToString, which ActionDateControlLostFocus uses to detect failure.
    ''' </summary>
    Public Function ToJP(ByVal objDate As Object, ByRef strFormat As String, ByRef useFirstYearText As Boolean) As String
        Select Case objDate.GetType
            Case GetType(Date)
                Dim datValue As Date = DirectCast(objDate, Date)
                Try
                    Return convertJPText(culJP.ToJpEra2019(datValue, strFormat), datValue, useFirstYearText)
                Catch ex As Exception
                    Return datValue.ToString(strFormat, FormatGG)
                End Try

            Case GetType(String)
                Dim datValue As Date = Nothing
                Dim strValue As String = DirectCast(objDate, String)
                If TryParseDate(strValue, datValue) Then
                    Try
                        Return convertJPText(culJP.ToJpEra2019(datValue, strFormat), datValue, useFirstYearText)
                    Catch ex As Exception
                        Return datValue.ToString(strFormat, FormatGG)
                    End Try
                End If
        End Select
        Return objDate.ToString
    End Function

    ''' <summary>
    ''' NORMAL keeps 元年 text. Other kinds format without it, then replace the first table era name
    ''' found in the result, in table order, with its first character, upper- or lower-case letter,
    ''' or era number; e.g. UPPER turns "平成01年" into "H01年", and patterns without g are returned as
    ''' formatted.
    ''' </summary>
    Public Function ToJP(ByVal objDate As Object, ByRef strFormat As String, ByRef enmKind As EraNameTextKind) As String
        Dim strDate As String = ToJP(objDate _
                                    , strFormat _
                                    , enmKind = NORMAL)
        If enmKind <> NORMAL AndAlso strFormat.IndexOf("g"c) >= 0 Then
            For i As Integer = 0 To FormatDataJPS.Count - 1
                Dim strOldYear As String = DirectCast(Me.FormatDataJPS(i), String())(0)
                If strDate.IndexOf(strOldYear) >= 0 Then
                    Select Case enmKind
                        Case EraNameTextKind.ONE_CHAR
                            Return strDate.Replace(strOldYear _
                                                    , strOldYear.Chars(0))

                        Case EraNameTextKind.UPPER
                            Return strDate.Replace(strOldYear _
                                                    , DirectCast(Me.FormatDataJPS(i), String())(1).ToUpper)

                        Case EraNameTextKind.LOWER
                            Return strDate.Replace(strOldYear _
                                                    , DirectCast(Me.FormatDataJPS(i), String())(1).ToLower)

                        Case EraNameTextKind.NUMBER
                            Return strDate.Replace(strOldYear _
                                                    , DirectCast(Me.FormatDataJPI(i), Integer())(0).ToString)
                    End Select
                    Exit For
                End If
            Next
        End If

        Return strDate
    End Function

    ''' <summary>数値をフォーマット形式に沿った文字列型へ変換する</summary>
    ''' <param name="objNumber">変換前の値</param>
    ''' <param name="strFormat">フォーマット</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' サポート・データ型：
    ''' Integer, Long, Short, Single, Double, Decimal, Byte, SByte
    ''' これ以外を要求された場合は、toString()の返す内容となります。
    ''' </remarks>
    Public Function ToStringNumber(ByVal objNumber As Object, ByRef strFormat As String) As String
        ' Only an exact match with one of the eight listed types is formatted with strFormat under
        ' FormatGG; any other type, including the unsigned ones, returns ToString and ignores the
        ' format.
        Select Case objNumber.GetType
            Case GetType(Integer)
                Dim intValue As Integer = DirectCast(objNumber, Integer)
                Return intValue.ToString(strFormat, FormatGG)

            Case GetType(Long)
                Dim intValue As Long = DirectCast(objNumber, Long)
                Return intValue.ToString(strFormat, FormatGG)

            Case GetType(Short)
                Dim intValue As Short = DirectCast(objNumber, Short)
                Return intValue.ToString(strFormat, FormatGG)

            Case GetType(Double)
                Dim intValue As Double = DirectCast(objNumber, Double)
                Return intValue.ToString(strFormat, FormatGG)

            Case GetType(Decimal)
                Dim intValue As Decimal = DirectCast(objNumber, Decimal)
                Return intValue.ToString(strFormat, FormatGG)

            Case GetType(Single)
                Dim intValue As Single = DirectCast(objNumber, Single)
                Return intValue.ToString(strFormat, FormatGG)

            Case GetType(Byte)
                Dim intValue As Byte = DirectCast(objNumber, Byte)
                Return intValue.ToString(strFormat, FormatGG)

            Case GetType(SByte)
                Dim intValue As SByte = DirectCast(objNumber, SByte)
                Return intValue.ToString(strFormat, FormatGG)

        End Select

        Return objNumber.ToString
    End Function
#End Region

#Region "文字列型から値型への変換（エラーステート規定）"
    ''' <summary>文字列から時刻形式へ変換を試行し、成否をBooleanで返却する</summary>
    ''' <param name="strDate">文字列としての日付（ex. 19890108)</param>
    ''' <param name="datDate">結果を格納する参照先</param>
    ''' <returns>変換成否</returns>
    ''' <remarks></remarks>
    Public Function TryParseDate(ByRef strDate As String, ByRef datDate As Date) As Boolean
        ' Same three-step order as ParseDate, but every failure is swallowed; only the first step
        ' uses the raw text without the 元年 replacement. datDate is written only on success, and
        ' Nothing yields False.
        Dim bolTry As Boolean = False
        Dim datJP As Date
        Try
            datJP = Date.Parse(strDate, FormatGG)
            datDate = datJP
            bolTry = True
        Catch ex As Exception
        End Try

        If Not bolTry Then
            Try
                datJP = Date.Parse(strDate.Replace(REPLACE_JP_FIRSTYEAR_TEXT, REPLACE_JP_FIRSTYEAR_NUMBER), FormatJP)
                datDate = datJP
                bolTry = True
            Catch ex As Exception
            End Try
        End If

        If Not bolTry Then
            Try
                datJP = culJP.ParseEra2019(strDate.Replace(REPLACE_JP_FIRSTYEAR_TEXT, REPLACE_JP_FIRSTYEAR_NUMBER))
                If datJP <> Date.MinValue Then
                    datDate = datJP
                    bolTry = True
                End If
            Catch ex As Exception
            End Try
        End If

        Return bolTry
    End Function

    ''' <summary>整数値への文字列としての値を変換を試行し、成否をBooleanで返却する</summary>
    ''' <param name="strNumber">文字列としての番号</param>
    ''' <param name="intNumber">結果を格納する参照先</param>
    ''' <returns>変換成否</returns>
    ''' <remarks></remarks>
    Public Function TryParseInteger(ByRef strNumber As String, ByRef intNumber As Integer) As Boolean
        ' intNumber is left unchanged on failure; the parsing rules are the same as in
        ' ParseInteger.
        Dim intValue As Integer = 0
        Dim bolTry As Boolean = Integer.TryParse(strNumber, Globalization.NumberStyles.Integer, FormatGG, intValue)
        If bolTry Then
            intNumber = intValue
        End If
        Return bolTry
    End Function


    ''' <summary><para>整数値への文字列としての値を変換を試行し、成否をBooleanで返却する</para></summary>
    ''' <param name="strNumber">文字列としての番号</param>
    ''' <param name="intNumber">結果を格納する参照先</param>
    ''' <returns>変換成否</returns>
    ''' <remarks></remarks>
    Public Function TryParseLong(ByRef strNumber As String, ByRef intNumber As Long) As Boolean
        ' intNumber is left unchanged on failure; the parsing rules are the same as in ParseLong.
        Dim intValue As Long = 0
        Dim bolTry As Boolean = Long.TryParse(strNumber, Globalization.NumberStyles.Integer, FormatGG, intValue)
        If bolTry Then
            intNumber = intValue
        End If
        Return bolTry
    End Function

#End Region

#Region "プライベート関数"

    Private Function getString(ByRef objValue As Object) As String
        Return getString(objValue, String.Empty)
    End Function

    ''' <summary>
    ''' DBNull maps to strNullValue (empty text for the one-argument overload), strings pass
    ''' through, Nothing comes back as Nothing, and other objects use ToString.
    ''' </summary>
    Private Function getString(ByRef objValue As Object, ByRef strNullValue As String) As String
        If IsDBNull(objValue) Then
            Return strNullValue
        End If
        Try
            Return DirectCast(objValue, String)
        Catch ex As Exception
            Return objValue.ToString
        End Try
    End Function

#End Region
End Class
#End Region
