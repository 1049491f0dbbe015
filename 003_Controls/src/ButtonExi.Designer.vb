Partial Public Class ButtonExi
    Inherits System.Windows.Forms.Button

#Region " Code from Windows Form Designer "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Btn As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.Btn = New System.Windows.Forms.Button
        '
        'Btn
        '
        Me.Btn.Location = New System.Drawing.Point(17, 17)
        Me.Btn.Name = "Button"
        Me.Btn.TabIndex = 0
        Me.Btn.Text = ""

    End Sub

#End Region

End Class
