Imports System.IO
Imports System.Diagnostics
Imports Mirenia

''' <summary>The monitor window Form監視 against the SQL Server stand-in.</summary>
Public Class MonitorTests

    ''' <summary>
    ''' Drives the Form監視 monitor window against the tests' database. Each test resets the host-link
    ''' settings, opens the window, then checks the status label, the messages caught by
    ''' DialogAnswerer, the log grid and the rows written back. Opening the window starts watching
    ''' at once, so settings are written before Open. The data-file tests also run the early-voting
    ''' program under mono, drop an idou.txt for the monitor to hand over, and then check the moved
    ''' file, the monitor's log file and the grid.
    ''' </summary>
    Private Const 監視中 As String = "異動データファイルの監視中です。"
    Private Const 監視不可 As String = "設定不正のため異動データファイルを監視できません。"

    ''' <summary>
    ''' Showing the window runs its start-up, which reads the settings and sets lbl状態, so tests
    ''' check the status right after Open.
    ''' </summary>
    Private Shared Function Open() As Form監視
        Dim f As New Form監視
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Collects column 0 of each grid row in grid order, skipping rows whose first cell is empty.
    ''' </summary>
    Private Shared Function ShownIds(ByVal f As Form監視) As List(Of String)
        Dim ids As New List(Of String)
        For Each r As DataGridViewRow In f.dgvログ.Rows
            If r.Cells(0).Value IsNot Nothing Then ids.Add(r.Cells(0).Value.ToString)
        Next
        Return ids
    End Function

    <Fact>
    Public Sub Start_ShowsTheWatchedFileTheStatusAndToday()
        Dim strWatch As String = NewFolder()
        ResetHostLink(strWatch)
        ' The To date is set only by the start that creates the connection.
        AppGlobal.DB = Nothing
        Using f As Form監視 = Open()
            Assert.Equal(監視中, f.lbl状態.Text)
            Assert.Equal(strWatch & "\idou.txt", f.lbl異動データファイル.Text)
            Assert.Equal(AppGlobal.Format.ToJP(Date.Now), f.txt表示範囲To.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Start_ReportsAMissingSettingsRowOrWatchFolder()
        ' With no folder given, the window reports that no settings row is registered.
        ResetHostLink()
        Using d As New DialogAnswerer, f As Form監視 = Open()
            Assert.Equal(監視不可, f.lbl状態.Text)
            Assert.Equal("異動データ自動取込設定情報が登録されていません。", d.Messages.Single)
        End Using
        ' A watch folder that does not exist gives the second message, and watching does not
        ' start.
        ResetHostLink(Path.Combine(NewFolder(), "none"))
        Using d As New DialogAnswerer, f As Form監視 = Open()
            Assert.Equal(監視不可, f.lbl状態.Text)
            Assert.Equal("登録されている異動データ監視フォルダが存在しません。", d.Messages.Single)
        End Using
        ' A failing statement reaches the window with the server's message and the SQL.
        Sql("ALTER TABLE ホスト連携情報 RENAME TO ホスト連携情報_")
        ' The rename is undone in Finally, so a failed assertion does not leave later tests
        ' without the table.
        Try
            Using d As New DialogAnswerer, f As Form監視 = Open()
                Assert.Equal(監視不可, f.lbl状態.Text)
                Assert.StartsWith("異動データ自動取込設定情報の取得でエラーが発生しました。" & vbCrLf, d.Messages.Single)
                Assert.Contains("no such table: ホスト連携情報", d.Messages.Single)
            End Using
        Finally
            Sql("ALTER TABLE ホスト連携情報_ RENAME TO ホスト連携情報")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the early-voting system stand-in on the tests' database, waits for its two windows and
    ''' runs the test on a started monitor window; the stand-in ends with the test.
    ''' </summary>
    Private Shared Sub WithEarlyVoting(ByVal test As Action(Of Form監視))
        ' The path is resolved from the test binary's folder, and the connection string is passed,
        ' quoted, as the only argument.
        Dim strExe As String = Path.GetFullPath(Path.Combine(Application.StartupPath, "../../../../../stubs/EarlyVoting/bin/Debug/net48/EarlyVoting.exe"))
        Dim ev As Process = Process.Start(New ProcessStartInfo("mono", """" & strExe & """ """ & ConnectSql & """") With {.UseShellExecute = False})
        Try
            Dim objWindow As New CWindow管理
            ' Waits for two top-level 期日前投票システム windows before opening the monitor, so the
            ' hand-off has a target.
            Assert.True(WaitFor(Function() objWindow.検索親Window("期日前投票システム", "") = 2))
            Using f As Form監視 = Open()
                test(f)
            End Using
        Finally
            ' Killed in Finally, so the process ends even when the test throws.
            ev.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub DataFile_IsImportedThroughTheEarlyVotingSystem()
        Dim strSave As String = NewFolder()
        Dim strFile As String = ResetHostLink(NewFolder(), strSave)
        ' The monitor makes its Log folder when it writes the first line.
        If Directory.Exists(Path.Combine(Application.StartupPath, "Log")) Then Directory.Delete(Path.Combine(Application.StartupPath, "Log"), True)
        WithEarlyVoting(
            Sub(f)
                ' Three lines, one marked ERR-L; the grid later shows 2, 1 and 0 in columns 3 to
                ' 5.
                File.WriteAllLines(strFile, {"1", "2", "ERR-L 3"})
                ' Leaving 監視中 shows the file was picked up; the return to 監視中, with up to 60
                ' allowed, shows the import finished.
                Assert.True(WaitFor(Function() f.lbl状態.Text <> 監視中))
                Assert.True(WaitFor(Function() f.lbl状態.Text = 監視中, 60))
                Assert.False(File.Exists(strFile))
                ' The file is moved into a subfolder of the save folder, so it is searched for
                ' recursively and must be found exactly once.
                Dim strMoved As String = Directory.GetFiles(strSave, "idou.txt", SearchOption.AllDirectories).Single
                Dim strLog As String = File.ReadAllText(Directory.GetFiles(Path.Combine(Application.StartupPath, "Log"), "自動異動更新監視*.log").OrderBy(Function(x) File.GetLastWriteTime(x)).Last)
                For Each strStep As String In {"監視ファイル検出", "起動状態確認", "自動取込画面 表示", "処理状態操作待ち", "自動取込実行", "処理状態取込実行完了", "画面終了", "監視開始"}
                    Assert.Contains(strStep, strLog)
                Next
                ' This run's row shows only with the error-free filter ticked.
                f.chk登録エラーなしも表示.Checked = True
                Assert.True(WaitFor(Function() ShownIds(f).Count = 1))
                ' Column 6 holds the folder the file was moved to.
                Assert.Equal(Path.GetDirectoryName(strMoved), f.dgvログ.Rows(0).Cells(6).Value)
                Assert.Equal({"2", "1", "0"}, {f.dgvログ.Rows(0).Cells(3).Value, f.dgvログ.Rows(0).Cells(4).Value, f.dgvログ.Rows(0).Cells(5).Value})
            End Sub)
    End Sub

    <Fact>
    Public Sub ImportError_StopsWatching()
        Dim strBlocker As String = Path.Combine(NewFolder(), "file")
        File.WriteAllText(strBlocker, "")
        ' The save folder cannot be made under a file, so the import screen shows エラー発生.
        Dim strFile As String = ResetHostLink(NewFolder(), Path.Combine(strBlocker, "save"))
        WithEarlyVoting(
            Sub(f)
                File.WriteAllText(strFile, "1")
                Assert.True(WaitFor(Function() f.lbl状態.Text = "エラーが発生したため監視を中止しました。", 60))
                ' The failure also stops the watch timer and leaves idou.txt where it was.
                Assert.True(WaitFor(Function() Not f.tmr監視.Enabled, 5))
                Assert.True(File.Exists(strFile))
            End Sub)
    End Sub

    <Fact>
    Public Sub History_ListsLogsBetweenTheDatesWithItsTwoFilters()
        ResetHostLink(NewFolder())
        ' By default only status 2 shows. Status 0 needs the error-free filter, the third log
        ' (marked "1") needs the confirmed filter, and the 2020 log appears only once the From
        ' date is cleared.
        AddLog("00000000000001", Date.Now, 2, "/tmp/a")
        AddLog("00000000000002", Date.Now, 0, "/tmp/b")
        AddLog("00000000000003", Date.Now, 1, "/tmp/c", "1")
        AddLog("00000000000004", New Date(2020, 1, 1), 3, "/tmp/d")
        Using f As Form監視 = Open()
            f.dtpFrom.Value = Date.Today.AddDays(-1)
            ' Setting dtpFrom writes txt表示範囲From in the Japanese format, and that text is what the
            ' query uses.
            Assert.Equal(AppGlobal.Format.ToJP(Date.Today.AddDays(-1).ToString("yyyy/MM/dd")), f.txt表示範囲From.Text)
            f.btn履歴表示.PerformClick()
            Assert.Equal({"00000000000001"}, ShownIds(f))
            f.chk登録エラーなしも表示.Checked = True
            ' Ticking a filter queries again at once, and rows come in reverse id order.
            Assert.Equal({"00000000000002", "00000000000001"}, ShownIds(f))
            f.chk確認済みも表示.Checked = True
            Assert.Equal({"00000000000003", "00000000000002", "00000000000001"}, ShownIds(f))
            f.txt表示範囲From.Text = ""
            f.btn履歴表示.PerformClick()
            Assert.Equal(4, ShownIds(f).Count)
            ' Text that is not a date gives a message instead of a query.
            f.txt表示範囲From.Text = "平成九十年"
            Using d As New DialogAnswerer
                f.btn履歴表示.PerformClick()
                Assert.Equal("表示範囲欄に日付として不正な値が入力されています。", d.Messages.Single)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Confirmation_WritesTheTicksOnlyWhenAnsweredYes()
        ResetHostLink(NewFolder())
        AddLog("00000000000001", Date.Now, 2, "/tmp/a")
        AddLog("00000000000002", Date.Now, 1, "/tmp/b")
        Using f As Form監視 = Open()
            f.btn確認全選択.PerformClick()
            ' Answer 2 declines, so the prompt is the only message and no tick reaches the table.
            Using d As New DialogAnswerer(2)
                f.btn更新.PerformClick()
                Assert.Single(d.Messages)
            End Using
            ' Ticks are stored as c_scd = '1' on rows with c_id = 'A9', so counting those rows
            ' shows what was written.
            Assert.Equal(0, Scalar("SELECT COUNT(*) FROM ホスト連携情報 WHERE c_id = 'A9' AND c_scd = '1'"))
            Using d As New DialogAnswerer(1)
                f.btn更新.PerformClick()
                Assert.Equal("ログの確認状態をＤＢに更新しました。", d.Messages.Last)
            End Using
            Assert.Equal(2, Scalar("SELECT COUNT(*) FROM ホスト連携情報 WHERE c_id = 'A9' AND c_scd = '1'"))
            f.btn確認全解除.PerformClick()
            ' Clearing all unticks column 1.
            Assert.False(CBool(f.dgvログ.Rows(0).Cells(1).Value))
        End Using
    End Sub

    <Fact>
    Public Sub DoubleClick_HandsEveryFileOfTheRowsFolderToTheShell()
        Dim strSaved As String = NewFolder()
        File.WriteAllText(Path.Combine(strSaved, "idou.txt"), "1")
        ResetHostLink(NewFolder())
        AddLog("00000000000001", Date.Now, 2, strSaved)
        AddLog("00000000000002", Date.Now, 2, Path.Combine(strSaved, "none"))
        ' The handler is private, so it is fetched by reflection and invoked with the grid as
        ' sender.
        Dim onDoubleClick As Reflection.MethodInfo = GetType(Form監視).GetMethod("dgvログ_DoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Using f As Form監視 = Open(), d As New DialogAnswerer
            ' Mono 6.8 refuses to shell-open a document (it no longer falls back to xdg-open), so
            ' the window reports the file it could not open.
            f.dgvログ.CurrentCell = f.dgvログ.Rows(1).Cells(0)
            ' Row 1 is log 1, whose folder holds idou.txt; opening the file fails here, and the
            ' message names it.
            onDoubleClick.Invoke(f, {f.dgvログ, EventArgs.Empty})
            Assert.StartsWith("ファイルが開けませんでした。" & vbCrLf & Path.Combine(strSaved, "idou.txt"), d.Messages.Single)
            f.dgvログ.CurrentCell = f.dgvログ.Rows(0).Cells(0)
            ' Row 0 points at a folder that does not exist, so listing its files fails first.
            onDoubleClick.Invoke(f, {f.dgvログ, EventArgs.Empty})
            Assert.StartsWith("ファイル情報の取得でエラーが発生しました。", d.Messages.Last)
        End Using
    End Sub

    <Fact>
    Public Sub StopButton_ClosesTheWindow()
        ResetHostLink(NewFolder())
        Dim f As Form監視 = Open()
        f.btn監視中止.PerformClick()
        ' Either outcome counts, since stopping may hide the window or dispose it.
        Assert.True(f.IsDisposed OrElse Not f.Visible)
    End Sub

End Class
