''' <summary>
''' The program's shared database connection and date formatter.
''' </summary>
Public Module AppGlobal
    ''' <summary>Created by Form監視.初期設定 when it is Nothing.</summary>
    Public DB As Database
    Public Format As New FormatValue
End Module
