Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' 他アプリケーションのWindowを検索し、そのボタンをクリックする。
''' 親Window情報 / 子Window情報 には直前の検索で見つかったWindowが入る。
''' </summary>
Public Class CWindow管理

    Private Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
    Private Declare Unicode Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    Private Declare Unicode Function EnumChildWindows Lib "user32" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    ' MarshalAs LPWStr: Mono passes a Declare's plain ByVal String as a ByRef UTF-8 buffer (VBByRefStr),
    ' not UTF-16, and throws on Nothing.
    Private Declare Unicode Function FindWindow Lib "user32" Alias "FindWindowW" (<MarshalAs(UnmanagedType.LPWStr)> ByVal lpClassName As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpWindowName As String) As IntPtr
    Private Declare Unicode Function GetWindowText Lib "user32" Alias "GetWindowTextW" (ByVal hWnd As IntPtr, ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Unicode Function GetClassName Lib "user32" Alias "GetClassNameW" (ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Private Declare Unicode Function SendMessage Lib "user32" Alias "SendMessageW" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    Private Const BM_CLICK As Integer = &HF5

    Public Structure stWindow情報
        Dim hWnd As IntPtr
        Dim strClassName As String
        Dim strWindowText As String
    End Structure

    Public 親Window情報 As New List(Of stWindow情報)
    Public 子Window情報 As New List(Of stWindow情報)

    Private mstrエラー内容 As String = ""
    Public ReadOnly Property エラー内容() As String
        Get
            Return mstrエラー内容
        End Get
    End Property

    ' 列挙中のWindowの格納先
    Private mlst列挙 As List(Of stWindow情報)

    ''' <summary>
    ''' 表示文字列が strWindowText で始まり、クラス名が strClassName で始まるトップレベルWindowを検索する。
    ''' </summary>
    Public Function 検索親Window(ByVal strWindowText As String, ByVal strClassName As String) As Integer
        親Window情報 = Window列挙(IntPtr.Zero).FindAll(Function(w) 一致(w, strWindowText, strClassName))
        Return 親Window情報.Count
    End Function

    ''' <summary>
    ''' 表示文字列が str親WindowText に等しいWindowの子から、表示文字列が strWindowText で始まり、
    ''' クラス名が strClassName で始まる（"" なら問わない）Windowを検索する。
    ''' </summary>
    Public Function 検索子Window(ByVal str親WindowText As String, ByVal strWindowText As String, ByVal strClassName As String) As Integer
        Dim hWnd As IntPtr = FindWindow(Nothing, str親WindowText)

        子Window情報 = New List(Of stWindow情報)
        If hWnd <> IntPtr.Zero Then
            子Window情報 = Window列挙(hWnd).FindAll(Function(w) 一致(w, strWindowText, strClassName))
        End If
        Return 子Window情報.Count
    End Function

    ''' <summary>
    ''' 表示文字列が str親WindowText に等しいWindowの、表示文字列が strボタンText のボタンをクリックする。
    ''' </summary>
    Public Function ボタンクリック(ByVal str親WindowText As String, ByVal strボタンText As String) As Boolean
        Dim hWnd As IntPtr = FindWindow(Nothing, str親WindowText)

        mstrエラー内容 = ""
        If hWnd = IntPtr.Zero Then
            mstrエラー内容 = "Window「" & str親WindowText & "」が見つかりません。"
            Return False
        End If
        For Each objWindow As stWindow情報 In Window列挙(hWnd)
            If objWindow.strWindowText = strボタンText Then
                SendMessage(objWindow.hWnd, BM_CLICK, IntPtr.Zero, IntPtr.Zero)
                Return True
            End If
        Next
        mstrエラー内容 = "ボタン「" & strボタンText & "」が見つかりません。"
        Return False
    End Function

    Private Function 一致(ByVal objWindow As stWindow情報, ByVal strWindowText As String, ByVal strClassName As String) As Boolean
        Return objWindow.strWindowText.StartsWith(strWindowText, StringComparison.Ordinal) _
            AndAlso objWindow.strClassName.StartsWith(strClassName, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' hWndParent が IntPtr.Zero ならトップレベルWindow、それ以外はその子孫Windowを列挙する。
    ''' </summary>
    Private Function Window列挙(ByVal hWndParent As IntPtr) As List(Of stWindow情報)
        Dim objProc As New EnumWindowsProc(AddressOf Window追加)

        mlst列挙 = New List(Of stWindow情報)
        If hWndParent = IntPtr.Zero Then
            EnumWindows(objProc, IntPtr.Zero)
        Else
            EnumChildWindows(hWndParent, objProc, IntPtr.Zero)
        End If
        GC.KeepAlive(objProc)
        Return mlst列挙
    End Function

    Private Function Window追加(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean
        Dim objWindow As stWindow情報
        Dim sb As New StringBuilder(256)

        objWindow.hWnd = hWnd
        GetClassName(hWnd, sb, sb.Capacity)
        objWindow.strClassName = sb.ToString
        sb.Length = 0
        GetWindowText(hWnd, sb, sb.Capacity)
        objWindow.strWindowText = sb.ToString
        mlst列挙.Add(objWindow)
        Return True
    End Function

End Class
