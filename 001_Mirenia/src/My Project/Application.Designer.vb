Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Mirenia.Form監視
        End Sub

    End Class

End Namespace
