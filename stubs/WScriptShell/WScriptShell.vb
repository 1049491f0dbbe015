' Stand-in for the COM object WScript.Shell (Windows Script Host), for running and testing this
' project on Linux under Mono, which has no COM: CreateObject("WScript.Shell") makes the class of
' the running program whose ProgId is "WScript.Shell". Compiled into the programs that need it
' (the example, the tests) through <Compile Include="..\stubs\WScriptShell\WScriptShell.vb" />.
' Only Run is provided (icom_Win.SQL_Server uses it).
Imports System.Diagnostics
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell"), ComVisible(True)>
Public Class WScriptShell

    ''' <summary>
    ''' Runs a command line: %NAME% variables are expanded, the first word (quoted or not) is the
    ''' program, found through PATH, and the rest its arguments. WindowStyle is not used (no
    ''' windows of other programs here). With WaitOnReturn it waits and returns the exit code,
    ''' else it returns 0 at once.
    ''' </summary>
    Public Function Run(ByVal Command As String, Optional ByVal WindowStyle As Integer = 1,
                        Optional ByVal WaitOnReturn As Boolean = False) As Integer
        Dim line As String = Environment.ExpandEnvironmentVariables(Command).Trim()
        Dim prog As String, args As String = ""
        If line.StartsWith("""") Then
            Dim q As Integer = line.IndexOf(""""c, 1)
            If q < 0 Then q = line.Length
            prog = line.Substring(1, q - 1)
            If q + 1 < line.Length Then args = line.Substring(q + 1).Trim()
        Else
            Dim sp As Integer = line.IndexOf(" "c)
            If sp < 0 Then sp = line.Length
            prog = line.Substring(0, sp)
            args = line.Substring(sp).Trim()
        End If
        Dim psi As New ProcessStartInfo(prog, args) With {.UseShellExecute = False}
        Using p As Process = Process.Start(psi)
            If Not WaitOnReturn Then Return 0
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

End Class
