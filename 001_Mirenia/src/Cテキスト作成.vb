''' <summary>
''' ログテキスト作成クラス。Form監視 holds a field of this type; the log itself is written by Form監視.ログ出力.
''' </summary>
Public Class Cテキスト作成
End Class
