''' <summary>
''' An error whose message is shown to the user in a message dialog. ActionKind tells what kind of
''' work failed, Index which database slot (0 main, 1 sub) raised it.
''' </summary>
Public MustInherit Class MessageDialogErrorException
    Inherits Exception

    Public ReadOnly ActionKind As ErrorActionKind
    Public ReadOnly Index As Integer

    Protected Sub New(ByVal enmKind As ErrorActionKind, ByVal strMessage As String, ByVal exInner As Exception, ByVal intIndex As Integer)
        MyBase.New(strMessage, exInner)
        ActionKind = enmKind
        Index = intIndex
    End Sub
End Class

Public Class ExceptionCommon
    Inherits MessageDialogErrorException

    Public Sub New(ByVal strMessage As String, Optional ByVal exInner As Exception = Nothing)
        MyBase.New(ErrorActionKind.COMMON, strMessage, exInner, 0)
    End Sub
End Class

Public Class ExceptionDbConnect
    Inherits MessageDialogErrorException

    Public Sub New(ByVal strMessage As String, Optional ByVal exInner As Exception = Nothing, Optional ByVal intIndex As Integer = 0)
        MyBase.New(ErrorActionKind.DB_CONNECT, strMessage, exInner, intIndex)
    End Sub

    Public Sub New(ByVal strMessage As String, ByVal intIndex As Integer)
        Me.New(strMessage, Nothing, intIndex)
    End Sub
End Class

Public Class ExceptionDbSelect
    Inherits MessageDialogErrorException

    ''' <summary>The SQL that failed, where the caller gave it.</summary>
    Public ReadOnly Sql As String

    Public Sub New(ByVal strMessage As String, Optional ByVal exInner As Exception = Nothing, Optional ByVal intIndex As Integer = 0)
        MyBase.New(ErrorActionKind.DB_SELECT, strMessage, exInner, intIndex)
    End Sub

    Public Sub New(ByVal strMessage As String, ByVal exInner As Exception, ByVal strSql As String)
        Me.New(strMessage, exInner)
        Sql = strSql
    End Sub
End Class

Public Class ExceptionDbUpdate
    Inherits MessageDialogErrorException

    Public Sub New(ByVal strMessage As String, ByVal exInner As Exception, ByVal intIndex As Integer)
        MyBase.New(ErrorActionKind.DB_UPDATE, strMessage, exInner, intIndex)
    End Sub
End Class
