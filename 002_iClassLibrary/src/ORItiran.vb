''' <summary>
''' Itiran の一覧画面。It の "キー : 表示" の行を並べ、選ばれた行のキーを It(0)、表示を It(1) に入れて閉じる。
''' 取消では両方を "" にする。
''' </summary>
Public Class ORItiran

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub ORItiran_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ListBox1.Items.AddRange(It)
        If ListBox1.Items.Count > 0 Then ListBox1.SelectedIndex = 0
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click, ListBox1.DoubleClick
        Dim Sel As String = CStr(ListBox1.SelectedItem)
        Dim p As Integer

        If Sel Is Nothing Then Exit Sub
        p = Sel.IndexOf(" : ")
        ReDim It(1)
        It(0) = Sel.Substring(0, p)
        It(1) = Sel.Substring(p + 3)
        Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        ReDim It(1)
        It(0) = ""
        It(1) = ""
        Close()
    End Sub

End Class
