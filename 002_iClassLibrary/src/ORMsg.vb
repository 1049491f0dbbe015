''' <summary>
''' Shows a custom message box whose text, title, icon, button count, default button and background
''' color come from the shared MsgT values, and writes the pressed button's result back to MsgT.Ans.
''' Load sizes the form from the text's estimated wrapped line count and starts Timer1. The first
''' tick paints the chosen system icon and then stops the timer. Both buttons share one click
''' handler and one pair of hover handlers, so they behave the same.
''' </summary>
Public Class ORMsg

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' Clicks are wired here rather than with Handles, so the one Button_Click serves both
        ' buttons.
        AddHandler Button1.Click, AddressOf Button_Click
        AddHandler Button2.Click, AddressOf Button_Click
    End Sub

    Private Sub ORMsg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LnC As Integer
        Dim Lns As Integer

        '初期処理
        TextBox1.Text = MsgT.txt
        LnC = TextBox1.Lines.Length ' 予備行数=最初の"文"数
        ' Example: two lines, one measuring 100 by iLenB2, give LnC = 2 + 100 \ 47 = 4, so Height
        ' = 160 + (4 - 3) * 20 = 180.
        For Lns = 0 To TextBox1.Lines.Length - 1
            '"文"(LnA)で呼ばれたTxtLinのLenLnBは全角基準(1B全角2B半角)
            '割算の47とは、1行に表示できるバイト数　(ＭＳ　ゴシック上ではアスキー47文字)
            '┿・π・∇　この“それぞれの"文*◎　を割算で予備行とするもの　┿・π・∇
            LnC += iLenB2(TextBox1.Lines(Lns)) \ 47 ' 予備得た行数を加算
        Next

        '"文"段数=Ln"段"数。Ln"行"数へ 　　┿◆　べつに｢Txt｣コンポーネントなどで得るのではない　┿◆
        Select Case LnC
            ' Up to three lines fit the base height of 160, and each further line adds 20 pixels.
            Case Is <= 3
                Height = 160
            Case Else
                Height = 160 + (LnC - 3) * 20
        End Select

        ' The icon is not drawn in Load but on the first timer tick.
        Timer1.Enabled = True

        Text = MsgT.TTL

        ' ボタンの数を調整
        If MsgT.Btn = 0 Then
            ' With one button, Button2 is hidden and Button1 moves to (192, 0).
            Button2.Visible = False
            Button1.Location = New System.Drawing.Point(192, 0)
        End If

        '新ネーム背景色の適用。既存色で飛ばされて悲劇にならぬようここで既存だったなら適用せずに済ませる
        BackColor = System.Drawing.SystemColors.Control
        ' Only a color whose R, G or B differs from Color.Empty's replaces the default Control
        ' background of the form and text box. Alpha is not compared.
        If MsgT.Clr.R <> System.Drawing.Color.Empty.R Or _
         MsgT.Clr.G <> System.Drawing.Color.Empty.G Or _
         MsgT.Clr.B <> System.Drawing.Color.Empty.B Then
            BackColor = MsgT.Clr
            TextBox1.BackColor = MsgT.Clr
        End If


    End Sub


    Private Sub Timer1_Tick(ByVal sender As Object, _
      ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim g As Graphics

        ' アイコンの追加は(Error,Question,Exclamation,Asterisk)の順
        '※Errorは Hand、Stop、Error から 描画すれば
        '  Error、Stop、Hand のいずれを指定しても同じ画像（←別画像を選択できない）
        If Pict0.Tag = "" Then

            ' The icon is drawn into Pict0's image, so it stays when Pict0 repaints.
            Pict0.Image = New Bitmap(Pict0.Width, Pict0.Height)
            g = Graphics.FromImage(Pict0.Image)
            ' The icons are added in the same order as the Select cases below, so IList index
            ' MsgT.Icon matches the icon drawn into Pict0.
            IList.Images.Add(SystemIcons.Error)
            IList.Images.Add(SystemIcons.Question)
            IList.Images.Add(SystemIcons.Exclamation)
            IList.Images.Add(SystemIcons.Asterisk)
            Select Case MsgT.Icon
                Case 0 : g.DrawIcon(SystemIcons.Error, 0, 0)
                Case 1 : g.DrawIcon(SystemIcons.Question, 0, 0)
                Case 2 : g.DrawIcon(SystemIcons.Exclamation, 0, 0)
                Case 3 : g.DrawIcon(SystemIcons.Asterisk, 0, 0)
            End Select
            PictureBox1.Image = IList.Images(MsgT.Icon)

            g.Dispose()
            Timer1.Enabled = False  'フォーム生成時に１度だけ実行
            ' The tag "1" marks the icon as drawn, so any later tick does nothing.
            Pict0.Tag = "1"

            Pict0.SizeMode = PictureBoxSizeMode.StretchImage

        End If

    End Sub

    Private Sub Button1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
      Handles Button1.MouseMove, Button2.MouseMove
        ' Hovering a button turns it pink and resets the other, so at most one is highlighted.
        Select Case CType(sender, Button).Name
            Case "Button1" : Button1.BackColor = Color.Pink : Button2.BackColor = SystemColors.Control
            Case "Button2" : Button2.BackColor = Color.Pink : Button1.BackColor = SystemColors.Control
        End Select
    End Sub
    Private Sub Button1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles Button1.MouseLeave, Button2.MouseLeave
        Select Case CType(sender, Button).Name
            Case "Button1" : Button1.BackColor = SystemColors.Control
            Case "Button2" : Button2.BackColor = SystemColors.Control
        End Select
    End Sub
    ''' <summary>
    ''' The pressed button's DialogResult (はい: Yes = 6, いいえ: No = 7) is what iMsg returns.
    ''' </summary>
    Private Sub Button_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        MsgT.Ans = CType(sender, Button).DialogResult
    End Sub

    Private Sub ORMsg_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        '初期フォーカスの設定
        Select Case MsgT.Def_Btn
            ' Def_Btn 1 or 2 picks the focused button, and any other value leaves focus as it is.
            Case 1 : Button1.Focus()
            Case 2 : Button2.Focus()
        End Select
    End Sub
End Class
