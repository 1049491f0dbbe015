''' <summary>
''' Watches for a transfer data file in a configured folder and, once it appears, drives another
''' desktop application through its import screen by finding its windows and clicking its buttons,
''' then lists import-log records from the database in a grid. A single timer tick advances a state
''' machine kept in menm状態: each tick stops the timer, runs one step for the current state, and
''' restarts the timer only if the step left a positive interval. Every state change goes through
''' 状態表示, which also updates the status label. Window searches and clicks go through mobjWindow管理,
''' and the other screen's status text is compared with texts taken from the settings object.
''' Progress is appended to a UTF-8 log file whose path is fixed at load.
''' </summary>
Public Class Form監視
    ' 定数定義
    '   異動データ自動取込ログ一覧項目
    Private Enum 一覧項目
        データID
        確認
        取込日時
        件数_正常
        件数_論理エラー
        件数_登録エラー
        ファイル保存先
    End Enum

    '   制御状態状態
    Private Enum 状態Enum
        監視中
        監視不可
        監視停止
        取込側起動状態確認
        取込側異動データ自動取込画面_表示
        取込側異動データ自動取込画面_表示待ち
        取込側異動データ自動取込画面_操作可能状態待ち
        取込側異動データ自動取込画面_取込実行
        取込側異動データ自動取込画面_取込終了待ち
        取込側異動データ自動取込画面_終了
    End Enum
    '   取込側画面用定数
    Private Const mc期日前システム名 As String = "期日前投票システム"

    '   取込側異動データ自動取込画面定数
    Private Const mc異動データ自動取込画面名 As String = mc期日前システム名 & " " & "異動データ自動取込"
    ''' <summary>
    ''' Captions of the other application's controls. After a search, the child window's text is
    ''' compared with these for an exact match before clicking, so they must equal the target
    ''' captions character for character.
    ''' </summary>
    Private Const mc異動データ自動取込ボタン名 As String = "異動データ自動取込"
    Private Const mc自動更新実行ボタン名 As String = "自動更新実行"
    Private Const mc戻るボタン名 As String = "戻る"

    Private Const mcログ_取込側 As String = "取込側"
    Private Const mcログ_取込側_自動取込画面 As String = mcログ_取込側 & " " & "自動取込画面"

    ' 変数定義
    Private mobjWindow管理 As New CWindow管理

    ' ログテキスト作成クラス
    Private mobjログ As Cテキスト作成 = Nothing
    ''' <summary>
    ''' Only compared with empty in ログ初期化; when empty the log file goes into a Log folder under the
    ''' executable's folder.
    ''' </summary>
    Private mstrログフォルダ As String
    ''' <summary>
    ''' Full log file path built by ログ初期化; ログ出力 depends on it, so ログ初期化 must run before the first
    ''' log write (初期設定 does this at load).
    ''' </summary>
    Private mstrログPath As String
    ''' <summary>
    ''' Last text written to the log, used by ログ出力 to drop an entry identical to the one just before
    ''' it.
    ''' </summary>
    Private mstrログ前データ As String = ""

    ''' <summary>
    ''' One retry counter shared by the waiting states; it is reset on each tick in 監視中 and whenever
    ''' a step succeeds, so each limit counts consecutive failures only.
    ''' </summary>
    Private mintReTryCount As Integer = 0

    ''' <summary>
    ''' Set when an import cycle ends with the return button clicked, so the next 監視中 tick reloads
    ''' the log grid once.
    ''' </summary>
    Private mbln履歴再表示 As Boolean = False

    ' DB情報
    Private mobj異動データ自動取込設定 As New Cホスト連携_異動データ自動取込設定
    Private mobj異動データ自動取込ログ As New Cホスト連携_異動データ自動取込ログ

    ''' <summary>
    ''' Holds only the message from the last failed log write; the monitoring flow does not read it.
    ''' </summary>
    Private mstrエラー内容 As String
    ''' <summary>
    ''' menm状態 is changed only through 状態表示; menm前状態 is a snapshot taken at the start of each tick
    ''' so the end of the tick can detect a return to 監視中.
    ''' </summary>
    Private menm状態 As 状態Enum
    Private menm前状態 As 状態Enum

    ' ###################
    ' Timer 制御
    ' ###################
    Private Sub タイマー開始(ByVal intInterval As Integer)
        '' タイマーを開始する
        tmr監視.Interval = intInterval
        tmr監視.Enabled = True
    End Sub

    Private Sub タイマー停止()
        '' タイマーを停止する
        tmr監視.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs one step of the state machine per tick. Example of a limit: from 監視中 (counter 0), if
    ''' the import screen never appears, 表示待ち increments the counter on each tick and stops on the
    ''' 61st failure, about 61 seconds at the 1000 ms interval.
    ''' </summary>
    Private Sub tmr監視_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr監視.Tick
        Dim blnResult As Boolean
        Dim enm新状態 As 状態Enum
        Dim intInterval As Integer

        Dim int画面数 As Integer

        blnResult = False
        ' Default wait before the next tick; a step sets this to 0 to leave the timer off for
        ' good.
        intInterval = 1000
        int画面数 = 0

        タイマー停止()

        ' The timer was stopped just before this, so the next tick cannot fire while this step
        ' runs (for example while a message box is open); it is restarted at the end only if
        ' intInterval stays positive.
        menm前状態 = menm状態
        Select Case menm状態
            Case 状態Enum.監視中
                ' Entering 監視中 clears any retries left from the previous cycle.
                mintReTryCount = 0
                If mbln履歴再表示 Then
                    自動取込履歴表示()
                    mbln履歴再表示 = False
                End If
                ' Detection only moves to the start-up check; the other application is touched
                ' from the next tick on. The empty, untimed log entry writes a blank separator
                ' line unless the last entry was also empty.
                If 監視ファイル存在チェック() Then
                    状態表示(状態Enum.取込側起動状態確認)
                    ログ出力("", False)
                    ログ出力("監視ファイル検出" & ログ付加情報(lbl異動データファイル.Text))
                End If
            ' Both terminal states leave intInterval at 0, so the timer stays off and nothing in
            ' this form restarts it.
            Case 状態Enum.監視不可
                '' 処理終了
                intInterval = 0

            Case 状態Enum.監視停止
                '' 処理終了
                intInterval = 0

            Case 状態Enum.取込側起動状態確認
                ' The step acts only when exactly 2 top-level windows of the other system are
                ' found; any other count keeps this state and rechecks on the next tick with no
                ' retry limit.
                int画面数 = 取込側表示画面数取得()
                ログ出力("取込側 自動取込画面 起動状態確認" & ログ付加情報("取込側 自動取込画面画面数 = " & int画面数.ToString))
                If int画面数 = 2 Then
                    状態表示(状態Enum.取込側異動データ自動取込画面_表示)
                    ' If the button cannot be found or clicked, the state stays the same and the
                    ' attempt repeats on the next tick.
                    blnResult = 取込側異動データ自動取込画面表示()
                    If blnResult Then
                        状態表示(状態Enum.取込側異動データ自動取込画面_表示待ち)
                    Else
                        状態表示(状態Enum.取込側起動状態確認)
                    End If
                End If

            Case 状態Enum.取込側異動データ自動取込画面_表示待ち
                int画面数 = 取込側表示画面数取得()
                ' A third top-level window is taken as the import screen having opened.
                If int画面数 = 3 Then
                    mintReTryCount = 0
                    状態表示(状態Enum.取込側異動データ自動取込画面_操作可能状態待ち)
                Else
                    mintReTryCount = mintReTryCount + 1
                    ' 60 failed ticks are tolerated; the 61st consecutive one stops monitoring.
                    If mintReTryCount > 60 Then
                        状態表示(状態Enum.監視停止)
                        intInterval = 0
                    End If

                End If

            Case 状態Enum.取込側異動データ自動取込画面_操作可能状態待ち
                ' Returns 操作可能状態待ち while the screen shows its initial status (no retry limit
                ' there), 取込実行 when it is waiting for input, 監視停止 on its error status, and 起動状態確認
                ' for any other text.
                enm新状態 = 取込側異動データ自動取込画面操作可能状態待ち()
                状態表示(enm新状態)
                ' When the screen is ready, the execute button is clicked in the same tick rather
                ' than waiting for another one.
                If enm新状態 = 状態Enum.取込側異動データ自動取込画面_取込実行 Then
                    enm新状態 = 取込側異動データ自動取込画面取込実行()
                    状態表示(enm新状態)
                    ' A failed click sends the state back to waiting; six failures in a row stop
                    ' monitoring.
                    If enm新状態 = 状態Enum.取込側異動データ自動取込画面_操作可能状態待ち Then
                        mintReTryCount = mintReTryCount + 1
                        If mintReTryCount > 5 Then
                            状態表示(状態Enum.監視停止)
                            intInterval = 0
                        End If
                    Else
                        ' Also reached when the execute button is missing and 監視停止 is returned;
                        ' the interval stays 1000 here, and the next tick's 監視停止 case leaves the
                        ' timer off.
                        mintReTryCount = 0
                    End If
                End If

            Case 状態Enum.取込側異動データ自動取込画面_取込終了待ち
                ' Keeps waiting with no limit while the status shows the import running; any
                ' status other than running or complete stops monitoring.
                enm新状態 = 取込側異動データ自動取込画面実行終了待ち()
                状態表示(enm新状態)
                ' On completion, the return button is clicked in the same tick.
                If enm新状態 = 状態Enum.取込側異動データ自動取込画面_終了 Then
                    enm新状態 = 取込側異動データ自動取込画面終了()
                    状態表示(enm新状態)
                    ' A failed click stays in 取込終了待ち, so the next tick rereads the status and
                    ' tries again; six failures in a row stop monitoring.
                    If enm新状態 = 状態Enum.取込側異動データ自動取込画面_取込終了待ち Then
                        mintReTryCount = mintReTryCount + 1
                        If mintReTryCount > 5 Then
                            状態表示(状態Enum.監視停止)
                            intInterval = 0
                        End If
                    Else
                        mintReTryCount = 0
                        ' Success has already set 監視中, so the next tick refreshes the history
                        ' grid.
                        mbln履歴再表示 = True
                    End If
                End If
        End Select

        ' Logs the return to watching after an import cycle; the start at load is logged by
        ' Form監視_Load itself.
        If menm状態 = 状態Enum.監視中 AndAlso menm前状態 <> 状態Enum.監視中 Then
            ログ出力("監視開始" & ログ付加情報(lbl異動データファイル.Text))
        End If
        If intInterval > 0 Then
            タイマー開始(intInterval)
        End If
    End Sub


    ' ###################
    ' Click処理 画面制御
    ' ###################
    Private Sub btn監視中止_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn監視中止.Click
        ' Disabled before Close so no tick starts while the form is closing.
        tmr監視.Enabled = False
        Close()
    End Sub
    ' ###################
    ' 異動データファイル存在 制御
    ' ###################
    Private Function 監視ファイル存在チェック() As Boolean
        ' Path assembled by 異動データ自動取込設定表示; it stays empty when the settings are missing, and then
        ' the timer is never started.
        Dim strファイル As String = lbl異動データファイル.Text

        Return My.Computer.FileSystem.FileExists(strファイル)
    End Function

    ' ###################
    ' 取込画面制御
    ' ###################
    Private Function 取込側表示画面数取得() As Integer
        Dim int画面数 As Integer = 0

        ' The number of top-level windows found for the system name and window class string is the
        ' only signal used to tell which screens of the other application are open; the loop below
        ' reads 親Window情報 after this search.
        int画面数 = mobjWindow管理.検索親Window(mc期日前システム名, "WindowsForms10.Window.8.app")
        For Each objWindow情報 As CWindow管理.stWindow情報 In mobjWindow管理.親Window情報
            DebugWriteLine(objWindow情報.strClassName & " " & objWindow情報.strWindowText)
        Next
        DebugWriteLine("取込側表示画面数:" & int画面数.ToString)

        Return int画面数
    End Function

    Private Function 取込側異動データ自動取込画面表示() As Boolean
        Dim blnResult As Boolean = False

        Dim int検索数 As Integer = 0
        Dim strテキスト As String = ""
        DebugWriteLine("Function Start 取込側異動データ自動取込画面表示")
        ' The button is clicked only when exactly one match is found; zero or several matches give
        ' False with no click.
        int検索数 = mobjWindow管理.検索子Window(mc期日前システム名, mc異動データ自動取込ボタン名, "")
        strテキスト = ログ付加情報("ボタン検索「異動データ自動取込」 検索数 = " & int検索数.ToString)
        If int検索数 = 1 Then
            blnResult = mobjWindow管理.ボタンクリック(mc期日前システム名, mc異動データ自動取込ボタン名)
            ' The error text from the window manager is appended so a failed click can be
            ' diagnosed from the log.
            strテキスト = strテキスト & ログ付加情報("ボタンクリック「異動データ自動取込」処理結果 = " & blnResult.ToString & " " & mobjWindow管理.エラー内容)
        Else
            strテキスト = strテキスト & ログ付加情報("ボタンクリック「異動データ自動取込」不可")
        End If

        DebugWriteLine("Function End 取込側異動データ自動取込画面表示:" & blnResult.ToString)
        ログ出力("取込側 自動取込画面 表示" & strテキスト)
        Return blnResult
    End Function

    Private Function 取込側異動データ自動取込画面取込実行() As 状態Enum
        Dim enm新状態 As 状態Enum
        Dim int検索数 As Integer = 0
        Dim strテキスト As String = ""
        Dim blnResult As Boolean

        DebugWriteLine("Function Start 取込側異動データ自動取込画面実行")

        ' A positive count is confirmed by an exact caption match in 子Window情報 before the click is
        ' attempted.
        int検索数 = mobjWindow管理.検索子Window(mc異動データ自動取込画面名, mc自動更新実行ボタン名, "")

        strテキスト = ログ付加情報("ボタン検索「自動更新実行」 検索数 = " & int検索数.ToString)
        blnResult = False
        If int検索数 >= 1 Then
            For Each obj子Window As CWindow管理.stWindow情報 In mobjWindow管理.子Window情報
                If obj子Window.strWindowText = mc自動更新実行ボタン名 Then
                    blnResult = True
                    Exit For
                End If
            Next
        End If

        If blnResult Then
            blnResult = mobjWindow管理.ボタンクリック(mc異動データ自動取込画面名, mc自動更新実行ボタン名)
            strテキスト = strテキスト & ログ付加情報("ボタンクリック「自動更新実行」処理結果 = " & blnResult.ToString & " " & mobjWindow管理.エラー内容)
            If blnResult Then
                enm新状態 = 状態Enum.取込側異動データ自動取込画面_取込終了待ち
            Else
                ' A failed click is returned as 操作可能状態待ち so the caller counts it as a retry.
                enm新状態 = 状態Enum.取込側異動データ自動取込画面_操作可能状態待ち
            End If
        Else
            strテキスト = strテキスト & ログ付加情報("ボタンクリック「自動更新実行」不可")
            ' No matching button ends monitoring right away, with no retry.
            enm新状態 = 状態Enum.監視停止
        End If
        DebugWriteLine("Function End 取込側異動データ自動取込画面実行 → " & enm新状態.ToString)
        ログ出力("取込側 自動取込画面 自動取込実行" & strテキスト)

        Return enm新状態
    End Function

    Private Function 取込側異動データ自動取込画面操作可能状態待ち() As 状態Enum
        ' Starts as 監視停止, but every branch of the Select below assigns a value.
        Dim enm新状態 As 状態Enum = 状態Enum.監視停止
        Dim strState As String

        DebugWriteLine("Function Start 取込側異動データ自動取込画面操作可能状態待ち")

        strState = 取込側異動データ自動取込画面状態取得()

        Select Case strState
            ' Case values are evaluated at run time from the settings object, so the recognised
            ' status texts come from that object, not from constants in this form.
            Case mobj異動データ自動取込設定(Cホスト連携_異動データ自動取込設定.取込処理状態.画面初期表示)
                enm新状態 = 状態Enum.取込側異動データ自動取込画面_操作可能状態待ち
            Case mobj異動データ自動取込設定(Cホスト連携_異動データ自動取込設定.取込処理状態.操作待ち)
                enm新状態 = 状態Enum.取込側異動データ自動取込画面_取込実行
            Case mobj異動データ自動取込設定(Cホスト連携_異動データ自動取込設定.取込処理状態.エラー発生)
                enm新状態 = 状態Enum.監視停止
            ' Covers an empty status and the not-displayed text from 状態取得; the flow then restarts
            ' from the window-count check.
            Case Else
                enm新状態 = 状態Enum.取込側起動状態確認

        End Select

        DebugWriteLine("Function End 取込側異動データ自動取込画面操作可能状態待ち")
        ログ出力("取込側 自動取込画面 操作可能状態待ち" & ログ付加情報("取込側 自動取込画面状態 = " & strState))
        Return enm新状態
    End Function

    Private Function 取込側異動データ自動取込画面実行終了待ち() As 状態Enum
        DebugWriteLine("Function Start：取込側異動データ自動取込画面実行終了待ち")
        Dim strState As String
        Dim enm新状態 As 状態Enum

        strState = 取込側異動データ自動取込画面状態取得()

        ' Unlike the ready-wait step, an unrecognised status here stops monitoring, e.g. the
        ' not-displayed text when the window count is no longer 3.
        Select Case strState
            Case mobj異動データ自動取込設定(Cホスト連携_異動データ自動取込設定.取込処理状態.取込実行中)
                enm新状態 = 状態Enum.取込側異動データ自動取込画面_取込終了待ち

            Case mobj異動データ自動取込設定(Cホスト連携_異動データ自動取込設定.取込処理状態.取込実行完了)
                enm新状態 = 状態Enum.取込側異動データ自動取込画面_終了

            Case mobj異動データ自動取込設定(Cホスト連携_異動データ自動取込設定.取込処理状態.エラー発生)
                enm新状態 = 状態Enum.監視停止

            Case Else
                enm新状態 = 状態Enum.監視停止

        End Select

        DebugWriteLine("Function End：取込側異動データ自動取込画面実行終了待ち")
        ログ出力("取込側 自動取込画面 実行終了待ち" & ログ付加情報("取込側 自動取込画面状態 = " & strState))

        Return enm新状態
    End Function

    Private Function 取込側異動データ自動取込画面終了() As 状態Enum
        Dim enm新状態 As 状態Enum = 状態Enum.監視停止
        DebugWriteLine("Function Start：取込側異動データ自動取込画面終了")
        Dim int検索数 As Integer = 0
        Dim strテキスト As String = ""
        Dim strState As String = ""

        Dim blnResult As Boolean

        int検索数 = mobjWindow管理.検索子Window(mc異動データ自動取込画面名, mc戻るボタン名, "")

        strテキスト = ログ付加情報("ボタン検索「戻る」 検索数 = " & int検索数.ToString)
        blnResult = False
        ' Same confirm-then-click sequence as the execute step, applied to the return button.
        If int検索数 >= 1 Then
            For Each obj子Window As CWindow管理.stWindow情報 In mobjWindow管理.子Window情報
                If obj子Window.strWindowText = mc戻るボタン名 Then
                    blnResult = True
                    Exit For
                End If
            Next
        End If

        If blnResult Then
            blnResult = mobjWindow管理.ボタンクリック(mc異動データ自動取込画面名, mc戻るボタン名)
            strテキスト = strテキスト & ログ付加情報("ボタンクリック「戻る」処理結果 = " & blnResult.ToString & " " & mobjWindow管理.エラー内容)
            If blnResult Then
                ' Returning to 監視中 ends the cycle; the tick handler then logs the restart and sets
                ' the history refresh flag.
                enm新状態 = 状態Enum.監視中
            Else
                ' A failed click is returned as 取込終了待ち so the caller counts it as a retry and
                ' rereads the status next tick.
                enm新状態 = 状態Enum.取込側異動データ自動取込画面_取込終了待ち
            End If
        Else
            strテキスト = strテキスト & ログ付加情報("ボタンクリック「戻る」不可")
            ' No return button ends monitoring right away.
            enm新状態 = 状態Enum.監視停止
        End If


        DebugWriteLine("Function End：取込側異動データ自動取込画面終了 → " & enm新状態.ToString)
        ログ出力("取込側 自動取込画面 画面終了" & strテキスト)

        Return enm新状態

    End Function

    ''' <summary>
    ''' Returns the text of the other screen's status label, an empty string when the label is not
    ''' matched exactly once, or a descriptive message when the window count is not 3.
    ''' </summary>
    Private Function 取込側異動データ自動取込画面状態取得() As String
        DebugWriteLine("Function Start：取込側異動データ自動取込画面状態取得")
        Dim strState As String = ""

        Dim int親Window数 As Integer = 0
        Dim int子Window数 As Integer = 0
        int親Window数 = 取込側表示画面数取得()
        DebugWriteLine(vbTab & "int親Window数：" & int親Window数.ToString)
        Select Case int親Window数
            Case 3
                ' 異動データ自動取込画面表示時にはWindowが3つあることが条件
                int子Window数 = mobjWindow管理.検索子Window(mc異動データ自動取込画面名, mobj異動データ自動取込設定(Cホスト連携_異動データ自動取込設定.取込処理状態.処理状態), "")
                DebugWriteLine(vbTab & "int子Window数：" & int子Window数.ToString)
                If int子Window数 = 1 Then
                    ' Index 0 is the single match confirmed by the count check above.
                    strState = mobjWindow管理.子Window情報(0).strWindowText
                    DebugWriteLine(vbTab & "異動画面状態：" & strState)
                End If
            Case Else
                strState = "取込側 自動取込画面未表示 取込側表示画面数 = " & int親Window数.ToString
        End Select
        DebugWriteLine("Function End：取込側異動データ自動取込画面状態取得")
        Return strState
    End Function

    ' ###################
    ' 各種表示
    ' ###################
    ' Error時表示メソッド
    ' さらにログ出力を行う
    Private Sub Error表示(ByVal strメッセージ As String, _
        Optional ByRef ex As System.Exception = Nothing, _
        Optional ByVal strSql As String = "")
        Dim strErrMsg As String

        ' Builds the message with the exception text and SQL on their own lines, logs it, then
        ' shows a modal warning owned by this form.
        strErrMsg = strメッセージ
        If Not IsNothing(ex) Then
            strErrMsg = strErrMsg & vbCrLf & ex.Message
        End If
        If strSql <> "" Then
            strErrMsg = strErrMsg & vbCrLf & strSql
        End If
        ログ出力(strErrMsg)
        iClassLibrary.icom_Win.iMsg(strErrMsg, CStr(iClassLibrary.icom_Win.Keikoku), Text, "DOK", iClassLibrary.icom_Win.Col, Me)
    End Sub

    Private Sub Information表示(ByVal strメッセージ As String)
        iClassLibrary.icom_Win.iMsg(strメッセージ, CStr(iClassLibrary.icom_Win.Tuuti), Text, "DOK", iClassLibrary.icom_Win.Col, Me)
    End Sub

    Private Function Question表示(ByVal strメッセージ As String) As Boolean
        Dim shtResult As Short
        ' True only when the dialog returns Yes; any other result counts as No.
        shtResult = iClassLibrary.icom_Win.iMsg(strメッセージ, CStr(iClassLibrary.icom_Win.Situmon + 4), Text, "DNO", iClassLibrary.icom_Win.Col, Me)
        Return (shtResult = DialogResult.Yes)
    End Function

    ''' <summary>
    ''' Empty body, so every DebugWriteLine call in this form produces no output.
    ''' </summary>
    Private Sub DebugWriteLine(ByVal strメッセージ As String)
    End Sub

    ' ###################
    ' ログ制御
    ' ###################

    Private Function ログ出力(ByVal strログデータ As String, Optional ByVal bln時刻出力 As Boolean = True) As Boolean
        Dim blnResult As Boolean = False
        Dim strLogTime As String = ""

        ' Consecutive identical entries are written once. Example: repeated 起動状態確認 ticks with the
        ' same window count give the same text, so only the first is written. A skip returns True.
        If mstrログ前データ = strログデータ Then
            blnResult = True
            ' 変化がない場合はスキップ
        Else
            ' Recorded before the write, so a failed write is also not retried for the same text.
            mstrログ前データ = strログデータ
            Try
                If bln時刻出力 Then
                    ' Timestamp followed by a tab; blank separator lines are written without one.
                    strLogTime = AppGlobal.Format.ToGG(Now, "yyyy/MM/dd HH:mm:ss") + vbTab
                End If
                ' Creates the folder on first use; the call does nothing if it already exists.
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(mstrログPath))
                ' iClassLibrary.icom_Win.icom_AppendFileを使うとShift_JISになるので、文字化けする
                ' そのため、System.IO.FileのAppendAllTextを使用する※（書き込み元文字列＋改行コード）
                System.IO.File.AppendAllText(mstrログPath, strLogTime & strログデータ & vbCrLf, System.Text.Encoding.UTF8)
                blnResult = True
            Catch ex As Exception
                ' Errors are kept, not thrown; the method returns False, and the calls in this
                ' form ignore the result.
                mstrエラー内容 = "ログ出力でエラーが発生しました。"
                mstrエラー内容 = mstrエラー内容 & vbCrLf & ex.Message
            End Try
        End If
        Return blnResult
    End Function

    Private Sub ログ初期化()
        Dim strFolder As String = ""
        Dim strFileBase As String = "自動異動更新監視"
        ' A timestamp in the name gives each form load its own log file.
        Dim strFileName As String = strFileBase & AppGlobal.Format.ToGG(Now, "yyyyMMdd_HHmmss") & ".log"

        ' Example: with an empty setting, "Log" resolves through getFullPath to StartupPath\Log,
        ' and the file becomes StartupPath\Log\自動異動更新監視yyyyMMdd_HHmmss.log.
        If mstrログフォルダ = "" Then
            '' ログフォルダが未設定の場合は実行フォルダのLogを使用する
            strFolder = "Log"
        End If
        strFolder = getFullPath(strFolder)
        mstrログPath = System.IO.Path.Combine(strFolder, strFileName)

    End Sub

    Private Function getFullPath(ByVal strCheckPath As String) As String
        ' Rooted paths are returned unchanged; relative ones are joined to the executable's
        ' folder.
        If System.IO.Path.IsPathRooted(strCheckPath) Then
            Return strCheckPath
        End If
        Return System.IO.Path.Combine(Application.StartupPath, strCheckPath)
    End Function

    ' ###################
    ' フォームオープン
    ' ###################
    Private Sub Form監視_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click

    End Sub

    ''' <summary>
    ''' 画面初期化 runs first because it clears txt表示範囲To, which 初期設定 then fills with today's date. The
    ''' timer starts only when the DB setup and settings load succeed; a failed history load does
    ''' not block watching.
    ''' </summary>
    Private Sub Form監視_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim blnResult As Boolean = False
        Dim blnResult履歴 As Boolean = False


        ' 初期設定
        画面初期化()
        blnResult = 初期設定()

        If blnResult Then
            blnResult = 異動データ自動取込設定データ取得()
        End If
        If blnResult Then
            blnResult履歴 = 自動取込履歴表示()
        End If

        If Not blnResult Then
            状態表示(状態Enum.監視不可)
            ログ出力("監視不可" & ログ付加情報(lbl異動データファイル.Text))
        Else
            状態表示(状態Enum.監視中)
            ログ出力("監視開始" & ログ付加情報(lbl異動データファイル.Text))
            tmr監視.Enabled = True
        End If

    End Sub

    Private Function ログ付加情報(ByVal str付加情報 As String) As String
        ' Puts each detail on its own double-indented line under the log entry.
        Return vbCrLf & vbTab & vbTab & str付加情報
    End Function

    Private Sub 状態表示(ByVal enm状態 As 状態Enum)
        ' Set before the label so the state is recorded even when it has no label case. 表示待ち and
        ' 操作可能状態待ち leave the label as it was, and only the first three states set a color, so
        ' import steps keep the previous color.
        menm状態 = enm状態
        With lbl状態
            Select Case enm状態
                Case 状態Enum.監視中
                    .Text = "異動データファイルの監視中です。"
                    .BackColor = Color.LightGreen
                Case 状態Enum.監視不可
                    .Text = "設定不正のため異動データファイルを監視できません。"
                    .BackColor = Color.Yellow
                Case 状態Enum.監視停止
                    .Text = "エラーが発生したため監視を中止しました。"
                    .BackColor = Color.Yellow
                Case 状態Enum.取込側起動状態確認
                    .Text = "取込側の起動状態を確認中です。"
                Case 状態Enum.取込側異動データ自動取込画面_表示
                    .Text = "取込側の異動データ自動取込画面を表示中です。"
                Case 状態Enum.取込側異動データ自動取込画面_取込実行
                    .Text = "取込側の異動データ自動取込画面の処理開始中です。"
                Case 状態Enum.取込側異動データ自動取込画面_取込終了待ち
                    .Text = "取込側の異動データ自動取込画面の処理終了待ち中です。"
                Case 状態Enum.取込側異動データ自動取込画面_終了
                    .Text = "取込側の異動データ自動取込画面を終了中です。"
            End Select
        End With
    End Sub

    Private Function 初期設定() As Boolean
        Dim blnResult As Boolean = False

        ' 背景色設定
        iClassLibrary.icom_Win.Col = System.Drawing.SystemColors.Control
        iClassLibrary.idb_Win.App = Application.StartupPath
        If Not (iClassLibrary.idb_Win.App.EndsWith("\")) Then
            iClassLibrary.idb_Win.App = iClassLibrary.idb_Win.App & "\"
        End If

        ログ初期化()

        Try
            If AppGlobal.DB Is Nothing Then
                AppGlobal.DB = New Database
            End If
            ' The connection and format data are set up only once; the To date is filled only at
            ' that time.
            If Not AppGlobal.DB.IsCreated Then
                AppGlobal.DB.CreatConnection(-1)
                AppGlobal.Format.GetFormatData(AppGlobal.DB)
                txt表示範囲To.Text = AppGlobal.Format.ToJP(DateTime.Now)
            End If
            blnResult = True
        Catch ex As Exception
            Dim strErrMsg As String = "ＤＢ接続でエラーが発生しました。"
            Error表示(strErrMsg, ex)
        End Try

        Return blnResult

    End Function

    Private Sub 画面初期化()
        lbl異動データファイル.Text = ""
        lbl状態.Text = ""

        txt表示範囲From.Text = ""
        txt表示範囲To.Text = ""
        chk確認済みも表示.Checked = False
        chk登録エラーなしも表示.Checked = False

        ' フォームサイズの固定
        Me.MinimumSize = New Drawing.Size(0, 446)

        ' 取込ログデータグリッド設定
        dgvログ.Columns(一覧項目.件数_正常).HeaderText = "正常" & vbCrLf & "件数"
        dgvログ.Columns(一覧項目.件数_論理エラー).HeaderText = "論理ｴﾗｰ" & vbCrLf & "件数"
        dgvログ.Columns(一覧項目.件数_登録エラー).HeaderText = "登録ｴﾗｰ" & vbCrLf & "件数"

    End Sub

    '###########################
    ' 異動データ自動取込設定
    '###########################
    Private Function 異動データ自動取込設定データ取得() As Boolean
        Dim blnResult As Boolean = False
        Dim strErr As String = ""

        With mobj異動データ自動取込設定
            ' Three outcomes: search error, no record, or display of the record. Only the first
            ' record is used.
            If Not .データ検索() Then
                strErr = "異動データ自動取込設定情報の取得でエラーが発生しました。"
                Error表示(strErr, .発生例外, .実行SQL)
            ElseIf .データ件数 <= 0 Then
                strErr = "異動データ自動取込設定情報が登録されていません。"
                Error表示(strErr)
            Else
                blnResult = 異動データ自動取込設定表示(.データ(0))
            End If
        End With

        Return blnResult
    End Function

    Private Function 異動データ自動取込設定表示(ByVal obj自動取込設定 As Cホスト連携_異動データ自動取込設定.st異動データ自動取込設定) As Boolean
        Dim blnResult As Boolean = False
        Dim strErrMsg As String = ""

        Dim strFolderPath As String
        Dim strFileName As String

        strFolderPath = obj自動取込設定.異動データ監視フォルダ
        strFileName = obj自動取込設定.異動データファイル名

        ' Both folder and file name are required; with either empty, no path is displayed and the
        ' result is False.
        If strFolderPath = "" OrElse strFileName = "" Then
            strErrMsg = "異動データの監視先が登録されていません。"
        Else

            ' 確認は必要な時だけ行う
            If Not My.Computer.FileSystem.DirectoryExists(strFolderPath) Then
                ' The path is still displayed below, but the result stays False, so the timer does
                ' not start.
                strErrMsg = "登録されている異動データ監視フォルダが存在しません。"
            Else
                blnResult = True
            End If
            ' A trailing backslash is added before the file name is joined.
            If Not strFolderPath.EndsWith("\") Then strFolderPath = strFolderPath & "\"

            lbl異動データファイル.Text = strFolderPath & strFileName
        End If


        If strErrMsg <> "" Then
            Error表示(strErrMsg)
        End If

        Return blnResult
    End Function
    ' ###################
    ' 異動データ自動取込ログ表示データ制御
    ' ###################
    Private Function 異動データ自動取込ログデータ取得(ByVal datFrom As Date, ByVal datTo As Date) As Boolean
        Dim blnResult As Boolean = False
        Dim strErr As String

        With mobj異動データ自動取込ログ
            ' Blank range fields arrive here as Nothing, which for Date is its minimum value.
            blnResult = .データ検索(datFrom, datTo)
            If Not blnResult Then
                strErr = "異動データ自動取込ログ情報の取得でエラーが発生しました。"
                Error表示(strErr, .発生例外, .実行SQL)
            Else
                異動データ自動取込ログ表示(chk確認済みも表示.Checked, chk登録エラーなしも表示.Checked)
            End If
        End With

        Return blnResult
    End Function

    Private Sub 異動データ自動取込ログ表示(Optional ByVal bln確認済みも表示 As Boolean = False _
        , Optional ByVal bln登録エラーなしも表示 As Boolean = False)

        Dim blnResult As Boolean = True
        Dim int行 As Integer = 0
        Dim obj異動データ自動取込ログ As Cホスト連携_異動データ自動取込ログ.st異動データ自動取込ログ = Nothing

        ' Twenty blank rows are always shown so the grid looks filled; rows beyond 20 are added as
        ' needed. Example: 25 shown records fill the 20 rows and add 5 more.
        dgvログ.Rows.Clear()
        dgvログ.Rows.Add(20)
        With mobj異動データ自動取込ログ
            For i As Integer = 0 To .データ件数 - 1
                obj異動データ自動取込ログ = .データ(i)
                ' 確認済みはスキップ
                If obj異動データ自動取込ログ.確認状態 = Cホスト連携_異動データ自動取込ログ.ログ確認状態enum.確認済.ToString("d") AndAlso Not bln確認済みも表示 Then
                    Continue For
                End If

                ' 登録エラー件数=0の場合スキップ
                If obj異動データ自動取込ログ.登録エラー件数 = 0 AndAlso Not bln登録エラーなしも表示 Then
                    Continue For
                End If

                int行 += 1

                With dgvログ
                    If int行 > 20 Then
                        .Rows.Add()
                    End If
                    ' int行 counts shown rows from 1, so the target row index is int行 - 1.
                    With .Rows(int行 - 1)
                        .Cells(一覧項目.データID).Value = obj異動データ自動取込ログ.データID

                        .Cells(一覧項目.確認).Value = (obj異動データ自動取込ログ.確認状態 = Cホスト連携_異動データ自動取込ログ.ログ確認状態enum.確認済.ToString("d"))
                        .Cells(一覧項目.取込日時).Value = AppGlobal.Format.ToJP(obj異動データ自動取込ログ.自動取込開始日時, "gy年MM月dd日 HH時mm分")
                        .Cells(一覧項目.件数_正常).Value = obj異動データ自動取込ログ.正常件数.ToString("#,##0")
                        .Cells(一覧項目.件数_論理エラー).Value = obj異動データ自動取込ログ.論理エラー件数.ToString("#,##0")
                        .Cells(一覧項目.件数_登録エラー).Value = obj異動データ自動取込ログ.登録エラー件数.ToString("#,##0")
                        .Cells(一覧項目.ファイル保存先).Value = obj異動データ自動取込ログ.取込ファイル保存先
                    End With
                End With

            Next

            ' Rows from the first unused index to the end become read-only, so filler rows cannot
            ' be checked; with no shown records every row is read-only.
            For i As Integer = int行 To dgvログ.Rows.Count - 1
                dgvログ.Rows(i).ReadOnly = True
            Next
        End With


    End Sub

    ''' <summary>
    ''' Filters the already-fetched records again; no new DB query is made.
    ''' </summary>
    Private Sub chk登録エラーなしも表示_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chk登録エラーなしも表示.CheckedChanged
        異動データ自動取込ログ表示(chk確認済みも表示.Checked, chk登録エラーなしも表示.Checked)
    End Sub

    Private Sub chk確認済みも表示_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chk確認済みも表示.CheckedChanged
        異動データ自動取込ログ表示(chk確認済みも表示.Checked, chk登録エラーなしも表示.Checked)
    End Sub

    Private Sub btn確認全選択_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn確認全選択.Click
        確認状態一括設定(True)
    End Sub

    Private Sub btn確認全解除_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn確認全解除.Click
        確認状態一括設定(False)
    End Sub

    Private Sub 確認状態一括設定(ByVal bln確認 As Boolean)
        With dgvログ
            ' Filler rows have no データID and are skipped, so only real records change.
            For int行インデックス As Integer = 0 To .Rows.Count - 1
                With .Rows(int行インデックス)
                    ' Rows without a データID are filler rows.
                    If Not IsNothing(.Cells(一覧項目.データID).Value) Then
                        .Cells(一覧項目.確認).Value = bln確認
                    End If
                End With
            Next
        End With
    End Sub

    Private Sub btn履歴表示_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn履歴表示.Click
        自動取込履歴表示()
    End Sub

    ''' <summary>
    ''' Checks From, then To, stops at the first invalid date and focuses it; a blank field passes
    ''' Nothing to the search.
    ''' </summary>
    Private Function 自動取込履歴表示() As Boolean
        Dim blnResult As Boolean = False
        Dim datFrom As Date
        Dim datTo As Date
        Dim strメッセージ As String = ""

        datFrom = Nothing
        datTo = Nothing
        If txt表示範囲From.Text.Trim <> "" Then
            If Not AppGlobal.Format.TryParseDate(txt表示範囲From.Text, datFrom) Then
                txt表示範囲From.Focus()
                strメッセージ = "表示範囲欄に日付として不正な値が入力されています。"
            End If
        End If
        If strメッセージ = "" AndAlso txt表示範囲To.Text.Trim <> "" Then
            If Not AppGlobal.Format.TryParseDate(txt表示範囲To.Text, datTo) Then
                txt表示範囲To.Focus()
                strメッセージ = "表示範囲欄に日付として不正な値が入力されています。"
            End If
        End If
        If strメッセージ <> "" Then
            Information表示(strメッセージ)
        Else
            blnResult = 異動データ自動取込ログデータ取得(datFrom, datTo)
        End If

        Return blnResult
    End Function

    Private Sub dtpFrom_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpFrom.ValueChanged
        txt表示範囲From.Text = AppGlobal.Format.ToJP(dtpFrom.Text)
    End Sub

    Private Sub dtpTo_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dtpTo.ValueChanged
        txt表示範囲To.Text = AppGlobal.Format.ToJP(dtpTo.Text)
    End Sub

    Private Sub dgvログ_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvログ.DoubleClick
        ' ファイルが存在する場合
        ' ファイル保存先の取得
        ' 拡張子ごとに紐付けられているアプリケーションで開く。（テキストファイルはメモ帳で開く）
        Dim strエラー As String = ""
        Dim strPath As String = ""

        Try
            ' The column holds a folder. Every file in it is opened with its associated
            ' application.
            ' Blank filler rows hold no folder, so a double-click on one does nothing.
            If dgvログ.CurrentRow.Cells(一覧項目.ファイル保存先).Value Is Nothing Then Exit Sub
            strPath = dgvログ.CurrentRow.Cells(一覧項目.ファイル保存先).Value.ToString
            With My.Computer.FileSystem

                strエラー = "ファイル情報の取得でエラーが発生しました。"
                strエラー = strエラー & vbCrLf & strPath

                ' GetFiles throws when the folder is missing; the message staged beforehand names
                ' the step that failed.
                For Each strFile As String In .GetFiles(strPath)
                    If .FileExists(strFile) Then
                        ' Updated before each launch so a failure reports the file that could not
                        ' be opened.
                        strエラー = "ファイルが開けませんでした。"
                        strエラー = strエラー & vbCrLf & strFile
                        System.Diagnostics.Process.Start(strFile)
                    End If
                Next
            End With
        Catch ex As Exception
            Error表示(strエラー, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only rows shown in the grid are sent; records hidden by the filters keep their stored
    ''' status. Each entry carries just the data ID and the status from the check cell.
    ''' </summary>
    Private Sub btn更新_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn更新.Click
        Dim datFrom As Date
        Dim datTo As Date
        Dim lst異動ログ As List(Of Cホスト連携_異動データ自動取込ログ.st異動データ自動取込ログ)
        Dim obj異動ログ As Cホスト連携_異動データ自動取込ログ.st異動データ自動取込ログ

        Dim strメッセージ As String = ""

        datFrom = Nothing
        datTo = Nothing
        lst異動ログ = New List(Of Cホスト連携_異動データ自動取込ログ.st異動データ自動取込ログ)
        obj異動ログ = Nothing

        strメッセージ = "ログの確認状態をＤＢに更新します。"
        strメッセージ = strメッセージ & vbCrLf & "よろしいですか？"
        If Question表示(strメッセージ) Then

            With dgvログ
                For int行 As Integer = 0 To .Rows.Count - 1
                    With .Rows(int行)
                        If Not IsNothing(.Cells(一覧項目.データID).Value) Then
                            obj異動ログ.データID = .Cells(一覧項目.データID).Value.ToString
                            ' Check cells hold True or False, converted here to the stored status
                            ' numbers.
                            If CBool(.Cells(一覧項目.確認).Value) Then
                                obj異動ログ.確認状態 = Cホスト連携_異動データ自動取込ログ.ログ確認状態enum.確認済.ToString("d")
                            Else
                                obj異動ログ.確認状態 = Cホスト連携_異動データ自動取込ログ.ログ確認状態enum.未確認.ToString("d")
                            End If
                            lst異動ログ.Add(obj異動ログ)
                        End If
                    End With
                Next
            End With

            Dim blnResult As Boolean = False
            With mobj異動データ自動取込ログ
                ' Success or failure is reported by dialog; the grid is not reloaded here.
                If .ログ確認状態更新(lst異動ログ) Then
                    strメッセージ = "ログの確認状態をＤＢに更新しました。"
                    Information表示(strメッセージ)
                Else
                    strメッセージ = "ログ確認状態のＤＢ更新でエラーが発生しました。"
                    Error表示(strメッセージ, .発生例外, .実行SQL)
                End If

            End With
        End If
    End Sub

    Private Sub txt表示範囲From_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles txt表示範囲From.KeyDown

    End Sub

End Class
