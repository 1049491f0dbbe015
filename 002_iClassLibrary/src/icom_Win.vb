' Shared helpers for a Windows Forms program: text slicing and formatting, Japanese era date
' conversion, kanji numerals, base-35 keys, spreadsheet column letters, modal dialogs, key=value
' control files, launching and ending processes, and running SQL scripts. Day_Conv is the hub for
' dates: gAge and day_of_the_week convert through it, and on first use it fills the shared era
' table Gen by calling Mk_Gen. iMsg and Itiran open their dialogs through ScreenOpen, which may
' hide the caller, shows the new form modally and then shows the caller again. Those two exchange
' data with their dialogs through the shared MsgT and It. Database work goes through the inherited
' MySql, db_read, db_put and idr.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.IO.Stream
Imports System.IO.FileStream
Imports System.IO.StreamReader
Imports System.Text
Imports System.Text.Encoding
Imports System.Reflection
Imports VB = Microsoft.VisualBasic

Public Class icom_Win
    Inherits idb_Win

    Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    ''' <summary>
    ''' Used by GO_exe. The handles are passed as 32-bit Integer values.
    ''' </summary>
    Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    ''' <summary>
    ''' ScreenOpen uses these with GetSystemMenu and RemoveMenu to take the Close command off a
    ''' dialog's system menu, so the user cannot close the dialog from its title bar.
    ''' </summary>
    Public Const SC_CLOSE As Long = &HF060&
    Public Const MF_BYCOMMAND As Long = &H0&
    Declare Function GetSystemMenu Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal bRevert As Integer) As IntPtr
    Declare Function RemoveMenu Lib "user32.dll" (ByVal hMenu As IntPtr, ByVal nPosition As Integer, ByVal wFlags As Integer) As Integer

    'Unlha32.dll
    Declare Function UnlhaCheckArchive Lib "unlha32" (ByVal szFileName As String, ByVal iMode As Integer) As Integer
    Declare Function Unlha Lib "unlha32" (ByVal hwnd As Integer, ByVal szCmdLine As String, ByVal szOutput As String, ByVal dwSize As Integer) As Integer

    ''' <summary>
    ''' Kinds for iMsg's Btn argument. iMsg reads the tens digit as the kind and the units digit as
    ''' the button set, so CStr(Situmon + 4), which is "24", asks a yes/no question with icon 1.
    ''' </summary>
    Public Const Keikoku As Short = 10
    Public Const Situmon As Short = 20
    Public Const Mate As Short = 30
    Public Const Tuuti As Short = 40

    ''' <summary>
    ''' A single instance shared by the whole program. iMsg overwrites every field except Ans on
    ''' each call and returns Ans after the dialog closes, so two messages cannot be prepared at the
    ''' same time.
    ''' </summary>
    Public Shared MsgT As MM
    Public Structure MM
        Dim txt As String         'メッセージテキスト
        Dim TTL As String         'メッセージタイトル
        Dim Btn As Byte           '表示ボタンのタイプ  0:OKのみ 1:Yes & No
        Dim Def_Btn As Byte       '既定のボタンの指定 0:なし 1:１番目のボタン 2:２番目のボタン
        Dim Icon As Byte          '表示アイコンの指定 0:無し 1:注意☆ 2:質問? 3:情報!
        Dim Clr As System.Drawing.Color   'MsgBoxの背景色
        Dim Ans As Byte           'MsgBoxの返り値をセット 6:(はい/OK) 7:(いいえ)
    End Structure

    Public Shared BCD As Barcode
    Public Structure Barcode
        Dim tk As Byte              '特定健診:9  長寿健診:1
        Dim tk_n As String
        Dim bo As Byte
        Dim bo_n As String
        Dim pj As Byte
        Dim pj_n As String
        Dim gy As Byte
        Dim gy_n As String
        Dim sx As Byte
        Dim sx_n As String
        Dim so As Byte
        Dim so_n As String
        Dim 個人番号 As Byte
        '住所
        Dim 都道府県 As String
        Dim 県 As String
        Dim 市区町村 As String
        Dim 市 As String
    End Structure

    ''' <summary>
    ''' Era table. It starts with one column, so Day_Conv sees GetLength(1) &lt;= 1 and calls Mk_Gen
    ''' to fill it on first use.
    ''' </summary>
    Public Shared Gen(,) As String = New String(3, 0) {}
    ''' <summary>
    ''' Before iKin runs, Kins(0) holds the amount to break down. Afterwards, Kins(1) to Kins(9)
    ''' hold the count of the denomination found at the same index of OKane.
    ''' </summary>
    Public Shared Kins(9) As Integer
    ''' <summary>
    ''' iKin assigns the denomination values, smallest at index 1 and largest at index 9; index 0
    ''' holds 0 and is never used as a divisor.
    ''' </summary>
    Public Shared OKane(9) As Short
    ''' <summary>
    ''' Itiran fills this with "key : text" rows before opening ORItiran, and after the dialog
    ''' closes it reads It(0) as the key and It(1) as the text.
    ''' </summary>
    Public Shared It() As String
    ''' <summary>
    ''' When True, ScreenOpen leaves the calling form visible for the next dialog. ScreenOpen resets
    ''' it to False after every dialog, so each use has to set it again.
    ''' </summary>
    Public Shared BkFM As Boolean
    ''' <summary>
    ''' AcPrint writes this as the third line of PRINT.ini.
    ''' </summary>
    Public Shared mFonts As String
    ''' <summary>
    ''' Itiran passes this as the background colour of its "not found" message.
    ''' </summary>
    Public Shared Col As System.Drawing.Color    '1;0;0;0(Black)
    Public Shared Mbo As String
    Public Shared Elm As Boolean
    Public Shared Mbo2 As Boolean
    '******************************************************************************
    '機能      :左から指定文字取得
    'パラメータ:Param1 - [I]文字列
    '         :Param2 - [I]切り出し文字数
    '戻り値  :切り出し文字列
    '機能説明  :必ず全体をSpace(0)にして返す。
    '******************************************************************************
    Public Shared Function iLeft(ByVal wk As String, ByVal i As Short) As String

        ' Returns "" both for Nothing (VB treats Nothing as equal to "") and for a count of zero
        ' or less. A count past the end returns the whole string, so iLeft("abc", 5) is "abc".
        iLeft = ""
        If wk = Nothing Or i <= 0 Then Exit Function

        If wk.Length < i Then
            iLeft = wk
        Else
            iLeft = wk.Substring(0, i)
        End If

    End Function
    '******************************************************************************
    '機能      :右から指定文字取得
    'パラメータ:Param1 - [I]文字列
    '         :Param2 - [I]切り出し文字数
    '戻り値  :切り出し文字列
    '機能説明  :必ず全体をSpace(0)にして返す。
    '******************************************************************************
    Public Shared Function iRight(ByVal wk As String, ByVal i As Short) As String

        ' Same rules as iLeft, taken from the end: iRight("12345", 2) is "45" and iRight("12", 5)
        ' is "12".
        iRight = ""
        If wk = Nothing Or i <= 0 Then Exit Function

        If wk.Length < i Then
            iRight = wk
        Else
            iRight = wk.Substring(wk.Length - i)
        End If

    End Function
    '******************************************************************************
    '機能      :時間取得
    'パラメータ:Param1 - [I]変換方法 ※下記を参照 
    '          :Param2 - [I]秒のあり/なし 0="なし" 1="あり"
    '戻り値  :変換時間
    '機能説明  :システム時間を指定された変換方法に従って変換する
    '         :<変換方法>
    '         : S :NNNN形式 秒なしの場合はNNN
    '         : S::(時分秒)の間に:が入る
    '         : G :NN時NN分NN秒の形式(ただし全角)
    '******************************************************************************
    Public Shared Function TimeNow(ByVal cnv As String, ByVal sw As Byte) As String

        ' Index 0 is unused. At 9:05:07, "S" gives "0905" or "090507", "S:" gives "09:05" or
        ' "09:05:07", and "G" gives full-width 9時5分 with 7秒 and no zero padding. Any other cnv
        ' returns Nothing.
        Dim bTime(3) As Short

        bTime(1) = Date.Now.Hour
        bTime(2) = Date.Now.Minute
        bTime(3) = Date.Now.Second

        TimeNow = Nothing

        Select Case cnv
            Case "S"        '時分秒
                TimeNow = Format$(bTime(1), "00") & Format$(bTime(2), "00")
                If sw = 1 Then TimeNow &= Format$(bTime(3), "00")
            Case "S:"       '時:分:秒
                TimeNow = Format$(bTime(1), "00") & ":" & Format$(bTime(2), "00")
                If sw = 1 Then TimeNow = TimeNow & ":" & Format$(bTime(3), "00")
            Case "G"        '時分秒(ただし全角)
                ' StrConv receives each number converted to text under Option Strict Off, and
                ' vbWide turns its digits into full-width characters.
                TimeNow = StrConv(bTime(1), vbWide, 0) & "時" & StrConv(bTime(2), vbWide, 0) & "分"
                If sw = 1 Then TimeNow = TimeNow & StrConv(bTime(3), vbWide, 0) & "秒"
        End Select

    End Function
    '******************************************************************************
    '機能      :List.Boxから選択リストの取得
    'パラメータ:Param1 - [I]List.Box
    '戻り値  :編集済みの文字列
    '機能説明  :NCのList.BoxをSelectの条件式に使用する文字列に置き換える
    '******************************************************************************
    Public Shared Function Lst_Multi(ByVal LstB As System.Windows.Forms.ListBox) As String
        Dim i As Short

        ' Returns "" when nothing is selected, so callers can test for an empty condition.
        Lst_Multi = ""
        If LstB.SelectedIndex = -1 Then Exit Function
        If LstB.Items.Count = 0 Then Exit Function
        Lst_Multi = "'"
        For i = 0 To LstB.Items.Count - 1

            If LstB.GetSelected(i) = True Then
                ' Only the first two characters of each selected item are used, as its code. With
                ' "01 A" and "03 C" selected, the text grows to "'01','03','".
                Lst_Multi = Lst_Multi & iLeft(LstB.Items(i), 2) & "','"
            End If
        Next
        ' Cuts the trailing ",'" so the example above ends as "'01','03'". The loop index is
        ' Short, which caps the list at 32767 items.
        Lst_Multi = iLeft(Lst_Multi, Lst_Multi.Length - 2)

    End Function

    ''' <summary>
    ''' Dbl Mod 1 keeps the sign, so for a negative value the fraction is never &gt;= 0.5 and the
    ''' Else branch is taken. The \ operator first converts a Double operand to Long with rounding,
    ''' so 2.5 gives (3.0)\1 = 3 and 2.4 gives 2.
    ''' </summary>
    Public Shared Function iRound(ByVal Dbl As Double) As Integer
        Dim DD As Double
        iRound = 0
        DD = Dbl Mod 1

        If DD >= 0.5 Then
            iRound = (Dbl + 0.5) \ 1
        Else
            iRound = Dbl \ 1
        End If
    End Function
    '******************************************************************************
    '機能      :数値を漢数字に変換
    'パラメータ:Param1 - [I]漢数字に変換されるString型数値
    '戻り値    :漢数字
    '機能説明  :
    '******************************************************************************
    Public Shared Function KanNo(ByVal No As String) As String
        ' Digits become kanji by index. KanETA(i) is the place name for the i-th digit from the
        ' right: ones, tens, hundreds, thousands, then 万, 十, 百 and 千 for the next places, and 億 at
        ' the ninth. Index 0 and index 1 hold full-width spaces that Trim removes, so the ones
        ' place has no suffix. Any character that is not a digit makes Integer.Parse throw, and
        ' more than nine digits runs past KanETA.
        Dim KanSuuji() As String = New String(9) {"零", "一", "二", "三", "四", "五", "六", "七", "八", "九"}
        Dim KanETA() As String = New String(9) {"　", "　", "十", "百", "千", "万", "十", "百", "千", "億"}
        Dim num() As String
        Dim i, Keta As Short
        Dim wk As String
        KanNo = ""
        If No = Nothing Or No = "" Then Exit Function

        Keta = No.Trim().Length
        ReDim num(Keta)
        wk = No.Trim()
        ' num is filled from the right, so num(1) is the ones digit. For "1203", num(1..4) become
        ' 三, 零, 二 and 一.
        For i = 1 To Keta
            num(i) = KanSuuji(Integer.Parse(wk.Substring(Keta - i, 1)))
        Next
        For i = 1 To Keta
            ' A leading 一 is dropped in the tens, hundreds and thousands places, and also in the
            ' 10万 to 1000万 places, so 10 reads 十 and not 一十. It is kept in the ones, 万 and 億
            ' places.
            If i <> 1 And i <> 5 And i <> 9 And num(i) = "一" Then
                num(i) = ""
            End If

            ' Zero digits are skipped together with their place name. Only the single-digit input
            ' "0" yields 零. For "1203" the loop builds 三, then 二百三, then 千二百三.
            If (i > 1 And num(i) = "零") Or (Keta <> 1 And num(i) = "零") Then
            Else
                KanNo = num(i) & KanETA(i).Trim() & KanNo
            End If
        Next
    End Function
    '******************************************************************************
    '機能      :生年月日取得→年齢
    'パラメータ:Param1 - [I]基準日
    '         :Param2 - [I]生年月日
    '戻り値    :変換後時間
    '機能説明  :パラメータ1の基準日に於いてのパラメータ2の年齢をもとめる
    '          :但し生年月日は元号S,T,H,M,年月日の形式
    '******************************************************************************
    Public Shared Function gAge(ByVal Kdate As String, ByVal Bdate As String) As Integer
        Dim iYear As Integer
        Dim Dd1 As DateTime
        Dim Day1, Day2 As DateTime
        Dim sp As TimeSpan

        gAge = 0
        ' The two dates are swapped when needed so that Day1 is always the later one, which means
        ' the result is never negative. Both strings must be in a form Day_Conv can read.
        If DateTime.Parse(Day_Conv(Kdate, "S/")) < DateTime.Parse(Day_Conv(Bdate, "S/")) Then
            Day1 = DateTime.Parse(Day_Conv(Bdate, "S/"))
            Day2 = DateTime.Parse(Day_Conv(Kdate, "S/"))
        Else
            Day1 = DateTime.Parse(Day_Conv(Kdate, "S/"))
            Day2 = DateTime.Parse(Day_Conv(Bdate, "S/"))
        End If
        iYear = Day1.Year - Day2.Year

        ' For a 29 February date, when the later year has no leap day the anniversary is taken as
        ' 1 March. With 2000/02/29 against 2021/02/28, the anniversary is 2021/03/01, so the
        ' result is 20.
        If Day2.Month = 2 And Day2.Day = 29 And DateTime.IsLeapYear(Day1.Year) = False Then
            Dd1 = New DateTime(Day1.Year, 3, 1)
        Else
            Dd1 = New DateTime(Day1.Year, Day2.Month, Day2.Day)
        End If

        sp = Day1.Subtract(Dd1)

        ' Before the anniversary in the later year, one year is taken off. With birth 1990/10/05
        ' and reference 2020/10/04, the year difference is 30 and the result is 29.
        If sp.TotalDays < 0 Then
            iYear = iYear - 1
        End If

        gAge = iYear

    End Function
    '******************************************************************************
    '機能      :時間文字列整形
    'パラメータ:Param1 - [I]編集される入力文字列 
    '          :Param2 - [I]変換方法        ※下記を参照 
    '戻り値    :変換文字列
    '機能説明  :入力されたデータを指定された変換方法に従って変換する
    '         :<変換方法>
    '         : S :入力文字列の時:分:秒の間の':'を取り払う
    '         : S::入力文字列の時分秒の間に':'を挿入する
    '******************************************************************************
    Public Shared Function FD_Time(ByVal wk As String, ByVal cnv As String) As String
        Dim sTime As String
        Dim i As Short

        wk = wk.Trim()
        sTime = ""

        Select Case cnv
            Case "S"
                ' wk is converted to a Date implicitly, and every colon is then removed from
                ' whatever the system's long time format produces, so the digit count depends on
                ' that format.
                sTime = FormatDateTime(wk, DateFormat.LongTime)
                Do
                    i = sTime.IndexOf(":")
                    If i = -1 Then Exit Do
                    sTime = iLeft(sTime, i) & sTime.Substring(i + 1)
                Loop
            Case "S:"
                i = 1
                sTime = ""
                ' Every two characters become one field: "0905" becomes ":09:05", and a trailing
                ' odd character is dropped. Input shorter than two characters leaves sTime empty,
                ' so the Substring(1) that follows throws.
                Do
                    If wk.Length < (2 * i) Then Exit Do
                    sTime = sTime & ":" & wk.Substring((i - 1) * 2, 2)
                    i = i + 1
                Loop
                ' Drops the leading colon, then pads to seconds: "09:05" becomes "09:05:00" and
                ' "09" becomes "09:00:00". Any cnv other than "S" or "S:" returns "".
                sTime = sTime.Substring(1)
                If sTime.Length = 5 Then sTime = sTime & ":00"
                If sTime.Length = 2 Then sTime = sTime & ":00:00"
        End Select
        FD_Time = sTime
    End Function

    '******************************************************************************
    '機能      :メッセージBOXの表示
    'パラメータ:Param1 - [I]メッセージ内容
    '　　　　  :Param2 - [I]表示するアイコンとボタンを指定(Keikoku/Situmon/Mate/Tuuti + 4:はい・いいえ)
    '　　　　  :Param3 - [I]表示するタイトルを指定
    '         :Param4 - [I]オプションを指定(文字列 '+'で区切る)
    '　　　　  : ○ [DF]   - カーソルはデフォルトのボタン
    '　　　　  : ○ [DYES] - カーソルは[はい]のボタン
    '　　　　  : ○ [DNO]  - カーソルは[いいえ]のボタン
    'パラメータ:Param5 - [I]背景色
    '         :Param6 - [I]呼び出し元フォーム
    '戻り値    :押されたボタン
    '******************************************************************************
    Public Shared Function iMsg(ByVal Msg As String, ByVal Btn As String, ByVal Title As String, _
                          ByVal Opt As String, ByVal Colr As System.Drawing.Color, ByVal FM As System.Windows.Forms.Form) As Short
        Dim Inf(5) As String
        Dim i As Short
        Dim s As String
        Dim Othr As ORMsg
        Dim bButton As Long

        MsgT.txt = Msg
        MsgT.TTL = Title
        MsgT.Icon = 0
        MsgT.Btn = 0

        ' The tens digit picks the icon: Keikoku gives 0, Situmon 1, Mate 2 and Tuuti 3. Any other
        ' tens value keeps icon 0.
        bButton = (CLng(Btn) \ 10) * 10

        If bButton = Keikoku Then
            MsgT.Icon = 0
        ElseIf bButton = Situmon Then
            MsgT.Icon = 1
        ElseIf bButton = Mate Then
            MsgT.Icon = 2
        ElseIf bButton = Tuuti Then
            MsgT.Icon = 3
        End If

        Dim Dblr As Double
        ' A units digit of 4 gives yes/no buttons (Btn 1). Any other value keeps the OK-only
        ' button reset above.
        Dblr = CDbl(Btn) Mod 10

        If Dblr = 0 Then
            MsgT.Btn = 0
        ElseIf Dblr = 4 Then
            MsgT.Btn = 1
        End If

        ' The default button is the first one unless Opt says otherwise. Opt must not be Nothing,
        ' because it is split below.
        MsgT.Def_Btn = 1

        Erase Inf
        Inf = Opt.Split("+")
        ' Options are applied left to right, so the last one wins: "DNO+DF" ends with Def_Btn 0.
        ' Unknown options and an empty Opt leave the default unchanged.
        For i = 0 To Inf.Length - 1
            s = Inf(i)
            If s = "DYES" Or s = "DOK" Then MsgT.Def_Btn = 1
            If s = "DNO" Then MsgT.Def_Btn = 2
            If s = "DF" Then MsgT.Def_Btn = 0
        Next

        '背景色
        MsgT.Clr = Nothing
        ' Only the red, green and blue channels are compared with Color.Empty, so a colour whose
        ' channels equal Color.Empty's, such as black, leaves Clr at its default value.
        If Colr.R <> Drawing.Color.Empty.R Or Colr.G <> Drawing.Color.Empty.G Or Colr.B <> Drawing.Color.Empty.B Then
            MsgT.Clr = Colr
        End If


        ' ScreenOpen shows ORMsg modally, so MsgT.Ans is read only after the dialog has closed.
        Othr = New ORMsg()
        ScreenOpen(Othr, FM)

        Return MsgT.Ans
    End Function

    Public Shared Sub ScreenOpen(ByVal nFM As System.Windows.Forms.Form, ByVal oFM As System.Windows.Forms.Form)

        nFM.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen

        ' A new form whose Name starts with "OR" never hides the caller. Any other form hides the
        ' caller unless BkFM is True.
        If iLeft(nFM.Name, 2) <> "OR" Then
            If BkFM = False Then oFM.Hide()
        End If

        Dim menu As IntPtr
        ' Reading nFM.Handle creates the window before ShowDialog, so the Close command can be
        ' removed from its system menu before the form appears.
        menu = GetSystemMenu(nFM.Handle, 0)
        RemoveMenu(menu, SC_CLOSE, MF_BYCOMMAND)

        Try
            ' ShowDialog blocks until the form closes, with oFM as its owner. If it throws, the
            ' message is shown and Dispose is skipped, but the caller is still shown again.
            nFM.ShowDialog(oFM)
            nFM.Dispose()
        Catch ex As Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try

        ' Runs whether or not the caller was hidden. BkFM is reset so that its effect lasts for
        ' one dialog only.
        oFM.Show()
        BkFM = False

    End Sub

    'コントロール配列を見つける(Find)
    Public Shared Function GetControlArrayByName(ByVal FM As System.Windows.Forms.Form, ByVal Name As String)

        Dim LisT As New ArrayList()

        ' Collects Name1, Name2 and so on until the first missing number, so a gap ends the
        ' search: with Text1, Text2 and Text4, only the first two are returned.
        For i As Integer = 1 To Int32.MaxValue
            Dim ctl As Object = FindControlByFieldName(FM, Name & i.ToString())
            If ctl Is Nothing Then
                Exit For
            Else
                LisT.Add(ctl)
            End If
        Next

        If LisT.Count = 0 Then Return Nothing

        ' Returns Nothing when Name1 does not exist. The array's element type is the type of the
        ' first control found, so every later control must be assignable to that type for ToArray
        ' to succeed.
        Return LisT.ToArray(LisT(0).GetType())

    End Function

    '名前
    Public Shared Function FindControlByFieldName(ByVal FM As System.Windows.Forms.Form, ByVal Name As String)
        Dim PropinfO As PropertyInfo
        Dim FieldinfO As FieldInfo

        ' Looks for a property first and then a field with exactly this name, case-sensitive,
        ' declared on the form's own class, public or not. Members inherited from base classes are
        ' not found.
        Dim TypE As Type = FM.GetType()
        'プロパティを取得
        PropinfO = TypE.GetProperty(Name, BindingFlags.NonPublic Or _
                    BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        If PropinfO IsNot Nothing Then
            Return PropinfO.GetValue(FM, Nothing)
        End If

        'フィールドを取得
        FieldinfO = TypE.GetField(Name, BindingFlags.NonPublic Or _
                    BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        ' When neither a property nor a field matches, the result is Nothing, which is what ends
        ' GetControlArrayByName's loop.
        If FieldinfO Is Nothing Then
            Return Nothing
        End If

        Return FieldinfO.GetValue(FM)

    End Function
    '******************************************************************************
    '機能      :単一キー条件文字列取得
    'パラメータ:Param1 - [I]キー項目 
    '         :Param2 - [I]条件値
    '戻り値    :Select文条件
    '機能説明  :Between使用で条件を″引数1＝引数2″に変換する
    '******************************************************************************
    Public Shared Function keylike(ByVal FID As String, ByVal key As String) As String
        ' Quotes in key are doubled so the value stays inside its SQL literal. The condition is a
        ' range from key up to key followed by Chr(255): keylike("c_key", "O'K") gives
        ' c_key>='O''K' and c_key<='O''K' followed by that character and a closing quote.
        keylike = FID & ">='" & Replace(key, "'", "''") & "' and " & FID & "<='" & Replace(key, "'", "''") & Chr(255) & "'"
    End Function

    '******************************************************************************
    '機能      :COBOL文字列カット
    'パラメータ:Param1 - [I]Replicaデータ
    '         :Param2 - [I]切り出し区切り用文字列       全てPLAIN文字列
    '         :Param3 - [I]目的Replicaデータ場所 
    '戻り値  :文字列
    '機能説明  :
    '******************************************************************************
    Public Shared Function BwCut(ByVal wk As String, ByVal wk2 As String, ByVal sw As Short) As String
        Dim w() As String
        BwCut = ""
        ' sw is a 1-based field number: BwCut("A,B,C", ",", 2) is "B", and a field past the end,
        ' such as 4, gives "". sw must be at least 1, because 0 would index w(-1).
        w = Split(wk, wk2)
        If w.Length < sw Then
            BwCut = ""
        Else
            BwCut = w(sw - 1)
        End If
    End Function
    '******************************************************************************
    '機能      :文字列トリム
    'パラメータ:Param1 - [I]トリム文字列 
    '戻り値    :変換済み文字列
    '機能説明  :
    '******************************************************************************
    Public Shared Function iTrim(ByVal wk As String) As String
        ' Concatenating with "" turns Nothing into "". A result that is empty or only blanks is
        ' returned as a single space, not as "".
        iTrim = ("" & wk).Trim()
        If iTrim = "" Then
            iTrim = " "
        End If
    End Function

    Public Shared Function iString(ByVal Index As Short, ByVal wk As String) As String

        Dim sbf As StringBuilder
        Dim i As Short
        iString = ""
        ' Repeats wk Index times, so iString(3, "ab") is "ababab". An Index of 0 returns wk once,
        ' unchanged, while a negative Index skips the loop and returns "".
        If wk = "" Or Index = 0 Then
            iString = wk
            Exit Function
        End If

        sbf = New StringBuilder()
        For i = 1 To Index
            sbf.Append(wk)
        Next
        iString = sbf.ToString()
    End Function

    '******************************************************************************
    '機能      :１レコード抽出
    'パラメータ:Param1 - [I]キー項目のフィールド名
    '　　　　　:Param2 - [I]表示項目のフィールド名
    '　　　　　:Param3 - [O]一覧の表示結果で抽出したキー
    '　　　　  :Param4 - [I]フォーム
    'パラメータ:Param5 - [I]コマンドオブジェクト
    '戻り値    :一覧で選択されたデータ
    '******************************************************************************
    Public Shared Function Itiran(ByVal FLD1 As String, ByVal FLD2 As String, _
                  ByRef Key As String, ByVal FM As System.Windows.Forms.Form, ByVal cmd As System.Data.SqlClient.SqlCommand) As String
        Dim i As Short
        Dim s As Integer

        Itiran = ""
        Key = ""
        ' Key and the result are cleared first, so the caller gets "" when no query has been set
        ' in MySql.
        If idb_Win.MySql.Length = 0 Then Exit Function

        ' A nonzero result counts as data found and sets the size of It, so it is used as the row
        ' count.
        s = idb_Win.db_read(cmd, 1)                          'データーの存在を確認
        If s <> 0 Then
            ReDim It(s - 1)
            Do
                ' The current row is taken before Read is called, so the loop expects db_read to
                ' leave idr(1) on the first row. Each entry is the trimmed FLD1, then " : ", then
                ' FLD2.
                It(i) = idr(1)(FLD1).ToString().Trim() & " : " & idr(1)(FLD2)
                i += 1
            Loop While idr(1).Read()

            Dim Othr As ORItiran
            Othr = New ORItiran()
            ScreenOpen(Othr, FM)

            ' These are read after the dialog closes, as the selected key and text, and Key
            ' reaches the caller through ByRef.
            Key = It(0)
            Itiran = It(1)
        Else
            ' When no row is found, a Mate notice is shown and the function returns "".
            s = iMsg("指定の情報は存在しません。", CStr(Mate), "事前登録 未処理", "DOK", Col, FM)
        End If

    End Function

    '******************************************************************************
    '機能      :Report名のセットと起動
    'パラメータ:Param1 - [I]ReportNAME
    '　　　　　:Param2 - [I]PrintMode
    'パラメータ:Param3 - Process
    '　　　　  :Param4 - frm
    '　　　　  :Param5 - cmd
    '戻り値    :True/False
    '******************************************************************************
    Public Shared Function AcPrint(ByRef ReportName As String, ByVal PrintMode As Integer, ByVal Pcs As System.Diagnostics.Process, _
                            ByVal FM As System.Windows.Forms.Form, ByVal cmd As System.Data.SqlClient.SqlCommand) As Boolean

        Dim s As Integer
        Dim wYouKikan As String
        Dim wMsg As String

        AcPrint = True
        Dim wkExe As String = "A"

        If ReportName.Length = 0 Then
            s = iMsg("レポート名を指定して下さい。", CStr(Mate), "AcPrint", "DOK", Drawing.SystemColors.Control, FM)
            AcPrint = False
            Exit Function
        End If

        Try
            'sencomテーブルから取得
            idb_Win.MySql = "SELECT * FROM sencom WHERE c_id = 'AP' AND c_key = '" & Replace(ReportName, "'", "''") & "'"

            s = idb_Win.db_read(cmd, 1)                          'データーの存在を確認
            If s <> 0 Then
                If Trim("" & idr(1)("c_data")) <> "" Then
                    ReportName = idr(1)("c_data")
                    If Trim(idr(1)("c_seki")) <> "" Then
                        wYouKikan = idr(1)("c_seki")
                    End If
                    ' Mid$ from position 2 keeps everything after the first character of c_skey:
                    ' "AW" becomes "W". Without a matching row, wkExe stays "A".
                    wkExe = Mid$(idr(1)("c_skey"), 2)
                End If
            End If
            idr(1).Close()

        Catch ex As Exception
            wMsg = "データベースに基本帳票名が見つかりません。"
            GoTo Err_Msg
        End Try

        Try
            Dim sw As StreamWriter
            ' The old file is deleted and then written afresh with three lines in the system
            ' default encoding: print mode, report name and mFonts.
            System.IO.File.Delete(App & "\PRINT.ini")
            sw = New StreamWriter(App & "\PRINT.ini", True, System.Text.Encoding.Default)
            sw.WriteLine(PrintMode.ToString())
            sw.WriteLine(ReportName.ToString())
            sw.WriteLine(mFonts)
            sw.Close()
        Catch ex As Exception
            wMsg = "【ini】ファイルの書込みに失敗しました。"
            GoTo Err_Msg
        End Try

        'レポートの起動
        Try
            Dim youkikan As String
            ' When wkExe is "W", the report name itself is started from the App folder. Any other
            ' value starts the fixed file tellaclp.mdb from App.
            If wkExe = "W" Then
                youkikan = App & "\" & ReportName
            Else
                youkikan = App & "\tellaclp.mdb"
            End If
            Pcs.StartInfo.FileName = youkikan
            Pcs.Start()
        Catch ex As Exception
            wMsg = "帳票exe の起動に失敗しました。"
            GoTo Err_Msg
        End Try

        Exit Function

' Every failure path ends here: a warning shows the step's message with Err.Description as its
' title, and the function returns False.
Err_Msg:
        AcPrint = False
        s = iMsg(wMsg, CStr(Keikoku), Err.Description, "DOK", Drawing.SystemColors.Control, FM)

    End Function

    '******************************************************************************
    '機能      :テキストのNullチェック
    'パラメータ:Param1 - [I]TEXT
    '戻り値    :True = null
    '機能説明  :
    '******************************************************************************
    Shared Public Function iIsNull(ByVal text As String) As Boolean
        ' Nothing, an empty string and a string of only whitespace all count as null.
        If IsNothing(text) Then Return True
        If text Is String.Empty Then Return True
        If text.Trim() = "" Then Return True

        Return False
    End Function

    '******************************************************************************
    '機能      :Label Paint
    'パラメータ:Param1 - [I]Label NAME
    '         :Param2 - [I]OBJECT
    '         :Param3 - [I]e
    '戻り値    :
    '機能説明  :Label Paint
    '******************************************************************************
    Public Shared Sub Label_Paint(ByVal LBL As System.Windows.Forms.Label, ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim g As Graphics = e.Graphics
        Dim p As New Pen(SystemColors.ControlDarkDark)
        ' A dark rectangle is drawn one pixel inside the label's edge, then light lines are drawn
        ' over its top and left sides, which gives a two-tone border. Both pens are disposed after
        ' use.
        Dim r As New Rectangle(1, 1, LBL.Width - 2, LBL.Height - 2)
        g.DrawRectangle(p, r)
        p.Dispose()

        p = New System.Drawing.Pen(System.Drawing.SystemColors.ControlLightLight)
        e.Graphics.DrawLine(p, 1, 1, LBL.Width - 1, 1)

        e.Graphics.DrawLine(p, 1, 1, 1, LBL.Height - 1)
        p.Dispose()

    End Sub

    '******************************************************************************
    '機能      :金銭掲載表を金種表に
    'パラメータ:
    '戻り値    :
    '機能説明  :金銭掲載表を金種表に変換(個数の計算も行う)
    '******************************************************************************
    Public Shared Sub iKin()

        Dim k As Integer
        Dim i As Short

        ' The amount in Kins(0) is saved, because ReDim clears the whole array.
        k = Kins(0)

        OKane = {0, 1, 5, 10, 50, 100, 500, 1000, 5000, 10000}
        ReDim Kins(9)
        Kins(0) = k
        ' Greedy breakdown from the largest denomination down. 16782 gives one each of 10000,
        ' 5000, 1000 and 500, two of 100, one 50, three 10, no 5 and two 1.
        For i = 9 To 1 Step -1
            Kins(i) = k \ OKane(i)
            k = k - OKane(i) * Kins(i)
        Next i
    End Sub

    '******************************************************************************
    '機能      :
    'パラメータ:Param1 - [I]処理制御ファイル名
    '         :Param2 - [I]行
    '戻り値    : 処理制御ファイルの値
    '機能説明  : 処理制御ファイルの値を取得します
    '******************************************************************************

    Public Shared Function INF_Get(ByVal Inf As String, ByVal Gyo As String) As String
        Dim buff As String
        Dim wkBuf() As String
        Dim w As String

        w = ""

        ' Dir returns "" for a missing file, so the result is then "" without the file being
        ' opened.
        If Dir(Inf) = "" Then Return w

        Dim fs As New System.IO.FileStream(Inf, IO.FileMode.Open, IO.FileAccess.Read)
        Dim sr As New System.IO.StreamReader(fs, System.Text.Encoding.GetEncoding("Shift-JIS"))

        buff = sr.ReadLine()
        Do While buff IsNot Nothing
            ' Blank lines and lines starting with ' are skipped. A line is used only if splitting
            ' on "=" gives exactly two parts, so a value that itself contains "=" is never found.
            ' Keys are compared after Trim and are case-sensitive. The first match wins, so "PATH
            ' = C:\d" with Gyo "PATH" returns "C:\d". Closing the reader also closes its file
            ' stream.
            If iLeft(buff, 1) <> "'" And iLeft(buff, 1) <> "" Then
                wkBuf = buff.Split("=")
                If wkBuf.Length = 2 Then
                    If wkBuf(0).Trim() = Gyo Then
                        w = wkBuf(1).Trim()
                        Exit Do
                    End If
                End If
            End If
            buff = sr.ReadLine()
        Loop
        sr.Close()
        Return w
    End Function

    Public Shared Function INF_Get2(ByVal Inf As String, ByVal Gyo As String, ByVal sw As String) As String
        Dim buff As String
        Dim wkBuf() As String
        Dim w As String

        w = ""

        ' Works like INF_Get but splits on the caller's separator. A blank separator returns ""
        ' without opening the file.
        If Dir(Inf) = "" Or sw.Trim() = "" Then Return w

        Dim fs As New System.IO.FileStream(Inf, IO.FileMode.Open, IO.FileAccess.Read)
        Dim sr As New System.IO.StreamReader(fs, System.Text.Encoding.GetEncoding("Shift-JIS"))

        buff = sr.ReadLine()
        Do While buff IsNot Nothing
            If iLeft(buff, 1) <> "'" And iLeft(buff, 1) <> "" Then
                wkBuf = buff.Split(sw)
                If wkBuf.Length = 2 Then
                    If wkBuf(0).Trim() = Gyo Then
                        w = wkBuf(1).Trim()
                        Exit Do
                    End If
                End If
            End If
            buff = sr.ReadLine()
        Loop
        sr.Close()
        Return w
    End Function

    '******************************************************************************
    '機能      : 処理制御ファイルに値の設定を行います
    '******************************************************************************
    Public Shared Sub INF_Put(ByVal Inf As String, ByVal Gyo As String, ByVal Pbuf As String)
        Dim buff As String
        Dim wk() As String
        Dim w As String

        ' The whole file is read into w and then written back, so a missing file is left alone and
        ' no file is created.
        If Dir(Inf) = "" Then Exit Sub

        Dim fs As New System.IO.FileStream(Inf, IO.FileMode.Open, IO.FileAccess.Read)
        Dim sr As New System.IO.StreamReader(fs, System.Text.Encoding.GetEncoding("Shift-JIS"))
        Dim sw As System.IO.StreamWriter

        buff = sr.ReadLine()
        Do While buff IsNot Nothing
            ' Comment lines and blank lines are copied unchanged. Every line whose key matches is
            ' rewritten, not only the first. A key that is missing is not added.
            If iLeft(buff, 1) <> "'" And iLeft(buff, 1) <> "" Then
                wk = buff.Split("=")
                If wk.Length = 2 Then
                    If wk(0).Trim() = Gyo Then
                        ' The key text keeps its original spacing, but anything after "=" is
                        ' replaced, so "PATH = old" with Pbuf "new" becomes "PATH =new".
                        buff = wk(0) & "=" & Pbuf
                    End If
                End If
            End If
            w &= buff & vbCrLf

            buff = sr.ReadLine()
        Loop
        ' The reader is closed before the same file is opened for writing. The file is then
        ' overwritten in Shift-JIS, and every line, including the last, ends with CRLF.
        sr.Close()

        sw = New StreamWriter(Inf, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
        sw.Write(w)
        sw.Close()

    End Sub
    '******************************************************************************
    '機能      :1BYTE 数値への変換 (0-9,A-F)
    'パラメータ:Param1 - [I]文字列
    '戻り値    :0-9,A-F 1byte
    '機能説明  :文字列で受け取った16進数を数値に変換
    '******************************************************************************
    Public Shared Function iDec(ByVal BUF As String) As Integer

        iDec = 0
        ' Is <= "9" is a string comparison, so "0" to "9" take that branch and convert implicitly.
        ' Lowercase "a" to "f" match no case and return 0.
        Select Case BUF
            Case Is <= "9"
                iDec = BUF
            Case "A"
                iDec = 10
            Case "B"
                iDec = 11
            Case "C"
                iDec = 12
            Case "D"
                iDec = 13
            Case "E"
                iDec = 14
            Case "F"
                iDec = 15
        End Select

    End Function
    '******************************************************************************
    '機能      :1 BYTE 数値への変換 (0-9,A-F) 16進の時
    '         :1 BYTE 英数文字への変換             35進の時
    'パラメータ:Param1 - [I]文字列 または  数値
    '          :Param2 - [I]変換指定  0:Char→Numeric 1:Numeric→Char
    '戻り値    :0-9,A-F 1byteまたは英数のみ1Byte
    '機能説明  :パラメータ2=0の時文字列で受け取った16進数を数値に変換。返り値は数値
    '         :パラメータ2=1の時数値を0-9,A-Fの一文字の文字列に変換、返り値は文字列
    '******************************************************************************
    Public Shared Function iDec2(ByVal BUF As String, ByVal sw As Byte) As String
        ' The 35 symbols are the digits and the uppercase letters without O, so a symbol's index
        ' is its digit value: "A" is 10 and "P" is 24.
        Dim Str() As String = New String(34) {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", _
                                              "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", _
                                              "K", "L", "M", "N", "P", "Q", "R", "S", "T", "U", _
                                              "V", "W", "X", "Y", "Z"}
        Dim Num(2) As Long
        Dim KeyNo As Long
        Dim KeyNoT As Long

        BUF = StrConv(BUF, vbNarrow)

        ' Input longer than three characters returns Nothing. Shorter input is left-padded with
        ' "0" to three characters.
        If BUF.Trim().Length > 3 Then Exit Function
        BUF = iRight("000" & BUF.Trim(), 3)
        If sw = 0 Then
            Num(0) = Array.IndexOf(Str, BUF.Substring(0, 1))
            Num(1) = Array.IndexOf(Str, BUF.Substring(1, 1))
            Num(2) = Array.IndexOf(Str, BUF.Substring(2, 1))
            ' Base-35 to decimal: "1A" becomes "01A", which is 0*1225 + 1*35 + 10 = 45, returned
            ' as "45". A character not in the table counts as -1 in its place.
            KeyNoT = Num(0) * 35 * 35 + Num(1) * 35 + Num(2)
            iDec2 = KeyNoT.ToString()
        Else
            If Not IsNumeric(BUF) Then
                MessageBox.Show("１０進数では有りません。", "35進数 変換エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End If

            KeyNo = Integer.Parse(BUF)
            ' Decimal to base-35, limited to 0 to 999 by the three-character input. 100 splits
            ' into 0, then 2 (100 \ 35), then 100 Mod 70 = 30, giving "02V". A non-numeric input
            ' shows an error and returns Nothing.
            Num(0) = KeyNo \ (35 * 35)
            If Num(0) <> 0 Then KeyNo = KeyNo Mod (35 * 35 * Num(0))

            Num(1) = KeyNo \ (35)
            If Num(1) <> 0 Then KeyNo = KeyNo Mod (35 * Num(1))

            Num(2) = KeyNo Mod 35
            iDec2 = Str(Num(0)) & Str(Num(1)) & Str(Num(2))
        End If

        Erase Str

    End Function
    '******************************************************************************
    '機能      :パラメータで指定された外部ファイルを実行する。
    'パラメータ:Param1 - [I]実行するコマンドライン
    '戻り値    :プロセスID
    '******************************************************************************
    Public Shared Function GO_exe(ByRef w_exe As String) As Integer

        Dim pHandle As Integer
        Dim proID As Integer

        ' Shell starts the command line and returns its process ID. The handle opened from that ID
        ' is closed at once, so the call does not wait for the program to finish.
        proID = Shell(w_exe, AppWinStyle.NormalFocus)
        pHandle = OpenProcess(&H100000, True, proID)
        CloseHandle(pHandle)
        GO_exe = proID

    End Function

    '******************************************************************************
    '機能      :パラメータで指定された外部ファイルを実行する。
    'パラメータ:Param1 - [I]HPATH
    '戻り値    :
    '機能説明  :
    '******************************************************************************
    Public Shared Sub GO_exe2(ByRef HPath As String)

        Dim proS As System.Diagnostics.Process

        proS = New System.Diagnostics.Process
        proS.StartInfo.FileName = HPath.Trim()
        proS.Start()

        ' Dispose releases only this Process object; the program that was started keeps running.
        proS.Dispose()

    End Sub

    '******************************************************************************
    '機能      :コマンドプロンプトを使用
    '機能説明  :dir の実行結果をコンソールに出力する
    '******************************************************************************

    Public Shared Sub Dos_Command()
        Dim ps As ProcessStartInfo
        Dim p As Diagnostics.Process
        Dim output As String

        ps = New ProcessStartInfo

        ps.FileName = System.Environment.GetEnvironmentVariable("ComSpec")
        ps.RedirectStandardInput = False
        ' Redirecting output requires UseShellExecute False. The output is read to its end before
        ' WaitForExit, so the child never stalls on a full output pipe.
        ps.RedirectStandardOutput = True
        ps.UseShellExecute = False
        ps.CreateNoWindow = True
        ps.Arguments = "/c dir c:\ /w"
        p = Diagnostics.Process.Start(ps)
        output = p.StandardOutput.ReadToEnd()
        Console.WriteLine(output)
        p.WaitForExit()


    End Sub
    '******************************************************************************
    '機能      :文字列のByte数合わせ
    'パラメータ:Param1 - [I]TextBox NAME
    '戻り値    :Lenght値
    '機能説明  :文字列のByte数合わせ
    '******************************************************************************
    Public Shared Function iLenB(ByVal Txt As System.Windows.Forms.TextBox) As Integer

        Dim s As String
        Dim myEncode As System.Text.Encoding
        s = Txt.Text
        myEncode = System.Text.Encoding.GetEncoding("Shift_JIS")
        ' Counts Shift_JIS bytes rather than characters: half-width "a" is 1 byte and "あ" is 2, so
        ' "aあ" gives 3.
        iLenB = myEncode.GetByteCount(s)

    End Function

    '******************************************************************************
    '機能      :文字列のByte数合わせ
    'パラメータ:Param1 - [I]編集される文字列
    '戻り値    :Lenght値
    '機能説明  :文字列のByte数合わせ
    '******************************************************************************
    Public Shared Function iLenB2(ByVal Txt As String) As Integer

        Dim s As String
        Dim myEncode As System.Text.Encoding
        s = Txt
        myEncode = System.Text.Encoding.GetEncoding("Shift_JIS")
        iLenB2 = myEncode.GetByteCount(s)

    End Function

    '******************************************************************************
    '機能      :経過月数を返す
    'パラメータ:Param1 - [I]開始日
    '         :Param2 - [I]終了日
    '戻り値    :月数(小数部は日数 * 0.01)
    '******************************************************************************
    Public Shared Function iDateDiff(ByVal X As Date, ByVal Y As Date) As Double
        Dim wDate(2) As Date
        iDateDiff = 0

        wDate(1) = X
        wDate(2) = Y
        ' DateDiff counts calendar month boundaries crossed, so 01/31 to 03/15 gives 2 before the
        ' correction below.
        iDateDiff = DateDiff(DateInterval.Month, wDate(1), wDate(2))

        ' The last two characters of each date's string form are compared as text. This is the day
        ' when the culture's date text ends with a two-digit day and the date has no time part. If
        ' the start day is later in the month, one month is taken off, and the reverse case adds
        ' one.
        If wDate(1) < wDate(2) And iRight(wDate(1), 2) > iRight(wDate(2), 2) Then
            iDateDiff = iDateDiff - 1
        End If

        If wDate(1) > wDate(2) And iRight(wDate(1), 2) < iRight(wDate(2), 2) Then
            iDateDiff = iDateDiff + 1
        End If

        ' The remaining days become hundredths. From 2020/01/31 to 2020/03/15 the month count is
        ' 1, AddMonths gives 2020/02/29, and 15 days remain, so the result is 1.15.
        wDate(1) = wDate(1).AddMonths(iDateDiff)
        iDateDiff = iDateDiff + DateDiff(DateInterval.Day, wDate(1), wDate(2)) * 0.01

    End Function

    '******************************************************************************
    '機能      :GO_exeと組み合わせ指定のアプリケーション(Windows)を終了させる 
    'パラメータ:Param1 - [I]終了させるアプリケーション名
    '戻り値    :
    '機能説明  :
    '******************************************************************************
    Public Shared Sub Process_Clear(ByVal Exe As String)

        Dim processes() As System.Diagnostics.Process
        ' The first lookup only decides whether to scan. The scan then kills every process whose
        ' ProcessName equals Exe exactly, and ProcessName has no ".exe", so pass the bare name.
        processes = System.Diagnostics.Process.GetProcessesByName(Exe)
        If processes.Length > 0 Then
            Dim p As Process
            Dim arrProcess() As Process
            arrProcess = Process.GetProcesses()
            For Each p In arrProcess
                If p.ProcessName = Exe Then
                    p = Process.GetProcessById(p.Id)
                    p.Kill()
                End If
            Next
        End If

    End Sub

    '******************************************************************************
    '機能      :Excel起動
    'パラメータ  :Param1 - [I]Excel ファイル名
    '戻り値      :
    '機能説明    :指定のファイルをExcelで開く
    '******************************************************************************
    Public Shared Sub Excel_Go(ByVal hPath As String)
        Dim pri As System.Diagnostics.Process

        If hPath = "" Then Exit Sub

        pri = New System.Diagnostics.Process()
        ' The path is wrapped in quotes so that a path containing spaces arrives as one argument.
        ' An empty path does nothing.
        pri.StartInfo.FileName = "EXCEL.EXE"
        pri.StartInfo.Arguments = """" & hPath & """"
        pri.StartInfo.CreateNoWindow = True

        pri.Start()
        pri.Dispose()
    End Sub

    '******************************************************************************
    '機能      :Wordファイル 起動
    'パラメータ:Param1 - [I]Word ファイル名
    '戻り値    :
    '機能説明  :
    '******************************************************************************
    Public Shared Sub Word_Go(ByVal hPath As String)
        Dim pri As Diagnostics.Process

        If hPath = "" Then Exit Sub

        pri = New System.Diagnostics.Process()
        ' Same steps as Excel_Go, with WORD.EXE as the program.
        pri.StartInfo.FileName = "WORD.EXE"
        pri.StartInfo.Arguments = """" & hPath & """"
        pri.StartInfo.CreateNoWindow = True
        pri.Start()
        pri.Dispose()

    End Sub

    '******************************************************************************
    '機能      :Excel 横列の記号に変換
    'パラメータ:Param1 - [I]横列に表された数値
    '戻り値    :エクセル横列記号
    '機能説明  :
    'NAME        :Shared xls_Yoko(shrt)
    '******************************************************************************
    Public Shared Function Xls_Yoko(ByVal ct As Short) As String

        Dim Yko() As String = New String(26) {"", "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", _
                                              "L", "M", "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", _
                                              "X", "Y", "Z"}

        ' Turns a 1-based column number into one or two letters in base 27, where digit 0 is
        ' blank. Every column past 26 is shifted up so the value never lands on a blank units
        ' digit: 27 becomes 28, which is "AA"; 52 becomes 53, which is "AZ"; 53 becomes 55, which
        ' is "BA". Exactly 26 skips the shift and stays "Z".
        If ct / 26 <> 1 Then
            If ct \ 26 = 1 Then
                ct = ct + 1
            ElseIf ct \ 26 > 1 Then
                ct = ct + (ct - 27) \ 26 + 1
            End If

        End If

        ' After the shift, ct \ 27 must stay within 26, so the highest column is 702, which maps
        ' to 728 and gives "ZZ". 0 gives "".
        Xls_Yoko = Yko(ct \ 27) + Yko(ct Mod 27)

        Erase Yko

    End Function

    '******************************************************************************
    '機能      :テキストのNULLを""に変換
    'パラメータ:Param1 - [I]text
    '戻り値    :文字列
    '機能説明  :Textのnullを""に変換
    '******************************************************************************
    Public Overloads Shared Function iNull(ByVal text As Object) As String
        ' Nothing, empty and blank values all give "". Any other value is returned converted to
        ' String implicitly, untrimmed.
        If IsNothing(text) Then Return ""
        If text Is String.Empty Then Return ""
        If (("" & text).Trim() = "") Then Return ""

        Return text
    End Function

    '******************************************************************************
    '機能      :オブジェクト→数値型変数格納処理
    'パラメータ:Param1 - [I]変換されるオブジェクト
    '戻り値    :変換済み数値
    '機能説明  :
    '******************************************************************************
    Public Shared Function Zn(ByVal Obj As Object) As Integer

        Zn = 0
        ' Numeric text converts with VB rounding, so "12.6" gives 13 and "2.5" gives 2. Nothing
        ' and non-numeric values give 0.
        If IsNumeric(Obj) Then
            Zn = Obj
        Else
            Zn = 0
        End If

    End Function
    '******************************************************************************
    '機能      :文字列の数値整形
    'パラメータ:Param1 - [I]文字列
    '戻り値    :変換済み文字列
    '機能説明  :ＤＢフィールドが文字型で持っている年齢等の文字列を数値に
    '         :変換するとき空白があると変換できないので対応するメソッド
    '******************************************************************************
    Public Shared Function Sint(ByVal BUF As String) As String

        Sint = BUF

        ' Numeric text loses its blanks and leading zeros, so " 08 " becomes "8". Day_Conv uses
        ' this to print month and day without padding. Non-numeric text is returned unchanged.
        If IsNumeric(BUF) Then
            Sint = CInt(BUF).ToString()
        End If

    End Function

    '******************************************************************************
    '機能      :文字列中に指定の文字が幾つ入ってるか調べる
    'パラメータ:Param1 - [I]Str1 : 調べられる文字列
    '　　　　　:Param2 - [I]Str2 : 調べる文字列
    '戻り値    :出現回数
    '機能説明  :文字列中に指定の文字が幾つ入ってるか調べる
    '******************************************************************************
    Public Shared Function StrCount(ByVal Str1 As String, ByVal Str2 As String) As Integer
        Dim i As Integer

        If Str1.Length = 0 Then StrCount = 0
        If Str2.Length = 0 Then StrCount = 0

        StrCount = 0
        ' Compares one character at a time, so only a one-character Str2 can ever match:
        ' StrCount("a,b,c", ",") is 2.
        For i = 0 To Str1.Length - 1
            If Str1.Substring(i, 1) = Str2 Then StrCount = StrCount + 1
        Next
    End Function

    Public Shared Function StrCount(ByRef Str1 As String, ByVal Str2 As String, ByVal Str3 As String, _
                         ByVal St As Integer, ByVal Ln As Integer) As Integer

        Dim i As Integer

        If Str1.Length = 0 Then StrCount = 0
        If Str2.Length = 0 Then StrCount = 0

        StrCount = 0
        ' Scans Ln characters from the zero-based position St, counts each match and replaces it
        ' in the ByRef Str1. With "a-b-c", "-", "/", 0 and 5, the result is 2 and Str1 becomes
        ' "a/b/c". Positions refer to the string as it changes, and St + Ln must stay within it.
        For i = 0 To Ln - 1
            If Str1.Substring(St + i, 1) = Str2 Then
                StrCount = StrCount + 1
                Str1 = Str1.Substring(0, St + i - 0) & Str3 & Str1.Substring(St + i + 1)
            End If
        Next
    End Function

    '******************************************************************************
    '機能      :コードRight取得・整形
    'パラメータ:Param1 - [I]TextBox NAME
    '　　　　　:Param2 - [I]コード文字列
    '戻り値    :文字列
    '機能説明  :
    '         :
    '******************************************************************************
    Public Shared Function Figure(ByVal TextBox1 As System.Windows.Forms.TextBox, ByVal wk As String) As String

        Figure = ""
        If TextBox1.Text.Trim() <> "" Then
            ' Left-pads the trimmed text to MaxLength with the first character of wk. With
            ' MaxLength 5, text "42" and wk "0", "00000" & "42" is cut to "00042". Blank text
            ' returns "".
            Figure = iRight(iString(TextBox1.MaxLength, iLeft(wk, 1)) & TextBox1.Text.Trim(), TextBox1.MaxLength)
        End If

    End Function

    '******************************************************************************
    '機能      :日付文字列から曜日を返す
    '         :入力日付形式は 元号 年月日
    '         :アプリケーション等で使用している形式を利用
    'パラメータ:Param1 - [I]日付文字列
    '戻り値    :漢字１文字
    '機能説明  :
    '******************************************************************************
    Public Shared Function day_of_the_week(ByVal Dy As String)

        Day_of_the_week = ""

        Try
            ' The date is converted through Day_Conv to "yyyy/M/d" before CDate. Any failure is
            ' caught and the result stays "", although Day_Conv may already have shown its own
            ' error message.
            Select Case CDate(Day_Conv((Dy), "S/")).DayOfWeek
                Case DayOfWeek.Sunday
                    Day_of_the_week = "日"
                Case DayOfWeek.Monday
                    Day_of_the_week = "月"
                Case DayOfWeek.Tuesday
                    Day_of_the_week = "火"
                Case DayOfWeek.Wednesday
                    Day_of_the_week = "水"
                Case DayOfWeek.Thursday
                    Day_of_the_week = "木"
                Case DayOfWeek.Friday
                    Day_of_the_week = "金"
                Case DayOfWeek.Saturday
                    Day_of_the_week = "土"
            End Select
        Catch ex As Exception

        End Try

    End Function

    '******************************************************************************
    '機能      :SQL Serverの再起動
    'パラメータ:
    '戻り値    :
    '機能説明  :サービスマネージャーの操作
    '******************************************************************************
    Public Shared Sub SQL_Server()
        Dim objBat As Object
        Dim arr() As String
        Dim i As Integer

        If MyIns = "" Then
            MessageBox.Show("インスタンス名の取得に失敗しました。" & vbCrLf & "この処理は無効になります。", "SQL Server 再起動", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ReDim arr(1)

        ' A "\" in the instance name marks a named instance, and the service names are then built
        ' from the part after it. Without one, the default service names are used.
        i = MyIns.IndexOf("\")
        If i = -1 Then
            arr(0) = "SQLSERVERAGENT"
            arr(1) = "MSSQLSERVER"
        Else
            arr(0) = "SQLAgent$" & MyIns.Substring(i + 1)
            arr(1) = "MSSQL$" & MyIns.Substring(i + 1)
        End If

        objBat = CreateObject("WScript.Shell")
        ' The agent service is stopped before the database service and started after it. Run with
        ' True waits for each net command to finish, and the two-second pause comes between the
        ' stop and the start.
        objBat.Run("net stop " & arr(0), 1, True)
        objBat.Run("net stop " & arr(1), 1, True)
        System.Threading.Thread.Sleep(2000)
        objBat.Run("net start " & arr(1), 1, True)
        objBat.Run("net start " & arr(0), 1, True)

        objBat = Nothing

    End Sub

    '******************************************************************************
    '機能      :テキストファイルからsql文取得実行
    'パラメータ:Param1 - [I] cmd
    'パラメータ:Param2 - [I] Fname
    '戻り値    :実行したSQL文の数
    '******************************************************************************
    Public Shared Function iTxtSql(ByVal cmd As System.Data.SqlClient.SqlCommand, ByVal Fname As String) As Integer
        Dim buff As String
        Dim w As String
        Dim s As Integer
        iTxtSql = -1
        ' Returns -1 for a missing file. Otherwise it returns the number of batches sent through
        ' db_put.
        If Dir(Fname) = "" Then Exit Function

        iTxtSql = 0
        Dim fs As New System.IO.FileStream(Fname, IO.FileMode.Open, IO.FileAccess.Read)
        Dim sr As New System.IO.StreamReader(fs, System.Text.Encoding.GetEncoding("Shift-JIS"))

        buff = sr.ReadLine()
        Do While buff IsNot Nothing
            If iLeft(buff, 1) <> "'" And iLeft(buff, 1) <> "" Then
                ' A line that starts with "GO" after trimming ends the batch: the text gathered so
                ' far is placed in MySql and executed, then cleared. Lines after the last GO are
                ' never executed, and lines starting with ' are skipped.
                If Left(Trim(buff), 2) = "GO" Then
                    idb_Win.MySql = w
                    s = idb_Win.db_put(cmd, 1)
                    iTxtSql = iTxtSql + 1
                    w = ""
                Else
                    ' Each line keeps its line break, so tokens stay apart and a line comment ends
                    ' with its line.
                    w &= buff & vbCrLf
                End If
            End If

            buff = sr.ReadLine()
        Loop
        sr.Close()
    End Function

    '******************************************************************************
    '機能      :入力日付データチェック
    'パラメータ:Param1 - [I]日時文字列 : 
    '　　　　  :Param2 - [I]形式
    '************** 形式チェック OK  カレンダーが重ならない***************************
    '*** 元号は未記入可　日付をもとに自動補てん　日付段数が cnv より 少ない場合 ****
    '* 元号補てん作る 省略された年月日をSystem.DateTime.Now()で補てんかつ足りるかなら *
    '* 形式チェック OK  カレンダー完成形　チェックOK *
    '******************************************************************************
    Public Shared Function Day_Conv(ByVal wdstr As String, ByVal cnv As String) As String
        Dim Pt As Integer
        Dim wY As String
        Dim wD() As String
        Dim w As Integer
        Dim i As Integer
        Dim dt As Date

        ' Returns the input unchanged for Nothing, a blank string or an empty cnv. After parsing,
        ' Day_Conv holds "yyyy/MM/dd", which the Select at the end turns into the requested
        ' format.
        Day_Conv = wdstr
        If wdstr Is Nothing OrElse wdstr.Trim() = "" OrElse cnv = "" Then Exit Function

        ReDim wD(wdstr.Length - 1)
        Try
            ' The era table is built on first use, or when its first entry is empty.
            If Gen.GetLength(1) <= 1 Then Call Mk_Gen()
            If Gen(0, 1) = "" Then Call Mk_Gen()

            For i = 0 To wdstr.Length - 1
                wD(i) = wdstr.Substring(i, 1)
            Next

            ' A first character that sorts after "あ", such as a kanji era name, is matched on its
            ' first character against Gen row 2, and Day_Conv becomes that era's start year. A
            ' second kanji means a two-character name, so the year digits start at index 2 instead
            ' of 1.
            If wD(0) > "あ" Then
                If wD(1) > "あ" Then
                    w = 2
                Else
                    w = 1
                End If
                For i = 1 To Gen.GetLength(1) - 1
                    If wD(0) = iLeft(Gen(2, i), 1) Then
                        Day_Conv = (Gen(1, i)).Substring(0, 4)
                    End If
                Next
                Pt = w
            ElseIf wD(0) > "9" Then
                For i = 1 To Gen.GetLength(1) - 1
                    If UCase(wD(0)) = iLeft((Gen(3, i)), 1) Then
                        Day_Conv = (Gen(1, i)).Substring(0, 4)
                    End If
                Next
                Pt = 1
            ElseIf IsNumeric(wdstr.Substring(3, 1)) And wdstr.Length <> 7 Then
                Day_Conv = wdstr.Substring(0, 2) & "01"
                Pt = 2
            Else
                ' A digit-first input of seven characters is read as a numeric era code followed
                ' by YYMMDD: "3640823" picks era 3, which starts in 1926.
                For i = 1 To Gen.GetLength(1) - 1
                    If wD(0) = iLeft(Gen(0, i), 1) Then
                        Day_Conv = (Gen(1, i)).Substring(0, 4)
                    End If
                Next
                Pt = 1
            End If

            ' Each field is one or two digits, depending on whether the character after its first
            ' digit is also a digit. Between fields, Pt skips at most one separator character. The
            ' year is the era start plus the year in the era minus 1: 1926 + 64 - 1 = 1989.
            If IsNumeric(wD(Pt + 1)) Then
                w = 2
            Else
                w = 1
            End If
            Day_Conv = Format(Integer.Parse(Day_Conv) + Integer.Parse(CDbl(wdstr.Substring(Pt, w)) - 1), "00")
            Pt = Pt + (w - 1)

            ' After a field, a digit at Pt + 1 means there is no separator, so Pt moves one place.
            ' A non-digit means Pt moves two places, past that separator. For "昭和64年8月23日" this
            ' yields 1989, then 08, then 23.
            If IsNumeric(wD(Pt + 1)) Then
                w = 1
            Else
                w = 2
            End If
            Day_Conv = Day_Conv & "/"
            Pt = Pt + w

            If IsNumeric(wD(Pt + 1)) Then
                w = 2
            Else
                w = 1
            End If
            Day_Conv = Day_Conv & Format(Integer.Parse(wdstr.Substring(Pt, w)), "00")
            Pt = Pt + (w - 1)

            If IsNumeric(wD(Pt + 1)) Then
                w = 1
            Else
                w = 2
            End If
            Day_Conv = Day_Conv & "/"
            Pt = Pt + w

            ' If the string ends right after the day's first digit, the day is taken as a single
            ' digit.
            If wD.Length >= (Pt + 2) Then
                If IsNumeric(wD(Pt + 1)) Then
                    w = 2
                Else
                    w = 1
                End If
            Else
                w = 1
            End If
            Day_Conv = Day_Conv & Format(Integer.Parse(wdstr.Substring(Pt, w)), "00")
            Pt = Pt + w

        Catch ex As Exception
            ' A parse failure shows an error titled with the input and returns whatever text had
            ' been built up to that point.
            i = MessageBox.Show("入力形式が認識出来ません。", "【 " & wdstr & " 】", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Exit Function
        End Try

        Try
            ' CDate only checks the built date. An invalid date such as "1989/02/30" shows the
            ' error but is still formatted below.
            dt = CDate(Day_Conv)
        Catch ex As Exception
            i = MessageBox.Show("入力形式が認識出来ません。", "【 " & wdstr & " 】", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try

        ' For 1989/08/23, "S" gives "19890823", "S." gives "1989.8.23", and any other S form, such
        ' as "S/", gives "1989/8/23".
        Select Case iLeft(cnv, 1)
            Case "S"         '(Seireki)    1989/08/23
                If cnv = "S" Then
                    Day_Conv = iLeft(Day_Conv, 4) & Day_Conv.Substring(5, 2) & Day_Conv.Substring(8, 2)
                ElseIf cnv = "S." Then
                    Day_Conv = iLeft(Day_Conv, 4) & "." & Sint(Day_Conv.Substring(5, 2)) & "." & Sint(Day_Conv.Substring(8, 2))
                Else
                    Day_Conv = iLeft(Day_Conv, 4) & "/" & Sint(Day_Conv.Substring(5, 2)) & "/" & Sint(Day_Conv.Substring(8, 2))
                End If
            Case "G"          '(Gengo)      S64/08/23
                ' The era is the last one whose start date is not after the date. Because both
                ' strings are zero-padded yyyy/MM/dd, they compare correctly as text. 1989/08/23
                ' is first found below 2019/05/01, so era 4 applies and its year is 1989 - 1989 +
                ' 1 = 01. Dates on or after the last start fall to the ElseIf and get the last
                ' era.
                For i = 2 To Gen.GetLength(1) - 1
                    If Day_Conv < (Gen(1, i)) Then
                        wY = Gen(3, i - 1)
                        Day_Conv = wY & iRight("0" & (Integer.Parse(iLeft(Day_Conv, 4)) - Integer.Parse(iLeft((Gen(1, i - 1)), 4)) + 1), 2) & Day_Conv.Substring(4)
                        Exit For
                    ElseIf i = Gen.GetLength(1) - 1 Then
                        wY = Gen(3, i)
                        Day_Conv = wY & iRight("0" & (Integer.Parse(iLeft(Day_Conv, 4)) - Integer.Parse(iLeft((Gen(1, i)), 4)) + 1), 2) & Day_Conv.Substring(4)
                    End If
                Next
                If cnv = "G" Then
                    ' From "H01/08/23", "G" gives "H010823", "G." gives "H1.8.23", and any other G
                    ' form gives "H1/8/23".
                    Day_Conv = iLeft(Day_Conv, 3) & Day_Conv.Substring(4, 2) & Day_Conv.Substring(7)
                ElseIf cnv = "G." Then
                    Day_Conv = iLeft(Day_Conv, 1) & Sint(Day_Conv.Substring(1, 2)) & "." & Sint(Day_Conv.Substring(4, 2)) & "." & Sint(Day_Conv.Substring(7))
                Else
                    Day_Conv = iLeft(Day_Conv, 1) & Sint(Day_Conv.Substring(1, 2)) & "/" & Sint(Day_Conv.Substring(4, 2)) & "/" & Sint(Day_Conv.Substring(7))
                End If
            Case "W"          '(Wareki)     S64年08月23日
                ' Same era search as the "G" case, but prefixed with the two-character kanji name,
                ' so the text becomes "平成01/08/23".
                For i = 2 To Gen.GetLength(1) - 1
                    If Day_Conv < (Gen(1, i)) Then
                        wY = iLeft(Gen(2, i - 1), 2)
                        Day_Conv = wY & iRight("0" & (Integer.Parse(iLeft(Day_Conv, 4)) - Integer.Parse(iLeft((Gen(1, i - 1)), 4)) + 1), 2) & Day_Conv.Substring(4)
                        Exit For
                    ElseIf i = Gen.GetLength(1) - 1 Then
                        wY = iLeft(Gen(2, i), 2)
                        Day_Conv = wY & iRight("0" & (Integer.Parse(iLeft(Day_Conv, 4)) - Integer.Parse(iLeft((Gen(1, i)), 4)) + 1), 2) & Day_Conv.Substring(4)
                    End If
                Next
                If cnv = "W" Then
                    ' "W" gives "平成1年8月23日". "WK" spells the numbers with KanNo, giving
                    ' "平成一年八月二十三日". "W." and any other W form keep only the first kanji of the
                    ' name, as in "平1.8.23".
                    Day_Conv = iLeft(Day_Conv, 2) & Sint(Day_Conv.Substring(2, 2)) & "年" & Sint(Day_Conv.Substring(5, 2)) & "月" & Sint(Day_Conv.Substring(8)) & "日"
                ElseIf cnv = "WK" Then
                    Day_Conv = iLeft(Day_Conv, 2) & KanNo(Day_Conv.Substring(2, 2)) & "年" & KanNo(Day_Conv.Substring(5, 2)) & "月" & KanNo(Day_Conv.Substring(8, 2)) & "日"
                ElseIf cnv = "W." Then
                    Day_Conv = iLeft(Day_Conv, 1) & Sint(Day_Conv.Substring(2, 2)) & "." & Sint(Day_Conv.Substring(5, 2)) & "." & Sint(Day_Conv.Substring(8))
                Else
                    Day_Conv = iLeft(Day_Conv, 1) & Sint(Day_Conv.Substring(2, 2)) & "/" & Sint(Day_Conv.Substring(5, 2)) & "/" & Sint(Day_Conv.Substring(8))
                End If
            Case "N"          '(Number)     19890823
                ' Gives the numeric era code followed by YYMMDD, such as "4010823", which is the
                ' same seven-character form the parser accepts back.
                For i = 2 To Gen.GetLength(1) - 1
                    If Day_Conv < (Gen(1, i)) Then
                        wY = Gen(0, i - 1)
                        Day_Conv = wY & iRight("0" & (Integer.Parse(iLeft(Day_Conv, 4)) - Integer.Parse(iLeft((Gen(1, i - 1)), 4)) + 1), 2) & Day_Conv.Substring(5, 2) & Day_Conv.Substring(8, 2)
                        Exit For
                    ElseIf i = Gen.GetLength(1) - 1 Then
                        wY = Gen(0, i)
                        Day_Conv = wY & iRight("0" & (Integer.Parse(iLeft(Day_Conv, 4)) - Integer.Parse(iLeft((Gen(1, i)), 4)) + 1), 2) & Day_Conv.Substring(5, 2) & Day_Conv.Substring(8, 2)
                    End If
                Next
            Case Else
                Day_Conv = Day_Conv
        End Select

    End Function
    '元号テーブルの作成
    Public Shared Sub Mk_Gen()
        ' The column index is the era number 1 to 5, and column 0 is unused. Rows are 0 numeric
        ' code, 1 start date yyyy/MM/dd, 2 kanji name, 3 letter. Columns must stay in ascending
        ' start-date order because Day_Conv searches them in that order.
        ReDim Gen(3, 5)
        Gen(0, 1) = "1"
        ' Start dates are stored zero-padded, so Day_Conv can compare them with a date as plain
        ' strings.
        Gen(1, 1) = "1868/09/08"
        Gen(2, 1) = "明治"
        Gen(3, 1) = "M"
        Gen(0, 2) = "2"
        Gen(1, 2) = "1912/07/30"
        Gen(2, 2) = "大正"
        Gen(3, 2) = "T"
        Gen(0, 3) = "3"
        Gen(1, 3) = "1926/12/25"
        Gen(2, 3) = "昭和"
        Gen(3, 3) = "S"
        Gen(0, 4) = "4"
        Gen(1, 4) = "1989/01/08"
        Gen(2, 4) = "平成"
        Gen(3, 4) = "H"
        Gen(0, 5) = "5"
        Gen(1, 5) = "2019/05/01"
        Gen(2, 5) = "令和"
        Gen(3, 5) = "R"
    End Sub
End Class
