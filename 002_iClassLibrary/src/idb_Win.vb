' Shared database helpers for a Windows Forms application. db_open reads DB.txt from the
' executable's folder and builds three things: a SQL Server connection string, an optional Jet
' connection string for a print database, and an ODBC data source with a matching connection
' string. Every query method takes its SQL from the shared MySql field, so callers set MySql first
' and then call a read or put method. Results are kept in the shared six-slot arrays, indexed by
' the isw argument, and the caller then reads rows from the slot it named.
Imports System.io
Imports System.Text
Imports System.Windows.Forms
Imports System
Imports System.Threading.Thread

Public Class idb_Win
    Public Shared MySql As String
    Public Shared MyCon As String
    Public Shared MyPrn As String
    Public Shared MyODBC As String
    Public Shared MyIns As String
    Public Shared App As String
    ''' <summary>
    ''' When True, failures in db_read, db_Oread and the put methods are shown with the failing SQL.
    ''' db_read and db_Oread set it back to True after staying silent once, but the put methods
    ''' leave it as it is.
    ''' </summary>
    Public Shared MyTry As Boolean
    ''' <summary>
    ''' ODBC installer API used by db_open to register the data source. Its attributes are passed as
    ''' key=value pairs, each ended by Chr(0).
    ''' </summary>
    Private Declare Function SQLConfigDataSource Lib "odbccp32.dll" (ByVal hwndParent As Int32, ByVal fRequest As Int32, ByVal lpszDriver As String, ByVal lpszAttributes As String) As Int32
    ''' <summary>
    ''' Each of these arrays has slots 0 to 5, chosen by the isw argument. An isw outside that range
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Public Shared idr(5) As SqlClient.SqlDataReader
    Public Shared odr(5) As OleDb.OleDbDataReader
    Public Shared adr(5) As SqlClient.SqlDataAdapter
    Public Shared oadr(5) As OleDb.OleDbDataAdapter
    Public Shared sdr(5) As DataSet

    ''' <summary>
    ''' Must run before any other method, since it fills MyCon, MyPrn and MyODBC. The file is read
    ''' as Shift-JIS, and a missing DB.txt throws out of this method.
    ''' </summary>
    Public Shared Sub db_open()
        MyTry = True
        App = Windows.Forms.Application.StartupPath
        If Not App.EndsWith("\") Then App = App & "\"
        Dim stm As String
        Dim sws As String

        Dim fs As FileStream = _
           New FileStream(App & "DB.txt", _
           FileMode.Open, FileAccess.Read)
        Dim sr As StreamReader _
        = New StreamReader(fs, Encoding.GetEncoding("Shift-JIS"))
        Dim bw(5) As String
        Dim bws As String = sr.ReadLine
        Do Until bws Is Nothing
            ' Lines starting with an apostrophe are skipped, as are lines of 11 characters or
            ' fewer after trimming. The key is the first 10 characters trimmed, and the value
            ' starts at column 12. For "SQLDB      Main" the key is "SQLDB" and the value is
            ' "Main". Unknown keys are ignored, and a repeated key keeps its last value.
            If Not Left(bws, 1) = "'" And Len(Trim(bws)) > 11 Then
                Select Case Trim(Left(bws, 10))
                    Case "Server"
                        bw(0) = Trim(Mid(bws, 12))
                        MyIns = bw(0)
                    Case "Security"
                        bw(1) = Trim(Mid(bws, 12))
                    Case "UID"
                        bw(2) = Trim(Mid(bws, 12))
                    Case "PWD"
                        bw(3) = Trim(Mid(bws, 12))
                    Case "SQLDB"
                        bw(4) = Trim(Mid(bws, 12))
                    Case "PrintDB"
                        bw(5) = Trim(Mid(bws, 12))
                    Case "Mbo_Pro"
                        icom_Win.Mbo = LCase(Mid(bws, 12).Trim)
                    Case "Elm_Pro"
                        ' Any value other than "true", in any letter case, gives False.
                        icom_Win.Elm = IIf(LCase(Trim(Mid(bws, 12))) = "true", True, False)
                    Case "Mbo2"
                        icom_Win.Mbo2 = IIf(LCase(Trim(Mid(bws, 12))) = "true", True, False)
                End Select
            End If
            bws = sr.ReadLine
        Loop
        sr.Close()
        ' A non-empty Security value selects Windows authentication and leaves UID and PWD out.
        ' Otherwise the SQL login from UID and PWD goes into the string.
        If Not bw(1) = "" Then
            MyCon = "Server=" & bw(0) & ";Integrated Security=" & bw(1) & ";Database=" & bw(4)
        Else
            MyCon = "Server=" & bw(0) & ";UID=" & bw(2) & ";PWD=" & bw(3) & ";Database=" & bw(4)
        End If
        ' PrintDB names a file in the application folder. Without it, MyPrn keeps its previous
        ' value, which is Nothing on the first call.
        If Not bw(5) = "" Then
            MyPrn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & App & bw(5)
        End If
        stm = "SQL Server"
        sws = "DSN=d_tellac" & Chr(0)
        Dim stat As Int32 = SQLConfigDataSource(0, 6, stm, sws)
        sws = "DSN=d_tellac" & Chr(0) & "SERVER=" & bw(0) & Chr(0) & "DATABASE=" & bw(4) & Chr(0)
        If Not bw(1) = "" Then
            sws = sws & "Trusted_Connection=yes" & Chr(0)
            ' MyODBC repeats the data source settings as a connection string, which HSTdb embeds
            ' in SQL text.
            MyODBC = "ODBC;DSN=d_tellac" & ";Integrated Security=" & bw(1) & ";APP=Visual Basic;DATABASE=" & bw(4) & _
            ";Trusted_Connection=Yes"
        Else
            sws = sws & "Trusted_Connection=no" & Chr(0)
            MyODBC = "ODBC;DSN=d_tellac;UID=" & bw(2) & ";PWD=" & bw(3) & ";APP=Visual Basic;DATABASE=" & bw(4) & _
            ";Trusted_Connection=No"
        End If
        ' Chr(0) separates the attributes, and this extra Chr(0) ends the list with a double null.
        stat = SQLConfigDataSource(0, 4, stm, sws & Chr(0))
    End Sub

    ''' <summary>
    ''' Runs MySql on cmd, returns the row count, and leaves idr(isw) on its first row so the caller
    ''' can read fields directly. The count comes from reading every row; the query is then executed
    ''' again, so the statement runs twice per call. Returns 0 for an empty result or an error.
    ''' </summary>
    Public Shared Function db_read(ByVal cmd As SqlClient.SqlCommand, ByVal isw As Int16) As Integer
        Dim idx As Integer = 0
        ' Closes every slot so the command's connection has no other open reader. Slots that are
        ' Nothing throw, and those errors are ignored.
        For i As Int16 = 0 To 5
            Try : idr(i).Close() : Catch ex As Exception : End Try
        Next
        cmd.CommandText = MySql
        Try
            idr(isw) = cmd.ExecuteReader
            If idr(isw).HasRows Then
                While idr(isw).Read
                    idx = idx + 1
                End While
            Else
                idx = 0
            End If
            idr(isw).Close()
            idr(isw) = cmd.ExecuteReader
            If idr(isw).HasRows Then
                If idr(isw).Read Then
                End If
            End If
        Catch ex As Exception
            ' Setting MyTry to False beforehand hides the message for only one failure, because
            ' this branch sets it back to True.
            If MyTry Then
                MessageBox.Show(ex.Message & vbCrLf & MySql)
            Else
                MyTry = True
            End If
            idx = 0
        End Try
        db_read = idx
    End Function
    ''' <summary>
    ''' Follows the same pattern as db_read for OLE DB, but only slot isw is closed first. Readers
    ''' in the other odr slots stay open.
    ''' </summary>
    Public Shared Function db_Oread(ByVal ocmd As OleDb.OleDbCommand, ByVal isw As Int16) As Integer
        Dim idx As Integer = 0
        Try : odr(isw).Close() : Catch ex As Exception : End Try
        ocmd.CommandText = MySql
        Try
            odr(isw) = ocmd.ExecuteReader
            If odr(isw).HasRows Then
                While odr(isw).Read
                    idx = idx + 1
                End While
            Else
                idx = 0
            End If
            odr(isw).Close()
            odr(isw) = ocmd.ExecuteReader
            If odr(isw).HasRows Then
                If odr(isw).Read Then
                End If
            End If
        Catch ex As Exception
            If MyTry Then
                MessageBox.Show(ex.Message & vbCrLf & MySql)
            Else
                MyTry = True
            End If
            idx = 0
        End Try
        db_Oread = idx
    End Function

    ''' <summary>
    ''' Loads the result of MySql into a new DataSet in slot isw under the table name TBL and
    ''' returns its row count. Failures always show a message, whatever MyTry holds.
    ''' </summary>
    Public Shared Function db_read2(ByVal con As SqlClient.SqlConnection, ByVal TBL As String, ByVal isw As Int16) As Integer
        Dim idx As Integer = 0
        ' All three clean-up calls share one Try. If the slot's DataSet is still Nothing, the
        ' first call throws and the adapter and reader in that slot are not touched.
        Try
            sdr(isw).Clear()
            adr(isw).Dispose()
            idr(isw).Close()
        Catch ex As Exception
        End Try
        Dim ix As Integer
        Try
            sdr(isw) = New DataSet(CStr(isw))
            adr(isw) = New SqlClient.SqlDataAdapter(MySql, con)
            adr(isw).Fill(sdr(isw), TBL)
            ' The loop leaves idx equal to Rows.Count; for example, 3 rows give 3.
            For ix = 0 To sdr(isw).Tables(TBL).Rows.Count - 1
                idx = idx + 1
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & MySql)
            idx = 0
        End Try
        db_read2 = idx
    End Function
    Public Shared Function db_Oread2(ByVal ocon As OleDb.OleDbConnection, ByVal TBL As String, ByVal isw As Int16) As Integer
        Dim idx As Integer = 0
        Try
            sdr(isw).Clear()
            oadr(isw).Dispose()
            odr(isw).Close()
        Catch ex As Exception
        End Try
        Dim ix As Integer
        Try
            sdr(isw) = New DataSet(CStr(isw))
            oadr(isw) = New OleDb.OleDbDataAdapter(MySql, ocon)
            oadr(isw).Fill(sdr(isw), TBL)
            For ix = 0 To sdr(isw).Tables(TBL).Rows.Count - 1
                idx = idx + 1
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message & vbCrLf & MySql)
            idx = 0
        End Try
        db_Oread2 = idx
    End Function

    ''' <summary>
    ''' Closes the reader in slot isw so it does not hold the connection, then runs MySql as a
    ''' non-query on the caller's command. Returns the number of affected rows, or 0 on error.
    ''' Unlike db_read, a False MyTry stays False here.
    ''' </summary>
    Public Shared Function db_put(ByVal cmd As SqlClient.SqlCommand, ByVal isw As Int16) As Int16
        Dim idw As Int16 = 0
        Try
            idr(isw).Close()
        Catch ex As Exception
        End Try
        cmd.CommandText = MySql
        Try
            ' The Integer result is converted to Int16, so more than 32767 affected rows ends in
            ' the Catch and returns 0.
            idw = cmd.ExecuteNonQuery
        Catch ex As Exception
            If MyTry Then
                MessageBox.Show(ex.Message & vbCrLf & MySql)
            End If
            idw = 0
        End Try
        db_put = idw
    End Function
    ''' <summary>
    ''' Opens its own connection from MyCon for a single statement and closes it afterwards; isw
    ''' selects nothing here. Open sits outside the Try, so a connection failure reaches the caller.
    ''' </summary>
    Public Shared Function db_put(ByVal isw As Int16) As Int16
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        Dim idw As Int16 = 0
        con = New SqlClient.SqlConnection
        cmd = New SqlClient.SqlCommand
        con.ConnectionString = MyCon
        cmd.Connection = con
        con.Open()
        cmd.CommandText = MySql
        Try
            idw = cmd.ExecuteNonQuery
        Catch ex As Exception
            If MyTry Then
                MessageBox.Show(ex.Message & vbCrLf & MySql)
            End If
            idw = 0
        End Try
        con.Close()
        db_put = idw
    End Function
    Public Shared Function db_Oput(ByVal cmd As OleDb.OleDbCommand, ByVal isw As Int16) As Int16
        Dim idw As Int16 = 0
        Try
            odr(isw).Close()
        Catch ex As Exception
        End Try
        cmd.CommandText = MySql
        Try
            idw = cmd.ExecuteNonQuery
        Catch ex As Exception
            If MyTry Then
                MessageBox.Show(ex.Message & vbCrLf & MySql)
            End If
            idw = 0
        End Try
        db_Oput = idw
    End Function
    ''' <summary>
    ''' Works like db_put(isw), but against the Jet database named in MyPrn, which db_open must have
    ''' set.
    ''' </summary>
    Public Shared Function db_Oput(ByVal isw As Int16) As Int16
        Dim cmd As OleDb.OleDbCommand
        Dim con As OleDb.OleDbConnection
        Dim idw As Int16 = 0
        con = New OleDb.OleDbConnection
        cmd = New OleDb.OleDbCommand
        con.ConnectionString = MyPrn
        cmd.Connection = con
        con.Open()
        cmd.CommandText = MySql
        Try
            idw = cmd.ExecuteNonQuery
        Catch ex As Exception
            If MyTry Then
                MessageBox.Show(ex.Message & vbCrLf & MySql)
            End If
            idw = 0
        End Try
        con.Close()
        db_Oput = idw
    End Function

    ''' <summary>
    ''' Wraps MyODBC and a table name in brackets for use inside SQL text. For Tbl "Items" the
    ''' result is "[", then MyODBC, then "].[Items]".
    ''' </summary>
    Public Shared Function HSTdb(ByVal Tbl As String) As String
        HSTdb = "[" & MyODBC & "]." & "[" & Tbl & "]"
    End Function

    ''' <summary>
    ''' Works like db_read, but opens its own connection from MyCon, so the caller needs no command
    ''' or connection.
    ''' </summary>
    Public Shared Function db_read1(ByVal isw As Int16) As Integer
        Dim idx As Integer = 0
        Dim cmd As SqlClient.SqlCommand
        Dim con As SqlClient.SqlConnection
        con = New SqlClient.SqlConnection
        con.ConnectionString = MyCon
        cmd = New SqlClient.SqlCommand
        cmd.Connection = con
        con.Open()
        Try
            idr(isw).Close()
        Catch ex As Exception
        End Try
        cmd.CommandText = MySql
        Try
            idr(isw) = cmd.ExecuteReader
            If idr(isw).HasRows Then
                While idr(isw).Read
                    idx = idx + 1
                End While
            Else
                idx = 0
            End If
            idr(isw).Close()
            ' The reader is returned without a Read call, so the caller must call Read before
            ' taking any fields. Its connection stays open until the reader is closed.
            idr(isw) = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch ex As Exception
            ' On failure the connection is closed here, since no reader is left to close it.
            con.Close()
            MessageBox.Show(ex.Message & vbCrLf & MySql)
            idx = 0
        End Try
        db_read1 = idx
    End Function
End Class
