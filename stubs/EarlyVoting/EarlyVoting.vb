''' <summary>
''' Stand-in for the early-voting system (期日前投票システム), for running and testing Mirenia's monitor
''' (Form監視), which finds these windows and clicks these buttons by their texts.
''' Windows: "期日前投票システム" (button 異動データ自動取込), "期日前投票システム メニュー", and the import screen
''' "期日前投票システム 異動データ自動取込" (status label 処理状態…, buttons 自動更新実行 and 戻る).
''' The import reads the first settings pattern (ホスト連携情報 c_id 'A1', highest c_key, as Form監視 does:
''' c_skey 001 file name, 002 watch folder, 003 save folder), moves the file into a new folder named by
''' the start time (yyyyMMddHHmmss) under the save folder and writes one log row c_id 'A9' as
''' Cホスト連携_異動データ自動取込ログ reads it: c_key MAX + 1 padded to 14, c_skey '1', c_data the new folder,
''' c_wk / c_swk / c_ad the normal / logical-error / registration-error counts, c_seki the start and
''' c_ad2 the end time (yyyy/MM/dd HH:mm:ss), c_scd '0' (未確認), c_ad1 the result 正常終了.
''' Data file: each non-blank line is one record; a line beginning with "ERR-L" counts as a logical error
''' (論理エラー), one beginning with "ERR-R" as a registration error (登録エラー), any other as normal (正常).
''' Database: connectionStrings ConnectSql of EarlyVoting.exe.config, or the first command-line argument.
''' </summary>
Module Program
    Friend ConnectionString As String

    <STAThread> Sub Main(ByVal args() As String)
        ConnectionString = If(args.Length > 0, args(0), Configuration.ConfigurationManager.ConnectionStrings("ConnectSql").ConnectionString)
        Application.Run(New Form業務)
    End Sub

    Friend Sub Place(ByVal f As Form, ByVal text As String, ByVal y As Integer, ByVal h As Integer)
        f.Text = text
        f.StartPosition = FormStartPosition.Manual
        f.Bounds = New Rectangle(820, y, 420, h)
    End Sub

    Friend Function AddButton(ByVal f As Form, ByVal text As String, ByVal x As Integer, ByVal y As Integer) As Button
        Dim b As New Button With {.Text = text, .Bounds = New Rectangle(x, y, 160, 36)}
        f.Controls.Add(b)
        Return b
    End Function
End Module

''' <summary>The window titled exactly 期日前投票システム; it also shows the menu window.</summary>
Class Form業務
    Inherits Form
    Private WithEvents btn取込 As Button
    Private frm取込 As Form取込

    Sub New()
        Place(Me, "期日前投票システム", 20, 200)
        btn取込 = AddButton(Me, "異動データ自動取込", 20, 20)
    End Sub

    Private Sub Form業務_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        Dim frmMenu As New Form
        Place(frmMenu, "期日前投票システム メニュー", 250, 160)
        frmMenu.Controls.Add(New Label With {.Text = "期日前投票", .Bounds = New Rectangle(20, 20, 300, 24)})
        frmMenu.Show()
    End Sub

    Private Sub btn取込_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn取込.Click
        If frm取込 Is Nothing OrElse frm取込.IsDisposed Then frm取込 = New Form取込
        frm取込.Show()
        frm取込.Activate()
    End Sub
End Class

''' <summary>期日前投票システム 異動データ自動取込: status 処理状態 + the state's name, changed by a timer.</summary>
Class Form取込
    Inherits Form
    Enum 取込処理状態
        画面初期表示
        操作待ち
        取込実行中
        取込実行完了
        エラー発生
    End Enum
    Private lbl状態 As New Label With {.Bounds = New Rectangle(20, 20, 380, 24)}
    Private WithEvents btn実行 As Button
    Private WithEvents btn戻る As Button
    Private WithEvents tmr As New Timer With {.Interval = 1500}
    Private menm状態 As 取込処理状態
    Private dat開始 As Date

    Sub New()
        Place(Me, "期日前投票システム 異動データ自動取込", 440, 180)
        Controls.Add(lbl状態)
        btn実行 = AddButton(Me, "自動更新実行", 20, 70)
        btn戻る = AddButton(Me, "戻る", 220, 70)
        状態(取込処理状態.画面初期表示)
        tmr.Start()
    End Sub

    Private Sub 状態(ByVal enm As 取込処理状態)
        menm状態 = enm
        lbl状態.Text = "処理状態" & enm.ToString
    End Sub

    Private Sub btn実行_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn実行.Click
        If menm状態 <> 取込処理状態.操作待ち Then Return
        dat開始 = Now
        状態(取込処理状態.取込実行中)
        tmr.Start()
    End Sub

    Private Sub btn戻る_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btn戻る.Click
        Close()
    End Sub

    Private Sub tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr.Tick
        tmr.Stop()
        If menm状態 = 取込処理状態.画面初期表示 Then
            状態(取込処理状態.操作待ち)
        ElseIf menm状態 = 取込処理状態.取込実行中 Then
            Try
                取込()
                状態(取込処理状態.取込実行完了)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                状態(取込処理状態.エラー発生)
            End Try
        End If
    End Sub

    Private Shared Function Cmd(ByVal cn As SqlConnection, ByVal sql As String, ParamArray values() As Object) As SqlCommand
        Dim c As New SqlCommand(sql, cn)
        For i As Integer = 0 To values.Length - 1 Step 2
            c.Parameters.AddWithValue(CStr(values(i)), values(i + 1))
        Next
        Return c
    End Function

    Private Sub 取込()
        Dim 設定 As New Dictionary(Of Integer, String), strKey As String = Nothing
        Using cn As New SqlConnection(ConnectionString)
            cn.Open()
            Using rd = Cmd(cn, "SELECT c_key, c_skey, c_data FROM ホスト連携情報 WHERE c_id = @id ORDER BY c_key DESC, c_skey", "@id", "A1").ExecuteReader()
                While rd.Read()
                    If strKey Is Nothing Then strKey = rd(0).ToString.Trim
                    If rd(0).ToString.Trim <> strKey Then Exit While
                    設定(CInt(rd(1))) = rd(2).ToString
                End While
            End Using
            If strKey Is Nothing Then Throw New InvalidOperationException("異動データ自動取込設定がありません。")

            Dim strFile As String = Path.Combine(設定(2), 設定(1))
            Dim int正常 As Integer = 0, int論理 As Integer = 0, int登録 As Integer = 0
            For Each strLine As String In File.ReadAllLines(strFile)
                If strLine.Trim = "" Then
                ElseIf strLine.StartsWith("ERR-L") Then
                    int論理 += 1
                ElseIf strLine.StartsWith("ERR-R") Then
                    int登録 += 1
                Else
                    int正常 += 1
                End If
            Next
            Dim strFolder As String = Path.Combine(設定(3), dat開始.ToString("yyyyMMddHHmmss"))
            Directory.CreateDirectory(strFolder)
            File.Move(strFile, Path.Combine(strFolder, Path.GetFileName(strFile)))

            Dim objMax As Object = Cmd(cn, "SELECT MAX(c_key) FROM ホスト連携情報 WHERE c_id = @id", "@id", "A9").ExecuteScalar()
            Dim strLogKey As String = (If(IsDBNull(objMax) OrElse objMax Is Nothing, 0L, CLng(objMax)) + 1).ToString.PadLeft(14, "0"c)
            Const F As String = "yyyy/MM/dd HH:mm:ss"
            Dim ci = Globalization.CultureInfo.InvariantCulture
            Cmd(cn, "INSERT INTO ホスト連携情報 (c_id, c_key, c_skey, c_data, c_wk, c_swk, c_ad, c_seki, c_scd, c_ad1, c_ad2)" &
                " VALUES (@id, @key, @skey, @data, @wk, @swk, @ad, @seki, @scd, @ad1, @ad2)",
                "@id", "A9", "@key", strLogKey, "@skey", "1", "@data", strFolder, "@wk", int正常.ToString, "@swk", int論理.ToString,
                "@ad", int登録.ToString, "@seki", dat開始.ToString(F, ci), "@scd", "0", "@ad1", "正常終了", "@ad2", Now.ToString(F, ci)).ExecuteNonQuery()
        End Using
    End Sub
End Class
