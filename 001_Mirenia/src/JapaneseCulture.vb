''' <summary>
''' Converts dates in the eras after Heisei to and from text by passing them through Heisei, which
''' the supplied format info can already handle. Parsing rewrites the leading era name, initial,
''' romanized name or number to 平成. It then shifts the year so leap years line up, parses with the
''' format info, and adds the years between the two era starts. Formatting reverses this: it moves
''' the date back into Heisei, formats it, then swaps the era names. Era lookups store the matched
''' era in private fields, and the offset and name replacement read those fields, so a lookup must
''' run before each conversion.
''' </summary>
Public Class JapaneseCulture

    Private _eraInfo As New List(Of stEraInfo)
    Property EraInfo As List(Of stEraInfo)
        Get
            Return _eraInfo
        End Get
        Set(ByVal value As List(Of stEraInfo))
            ' Only entries numbered 5 or more are kept, keyed by the negated number so the list
            ' comes out highest number first; numbers 5 and 6 give the order 6, 5. A duplicate
            ' number makes Add throw, and a non-numeric Number makes Parse throw.
            Dim wDic As New SortedDictionary(Of Integer, stEraInfo)
            For Each ei In value
                If Integer.Parse(ei.Number) >= 5 Then wDic.Add(Integer.Parse(ei.Number) * -1, ei)
            Next
            _eraInfo = New List(Of stEraInfo)
            For Each w In wDic
                _eraInfo.Add(w.Value)
            Next
        End Set
    End Property

    Structure stEraInfo
        Public Number As String
        Public Japanese As String
        Public FirstDate As Date
        Public Alphabetical As String
    End Structure

    ''' <summary>
    ''' These hold the era found by the last successful lookup and stay empty or zero until one
    ''' succeeds.
    ''' </summary>
    Private Era2019Japanese As String = ""
    Private Era2019Alphabetical As String = ""
    Private Era2019Number As String = ""
    Private Era2019FirstYear, Era2019FirstMonth, Era2019FirstDay As Integer
    Private ReadOnly Property Era2019YearsFromPrevious As Integer
        Get
            ' This is the number of years between Heisei's start and the current era's start; a
            ' first year of 2019 gives 30.
            Return Era2019FirstYear - HeiseiFirstYear
        End Get
    End Property
    Private Const HeiseiFirstYear As Integer = 1989

    Private myFormatJP As System.Globalization.DateTimeFormatInfo

    Sub New(ByVal formatInfo As System.Globalization.DateTimeFormatInfo)
        myFormatJP = formatInfo
    End Sub

    Function ParseEra2019(ByVal strDate As String) As Date
        Dim HeiseiBaseDate As Date
        Dim intShift As Integer
        Dim dateString As String = ChangeEra2019ToHeisei(strDate)
        ' An empty result means no known era prefix matched, and the default Date is returned
        ' instead of throwing; parse failures are rethrown.
        If dateString <> "" Then
            Try
                HeiseiBaseDate = DateTime.Parse(toLeapHeisei(dateString, intShift), myFormatJP)
                ' The text is parsed as a Heisei date and then shifted. With an offset of 30, era
                ' year 2 parses as Heisei 4 (1992) and becomes 2020.
                ParseEra2019 = HeiseiBaseDate.AddYears(Era2019YearsFromPrevious - intShift)
            Catch ex As Exception
                Throw
            End Try
        Else
            Return Nothing
        End If
    End Function
    Function TryParseEra2019(ByVal strDate As String, ByRef datDate As Date) As Boolean
        Dim HeiseiBaseDate As Date
        Dim intShift As Integer
        Dim dateString As String = ChangeEra2019ToHeisei(strDate)
        ' datDate is left untouched when no era prefix matches or parsing fails.
        TryParseEra2019 = False
        If dateString <> "" Then
            TryParseEra2019 = Date.TryParse(toLeapHeisei(dateString, intShift), myFormatJP, System.Globalization.DateTimeStyles.None, HeiseiBaseDate)
            If TryParseEra2019 Then
                datDate = HeiseiBaseDate.AddYears(Era2019YearsFromPrevious - intShift)
            End If
        End If
    End Function
    Function ToJpEra2019(ByVal wDate As Date, ByVal strFormat As String) As String
        Dim wWareki As String = Nothing
        ' This lookup also loads the era fields that the year offset and the name replacement
        ' read.
        If IsEra2019Date(wDate) Then
            ' The date is shifted back into the Heisei range so the formatter emits Heisei text.
            ' Its era name is then replaced. 29 February becomes the 28th in a Heisei year that
            ' is not a leap year, so the day fields (d, dd) then take the day itself.
            Dim HeiseiBaseDate As Date = wDate.AddYears(Era2019YearsFromPrevious * -1)
            If HeiseiBaseDate.Day <> wDate.Day Then
                ' The pattern matches d or dd only when no other d is next to it, so the day-name
                ' fields ddd and dddd keep their meaning. Example: 29 February 2020 minus 30 years
                ' is 28 February 1990, so d is replaced by 29.
                strFormat = System.Text.RegularExpressions.Regex.Replace(strFormat, "(?<!d)dd?(?!d)", CStr(wDate.Day))
            End If
            wWareki = HeiseiBaseDate.ToString(strFormat, myFormatJP)
            wWareki = replaceEraNameHeiseiToEra2019(wWareki)
        Else
            ' Dates before every listed era start are formatted directly by the format info.
            wWareki = wDate.ToString(strFormat, myFormatJP)
        End If
        Return wWareki
    End Function
    Function IsEra2019Date(ByVal wDate As Date) As Boolean
        Dim RET As Boolean = False
        ' EraInfo is ordered highest number first, so the first entry whose start date has been
        ' reached wins; an empty list returns False and leaves the era fields as they were.
        For i As Integer = 0 To EraInfo.Count - 1
            With EraInfo(i).FirstDate
                If wDate.Year > .Year OrElse
                    (wDate.Year = .Year AndAlso wDate.Month > .Month) OrElse
                    (wDate.Year = .Year AndAlso wDate.Month = .Month AndAlso wDate.Day >= .Day) Then
                    RET = True
                    eraInfoValues = EraInfo(i)
                    Exit For
                End If
            End With
        Next
        Return RET
    End Function
    Function IsEra2019Date(ByVal pDate As Date, ByRef pEraInfo As stEraInfo) As Boolean
        If IsEra2019Date(pDate) Then
            ' The result is built from the fields the lookup just set, not read from EraInfo.
            pEraInfo = New stEraInfo With {.Number = Era2019Number, .Japanese = Era2019Japanese, .Alphabetical = Era2019Alphabetical, .FirstDate = New Date(Era2019FirstYear, Era2019FirstMonth, Era2019FirstDay)}
            Return True
        Else
            Return False
        End If
    End Function
    Private WriteOnly Property eraInfoValues As stEraInfo
        Set(ByVal value As stEraInfo)
            Era2019Japanese = value.Japanese
            Era2019Alphabetical = value.Alphabetical
            Era2019Number = value.Number
            Era2019FirstYear = value.FirstDate.Year
            Era2019FirstMonth = value.FirstDate.Month
            Era2019FirstDay = value.FirstDate.Day
        End Set
    End Property
    Private Function replaceEraNameHeiseiToEra2019(ByVal wWareki As String) As String
        ' The full name is replaced before the single character; otherwise 平成 would become the new
        ' initial followed by 成.
        wWareki = wWareki.Replace("平成", Era2019Japanese)
        wWareki = wWareki.Replace("平", Era2019Japanese(0))
        wWareki = wWareki.Replace("H", Era2019Alphabetical.ToUpper)
        wWareki = wWareki.Replace("h", Era2019Alphabetical.ToLower)
        Return wWareki
    End Function
    Private Function ChangeEra2019ToHeisei(ByVal strDate As String) As String
        Dim wEraName As String = String.Empty
        ChangeEra2019ToHeisei = String.Empty
        For i As Integer = 0 To EraInfo.Count - 1
            Dim wFound As Boolean = True

            With EraInfo(i)
                wEraName = .Japanese
                ' For each era the prefixes are tried in this order: Japanese name, its first
                ' character, upper-case romanized name, lower-case romanized name, and finally the
                ' number. The first match ends the search and loads that era's fields. No match
                ' leaves the result empty.
                If Not isEra2019Name(strDate, wEraName, ChangeEra2019ToHeisei) AndAlso
                    Not isEra2019Name(strDate, wEraName(0), ChangeEra2019ToHeisei) Then
                    wEraName = .Alphabetical.ToUpper()
                    If Not isEra2019Name(strDate, wEraName, ChangeEra2019ToHeisei) AndAlso
                        Not isEra2019Name(strDate, wEraName.ToLower(), ChangeEra2019ToHeisei) Then
                        wEraName = .Number
                        If Not isEra2019Name(strDate, wEraName, ChangeEra2019ToHeisei) Then
                            wFound = False
                        End If
                    End If
                End If
                If wFound Then
                    eraInfoValues = EraInfo(i)
                    Exit For
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Narrows full-width characters and moves the Heisei year by the offset's remainder over 4
    ''' (2 for an offset of 30), so the year has the new era's leap years and 29 February parses.
    ''' intShift receives the years moved; text without a year number after 平成 is not moved.
    ''' </summary>
    Private Function toLeapHeisei(ByVal dateString As String, ByRef intShift As Integer) As String
        Dim strNarrow As String = StrConv(dateString, VbStrConv.Narrow)
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(strNarrow, "^平成\s*(\d+)")
        intShift = 0
        If Not m.Success Then Return strNarrow
        intShift = Era2019YearsFromPrevious Mod 4
        Return "平成" & (CInt(m.Groups(1).Value) + intShift) & strNarrow.Substring(m.Length)
    End Function
    Private Function isEra2019Name(ByVal strDate As String, ByVal strEra As String, ByRef strHeisei As String) As Boolean
        isEra2019Name = False
        ' Only a leading match counts; the matched prefix is dropped and 平成 put in its place, so a
        ' prefix R followed by 2/4/1 becomes 平成2/4/1.
        If strDate.StartsWith(strEra) Then
            strHeisei = "平成" + strDate.Substring(strEra.Length)
            isEra2019Name = True
        End If
    End Function
    Function ReplaceEra2019NameJpToAlpha(ByVal strWareki As String) As String
        For i As Integer = 0 To EraInfo.Count - 1
            ' Only the first era whose Japanese name appears anywhere in the text is swapped, at
            ' every occurrence; the stored era fields are not touched.
            If strWareki.IndexOf(EraInfo(i).Japanese) >= 0 Then
                strWareki = strWareki.Replace(EraInfo(i).Japanese, EraInfo(i).Alphabetical)
                Exit For
            End If
        Next
        Return strWareki
    End Function
End Class
