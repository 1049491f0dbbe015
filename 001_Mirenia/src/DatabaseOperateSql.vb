' Wraps one SqlClient connection to SQL Server behind the same IDatabaseOperate contract, keeping
' the connection and its builder as shared state. CreatConnection must run first; the other
' members check for a connection and throw ExceptionDbConnect tagged with Index when there is
' none. Unlike the Jet class, OpenConnection and CloseConnection ignore isMdb and always act,
' GetDataTable makes one attempt with no retry, and GetDataTransaction does not open the
' connection itself. Error messages carry ERROR_FOOTER so the SQL Server backend can be told
' apart.
Imports System.Data.Common
Imports System.Data.SqlClient

Friend Class DatabaseOperateSql
    Implements IDatabaseOperate

    '***************************************************************************
    'コンストラクタ
    '***************************************************************************
    Friend Sub New()
        ' mConnectionString is already Nothing from its initializer, so ConnectionString returns a
        ' fresh builder until CreatConnection runs.
        Connection = Nothing
    End Sub
    '***************************************************************************
    '変数定義
    '***************************************************************************
    Friend Connection As SqlConnection = Nothing
    ''' <summary>
    ''' Holds the same builder object passed to CreatConnection, read later by ConcatDatabaseName.
    ''' </summary>
    Private mConnectionString As SqlConnectionStringBuilder = Nothing
    ''' <summary>
    ''' Passed into every exception this class throws, alongside the message.
    ''' </summary>
    Private mIndex As Integer = 0

    '***************************************************************************
    '定数
    '***************************************************************************
    Friend Const ERROR_FOOTER = "(SqlServer)"

    Friend ReadOnly Property ConnectionString() As DbConnectionStringBuilder
        Get
            ' A new empty builder is made on each call while none is stored, so changes to it are
            ' lost.
            If mConnectionString Is Nothing Then
                Return New SqlConnectionStringBuilder
            End If
            Return mConnectionString
        End Get
    End Property

    Friend Property Index() As Integer
        Get
            Return mIndex
        End Get
        Set(ByVal Value As Integer)
            mIndex = Value
        End Set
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
        ' isMdb is ignored here, so any open connection is closed.
        If Connection Is Nothing Then
            Return
        End If

        If (Connection.State = ConnectionState.Closed) Then
            Return
        End If

        Try
            Connection.Close()
        Catch ex As Exception
            Dim strDetail As String = ex.Message & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, ex, mIndex)
        End Try
    End Sub

    Friend Function ConcatDatabaseName(ByRef strTableName As String) As String Implements IDatabaseOperate.ConcatDatabaseName
        Dim strResult As String = strTableName
        ' With no builder or empty DataSource the name is returned unchanged; otherwise an
        ' ODBC-style prefix is built, e.g. server srv, catalog db and integrated security give
        ' [ODBC;DRIVER=SQL Server;SERVER=srv;DATABASE=db;Trusted_Connection=Yes;].T1.
        If (mConnectionString IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(mConnectionString.DataSource)) Then
            Dim strServer As String = mConnectionString.DataSource
            Dim strCatalog As String = mConnectionString.InitialCatalog
            Dim strUid As String = mConnectionString.UserID
            Dim strPwd As String = mConnectionString.Password

            Dim strConnection As String = "ODBC;DRIVER=SQL Server;"
            If Not String.IsNullOrEmpty(strServer) Then
                strConnection = strConnection & "SERVER=" & strServer & ";"
            End If
            If Not String.IsNullOrEmpty(strCatalog) Then
                strConnection = strConnection & "DATABASE=" & strCatalog & ";"
            End If
            ' Integrated security leaves out UID and PWD even when the builder holds them.
            If mConnectionString.IntegratedSecurity Then
                strConnection = strConnection & "Trusted_Connection=Yes;"
            Else
                If Not String.IsNullOrEmpty(strUid) Then
                    strConnection = strConnection & "UID=" & strUid & ";"
                End If
                If Not String.IsNullOrEmpty(strPwd) Then
                    strConnection = strConnection & "PWD=" & strPwd & ";"
                End If
            End If

            strResult = "[" & strConnection & "]" & "." & strResult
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
        ' The previous connection is torn down before the field is replaced.
        DestroyConnection()
        Connection = New SqlConnection(bldBuilder.ConnectionString)
        ' The builder must be a SqlConnectionStringBuilder; the cast throws otherwise.
        mConnectionString = CType(bldBuilder, SqlConnectionStringBuilder)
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
                End If
            Finally
                ' ClearPool runs in Finally, so the pooled connections for this connection string
                ' are dropped even when Close throws.
                SqlConnection.ClearPool(Connection)
                Connection.Dispose()
            End Try
            Connection = Nothing
        End If
    End Sub

    '***************************************************************************
    '内容 : デストロクター
    '引数 : なし
    '戻値 : なし
    '***************************************************************************
    Friend Sub Dispose() Implements IDatabaseOperate.Dispose
        DestroyConnection()
    End Sub

    '***************************************************************************
    '内容 : データアダプターを取得する(SELECT)
    '引数 : strSql      - SQL文字列
    '戻値 : データアダプター
    '***************************************************************************
    Friend Function GetDataAdapter(ByRef strSql As String) As DbDataAdapter
        ' Builds a command bound to Connection and passes it to the DbCommand overload.
        Dim cmdCommand As SqlCommand = CType(GetDataCommand(strSql), SqlCommand)
        GetDataAdapter = GetDataAdapter(cmdCommand)
        cmdCommand.Dispose()
        cmdCommand = Nothing
    End Function
    Friend Function GetDataAdapter(ByVal cmdCommand As DbCommand) As DbDataAdapter Implements IDatabaseOperate.GetDataAdapter
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        Dim objResult As SqlDataAdapter = Nothing
        Dim exReturn As ExceptionDbConnect = Nothing
        Try
            ' Errors from building the adapter are held in exReturn and rethrown after the Try
            ' block as ExceptionDbConnect.
            objResult = New SqlDataAdapter(CType(cmdCommand, SqlCommand))
        Catch ex As Exception
            Dim strDetail As String = ex.Message & ERROR_FOOTER
            exReturn = New ExceptionDbConnect(strDetail, ex, mIndex)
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
    '内容 : データコマンドを取得する(SELECT)
    '引数 : strSql      - SQL文字列
    '戻値 : データコマンド
    '***************************************************************************
    Friend Function GetDataCommand(ByRef strSql As String) As DbCommand Implements IDatabaseOperate.GetDataCommand
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        ' The command is bound to Connection but the connection is not opened here.
        Dim objResult As SqlCommand = Connection.CreateCommand()
        objResult.CommandText = strSql
        Return objResult
    End Function

    '***************************************************************************
    '内容 : データテーブルを取得する(SELECT)
    '引数 : strSql      - SQL文字列
    '戻値 : データテーブル
    '***************************************************************************
    Friend Function GetDataTable(ByRef strSql As String) As DataTable
        Dim cmdCommand As SqlCommand = CType(GetDataCommand(strSql), SqlCommand)
        GetDataTable = GetDataTable(cmdCommand)
        cmdCommand.Dispose()
        cmdCommand = Nothing
    End Function
    Friend Function GetDataTable(ByVal cmdCommand As DbCommand) As DataTable Implements IDatabaseOperate.GetDataTable
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        Dim objResult As DataTable = Nothing
        Dim objAdapter As SqlDataAdapter = Nothing
        Dim exReturn As ExceptionDbSelect = Nothing
        Try
            ' Fill opens a closed connection and closes it afterwards, so no OpenConnection call
            ' is needed for reads.
            objAdapter = New SqlDataAdapter(CType(cmdCommand, SqlCommand))
            objResult = New DataTable
            objAdapter.Fill(objResult)
        Catch ex As Exception
            ' Any failure, with no retry, becomes ExceptionDbSelect carrying the footer and the
            ' original exception.
            Dim strDetail As String = ex.Message & ERROR_FOOTER
            exReturn = New ExceptionDbSelect(strDetail, ex, mIndex)
            If objResult IsNot Nothing Then
                objResult.Dispose()
                objResult = Nothing
            End If
        Finally
            ' The adapter is disposed whether Fill succeeds or not; the command stays with the
            ' caller.
            If objAdapter IsNot Nothing Then
                objAdapter.Dispose()
                objAdapter = Nothing
            End If
        End Try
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
        ' A connection must exist, and it must already be open: BeginTransaction on a closed
        ' SqlConnection throws, and that error comes back as ExceptionDbUpdate.
        If Connection Is Nothing Then
            Dim strDetail As String = "接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If
        Dim objResult As SqlTransaction = Nothing
        Dim exReturn As ExceptionDbUpdate = Nothing
        Try
            ' The returned transaction belongs to the caller, who must commit or roll it back.
            objResult = Connection.BeginTransaction(enmLevel)
        Catch ex As Exception
            Dim strDetail As String = ex.Message & ERROR_FOOTER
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
        ' isMdb is ignored, so every call tries to open the connection.
        If Connection Is Nothing Then
            Dim strDetail As String = "有効な接続が作成されていません。" & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, mIndex)
        End If

        ' An already open connection returns at once, so repeated calls are harmless.
        If Connection.State = ConnectionState.Open Then
            Return
        End If

        Try
            ' A connection in any other non-closed state is closed first so Open starts from
            ' Closed.
            If Not Connection.State = ConnectionState.Closed Then
                Connection.Close()
            End If
            Connection.Open()
        Catch ex As Exception
            ' Open failures keep the driver message plus footer, with the original exception as
            ' inner.
            Dim strDetail As String = ex.Message & ERROR_FOOTER
            Throw New ExceptionDbConnect(strDetail, ex, mIndex)
        End Try
    End Sub
End Class
