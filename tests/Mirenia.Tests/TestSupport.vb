Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports Mirenia

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers of the tests: the database of the SQL Server stand-in that tests/run.sh starts,
''' message dialogs answered by button, and a UI pump that waits for a condition.
''' </summary>
Friend Module TestSupport

    Friend ReadOnly Property ConnectSql As String
        Get
            Return ConfigurationManager.ConnectionStrings("ConnectSql").ConnectionString
        End Get
    End Property

    ''' <summary>An open command of one statement with the values as @p0, @p1, …</summary>
    Private Function Command(ByVal strSql As String, ByVal values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(strSql, New SqlConnection(ConnectSql))
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        cmd.Connection.Open()
        Return cmd
    End Function

    ''' <summary>Runs one statement and returns the rows it touched.</summary>
    Friend Function Sql(ByVal strSql As String, ByVal ParamArray values() As Object) As Integer
        Using cmd As SqlCommand = Command(strSql, values), cn As SqlConnection = cmd.Connection
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Friend Function Scalar(ByVal strSql As String, ByVal ParamArray values() As Object) As Object
        Using cmd As SqlCommand = Command(strSql, values), cn As SqlConnection = cmd.Connection
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Empties ホスト連携情報; with a watch folder, saves settings pattern 00001 watching it for
    ''' idou.txt and saving imports under strSave. Returns the watched file's path.
    ''' </summary>
    Friend Function ResetHostLink(Optional ByVal strWatch As String = Nothing, Optional ByVal strSave As String = "") As String
        Sql("DELETE FROM ホスト連携情報")
        If strWatch Is Nothing Then Return Nothing
        Dim values() As String = {"idou.txt", strWatch, strSave, "1", "", "", ""}
        For i As Integer = 0 To values.Length - 1
            Sql("INSERT INTO ホスト連携情報 (c_id, c_key, c_skey, c_data) VALUES ('A1', '00001', @p0, @p1)", (i + 1).ToString("000"), values(i))
        Next
        Return Path.Combine(strWatch, "idou.txt")
    End Function

    ''' <summary>Saves an import log row (c_id A9) as the early-voting system records it.</summary>
    Friend Sub AddLog(ByVal strKey As String, ByVal datStart As Date, ByVal intRegisterErrors As Integer, ByVal strFolder As String, Optional ByVal strConfirmed As String = "0")
        Sql("INSERT INTO ホスト連携情報 (c_id, c_key, c_skey, c_data, c_wk, c_swk, c_ad, c_seki, c_scd) VALUES ('A9', @p0, '1', @p1, '10', '0', @p2, @p3, @p4)",
            strKey, strFolder, intRegisterErrors.ToString, datStart.ToString("yyyy/MM/dd HH:mm:ss"), strConfirmed)
    End Sub

    Friend Function NewFolder() As String
        Dim strPath As String = Path.Combine(Path.GetTempPath(), "mirenia-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strPath)
        Return strPath
    End Function

    ''' <summary>Pumps the UI until the condition holds or the seconds run out.</summary>
    Friend Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal intSeconds As Integer = 30) As Boolean
        Dim datEnd As Date = Now.AddSeconds(intSeconds)
        Do Until condition()
            If Now > datEnd Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

End Module

''' <summary>While it lives, hands each visible form that match picks, once, to answer.</summary>
Friend Class FormAnswerer
    Implements IDisposable

    Private ReadOnly mMatch As Func(Of Form, Boolean), mAnswer As Action(Of Form), mDone As New HashSet(Of Form)
    Private WithEvents tmrAnswer As New Timer With {.Interval = 50, .Enabled = True}

    Friend Sub New(ByVal match As Func(Of Form, Boolean), ByVal answer As Action(Of Form))
        mMatch = match : mAnswer = answer
    End Sub

    Private Sub tmrAnswer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAnswer.Tick
        Dim f As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible AndAlso Not mDone.Contains(x) AndAlso mMatch(x))
        If f IsNot Nothing AndAlso mDone.Add(f) Then mAnswer(f)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrAnswer.Dispose()
    End Sub

End Class

''' <summary>
''' While it lives, answers every message dialog (ORMsg) with button 1 (はい/OK) or 2 (いいえ) and
''' keeps its text.
''' </summary>
Friend Class DialogAnswerer
    Implements IDisposable

    Friend ReadOnly Messages As New List(Of String)
    Private ReadOnly mAnswerer As FormAnswerer

    Friend Sub New(Optional ByVal intButton As Integer = 1)
        mAnswerer = New FormAnswerer(Function(f) TypeOf f Is iClassLibrary.ORMsg,
            Sub(f)
                Dim objMsg As iClassLibrary.ORMsg = DirectCast(f, iClassLibrary.ORMsg)
                Messages.Add(iClassLibrary.icom_Win.MsgT.txt)
                If intButton = 2 Then objMsg.Button2.PerformClick() Else objMsg.Button1.PerformClick()
            End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mAnswerer.Dispose()
    End Sub

End Class
