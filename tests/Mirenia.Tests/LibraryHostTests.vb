Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Text
Imports iClassLibrary
Imports D = iClassLibrary.idb_Win
Imports W = iClassLibrary.icom_Win

''' <summary>
''' L1–L3, L8–L10, L12 of iClassLibrary: its dialogs, the database and the hosts' stand-ins (SQL
''' Server, cmd, EXCEL/WORD, net, WScript.Shell, kernel32, odbccp32). Needs what tests/run.sh sets up.
''' </summary>
Public Class LibraryHostTests

    ''' <summary>While it lives, hands each visible form that match picks, once, to answer.</summary>
    Private Class FormAnswerer : Implements IDisposable
        Private ReadOnly mMatch As Func(Of Form, Boolean), mAnswer As Action(Of Form), mDone As New HashSet(Of Form)
        Private WithEvents tmrAnswer As New Timer With {.Interval = 50}
        Friend Sub New(ByVal match As Func(Of Form, Boolean), ByVal answer As Action(Of Form))
            mMatch = match : mAnswer = answer : tmrAnswer.Start()
        End Sub
        Private Sub tmrAnswer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAnswer.Tick
            For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                If f.Visible AndAlso mMatch(f) AndAlso mDone.Add(f) Then mAnswer(f) : Exit For
            Next
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            tmrAnswer.Dispose()
        End Sub
    End Class

    ''' <summary>Answers the list ORItiran: keeps its rows, picks row intRow, or cancels when it is -1.</summary>
    Private Shared Function AnswerList(ByVal intRow As Integer, ByVal rows As List(Of String)) As FormAnswerer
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
        Dim cn As New SqlConnection(ConnectSql)
        cn.Open()
        Return cn
    End Function

    ''' <summary>An executable shell script in the folder that creates the file marker when run.</summary>
    Private Shared Function Script(ByVal strDir As String, ByVal strName As String, ByVal strMarker As String) As String
        Dim strPath As String = Path.Combine(strDir, strName)
        File.WriteAllText(strPath, "#!/bin/sh" & vbLf & "touch '" & strMarker & "'" & vbLf)
        Process.Start("chmod", "+x '" & strPath & "'").WaitForExit()
        Return strPath
    End Function

    ''' <summary>1 while /proc/pid exists and the process is not a zombie (as the kernel32 stand-in).</summary>
    Private Shared Function Alive(ByVal intPid As Integer) As Boolean
        Dim strStat As String = "/proc/" & intPid & "/stat"
        If Not File.Exists(strStat) Then Return False
        Dim s As String = File.ReadAllText(strStat)
        Return "ZX".IndexOf(s(s.LastIndexOf(")"c) + 2)) < 0
    End Function

    Private Shared Sub NewSencom(ByVal ParamArray rows() As String)
        Sql("DROP TABLE IF EXISTS sencom")
        Sql("CREATE TABLE sencom (c_id NVARCHAR(2), c_key NVARCHAR(20), c_skey NVARCHAR(10), c_data NVARCHAR(50), c_seki NVARCHAR(50))")
        For Each r As String In rows
            Sql("INSERT INTO sencom VALUES ('AP', " & r & ")")
        Next
    End Sub

    ''' <summary>DB.txt beside the program (key in columns 1–10, value from column 12), Shift-JIS.</summary>
    Private Shared Sub DbTxt(ByVal ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(Application.StartupPath, "DB.txt"), lines, Encoding.GetEncoding("Shift_JIS"))
    End Sub
    Private Shared Function Entry(ByVal strKey As String, ByVal strValue As String) As String
        Return strKey.PadRight(11) & strValue
    End Function

    ''' <summary>unixODBC keeps the first ODBCSYSINI it reads, so one folder serves the whole run.</summary>
    Private Shared ReadOnly OdbcDir As String = Function()
                                                    Dim s As String = NewFolder()
                                                    Environment.SetEnvironmentVariable("ODBCSYSINI", s)
                                                    Return s
                                                End Function()

    ' ---- one example per job ----
    <Fact>
    Public Sub L1_iMsg_ReturnsThePressedButton()
        Using caller As New Form
            caller.Show()
            For Each c In {Tuple.Create(1, CStr(W.Situmon + 4), 6S), Tuple.Create(2, CStr(W.Situmon + 4), 7S), Tuple.Create(1, CStr(W.Tuuti), 6S)}
                Using d As New DialogAnswerer(c.Item1)
                    Assert.Equal(c.Item3, W.iMsg("更新しますか？", c.Item2, "確認", "", Color.Empty, caller))
                    Assert.Equal("更新しますか？", d.Messages.Single)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub L2_Itiran_ReturnsTheChosenRowsTextAndKey()
        Dim rows As New List(Of String), strKey As String = Nothing
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn), caller As New Form
            caller.Show()
            D.MySql = "SELECT c_wk, c_data FROM 和暦マスタ WHERE c_key <= 4 ORDER BY c_key"
            Using AnswerList(1, rows)
                Assert.Equal("大正", W.Itiran("c_wk", "c_data", strKey, caller, cmd))
            End Using
        End Using
        Assert.Equal("T", strKey)
        Assert.Equal({"M : 明治", "T : 大正", "S : 昭和", "H : 平成"}, rows)
    End Sub

    <Fact>
    Public Sub L3_AcPrint_WritesPrintIniAndStartsTheReport()
        Dim strApp As String = NewFolder(), strMarker As String = Path.Combine(strApp, "started")
        Script(strApp, "report.sh", strMarker)
        NewSencom("'R1', '1W', 'report.sh', '1'")
        D.App = strApp : W.mFonts = "ＭＳ 明朝"
        Dim strName As String = "R1"
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn), caller As New Form, p As New Process
            Assert.True(W.AcPrint(strName, 2, p, caller, cmd))
        End Using
        Assert.Equal("report.sh", strName)
        Assert.Equal({"2", "report.sh", "ＭＳ 明朝"}, File.ReadAllLines(Path.Combine(strApp, "PRINT.ini"), Encoding.Default))
        Assert.True(WaitFor(Function() File.Exists(strMarker), 10))
    End Sub

    <Fact>
    Public Sub L8_StartsProgramsCommandsAndOfficeFiles()
        Dim strDir As String = NewFolder(), strLog As String = Path.Combine(strDir, "stubs.log")
        ' A copy of sleep with a name of its own, so that Process_Clear ends nothing else.
        Dim strName As String = "lh" & Guid.NewGuid.ToString("N").Substring(0, 8)
        File.Copy("/bin/sleep", Path.Combine(strDir, strName))
        Process.Start("chmod", "+x " & Path.Combine(strDir, strName)).WaitForExit()
        Dim intPid As Integer = W.GO_exe(Path.Combine(strDir, strName) & " 30")
        Assert.True(Alive(intPid))
        W.Process_Clear(strName)
        Assert.True(WaitFor(Function() Not Alive(intPid), 10))

        Dim strMarker As String = Path.Combine(strDir, "go2")
        W.GO_exe2("  " & Script(strDir, "go2.sh", strMarker) & " ")
        Assert.True(WaitFor(Function() File.Exists(strMarker), 10))

        Dim sw As New StringWriter, objOut As TextWriter = Console.Out
        Console.SetOut(sw)
        Try
            W.Dos_Command()
        Finally
            Console.SetOut(objOut)
        End Try
        Assert.Contains(" Directory of c:\", sw.ToString)
        Assert.Contains("[tmp]", sw.ToString)

        Dim strBook As String = Path.Combine(strDir, "book 1.xls"), strDoc As String = Path.Combine(strDir, "doc 1.doc")
        File.WriteAllText(strBook, "abc") : File.WriteAllText(strDoc, "abcd")
        Environment.SetEnvironmentVariable("STUBS_LOG", strLog)
        Try
            W.Excel_Go(strBook)
            W.Word_Go(strDoc)
            Assert.True(WaitFor(Function() File.Exists(strLog) AndAlso File.ReadAllLines(strLog).Length = 2, 10))
        Finally
            Environment.SetEnvironmentVariable("STUBS_LOG", Nothing)
        End Try
        Dim lines() As String = File.ReadAllLines(strLog).OrderBy(Function(s) s).ToArray()
        Assert.StartsWith("EXCEL.EXE: opened " & strBook & " (3 bytes", lines(0))
        Assert.StartsWith("WORD.EXE: opened " & strDoc & " (4 bytes", lines(1))
    End Sub

    ''' <summary>Puts a logging net (calling the stand-in) first on PATH for the action; returns its lines.</summary>
    Private Shared Function NetCalls(ByVal action As Action) As String()
        Dim strDir As String = NewFolder(), strLog As String = Path.Combine(strDir, "net.log")
        Dim strPath As String = Environment.GetEnvironmentVariable("PATH")
        Dim strNet As String = strPath.Split(":"c).Select(Function(s) Path.Combine(s, "net")).First(AddressOf File.Exists)
        File.WriteAllText(Path.Combine(strDir, "net"), "#!/bin/sh" & vbLf & "'" & strNet & "' ""$@""; rc=$?" & vbLf &
                          "echo ""$* $rc"" >> '" & strLog & "'" & vbLf & "exit $rc" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(strDir, "net")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", strDir & ":" & strPath)
        Environment.SetEnvironmentVariable("SQLSTUB_PORT", "14330")
        Try
            action()
        Finally
            Environment.SetEnvironmentVariable("PATH", strPath)
            ' Pooled connections went with the stopped server.
            SqlConnection.ClearAllPools()
        End Try
        Return If(File.Exists(strLog), File.ReadAllLines(strLog), New String() {})
    End Function

    <Fact>
    Public Sub L9_SQL_Server_RestartsTheServerKeepingItsData()
        Sql("DROP TABLE IF EXISTS lh_restart")
        Sql("CREATE TABLE lh_restart (v INT)")
        Sql("INSERT INTO lh_restart VALUES (7)")
        D.MyIns = "127.0.0.1\INST"
        ' There is no Agent stand-in, so its net commands fail (2); the engine's succeed (0).
        Assert.Equal({"stop SQLAgent$INST 2", "stop MSSQL$INST 0", "start MSSQL$INST 0", "start SQLAgent$INST 2"}, NetCalls(AddressOf W.SQL_Server))
        Assert.Equal(7, Scalar("SELECT v FROM lh_restart"))
    End Sub

    <Fact>
    Public Sub L10_iTxtSql_RunsEachBatchOfTheFile()
        Sql("DROP TABLE IF EXISTS lh_txt")
        Dim strFile As String = Path.Combine(NewFolder(), "batch.sql")
        File.WriteAllLines(strFile, {"' 表を作る", "CREATE TABLE lh_txt (id INT,", " name NVARCHAR(10))", "GO", "",
                                     "INSERT INTO lh_txt VALUES (1, N'あ'),", " (2, N'い')", "GO"}, Encoding.GetEncoding("Shift_JIS"))
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn)
            Assert.Equal(2, W.iTxtSql(cmd, strFile))
        End Using
        Assert.Equal(2, Scalar("SELECT COUNT(*) FROM lh_txt"))
        Assert.Equal("い", Scalar("SELECT name FROM lh_txt WHERE id = 2"))
    End Sub

    <Fact>
    Public Sub L12_db_open_ReadsDBtxtAndAddsTheDsn()
        Dim strOdbc As String = Path.Combine(OdbcDir, "odbc.ini")
        DbTxt("' 接続先", Entry("Server", "127.0.0.1,14330"), Entry("UID", "sa"), Entry("PWD", "sa"), Entry("SQLDB", "Mirenia"), Entry("PrintDB", "print.mdb"))
        Try
            D.db_open()
        Finally
            File.Delete(Path.Combine(Application.StartupPath, "DB.txt"))
        End Try
        Assert.Equal(Application.StartupPath & "\", D.App)
        Assert.Equal("Server=127.0.0.1,14330;UID=sa;PWD=sa;Database=Mirenia", D.MyCon)
        Assert.Equal("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & D.App & "print.mdb", D.MyPrn)
        Assert.Equal("127.0.0.1,14330", D.MyIns)
        Assert.StartsWith("ODBC;DSN=d_tellac;UID=sa;PWD=sa;APP=Visual Basic;DATABASE=Mirenia", D.MyODBC)
        Assert.Contains("[d_tellac]", File.ReadAllText(strOdbc))
        Using cn As New SqlConnection(D.MyCon)
            cn.Open()
        End Using
    End Sub
    <Fact>
    Public Sub Probe()
        D.MyTry = False
        Sql("DROP TABLE IF EXISTS lh_p") : Sql("CREATE TABLE lh_p (id INT)") : Sql("INSERT INTO lh_p VALUES (1)")
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn)
            D.idr(1) = Nothing
            D.MySql = "SELECT id FROM lh_p"
            Console.WriteLine("PROBE first slot2 " & D.db_read(cmd, 2))
            Console.WriteLine("PROBE MyTry " & D.MyTry)
            D.MyTry = False
            Console.WriteLine("PROBE second slot2 " & D.db_read(cmd, 2))
            D.MyTry = True
        End Using
        Console.WriteLine("PROBE odbc " & File.ReadAllText(Path.Combine(OdbcDir, "odbc.ini")))
        Try
            D.db_open()
        Catch ex As Exception
            Console.WriteLine("PROBE dbopen " & ex.GetType.FullName & " " & ex.Message)
        End Try
        Dim caps As New List(Of String)
        Using a As New FormAnswerer(Function(f) f.GetType.Name = "MessageBoxForm", Sub(f) caps.Add(f.Text) : f.Close())
            D.MyIns = ""
            W.SQL_Server()
        End Using
        Console.WriteLine("PROBE caps " & String.Join(",", caps))
        NewSencom()
        Dim msgs As List(Of String)
        Dim strName As String = ""
        D.App = NewFolder()
        Using cn As SqlConnection = Connect(), cmd As New SqlCommand("", cn), caller As New Form, p As New Process, d As New DialogAnswerer
            Console.WriteLine("PROBE acprint " & W.AcPrint(strName, 2, p, caller, cmd))
            msgs = d.Messages
        End Using
        Console.WriteLine("PROBE msgs " & String.Join("/", msgs))
    End Sub
End Class
