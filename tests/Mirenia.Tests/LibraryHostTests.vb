Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Text
Imports iClassLibrary
Imports D = iClassLibrary.idb_Win
Imports W = iClassLibrary.icom_Win

''' <summary>iClassLibrary's dialogs, reports, processes and database helpers on the stand-ins and environment that tests/run.sh sets up.</summary>
Public Class LibraryHostTests

    ''' <summary>Answers ORItiran: keeps its rows, then picks row intRow, or cancels when it is -1.</summary>
    Private Shared Function AnswerList(intRow As Integer, rows As List(Of String)) As FormAnswerer
        ' The predicate picks the first ORItiran that appears. Its list items are copied before
        ' any button is pressed, so the caller can check them after the form has closed. Button2
        ' cancels and Button1 confirms the selected row.
        Return New FormAnswerer(Function(f) TypeOf f Is ORItiran,
            Sub(f)
                Dim l As ORItiran = DirectCast(f, ORItiran)
                rows.AddRange(l.ListBox1.Items.Cast(Of String))
                If intRow < 0 Then l.Button2.PerformClick() : Return
                l.ListBox1.SelectedIndex = intRow
                l.Button1.PerformClick()
            End Sub)
    End Function

    Private Shared Function Connect() As SqlConnection
        ' Each call opens a fresh connection to ConnectSql; the caller disposes of it.
        Connect = New SqlConnection(ConnectSql) : Connect.Open()
    End Function

    ''' <summary>Writes the file (unless text is Nothing) and makes it executable.</summary>
    Private Shared Function Exe(strPath As String, Optional strText As String = Nothing) As String
        If strText IsNot Nothing Then File.WriteAllText(strPath, "#!/bin/sh" & vbLf & strText & vbLf)
        Process.Start("chmod", "+x '" & strPath & "'").WaitForExit()
        Return strPath
    End Function

    ''' <summary>True while /proc/pid exists, is not a zombie (as the kernel32 stand-in sees it) and runs the named program.</summary>
    Private Shared Function Alive(intPid As Integer, Optional strName As String = Nothing) As Boolean
        Try
            Dim s As String = File.ReadAllText("/proc/" & intPid & "/stat")
            ' In /proc/pid/stat the state letter sits two characters after the last ')', which
            ' closes the command name even if the name itself holds a ')'. For "1234 (lh1a2b3c4d)
            ' S ..." the letter is S, so the process counts as alive. Z and X count as gone.
            Return "ZX".IndexOf(s(s.LastIndexOf(")"c) + 2)) < 0 AndAlso (strName Is Nothing OrElse s.StartsWith(intPid & " (" & strName & ")"))
        Catch ex As IOException
            Return False   ' gone (and reaped)
        End Try
    End Function

    Private Shared Sub NewSencom(strRow As String)
        Sql("DROP TABLE IF EXISTS sencom")
        Sql("CREATE TABLE sencom (c_id NVARCHAR(2), c_key NVARCHAR(20), c_skey NVARCHAR(10), c_data NVARCHAR(50), c_seki NVARCHAR(50))")
        ' The table's first column is fixed to 'AP'. strRow supplies c_key, c_skey, c_data and
        ' c_seki, in that order.
        Sql("INSERT INTO sencom VALUES ('AP', " & strRow & ")")
    End Sub

    ''' <summary>db_open on a Shift-JIS DB.txt beside the program: "Key=Value" becomes the key in columns 1–10, the value from 12.</summary>
    Private Shared Sub OpenDb(ParamArray lines() As String)
        Dim strFile As String = Path.Combine(Application.StartupPath, "DB.txt")
        ' Lines starting with a quote are copied as they are. Every other line is split at '=',
        ' and its key is padded to eleven characters. "UID=sa", for example, becomes "UID" plus
        ' eight spaces and then "sa", so the value starts at column 12.
        File.WriteAllLines(strFile, lines.Select(Function(s) If(s.StartsWith("'"), s, s.Split("="c)(0).PadRight(11) & s.Split("="c)(1))), Encoding.GetEncoding("Shift_JIS"))
        Try : D.db_open() : Finally : File.Delete(strFile) : End Try
    End Sub

    ''' <summary>unixODBC keeps the first ODBCSYSINI it reads, so one folder serves the whole run.</summary>
    Private Shared ReadOnly OdbcIni As String = Function()
                                                    ' The lambda is called once, while the shared fields
                                                    ' are set up, so ODBCSYSINI points at the new folder
                                                    ' before any test uses OdbcIni.
                                                    Environment.SetEnvironmentVariable("ODBCSYSINI", NewFolder())
                                                    Return Path.Combine(Environment.GetEnvironmentVariable("ODBCSYSINI"), "odbc.ini")
                                                End Function()

    ''' <summary>Runs the action with a net first on PATH that logs "args exit-code" and calls the stand-in.</summary>
    Private Shared Function NetCalls(action As Action) As String()
        Dim strDir As String = NewFolder(), strLog As String = Path.Combine(strDir, "net.log"), strPath As String = Environment.GetEnvironmentVariable("PATH")
        ' This looks up the net currently first on PATH before the wrapper folder is added. First
        ' throws if no folder on PATH has one.
        Dim strNet As String = strPath.Split(":"c).Select(Function(s) Path.Combine(s, "net")).First(AddressOf File.Exists)
        ' The wrapper passes its arguments on unchanged and appends "arguments exit-code" to the
        ' log. It exits with the same code, so the code under test sees the real result.
        Exe(Path.Combine(strDir, "net"), "'" & strNet & "' ""$@""; rc=$?; echo ""$* $rc"" >> '" & strLog & "'; exit $rc")
        Environment.SetEnvironmentVariable("PATH", strDir & ":" & strPath)
        Environment.SetEnvironmentVariable("SQLSTUB_PORT", "1433")   ' the net stand-in then stops only this server
        Try
            action()
        Finally
            Environment.SetEnvironmentVariable("PATH", strPath)
            SqlConnection.ClearAllPools()   ' pooled connections went with the stopped server
        End Try
        Return If(File.Exists(strLog), File.ReadAllLines(strLog), New String() {})
    End Function

    ' ---- one example per job ----
    <Fact>
    Public Sub iMsg_ReturnsThePressedButton()
        Using caller As New Form
            caller.Show()
            ' Each tuple holds the dialog button to press, the button code passed to iMsg and the
            ' expected result. Button 1 gives 6 and button 2 gives 7, the MsgBoxResult values of
            ' Yes and No.
            For Each c In {Tuple.Create(1, CStr(W.Situmon + 4), 6S), Tuple.Create(2, CStr(W.Situmon + 4), 7S), Tuple.Create(1, CStr(W.Tuuti), 6S)}
                Using d As New DialogAnswerer(c.Item1)
                    Assert.Equal(c.Item3, W.iMsg("更新しますか？", c.Item2, "確認", "", Color.Empty, caller))
                    ' The message must be shown exactly once per call.
                    Assert.Equal("更新しますか？", d.Messages.Single)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Itiran_ReturnsTheChosenRowsTextAndKey()
        Dim rows As New List(Of String), strKey As String = Nothing
        ' AnswerList(1, rows) chooses the second row, which is 大正 because of ORDER BY c_key.
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn), caller As New Form, a As FormAnswerer = AnswerList(1, rows)
            caller.Show()
            D.MySql = "SELECT c_wk, c_data FROM 和暦マスタ WHERE c_key <= 4 ORDER BY c_key"
            Assert.Equal("大正", W.Itiran("c_wk", "c_data", strKey, caller, cmd))
        End Using
        ' strKey receives the first named column (c_wk), while the return value is the second
        ' (c_data). Rows are listed as "key : data".
        Assert.Equal("T", strKey)
        Assert.Equal({"M : 明治", "T : 大正", "S : 昭和", "H : 平成"}, rows)
    End Sub

    <Fact>
    Public Sub AcPrint_WritesPrintIniAndStartsTheReport()
        Dim strApp As String = NewFolder(), strMarker As String = Path.Combine(strApp, "started"), strName As String = "R1"
        Exe(Path.Combine(strApp, "report.sh"), "touch '" & strMarker & "'")
        ' The row's c_key R1 matches strName, and its c_data names the program the report starts.
        NewSencom("'R1', '1W', 'report.sh', '1'")
        D.App = strApp : W.mFonts = "ＭＳ 明朝"
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn), caller As New Form
            Assert.True(W.AcPrint(strName, 2, New Process, caller, cmd))
        End Using
        ' AcPrint replaces the name passed by reference with the program name from c_data.
        Assert.Equal("report.sh", strName)
        ' PRINT.ini holds the second argument, the program name and mFonts, one per line.
        Assert.Equal({"2", "report.sh", "ＭＳ 明朝"}, File.ReadAllLines(Path.Combine(strApp, "PRINT.ini"), Encoding.Default))
        ' The report starts without being waited for, so the test polls for the marker the script
        ' creates.
        Assert.True(WaitFor(Function() File.Exists(strMarker), 10))
    End Sub

    <Fact>
    Public Sub Processes_StartProgramsCommandsAndOfficeFiles()
        Dim strDir As String = NewFolder(), strLog As String = Path.Combine(strDir, "stubs.log"), strMarker As String = Path.Combine(strDir, "go2")
        ' GO_exe gives the started program's pid; Process_Clear ends every process of that name (a
        ' copy of sleep with a name of its own, so that it ends nothing else).
        Dim strName As String = "lh" & Guid.NewGuid.ToString("N").Substring(0, 8)
        File.Copy("/bin/sleep", Path.Combine(strDir, strName))
        Dim strSleep As String = Exe(Path.Combine(strDir, strName)) & " 30"
        ' GO_exe returns the pid of each copy it starts; two copies check that Process_Clear ends
        ' them all.
        Dim pids() As Integer = {W.GO_exe(strSleep), W.GO_exe(strSleep)}
        ' Shell returns once the child is forked; it bears the program's name only after its exec.
        Assert.True(WaitFor(Function() pids.All(Function(p) Alive(p, strName)), 10))
        W.Process_Clear(strName)
        ' Alive is called without a name here, so only the state from /proc counts while the test
        ' waits for both to end.
        Assert.True(WaitFor(Function() Not pids.Any(AddressOf Alive), 10))
        ' The surrounding spaces check that GO_exe2 trims the command line before starting it.
        W.GO_exe2("  " & Exe(Path.Combine(strDir, "go2.sh"), "touch '" & strMarker & "'") & " ")
        Assert.True(WaitFor(Function() File.Exists(strMarker), 10))

        Dim sw As New StringWriter, objOut As TextWriter = Console.Out
        Console.SetOut(sw)
        ' Console output is restored in Finally, so a failing Dos_Command cannot leave later
        ' output redirected.
        Try : W.Dos_Command() : Finally : Console.SetOut(objOut) : End Try
        Assert.True(sw.ToString.Contains(" Directory of c:\") AndAlso sw.ToString.Contains("[tmp]"), sw.ToString)

        ' The names contain spaces to check that the paths reach the programs whole. The 3- and
        ' 4-byte contents tell the two log lines apart.
        Dim strBook As String = Path.Combine(strDir, "book 1.xls"), strDoc As String = Path.Combine(strDir, "doc 1.doc")
        File.WriteAllText(strBook, "abc") : File.WriteAllText(strDoc, "abcd")
        Environment.SetEnvironmentVariable("STUBS_LOG", strLog)   ' the programs take it when they start
        Try : W.Excel_Go(strBook) : W.Word_Go(strDoc) : Finally : Environment.SetEnvironmentVariable("STUBS_LOG", Nothing) : End Try
        ' Both programs are started without waiting, so the test polls until the log holds exactly
        ' two lines.
        Assert.True(WaitFor(Function() File.Exists(strLog) AndAlso File.ReadAllLines(strLog).Length = 2, 10))
        Assert.Contains(File.ReadAllLines(strLog), Function(l) l.StartsWith("EXCEL.EXE: opened " & strBook & " (3 bytes"))
        Assert.Contains(File.ReadAllLines(strLog), Function(l) l.StartsWith("WORD.EXE: opened " & strDoc & " (4 bytes"))
    End Sub

    <Fact>
    Public Sub SQL_Server_RestartsTheServerKeepingItsData()
        Sql("DROP TABLE IF EXISTS lh_restart") : Sql("CREATE TABLE lh_restart (v INT)") : Sql("INSERT INTO lh_restart VALUES (7)")
        ' With an instance name the services are MSSQL$INST and SQLAgent$INST. The Agent is
        ' stopped before the engine and started after it.
        D.MyIns = "127.0.0.1\INST"
        ' The Agent has no stand-in, so its net commands fail (2); the engine's succeed (0).
        Assert.Equal({"stop SQLAgent$INST 2", "stop MSSQL$INST 0", "start MSSQL$INST 0", "start SQLAgent$INST 2"}, NetCalls(AddressOf W.SQL_Server))
        Assert.Equal(7, Scalar("SELECT v FROM lh_restart"))
    End Sub

    <Fact>
    Public Sub iTxtSql_RunsEachBatchOfTheFile()
        Sql("DROP TABLE IF EXISTS lh_txt")
        Dim strFile As String = Path.Combine(NewFolder(), "batch.sql")
        ' The batch file mixes a quote-comment line, a -- comment inside a statement, a blank line
        ' and statements spread over several lines. Each batch ends at GO, so two batches are
        ' expected.
        File.WriteAllLines(strFile, {"' 表を作る", "CREATE TABLE lh_txt (id INT, -- 番号", "name NVARCHAR(10))", "GO", "",
                                     "INSERT INTO lh_txt VALUES (1, N'あ'),", "(2, N'い')", "GO"}, Encoding.GetEncoding("Shift_JIS"))
        D.MyTry = False   ' a failing batch fails the count below instead of showing its message
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn) : Assert.Equal(2, W.iTxtSql(cmd, strFile)) : End Using
        D.MyTry = True
        ' The row whose id equals the row count is the last one inserted. Reading い shows that the
        ' two-line INSERT added both rows and that the Shift-JIS text arrived intact.
        Assert.Equal("い", Scalar("SELECT name FROM lh_txt WHERE id = (SELECT COUNT(*) FROM lh_txt)"))
    End Sub

    <Fact>
    Public Sub db_open_ReadsDBtxtAndAddsTheDsn()
        OpenDb("' 接続先", "Server=127.0.0.1", "UID=sa", "PWD=sa", "SQLDB=Mirenia", "PrintDB=print.mdb")
        ' App is the startup folder with a trailing backslash.
        Assert.Equal(Application.StartupPath & "\", D.App)
        ' MyCon is built from Server, UID and PWD, with SQLDB becoming Database.
        Assert.Equal("Server=127.0.0.1;UID=sa;PWD=sa;Database=Mirenia", D.MyCon)
        ' PrintDB is a file name resolved against App and opened through the Jet provider.
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & D.App & "print.mdb", D.MyPrn)
        Assert.Equal("127.0.0.1", D.MyIns)
        Assert.Equal("ODBC;DSN=d_tellac;UID=sa;PWD=sa;APP=Visual Basic;DATABASE=Mirenia;Trusted_Connection=No", D.MyODBC)
        ' Mono passes the attribute list only up to its first Chr(0): the DSN gets its Driver, not SERVER etc.
        Assert.Contains("[d_tellac]" & vbLf & "Driver=SQL Server", File.ReadAllText(OdbcIni))
        Using cn As New SqlConnection(D.MyCon) : cn.Open() : End Using
    End Sub

    ' ---- the rules these jobs rest on ----
    <Fact>
    Public Sub iMsg_TheButtonCodeSetsIconAndButtons_TheOptionsTheDefault_AColourTheBackground()
        Dim seen As New List(Of String)
        Using caller As New Form, a As New FormAnswerer(Function(f) TypeOf f Is ORMsg,
            Sub(f)
                Dim m As ORMsg = DirectCast(f, ORMsg)
                ' Each visit records the caption, whether Button2 shows, the back colour and the
                ' icon and default button kept in MsgT.
                seen.Add(String.Join("|", m.Text, m.Button2.Visible, m.BackColor.Name, W.MsgT.Icon, W.MsgT.Def_Btn))
                m.Button1.PerformClick()
            End Sub)
            caller.Show()
            W.iMsg("a", "24", "t1", "DNO", Color.LightYellow, caller)
            W.iMsg("b", "31", "t2", "DNO+DYES", Color.Empty, caller)
            W.iMsg("c", "40", "t3", "DF", Color.Empty, caller)
            W.iMsg("d", "10", "t4", "", Color.Empty, caller)
        End Using
        ' The first digit of the code chooses the icon, as digit minus one: 2 gives 1 and 4 gives
        ' 3. Only code 24 shows Button2. DNO gives default 2, DNO+DYES and no option give 1, DF
        ' gives 0, and Color.Empty leaves the colour at Control.
        Assert.Equal({"t1|True|LightYellow|1|2", "t2|False|Control|2|1", "t3|False|Control|3|0", "t4|False|Control|0|1"}, seen)
    End Sub

    <Fact>
    Public Sub ScreenOpen_HidesTheCallerOnlyForAFormNotNamedOR_UnlessBkFM()
        Dim seen As New List(Of Boolean)
        Using caller As New Form
            caller.Show()
            ' A name starting with OR keeps the caller visible. Entry hides it unless BkFM is
            ' True.
            For Each c In {Tuple.Create("ORList", False), Tuple.Create("Entry", False), Tuple.Create("Entry", True)}
                Dim dlg As New Form With {.Name = c.Item1}
                W.BkFM = c.Item2
                Using New FormAnswerer(Function(f) f Is dlg, Sub(f)
                                                                 seen.Add(caller.Visible)
                                                                 f.Close()
                                                             End Sub)
                    W.ScreenOpen(dlg, caller)
                End Using
                ' After ScreenOpen returns, the dialog is disposed, the caller is visible again
                ' and BkFM has been reset to False.
                Assert.True(dlg.IsDisposed AndAlso caller.Visible AndAlso Not W.BkFM)
            Next
        End Using
        Assert.Equal({True, False, True}, seen)
    End Sub

    <Fact>
    Public Sub Itiran_CancelOrNoRowsGiveNoTextAndNoKey()
        Dim rows As New List(Of String), strKey As String = "x"
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn), caller As New Form
            caller.Show()
            D.MySql = "SELECT c_wk, c_data FROM 和暦マスタ WHERE c_key <= 4"
            Using AnswerList(-1, rows)
                Assert.Equal("", W.Itiran("c_wk", "c_data", strKey, caller, cmd))
            End Using
            ' Cancelling still shows all four rows but gives an empty text and clears strKey.
            Assert.True(rows.Count = 4 AndAlso strKey = "")
            strKey = "x"
            D.MySql = "SELECT c_wk, c_data FROM 和暦マスタ WHERE c_key < 0"
            Using d As New DialogAnswerer
                ' With no rows no list is shown; a message is shown instead, and strKey is still
                ' cleared.
                Assert.Equal("", W.Itiran("c_wk", "c_data", strKey, caller, cmd))
                Assert.Equal("指定の情報は存在しません。", d.Messages.Single)
            End Using
            Assert.Equal("", strKey)
        End Using
    End Sub

    <Fact>
    Public Sub AcPrint_WithoutANameOrReportData_StartsTellaclpAndReportsTheFailure()
        NewSencom("'R2', '1W', '', '1'")
        D.App = NewFolder() : W.mFonts = "F"
        Dim strName As String = "", strIni As String = Path.Combine(D.App, "PRINT.ini")
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn), caller As New Form, d As New DialogAnswerer
            ' A missing name is reported and gives False, and nothing is printed.
            Assert.False(W.AcPrint(strName, 1, New Process, caller, cmd))
            Assert.Equal({"レポート名を指定して下さい。"}, d.Messages)
            Assert.False(File.Exists(strIni))
            ' Without c_data the name stays and the launcher is tellaclp.mdb, whatever c_skey says.
            strName = "R2"
            ' With an empty c_data the launcher cannot be started, and this second message is
            ' reported.
            Assert.False(W.AcPrint(strName, 1, New Process, caller, cmd))
            Assert.Equal("帳票exe の起動に失敗しました。", d.Messages(1))
        End Using
        ' PRINT.ini is written before the launch fails, with the copies, the unchanged name and
        ' the font.
        Assert.Equal({"1", "R2", "F"}, File.ReadAllLines(strIni, Encoding.Default))
    End Sub

    <Fact>
    Public Sub SQL_Server_TakesTheDefaultServicesWithoutAnInstance_AndNeedsAServerName()
        D.MyIns = "127.0.0.1"
        ' Without an instance name the default service names MSSQLSERVER and SQLSERVERAGENT are
        ' used, in the same stop and start order.
        Assert.Equal({"stop SQLSERVERAGENT 2", "stop MSSQLSERVER 0", "start MSSQLSERVER 0", "start SQLSERVERAGENT 2"}, NetCalls(AddressOf W.SQL_Server))
        Assert.Equal(4, Scalar("SELECT COUNT(*) FROM 和暦マスタ WHERE c_key <= 4"))
        Dim captions As New List(Of String)
        ' With an empty server name a message box is shown and net is never called.
        D.MyIns = ""
        Using New FormAnswerer(Function(f) f.GetType.Name = "MessageBoxForm", Sub(f)
                                                                                 captions.Add(f.Text)
                                                                                 f.Close()
                                                                             End Sub)
            Assert.Empty(NetCalls(AddressOf W.SQL_Server))
        End Using
        Assert.Equal({"SQL Server 再起動"}, captions)
    End Sub

    <Fact>
    Public Sub iTxtSql_GivesMinusOneForAMissingFile_AndNeverSendsTextAfterTheLastGo()
        Sql("DROP TABLE IF EXISTS lh_txt2") : Sql("CREATE TABLE lh_txt2 (id INT)")
        Dim strFile As String = Path.Combine(NewFolder(), "batch.sql")
        ' A GO line with leading spaces still ends a batch. The final INSERT has no GO after it,
        ' so it is never sent and the count stays 1.
        File.WriteAllLines(strFile, {"INSERT INTO lh_txt2 VALUES (1)", "  GO", "INSERT INTO lh_txt2 VALUES (2)"})
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn)
            ' A file that does not exist gives -1 and runs nothing.
            Assert.Equal(-1, W.iTxtSql(cmd, strFile & ".none"))
            Assert.Equal(1, W.iTxtSql(cmd, strFile))
        End Using
        Assert.Equal(1, Scalar("SELECT COUNT(*) FROM lh_txt2"))
    End Sub

    <Fact>
    Public Sub db_open_SecurityMeansAWindowsLogin_ReadsTheSwitches_AndNeedsDBtxt()
        OpenDb("Server=HOST\INST", "Security=SSPI", "UID=sa", "SQLDB=Mirenia", "Mbo_Pro= ABC", "Elm_Pro=TRUE", "Mbo2=yes")
        ' Security replaces UID and PWD with Integrated Security, and the ODBC string switches to
        ' Trusted_Connection=Yes.
        Assert.Equal("Server=HOST\INST;Integrated Security=SSPI;Database=Mirenia", D.MyCon)
        Assert.Equal("ODBC;DSN=d_tellac;Integrated Security=SSPI;APP=Visual Basic;DATABASE=Mirenia;Trusted_Connection=Yes", D.MyODBC)
        ' Mbo_Pro is trimmed and lower-cased, and Elm_Pro TRUE turns Elm on. Mbo2=yes is expected
        ' not to turn Mbo2 on.
        Assert.True(W.Mbo = "abc" AndAlso W.Elm AndAlso Not W.Mbo2)
        Assert.Single(File.ReadAllLines(OdbcIni), "[d_tellac]")   ' the old DSN is removed before the new one is added
        ' OpenDb has deleted DB.txt, so a bare db_open finds no file and throws.
        Assert.Throws(Of FileNotFoundException)(AddressOf D.db_open)
    End Sub

    <Fact>
    Public Sub db_ReadersAndWriters_CountRows_LeaveTheReaderAsEachSays_AndSilenceOneFailure()
        Sql("DROP TABLE IF EXISTS lh_rw") : Sql("CREATE TABLE lh_rw (id INT)")
        D.MyCon = ConnectSql : D.MyTry = True
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn)
            D.MySql = "INSERT INTO lh_rw VALUES (1)"
            ' db_put returns the number of rows affected; here the single INSERT adds one.
            Assert.Equal(1, CInt(D.db_put(cmd, 1)))
            D.MySql = "INSERT INTO lh_rw SELECT id + 1 FROM lh_rw"
            Assert.Equal(1, CInt(D.db_put(0)))                    ' on a connection of its own, through MyCon
            D.MySql = "SELECT id FROM lh_rw ORDER BY id"
            ' db_read2 fills the DataSet in slot 4 and returns the row count of table T.
            Assert.Equal(2, D.db_read2(cn, "T", 4))               ' into slot 4's DataSet, named "4"
            Assert.True(D.sdr(4).DataSetName = "4" AndAlso D.sdr(4).Tables("T").Rows.Count = 2)
            ' db_read returns the row count and leaves its reader on the first row, while db_read1
            ' leaves it before the first row.
            Assert.Equal(2, D.db_read(cmd, 1))                    ' its reader is on the first row
            Assert.Equal(1, D.idr(1)("id"))
            Assert.Equal(2, D.db_read1(3))                        ' its reader is before the first row
            Assert.True(D.idr(3).Read() AndAlso D.idr(3)("id") = 1)
            D.idr(3).Close()
            ' A reader left open in slot 0 on the command's connection is closed before the next query.
            Assert.Equal(2, D.db_read(cmd, 0))
            D.MyTry = False
            Assert.Equal(2, D.db_read(cmd, 1))
            ' db_read1's connection goes with its reader, so one pooled connection serves call after call.
            D.MyCon = ConnectSql & ";Max Pool Size=1;Connect Timeout=2"
            For i As Integer = 1 To 2
                Assert.Equal(2, D.db_read1(3)) : D.idr(3).Close()
            Next
            D.MyTry = True
            ' With MyTry off one failure passes silently: a reader turns MyTry back on, a writer does not.
            D.MyTry = False : D.MySql = "SELECT * FROM lh_none"
            Assert.True(D.db_read(cmd, 1) = 0 AndAlso D.MyTry)
            D.MyTry = False
            Assert.True(D.db_put(cmd, 1) = 0 AndAlso Not D.MyTry)
            D.MyTry = True
        End Using
    End Sub
End Class
