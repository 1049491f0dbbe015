' Example of iClassLibrary and Controls: iMsg with はい/いいえ and Itiran on the SQL Server stand-in.
' LibraryExample.exe [port]   (the stand-in's port on 127.0.0.1, 1433 when not given)
Imports System.Data.SqlClient

Public Class MainForm
    Inherits Form

    Private ReadOnly Answer As New TextBoxEx With {.Name = "Answer", .Location = New Point(12, 12), .Width = 300}
    Private WithEvents AskButton As New ButtonExi With {.Name = "AskButton", .Text = "確認", .Location = New Point(12, 44), .Width = 140}
    Private WithEvents ListButton As New ButtonExi With {.Name = "ListButton", .Text = "和暦一覧", .Location = New Point(172, 44), .Width = 140}
    Private ReadOnly ConnectionString As String

    Public Sub New(port As String)
        Name = "MainForm"
        Text = "iClassLibrary の例"
        ClientSize = New Size(324, 84)
        Controls.AddRange({Answer, AskButton, ListButton})
        ConnectionString = "Data Source=127.0.0.1," & port & ";Initial Catalog=Mirenia;User ID=sa;Password=sa;"
    End Sub

    Private Sub AskButton_Click(sender As Object, e As EventArgs) Handles AskButton.Click
        ' Btn "24": question icon with はい/いいえ; "DNO": いいえ has the focus. 6 = はい, 7 = いいえ.
        Dim ans As Short = icom_Win.iMsg("続けますか？", CStr(icom_Win.Situmon + 4), "確認", "DNO", Color.Empty, Me)
        Answer.Text = ans & " (" & If(ans = 6, "はい", If(ans = 7, "いいえ", "?")) & ")"
    End Sub

    Private Sub ListButton_Click(sender As Object, e As EventArgs) Handles ListButton.Click
        Dim key As String = ""
        Using cn As New SqlConnection(ConnectionString), cmd As New SqlCommand("", cn)
            cn.Open()
            idb_Win.MySql = "SELECT c_key, c_data FROM 和暦マスタ ORDER BY c_key"
            Dim text As String = icom_Win.Itiran("c_key", "c_data", key, Me, cmd)
            Answer.Text = If(text = "", "(取消)", key & " : " & text)
        End Using
    End Sub

    <STAThread>
    Shared Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.Run(New MainForm(If(args.Length > 0, args(0), "1433")))
    End Sub

End Class
