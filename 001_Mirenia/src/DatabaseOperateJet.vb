' Wraps one OleDb connection to a Jet/Access database file behind IDatabaseOperate, keeping the
' connection and the builder it was made from as shared state. CreatConnection must run first: it
' tears down any earlier connection, and the command, adapter, table and transaction methods then
' check that a connection exists and throw ExceptionDbConnect tagged with Index if not. Reads go
' from GetDataCommand to GetDataTable, which fills a DataTable through a short-lived adapter.
' GetDataTable retries a set of driver native error codes after a pause and turns other failures
' into ExceptionDbSelect. OpenConnection and CloseConnection act only when isMdb is True, while
' GetDataTransaction opens a closed connection by itself.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Threading

Friend Class DatabaseOperateJet
    Implements IDatabaseOperate

    '***************************************************************************
    'コンストラクタ
    '***************************************************************************
    Friend Sub New()
        ' Both fields start empty, so ConnectionString hands out a fresh empty builder until
        ' CreatConnection stores one.
        Connection = Nothing
        mConnectionString = Nothing
    End Sub
    '***************************************************************************
    '変数定義
    '***************************************************************************
    Friend Connection As OleDbConnection = Nothing
    ''' <summary>
    ''' Holds the same builder object passed to CreatConnection, so later changes the caller makes
    ''' to it show up in ConcatDatabaseName.
    ''' </summary>
    Private mConnectionString As OleDbConnectionStringBuilder = Nothing
    ''' <summary>
    ''' Passed into every exception this class throws, alongside the message.
    ''' </summary>
    Private mIndex As Integer = 0

    '***************************************************************************
    '定数
    '***************************************************************************
    Friend Const ERROR_FOOTER = "(Jet *.mdb)"
    'MDBエラー番号
    '-------------------------------------------------------------------------------------------
    Friend Const NATIVE_ERR_MDBLOCKED As Long = -544083682    'Access排他ロック中
    Friend Const NATIVE_ERR_MDBBLOKEN As Long = -67306500   '破損ファイルだった。

    Friend Const NATIVE_ERR_MDBBUSY As Long = -67044352     'Access使用中
    Friend Const NATIVE_ERR_MDBLOCK As Long = -72156238     'ファイルがロックされた

    Friend Const NATIVE_ERR_MDBBREAK As Long = -536544438 '未知のエラー
    Friend Const NATIVE_ERR_MDBBREAK2 As Long = -78972086   '未知のエラー

    Friend Const NATIVE_ERR_MDBADMIN As Long = -536937472 '管理者問題

    Friend Const NATIVE_ERR_MDBUNKNOWN As Long = -536544260   '未知のエラー
    Friend Const NATIVE_ERR_MDBUNKNOWN2 As Long = -534578963   '未知のエラー
    Friend Const NATIVE_ERR_MDBREMOVE As Long = -534774783    'ファイルが開けない
    Friend Const NATIVE_ERR_MDBTABLEUNKNOWN As Long = -524420377  '選挙台帳が開けない

    Friend Const NATIVE_ERR_NETWORK As Long = -66913278      'ネットワークエラー

    Friend Const NATIVE_ERR_ACCDBACTIVE As Long = -69338147  'accdbファイルがメモリ上でアクティブである
    Friend Const NATIVE_ERR_ACCDBWRITE As Long = -198839259   '書き込みができない
    Friend Const NATIVE_ERR_ACCDBSERCH As Long = -534643712   '指定のファイルが見つかりません
    Friend Const NATIVE_ERR_ACCDBADMIN As Long = -579929088   '管理者権限が必要

    '一意キー制約違反
    Friend Const NATIVE_ERR_VIOLATE_UNIQ_CONSTRAINT As Long = -105121349
    '-------------------------------------------------------------------------------------------

    Friend Shared Function GetPassword(ByRef bldBuilder As OleDbConnectionStringBuilder) As String
        Dim objPassword As Object = Nothing
        ' The password is looked up by its full Jet provider keyword; when the builder has no such
        ' key, the empty string is returned instead.
        If bldBuilder.TryGetValue("Jet OLEDB:Database Password", objPassword) Then
            Return CType(objPassword, String)
        End If
        Return String.Empty
    End Function

    Friend Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal Value As Integer)
            mIndex = Value
        End Set
    End Property

    Friend ReadOnly Property ConnectionString() As DbConnectionStringBuilder
        Get
            ' A new empty builder is made on every call while none is stored, so changes to the
            ' returned object are not kept.
            If mConnectionString Is Nothing Then
                Return New OleDbConnectionStringBuilder
            End If
            Return mConnectionString
        End Get
    End Property

    '***************************************************************************
    'Databaseから呼ばれる、内部関数
    '***************************************************************************
    '***************************************************************************
    '内容 : DBとの接続を閉じる。
    '引数 : Connection - 接続先
    '戻値 : OK  - 無事に閉じることに成功
    '       Others - 失敗
    '***************************************************************************
    Friend Sub CloseConnection(Optional ByVal isMdb As Boolean = False) Implements IDatabaseOperate.CloseConnection
        ' Closing is skipped unless the caller passes isMdb True and a connection exists; both
        ' operands of Or are safe to evaluate even when Connection is Nothing.
        If (Not isMdb Or Connection Is Nothing) Then
            Return
        End If

        ' An already closed connection returns early, so no exception is wrapped for it.
        If (Connection.State = ConnectionState.Closed) Then
            Return
        End If

        Try
            Connection.Close()
        Catch ex As Exception
            ' ERROR_FOOTER is appended so the message names the Jet backend, and the driver
            ' exception is kept as the inner exception.
            Dim strDetail As String = ex.Message & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, ex, mIndex)
        End Try
    End Sub

    Friend Function ConcatDatabaseName(ByRef strTableName As String) As String Implements IDatabaseOperate.ConcatDatabaseName
        Dim strResult As String = strTableName
        ' With no stored builder or an empty DataSource, the name comes back unchanged; otherwise
        ' it is prefixed with the bracketed file path, e.g. DataSource C:\a.mdb and table T1 give
        ' [C:\a.mdb].T1, and with password pw give [C:\a.mdb;PWD=pw].T1.
        If (mConnectionString IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(mConnectionString.DataSource)) Then
            Dim strDataSource As String = mConnectionString.DataSource
            Dim strPassword As String = GetPassword(mConnectionString)
            If String.IsNullOrEmpty(strPassword) Then
                strResult = "[" & strDataSource & "]" & "." & strResult
            Else
                strResult = "[" & strDataSource & ";" & "PWD=" & strPassword & "]" & "." & strResult
            End If
        End If
        Return strResult
    End Function

    '***************************************************************************
    '内容 : DBとの接続作成
    '引数 : bldBuilder - 接続パラメラー
    '戻値 : OK  - 無事に接続することに成功
    '       Others - 失敗
    '***************************************************************************
    Friend Sub CreatConnection(ByVal bldBuilder As DbConnectionStringBuilder) Implements IDatabaseOperate.CreatConnection
        ' The previous connection is closed and disposed before the field is replaced, so only one
        ' connection is held at a time.
        DestroyConnection()
        Connection = New OleDbConnection(bldBuilder.ConnectionString)
        ' The builder must be an OleDbConnectionStringBuilder; the cast throws otherwise.
        mConnectionString = CType(bldBuilder, OleDbConnectionStringBuilder)
    End Sub

    '***************************************************************************
    '内容 : DBとの接続解除
    '引数 : Connection - 解除する
    '戻値 : OK  - 無事に解除することに成功
    '       Others - 失敗
    '***************************************************************************
    Friend Sub DestroyConnection() Implements IDatabaseOperate.DestroyConnection
        If (Connection IsNot Nothing) Then
            Try
                If Not Connection.State = ConnectionState.Closed Then
                    Connection.Close()
                    ' The OleDb object pool is released right after an open connection is closed.
                    OleDbConnection.ReleaseObjectPool()
                End If
            Finally
                ' Finally disposes the connection and clears the field even when Close throws;
                ' that exception still propagates unwrapped.
                Connection.Dispose()
                Connection = Nothing
            End Try
        End If
    End Sub

    '***************************************************************************
    '内容 : デストロクター
    '引数 : なし
    '戻値 : なし
    '***************************************************************************
    Friend Sub Dispose() Implements IDatabaseOperate.Dispose
        ' After Dispose the instance can be reused by calling CreatConnection again, since only
        ' the connection is released.
        DestroyConnection()
    End Sub

    '***************************************************************************
    '内容 : データアダプターを取得する(SELECT)
    '引数 : strSql      - SQL文字列
    '戻値 : データアダプター
    '***************************************************************************
    Friend Function GetDataAdapter(ByRef strSql As String) As DbDataAdapter
        ' Builds a command bound to Connection and hands it to the DbCommand overload.
        Dim cmdCommand As OleDbCommand = CType(GetDataCommand(strSql), OleDbCommand)
        ' The adapter keeps the command as its SelectCommand, so it is not disposed here.
        GetDataAdapter = GetDataAdapter(cmdCommand)
        cmdCommand = Nothing
    End Function
    Friend Function GetDataAdapter(ByVal cmdCommand As DbCommand) As DbDataAdapter Implements IDatabaseOperate.GetDataAdapter
        ' Same guard as the other members: without CreatConnection there is nothing to bind the
        ' adapter to.
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        Dim objResult As OleDbDataAdapter = Nothing
        Dim exReturn As ExceptionDbConnect = Nothing
        Try
            objResult = New OleDbDataAdapter(CType(cmdCommand, OleDbCommand))
        Catch ex As Exception
            Dim strDetail As String = ex.Message & ERROR_FOOTER
            exReturn = New ExceptionDbConnect(strDetail, ex, mIndex)
            If objResult IsNot Nothing Then
                objResult.Dispose()
                objResult = Nothing
            End If
        End Try
        ' The failure is held in exReturn and thrown after the Try block, so callers see
        ' ExceptionDbConnect with the footer rather than the raw exception.
        If exReturn IsNot Nothing Then
            Throw exReturn
        End If
        Return objResult
    End Function

    '***************************************************************************
    '内容 : データコマンドを取得する(SELECT)
    '引数 : strSql      - SQL文字列
    '戻値 : データコマンド
    '***************************************************************************
    Friend Function GetDataCommand(ByRef strSql As String) As DbCommand Implements IDatabaseOperate.GetDataCommand
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        ' CreateCommand binds the command to Connection without opening it.
        Dim objResult As OleDbCommand = Connection.CreateCommand()
        objResult.CommandText = strSql
        Return objResult
    End Function

    '***************************************************************************
    '内容 : データテーブルを取得する(SELECT)
    '引数 : strSql      - SQL文字列
    '戻値 : データテーブル
    '***************************************************************************
    Friend Function GetDataTable(ByRef strSql As String) As DataTable
        ' The command made here is disposed once the table is filled, because the table does not
        ' refer to it.
        Dim cmdCommand As OleDbCommand = CType(GetDataCommand(strSql), OleDbCommand)
        GetDataTable = GetDataTable(cmdCommand)
        cmdCommand.Dispose()
        cmdCommand = Nothing
    End Function
    Friend Function GetDataTable(ByVal cmdCommand As DbCommand) As DataTable Implements IDatabaseOperate.GetDataTable
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。"
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        Dim objResult As DataTable = Nothing
        Dim objAdapter As OleDbDataAdapter = Nothing
        Dim exReturn As ExceptionDbSelect = Nothing
        ' Counts retries; it starts at zero, so the first attempt is not a retry.
        Dim i As Integer = 0
        Try
            Do
                Try
                    ' A new adapter and table are built on every attempt, so rows from a failed
                    ' attempt are never carried into the result.
                    objAdapter = New OleDbDataAdapter(CType(cmdCommand, OleDbCommand))
                    objResult = New DataTable
                    ' Fill opens a closed connection and closes it again afterwards, so
                    ' GetDataTable does not need OpenConnection first.
                    objAdapter.Fill(objResult)
                    Exit Do
                Catch ex As OleDbException

                    'アンロックされた際中でも読み込み中にエラーが出ないように修正
                    Dim nativeError As Integer = ex.Errors(0).NativeError

                    ' Only this group of codes is retried; every other code falls to one of the
                    ' branches below and ends the loop after a single attempt.
                    If nativeError = NATIVE_ERR_MDBLOCKED OrElse nativeError = NATIVE_ERR_MDBBLOKEN _
                        OrElse nativeError = NATIVE_ERR_MDBBUSY OrElse nativeError = NATIVE_ERR_MDBADMIN _
                        OrElse nativeError = NATIVE_ERR_MDBUNKNOWN OrElse nativeError = NATIVE_ERR_ACCDBACTIVE _
                        OrElse nativeError = NATIVE_ERR_ACCDBSERCH OrElse nativeError = NATIVE_ERR_ACCDBADMIN Then

                        ' At most UPDATE_RETRY_COUNT (3) retries, UPDATE_RETRY_SLEEP (500) ms apart.
                        ' That is four attempts and about 1.5 seconds of waiting before the driver
                        ' message is reported.
                        If i < Database.UPDATE_RETRY_COUNT Then

                            Thread.Sleep(Database.UPDATE_RETRY_SLEEP)

                            ' The failed attempt's adapter and table are disposed before the loop
                            ' builds new ones; e.g. if the first attempt hits NATIVE_ERR_MDBBUSY
                            ' and the second succeeds, i ends at 1 and the second table is
                            ' returned.
                            objAdapter.Dispose()
                            objResult.Dispose()
                            i += 1
                            Continue Do
                        Else
                            ' Once retries run out, the driver message is reported without
                            ' ERROR_FOOTER, with the OleDb exception as inner.
                            Dim strDetail As String = ex.Message
                            exReturn = New ExceptionDbSelect(strDetail, ex, mIndex)
                            If objResult IsNot Nothing Then
                                objResult.Dispose()
                                objResult = Nothing
                            End If
                        End If

                    ElseIf nativeError = NATIVE_ERR_MDBBREAK OrElse nativeError = NATIVE_ERR_MDBBREAK2 Then
                        ' The remaining code groups get fixed messages instead of the driver text;
                        ' the OleDb exception is still kept as inner.
                        Dim strDetail As String = "データベースに障害が発生しました。↓速やかに全てのシステムを終了してください。"
                        exReturn = New ExceptionDbSelect(strDetail, ex, mIndex)
                    ElseIf nativeError = NATIVE_ERR_NETWORK OrElse nativeError = NATIVE_ERR_MDBTABLEUNKNOWN Then
                        Dim strDetail As String = "システムの状態を確認して、再起動してください。"
                        exReturn = New ExceptionDbSelect(strDetail, ex, mIndex)
                    ElseIf nativeError = NATIVE_ERR_MDBUNKNOWN2 OrElse nativeError = NATIVE_ERR_MDBREMOVE Then
                        Dim strDetail As String = "指定の選挙台帳が見つかりませんでした。"
                        exReturn = New ExceptionDbSelect(strDetail, ex, mIndex)
                    Else
                        ' Unlisted codes get the native code appended to the driver message, e.g.
                        ' message X with code -5 gives X-5.
                        Dim strDetail As String = ex.Message & ex.Errors(0).NativeError
                        exReturn = New ExceptionDbSelect(strDetail, ex, mIndex)
                    End If

                    ' Any partly filled table is disposed so only Nothing or a complete table
                    ' leaves the method.
                    If objResult IsNot Nothing Then
                        objResult.Dispose()
                        objResult = Nothing
                    End If
                    Exit Do

                Catch ex As Exception
                    ' Non-OleDb exceptions are never retried and keep their own message.
                    Dim strDetail As String = ex.Message
                    exReturn = New ExceptionDbSelect(strDetail, ex, mIndex)
                    If objResult IsNot Nothing Then
                        objResult.Dispose()
                        objResult = Nothing
                    End If
                    Exit Do
                End Try
            Loop
        Finally
            ' Disposes the adapter from the last attempt; the command passed in stays with the
            ' caller.
            If objAdapter IsNot Nothing Then
                objAdapter.Dispose()
                objAdapter = Nothing
            End If
        End Try
        ' The stored exception is thrown only after the adapter is disposed in Finally.
        If exReturn IsNot Nothing Then
            Throw exReturn
        End If
        Return objResult
    End Function

    '***************************************************************************
    '内容 : データトランザクションを取得する(DELETE INSERT UPDATE)
    '引数 : level        - 分離レベル
    '戻値 : データトランザクション
    '***************************************************************************
    Friend Function GetDataTransaction(ByVal enmLevel As IsolationLevel) As DbTransaction Implements IDatabaseOperate.GetDataTransaction
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        ' BeginTransaction needs an open connection, so a closed one is opened here; after Open
        ' the next pass sees Open and leaves the loop. An exception from Open here propagates as
        ' is, not as ExceptionDbUpdate.
        Do
            'Connectionステータスチェック
            If Connection.State = ConnectionState.Open Then
                Exit Do
            ElseIf Connection.State = ConnectionState.Closed Then
                Connection.Open()

                'ConnectionedからOpen()したが解決せぬ場合
            Else

            End If
        Loop
        Dim objResult As OleDbTransaction = Nothing
        Dim exReturn As ExceptionDbUpdate = Nothing
        Try

            ' The returned transaction belongs to the caller, who must commit or roll it back on
            ' the same Connection.
            objResult = Connection.BeginTransaction(enmLevel)

        Catch ex As Exception
            Dim strDetail As String = ex.Message
            exReturn = New ExceptionDbUpdate(strDetail, ex, mIndex)
            If objResult IsNot Nothing Then
                objResult.Dispose()
                objResult = Nothing
            End If
        End Try
        If exReturn IsNot Nothing Then
            Throw exReturn
        End If
        Return objResult
    End Function

    '***************************************************************************
    '内容 : DBとの接続を開く。
    '引数 : Connection - 接続先
    '戻値 : OK  - 無事に開くことに成功
    '       Others - 失敗
    '***************************************************************************
    Friend Sub OpenConnection(Optional ByVal isMdb As Boolean = False) Implements IDatabaseOperate.OpenConnection
        ' Without isMdb True this does nothing, leaving opening to Fill or GetDataTransaction.
        If Not isMdb Then
            Return
        End If

        If Connection Is Nothing Then
            Dim strDetail As String = "有効な接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If

        ' An open connection is left as is, so repeated calls are harmless.
        If Connection.State = ConnectionState.Open Then
            Return
        End If
        Try
            ' A connection in any other non-closed state is closed before it is reopened.
            If Not Connection.State = ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Open()
        Catch ex As Exception
            ' Every open failure is reported with one fixed message, and the original exception is
            ' not attached.
            Dim strDetail As String = "指定の選挙台帳が見つかりませんでした。"
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End Try
    End Sub
End Class
