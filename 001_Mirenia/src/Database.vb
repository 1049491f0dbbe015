Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Data.OleDb
Imports Controls
Imports iClassLibrary.IClass

''' <summary>データベースクラス</summary>
Public Class Database

    ' データベースの種別定数
    ' UPDATE@2015-02-01 かわりにこっちの列挙を使用する
    Public Const DB_MAIN As Integer = 0
    Public Const DB_SUB As Integer = 1
    ''' <summary>
    ''' Used as an index for GetConnectionStringMdb, where it selects the sub-server MDB key.
    ''' </summary>
    Public Const DB_MDB_SUBSERVER As Integer = 2

    ' トランザクション分離レベル(アプリ全体に適用)
    Public Const SQL_ISOLATIONLEVEL As IsolationLevel = IsolationLevel.Serializable
    Public Const JET_ISOLATIONLEVEL As IsolationLevel = IsolationLevel.ReadCommitted

    ' UPDATE MDBの上書き失敗時のリトライ数とスリープ秒数
    Public Const UPDATE_RETRY_COUNT As Integer = 3
    Public Const UPDATE_RETRY_SLEEP As Integer = 500

    ' 設定データ文字列定数
    Private Const KEY_DB_KIND = "DbKind"
    Private Const KEY_USE_SUBSERVER = "UseSubServer"
    Private Const KEY_SWITCHING_SUB_PWD = "SwitchingSubPWD"
    Private Const KEY_SUB_CONNECTING_SHOWING = "SubConnectingShowing"
    Private Const KEY_MAIN_MDB_SAVE_PATH = "MainMdbSavePath"
    Private Const KEY_SUBSERVER_DB_KIND = "SubServerDbKind"
    Private Const VALUE_KIND_SQL = "SQL"
    Private Const VALUE_KIND_JET = "MDB"
    Private Const VALUE_KIND_JET_DOUBLE = "MDB_DOUBLE"
    Private Const VALUE_USE_SUBSERVER = "USE"
    ''' <summary>
    ''' A sub key is the base key plus KEY_CONNECT_ADD_SUB, as in "ConnectSql" + "Sub" =
    ''' "ConnectSqlSub".
    ''' </summary>
    Private Const KEY_CONNECT_SQL = "ConnectSql" ' + KEY_CONNECT_ADD_SUB = "ConnectSql" + "Sub"
    Private Const KEY_CONNECT_JET = "ConnectMdb" ' + KEY_CONNECT_ADD_SUB = "ConnectMdb" + "Sub"
    Private Const KEY_CONNECT_ADD_SUB = "Sub"
    Private Const KEY_CONNECT_SUBSERVER_JET = "ConnectSubserverMdb" ' サブサーバー動作時のMDBの設定キー

    ' SQL関係
    Private Const SQL_SERVER_NOW As String = "GETDATE()"
    Private Const SQL_SERVER_DATE As String =
                   "CONVERT(datetime,CONVERT(nvarchar,GETDATE(),111),111)"

    ' データベースの種類
    Private mKind As DatabaseKind = DatabaseKind.None

    '------------------------------------------------------------
    ' クラス定義
    '------------------------------------------------------------
    ' UPDATE@2015-02-01
    Private mSql As DatabaseOperateSql = Nothing
    ''' <summary>
    ''' Always two elements after construction: index 0 for main and index 1 for sub.
    ''' </summary>
    Private mMdb() As DatabaseOperateJet = Nothing

    '------------------------------------------------------------
    ' メインか、サブか
    '------------------------------------------------------------
    ' 現在使用しているデータベースがメインかサブかを返す。
    Private mMainSub As Integer = DB_MAIN
    '------------------------------------------------------------
    Private mMainMdbHddPath As String = ""
    Private mMainMdbPathSetting As String = ""

    ''' <summary>
    ''' True only while CreatConnection has replaced SQL Server with the sub-server MDB in slot
    ''' 0.
    ''' </summary>
    Private mIsSubServerMDB As Boolean = False

    '------------------------------------------------------------
    ' 空のDatabaseコンストラクタ
    '------------------------------------------------------------
    ' Args    :
    ' Return  :(Object  ) データベースクラスオブジェクト
    '------------------------------------------------------------
    Public Sub New()

        '------------------------------------------
        ' 初期化
        '------------------------------------------
        Dim bolUseDefault As Boolean = False

        If My.Resources.DefaultConfigUse IsNot Nothing Then
            If Not Boolean.TryParse(My.Resources.DefaultConfigUse, _
               bolUseDefault) Then
                bolUseDefault = False
            End If
        End If

        Dim strDefaultConfigFilePath As String = String.Empty

        ' The file is searched for only when the DefaultConfigUse resource is missing,
        ' unparsable or False. The two known executable config names are tried in turn. If
        ' neither exists, the path stays empty and the runtime's own config file is used.
        If Not bolUseDefault Then
            '根がMirenia.exeの場合
            strDefaultConfigFilePath _
              = My.Application.Info.DirectoryPath & "\" & "Mirenia.exe.config"
            '根がMireniaT.exeのときの動き
            If Not System.IO.File.Exists(strDefaultConfigFilePath) Then
                strDefaultConfigFilePath _
                  = My.Application.Info.DirectoryPath & "\" & "MireniaT.exe.config"
                '根がMireniaT.exeでもMirenia.exeでもない場合
                If Not System.IO.File.Exists(strDefaultConfigFilePath) Then
                    strDefaultConfigFilePath = String.Empty
                End If
            End If
        End If

        If Not bolUseDefault And strDefaultConfigFilePath.Length > 0 Then
            ' Pointing APP_CONFIG_FILE at the exe's config file makes ConfigurationManager
            ' read connection strings and app settings from that file. It has to happen here,
            ' before any setting is read, because ConfigurationManager keeps the configuration
            ' it has already loaded.
            AppDomain.CurrentDomain.SetData("APP_CONFIG_FILE", _
             strDefaultConfigFilePath)
        End If

        mKind = DatabaseKind.None

        mSql = New DatabaseOperateSql

        ' Both Jet slots always exist, so indexes 0 and 1 are valid for any kind. Slot 0 holds
        ' the main or sub-server MDB, slot 1 the sub MDB.
        ReDim mMdb(1)
        mMdb(0) = New DatabaseOperateJet
        mMdb(1) = New DatabaseOperateJet

        ' Each operator object is told its slot: 0 for main, 1 for sub.
        mSql.Index = DB_MAIN
        mMdb(0).Index = DB_MAIN
        mMdb(1).Index = DB_SUB

    End Sub

    '------------------------------------------------------------
    ' データベースの種別プロパティ
    '------------------------------------------------------------
    Public ReadOnly Property Kind() As DatabaseKind
        Get
            Return mKind
        End Get
    End Property

    '------------------------------------------------------------
    ' メインかサブかプロパティ
    '------------------------------------------------------------
    Public ReadOnly Property MainSub() As Integer
        Get
            Return mMainSub
        End Get
    End Property

    ''' <summary>
    ''' Switching is possible only from a SQL Server connection to the main server with the sub
    ''' server enabled. Once switched to the sub server, or to the sub-server MDB, this is
    ''' False.
    ''' </summary>
    Public ReadOnly Property CanChangeToSubServer() As Boolean
        Get
            Return _
              (Kind = DatabaseKind.SqlServer) AndAlso _
              (MainSub = DB_MAIN) AndAlso _
              GetSettingUseSubServer()
        End Get
    End Property

    ' UPDATE@2015-02-01 MDBを開くパスのプロパティを作っておく
    Public Property MainMdbHddPath() As String
        Get
            Return mMainMdbHddPath
        End Get
        Set(ByVal value As String)
            mMainMdbHddPath = value
        End Set
    End Property

    Public Property MainMdbPathSetting() As String
        Get
            Return mMainMdbPathSetting
        End Get
        Set(ByVal value As String)
            mMainMdbPathSetting = value
        End Set
    End Property

    ''' <summary>
    ''' Treated as bit flags (AliveMain, AliveSub) by the And tests, but as exact values by the
    ''' Select Case statements.
    ''' </summary>
    Private mOperateState As DatabaseOperateState = DatabaseOperateState.Normal

    Public Property OperateState() As DatabaseOperateState
        Get
            Return mOperateState
        End Get
        Set(ByVal value As DatabaseOperateState)
            mOperateState = value
        End Set
    End Property

#Region "Public Methods"

    ''' <summary>
    ''' コネクションを開く
    ''' </summary>
    ''' <param name="isMdb">MDBの場合、この値にTrueを設定する。</param>
    ''' <remarks>データベースを開く</remarks>
    Public Sub OpenConnection(Optional ByVal isMdb As Boolean = False)
        OpenConnection(mKind, isMdb)
    End Sub

    ''' <summary>
    ''' コネクションを開く
    ''' </summary>
    ''' <param name="enmKind">データベース種別。</param>
    ''' <param name="isMdb">MDBの場合、この値にTrueを設定する。</param>
    ''' <remarks>指定されたデータベースを開く</remarks>
    Public Sub OpenConnection(ByRef enmKind As DatabaseKind, _
      Optional ByVal isMdb As Boolean = False)

        Dim errException As MessageDialogErrorException = Nothing

        Try

            Select Case enmKind
                Case DatabaseKind.SqlServer
                    mSql.OpenConnection(False)

                Case DatabaseKind.MdbJet
                    mMdb(0).OpenConnection(isMdb)

                Case DatabaseKind.MdbJetDouble
                    ' OperateState is tested as bit flags. Each Jet file is opened only when
                    ' its Alive bit is set, so a file marked dead is never touched.
                    If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                        mMdb(0).OpenConnection(isMdb)
                    End If
                    If (mOperateState And DatabaseOperateState.AliveSub) = DatabaseOperateState.AliveSub Then
                        mMdb(1).OpenConnection(isMdb)
                    End If

                Case Else
                    Dim strMsg As String _
                      = "使用できないデータベース種別が指定されています。"
                    ' The exception is only recorded here and thrown after the Try. All
                    ' failures leave this method as a MessageDialogErrorException.
                    errException = New ExceptionDbConnect(strMsg)
            End Select

        Catch ex As MessageDialogErrorException
            ' Dialog exceptions from the lower layer pass through unchanged. This catch must
            ' stay before the general one, or they would be wrapped a second time.
            errException = ex

        Catch ex As Exception
            Dim strMsg As String = ex.Message
            ' Any other failure is wrapped as a connection error that keeps the original as
            ' the inner exception.
            errException = New ExceptionDbConnect(strMsg, ex)
        End Try

        If Not errException Is Nothing Then
            Throw errException
        End If

    End Sub

    ''' <summary>コネクションを閉じる</summary>
    ''' <param name="isMdb">MDBの場合、この値にTrueを設定する。</param>
    ''' <remarks>使用していたコネクションをすべて閉じる</remarks>
    Public Sub CloseConnection(Optional ByVal isMdb As Boolean = False)
        CloseConnection(mKind, isMdb)
    End Sub

    ''' <summary>コネクションを閉じる</summary>
    ''' <param name="enmKind">データベース種別。</param>
    ''' <param name="isMdb">MDBの場合、この値にTrueを設定する。</param>
    ''' <remarks>指定されたコネクションをすべて閉じる</remarks>
    Public Sub CloseConnection(ByRef enmKind As DatabaseKind, _
      Optional ByVal isMdb As Boolean = False)

        Dim errException As MessageDialogErrorException = Nothing

        Try

            Select Case enmKind
                Case DatabaseKind.SqlServer
                    mSql.CloseConnection(False)

                Case DatabaseKind.MdbJet
                    mMdb(0).CloseConnection(isMdb)

                Case DatabaseKind.MdbJetDouble
                    If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                        mMdb(0).CloseConnection(isMdb)
                    End If
                    If (mOperateState And DatabaseOperateState.AliveSub) = DatabaseOperateState.AliveSub Then
                        mMdb(1).CloseConnection(isMdb)
                    End If

            End Select

        Catch ex As MessageDialogErrorException
            errException = ex

        Catch ex As Exception
            Dim strMsg As String = ex.Message
            errException = New ExceptionDbConnect(strMsg, ex)
        End Try

        If Not errException Is Nothing Then
            Throw errException
        End If

    End Sub

    ''' <summary>テーブル名にデータベース名を付加する</summary>
    ''' <param name="strTableName">テーブル名</param>
    ''' <returns>データベース名を付加したテーブル名</returns>
    Public Function ConcatDatabaseName(ByRef strTableName As String) As String
        Select Case mKind
            Case DatabaseKind.SqlServer
                Return mSql.ConcatDatabaseName(strTableName)
            Case DatabaseKind.MdbJet
                Return mMdb(0).ConcatDatabaseName(strTableName)
            Case DatabaseKind.MdbJetDouble
                ' For two MDB files the main file's name is used while it is alive. Otherwise
                ' the sub file's name is used.
                If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                    Return mMdb(0).ConcatDatabaseName(strTableName)
                End If
                Return mMdb(1).ConcatDatabaseName(strTableName)
            Case Else
                Return strTableName
        End Select
    End Function

    Public Sub DestroyConnection()
        DestroyConnection(mKind)
    End Sub

    Public Sub DestroyConnection(ByRef enmKind As DatabaseKind)
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ' Dropping a SQL Server connection always resets the target to main, so a
                ' later CreatConnection() with no argument connects to the main server.
                mMainSub = DB_MAIN
                mSql.DestroyConnection()
            Case DatabaseKind.MdbJet
                mMdb(0).DestroyConnection()
                ' Destroying the sub-server MDB undoes the switch made in CreatConnection. The
                ' kind goes back to SqlServer, the target back to main, and the flag is
                ' cleared, so the next CreatConnection opens SQL Server again.
                If mIsSubServerMDB Then
                    mMainSub = DB_MAIN
                    mKind = DatabaseKind.SqlServer
                    mIsSubServerMDB = False
                End If
            Case DatabaseKind.MdbJetDouble
                mMdb(0).DestroyConnection()
                mMdb(1).DestroyConnection()
        End Select
    End Sub

    ''' <summary>接続情報の解放</summary>
    Public Sub Dispose()
        ' After this, Kind is None, so calls that rely on Kind fall to their default branches.
        mSql.Dispose()
        mMdb(0).Dispose()
        mMdb(1).Dispose()
        mKind = DatabaseKind.None
    End Sub

    ''' <summary>使用可能なデータベースのインデックスを返す</summary>
    ''' <param name="intIndex">希望するインデックス</param>
    ''' <returns>使用可能なインデックス</returns>
    Public Function GetAliveIndex(ByRef intIndex As Integer) As Integer
        Select Case mKind
            Case DatabaseKind.SqlServer
                Return 0
            Case DatabaseKind.MdbJet
                Return 0
            Case DatabaseKind.MdbJetDouble
                ' States are matched exactly here. A combined or Normal state gives back the
                ' requested index unchanged.
                Select Case mOperateState
                    Case DatabaseOperateState.AliveMain
                        Return 0
                    Case DatabaseOperateState.AliveSub
                        Return 1
                    Case Else
                        Return intIndex
                End Select
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>コネクションを取得する</summary>
    ''' <returns>コネクションオブジェクト</returns>
    Public Function GetConnection() As DbConnection
        Return GetConnection(mKind, 0)
    End Function

    ''' <summary>コネクションを取得する</summary>
    ''' <param name="intIndex">インデックス</param>
    ''' <returns>コネクションオブジェクト</returns>
    Public Function GetConnection(ByRef intIndex As Integer) As DbConnection
        Return GetConnection(mKind, intIndex)
    End Function

    ''' <summary>コネクションを取得する</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="intIndex">インデックス</param>
    ''' <returns>コネクションオブジェクト</returns>
    Public Function GetConnection(ByRef enmKind As DatabaseKind, ByRef intIndex As Integer) As DbConnection
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return mSql.Connection
            Case DatabaseKind.MdbJet
                Return mMdb(0).Connection
            Case DatabaseKind.MdbJetDouble
                ' Asking for a dead slot returns the other slot's connection. Indexes other
                ' than 0 and 1 fall through to Nothing.
                Select Case intIndex
                    Case 0
                        If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                            Return mMdb(intIndex).Connection
                        End If
                        Return mMdb(1).Connection
                    Case 1
                        If (mOperateState And DatabaseOperateState.AliveSub) = DatabaseOperateState.AliveSub Then
                            Return mMdb(intIndex).Connection
                        End If
                        Return mMdb(0).Connection
                End Select
        End Select
        ' Nothing is returned for None or for an index outside 0 and 1. Callers must check
        ' before using the result.
        Return Nothing
    End Function

    ''' <summary>コネクション作成済み判定</summary>
    ''' <returns>Boolean</returns>
    Public Function IsCreated() As Boolean
        ' The kind comes from the config, not from mKind. In sub-server MDB mode it still
        ' reports MdbJet.
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return IsCreated(enmKind)
    End Function

    ''' <summary>コネクション作成済み判定</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <returns>Boolean</returns>
    Public Function IsCreated(ByRef enmKind As DatabaseKind) As Boolean
        Dim bolResult As Boolean = False


        Select Case enmKind
            Case DatabaseKind.SqlServer
                bolResult = mSql.Connection IsNot Nothing
            Case DatabaseKind.MdbJet
                bolResult = mMdb(0).Connection IsNot Nothing
            Case DatabaseKind.MdbJetDouble
                ' States are matched exactly. Normal requires both files to have connections,
                ' and any other combined state gives False.
                Select Case OperateState
                    Case DatabaseOperateState.Normal
                        bolResult = (mMdb(0).Connection IsNot Nothing) And _
                                     (mMdb(1).Connection IsNot Nothing)
                    Case DatabaseOperateState.AliveMain
                        bolResult = (mMdb(0).Connection IsNot Nothing)
                    Case DatabaseOperateState.AliveSub
                        bolResult = (mMdb(1).Connection IsNot Nothing)
                End Select
        End Select

        Return bolResult

    End Function

    ''' <summary>コネクションオープン判定メソッド</summary>
    ''' <returns>Boolean</returns>
    Public Function IsOpened() As Boolean
        Return IsOpened(mKind)
    End Function

    ''' <summary>コネクションオープン判定メソッド</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <returns>Boolean</returns>
    Public Function IsOpened(ByRef enmKind As DatabaseKind) As Boolean
        Dim bolResult As Boolean = False

        Select Case enmKind
            Case DatabaseKind.SqlServer
                If mSql.Connection IsNot Nothing Then
                    ' Any state other than Closed counts as opened. That includes Connecting,
                    ' Executing, Fetching and Broken.
                    bolResult = mSql.Connection.State > ConnectionState.Closed
                End If
            Case DatabaseKind.MdbJet
                If mMdb(0).Connection IsNot Nothing Then
                    bolResult = mMdb(0).Connection.State > ConnectionState.Closed
                End If
            Case DatabaseKind.MdbJetDouble
                Select Case OperateState
                    Case DatabaseOperateState.Normal
                        If (mMdb(0).Connection IsNot Nothing) And _
                           (mMdb(1).Connection IsNot Nothing) Then
                            bolResult = (mMdb(0).Connection.State > ConnectionState.Closed) And _
                                        (mMdb(1).Connection.State > ConnectionState.Closed)
                        End If
                    Case DatabaseOperateState.AliveMain
                        If mMdb(0).Connection IsNot Nothing Then
                            bolResult = (mMdb(0).Connection.State > ConnectionState.Closed)
                        End If
                    Case DatabaseOperateState.AliveSub
                        If mMdb(1).Connection IsNot Nothing Then
                            bolResult = (mMdb(1).Connection.State > ConnectionState.Closed)
                        End If
                End Select
        End Select

        Return bolResult

    End Function

    ''' <summary>トランザクションオブジェクト生成メソッド</summary>
    ''' <param name="enmLevel">IsolationLevel</param>
    ''' <returns>トランザクションオブジェクトの配列</returns>
    Public Function GetDataTransaction( _
         ByRef enmLevel As IsolationLevel) As DbTransaction()
        Return GetDataTransaction(mKind, enmLevel)
    End Function

    ''' <summary>トランザクションオブジェクト生成メソッド</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="enmLevel">IsolationLevel</param>
    ''' <returns>トランザクションオブジェクトの配列</returns>
    Public Function GetDataTransaction( _
         ByRef enmKind As DatabaseKind, _
         ByRef enmLevel As IsolationLevel) As DbTransaction()
        Dim ret() As DbTransaction = Nothing

        ' The isolation level is fixed by the kind, whatever enmLevel says: SQL_ISOLATIONLEVEL
        ' (Serializable) for SQL Server and JET_ISOLATIONLEVEL (ReadCommitted) for Jet.
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim ret(0)
                ret(0) = mSql.GetDataTransaction(SQL_ISOLATIONLEVEL)
            Case DatabaseKind.MdbJet
                ReDim ret(0)
                ret(0) = mMdb(0).GetDataTransaction(JET_ISOLATIONLEVEL)
            Case DatabaseKind.MdbJetDouble
                Select Case mOperateState
                    Case DatabaseOperateState.AliveMain
                        ReDim ret(0)
                        ret(0) = mMdb(0).GetDataTransaction(JET_ISOLATIONLEVEL)
                    Case DatabaseOperateState.AliveSub
                        ReDim ret(0)
                        ret(0) = mMdb(1).GetDataTransaction(JET_ISOLATIONLEVEL)
                    ' When neither single-file state applies, both files get a transaction.
                    ' Element 0 belongs to the main file and element 1 to the sub file, and
                    ' callers must commit or roll back every element.
                    Case Else
                        ReDim ret(1)
                        ret(0) = mMdb(0).GetDataTransaction(JET_ISOLATIONLEVEL)
                        ret(1) = mMdb(1).GetDataTransaction(JET_ISOLATIONLEVEL)
                End Select
        End Select

        Return ret

    End Function

    ''' <summary>データコマンドオブジェクト生成メソッド</summary>
    ''' <returns>データコマンドオブジェクトの配列</returns>
    Public Function GetDataCommand() As DbCommand()
        Return GetDataCommand(mKind)
    End Function

    ''' <summary>データコマンドオブジェクト生成メソッド</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <returns>データコマンドオブジェクトの配列</returns>
    Public Function GetDataCommand(ByRef enmKind As DatabaseKind) As DbCommand()
        ' Nothing comes back for an unknown kind. Otherwise there is one command per live
        ' connection, in main-then-sub order, so a write is repeated on both MDB files.
        Dim ret() As DbCommand = Nothing

        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim ret(0)
                ' The connection must already exist through CreatConnection. If Connection is
                ' Nothing, this line throws.
                ret(0) = mSql.Connection.CreateCommand
            Case DatabaseKind.MdbJet
                ReDim ret(0)
                ret(0) = mMdb(0).Connection.CreateCommand
            Case DatabaseKind.MdbJetDouble
                Select Case mOperateState
                    Case DatabaseOperateState.AliveMain
                        ReDim ret(0)
                        ret(0) = mMdb(0).Connection.CreateCommand

                    Case DatabaseOperateState.AliveSub
                        ReDim ret(0)
                        ret(0) = mMdb(1).Connection.CreateCommand

                    Case Else
                        ReDim ret(1)
                        ret(0) = mMdb(0).Connection.CreateCommand
                        ret(1) = mMdb(1).Connection.CreateCommand
                End Select
        End Select

        Return ret

    End Function

    ''' <summary>データアダプタオブジェクト生成メソッド</summary>
    ''' <param name="strSql">SQL文字列</param>
    ''' <returns>データアダプタオブジェクトの配列</returns>
    Public Function GetDataAdapter(ByRef strSql As String) As DbDataAdapter()
        Return GetDataAdapter(mKind, strSql)
    End Function

    ''' <summary>データアダプタオブジェクト生成メソッド</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="strSql">SQL文字列</param>
    ''' <returns>データアダプタオブジェクトの配列</returns>
    Public Function GetDataAdapter(ByRef enmKind As DatabaseKind, ByRef strSql As String) As DbDataAdapter()
        Dim ret() As DbDataAdapter = Nothing

        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim ret(0)
                ret(0) = mSql.GetDataAdapter(strSql)
            Case DatabaseKind.MdbJet
                ReDim ret(0)
                ret(0) = mMdb(0).GetDataAdapter(strSql)
            Case DatabaseKind.MdbJetDouble
                Select Case mOperateState
                    Case DatabaseOperateState.AliveMain
                        ReDim ret(0)
                        ret(0) = mMdb(0).GetDataAdapter(strSql)
                    Case DatabaseOperateState.AliveSub
                        ReDim ret(0)
                        ret(0) = mMdb(1).GetDataAdapter(strSql)

                    Case Else
                        ReDim ret(1)
                        ret(0) = mMdb(0).GetDataAdapter(strSql)
                        ret(1) = mMdb(1).GetDataAdapter(strSql)
                End Select
        End Select

        Return ret

    End Function

    ''' <summary>データアダプタオブジェクト生成メソッド</summary>
    ''' <param name="cmdCommand">データコマンドオブジェクト</param>
    ''' <returns>データアダプタオブジェクトの配列</returns>
    Public Function GetDataAdapter(ByRef cmdCommand As DbCommand) As DbDataAdapter()
        Return GetDataAdapter(mKind, cmdCommand)
    End Function

    ''' <summary>データアダプタオブジェクト生成メソッド</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="cmdCommand">データコマンドオブジェクト</param>
    ''' <returns>データアダプタオブジェクトの配列</returns>
    Public Function GetDataAdapter(ByRef enmKind As DatabaseKind, ByRef cmdCommand As DbCommand) As DbDataAdapter()

        '------------------------------------------
        ' データコマンドオブジェクトチェック
        ' タイプの型はデータベース種別と一致させる
        '------------------------------------------
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ' The type must match exactly, so a subclass of SqlCommand is rejected too.
                ' For kind None nothing is checked and Nothing is returned.
                If cmdCommand.GetType IsNot GetType(SqlCommand) Then
                    Dim strMessage As String = "指定された種別とコマンドの型が一致しません。" & _
                                               "(SqlServer)"
                    Throw New ExceptionDbSelect(strMessage)
                End If

            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                If cmdCommand.GetType IsNot GetType(OleDbCommand) Then
                    Dim strMessage As String = "指定された種別とコマンドの型が一致しません。" & _
                                               "(Jet *.mdb)"
                    Throw New ExceptionDbSelect(strMessage)
                End If

        End Select

        '------------------------------------------
        ' データアダプタオブジェクト返却
        '------------------------------------------
        Dim ret() As DbDataAdapter = Nothing

        Select Case enmKind
            Case DatabaseKind.SqlServer
                ReDim ret(0)
                ret(0) = mSql.GetDataAdapter(cmdCommand)
            Case DatabaseKind.MdbJet
                ReDim ret(0)
                ret(0) = mMdb(0).GetDataAdapter(cmdCommand)
            Case DatabaseKind.MdbJetDouble
                Select Case mOperateState
                    Case DatabaseOperateState.AliveMain
                        ReDim ret(0)
                        ret(0) = mMdb(0).GetDataAdapter(cmdCommand)
                    Case DatabaseOperateState.AliveSub
                        ReDim ret(0)
                        ret(0) = mMdb(1).GetDataAdapter(cmdCommand)
                    ' With both files live, the same command object backs both adapters.
                    Case Else
                        ReDim ret(1)
                        ret(0) = mMdb(0).GetDataAdapter(cmdCommand)
                        ret(1) = mMdb(1).GetDataAdapter(cmdCommand)
                End Select
        End Select

        Return ret
    End Function

    ''' <summary>データテーブルオブジェクト生成メソッド</summary>
    ''' <param name="strSql">SQL文字列</param>
    ''' <returns>データテーブルオブジェクト</returns>
    Public Function GetDataTable(ByRef strSql As String) As DataTable
        Return GetDataTable(mKind, strSql)
    End Function

    ''' <summary>データテーブルオブジェクト生成メソッド</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="strSql">SQL文字列</param>
    ''' <returns>データテーブルオブジェクト</returns>
    Public Function GetDataTable(ByRef enmKind As DatabaseKind, ByRef strSql As String) As DataTable
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return mSql.GetDataTable(strSql)
            Case DatabaseKind.MdbJet
                Return mMdb(0).GetDataTable(strSql)
            Case DatabaseKind.MdbJetDouble
                ' Reads go to one file only: the main file while alive, otherwise the sub
                ' file. Unlike GetDataAdapter, this never returns two results.
                If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                    Return mMdb(0).GetDataTable(strSql)
                Else
                    Return mMdb(1).GetDataTable(strSql)
                End If
        End Select
        ' An unknown kind gives Nothing instead of an empty table.
        Return Nothing
    End Function

    ''' <summary>データテーブルオブジェクト生成メソッド</summary>
    ''' <param name="cmdCommand">データコマンドオブジェクト</param>
    ''' <returns>データテーブルオブジェクト</returns>
    Public Function GetDataTable(ByRef cmdCommand As DbCommand) As DataTable
        Return GetDataTable(mKind, cmdCommand)
    End Function

    ''' <summary>データテーブルオブジェクト生成メソッド</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="cmdCommand">データコマンドオブジェクト</param>
    ''' <returns>データテーブルオブジェクト</returns>
    Public Function GetDataTable(ByRef enmKind As DatabaseKind, ByRef cmdCommand As DbCommand) As DataTable

        '------------------------------------------
        ' データコマンドオブジェクトチェック
        ' タイプの型はデータベース種別と一致させる
        '------------------------------------------
        Select Case enmKind
            Case DatabaseKind.SqlServer
                If cmdCommand.GetType IsNot GetType(SqlCommand) Then
                    Dim strMessage As String = "指定された種別とコマンドの型が一致しません。" & _
                                               "(SqlServer)"
                    Throw New ExceptionDbSelect(strMessage)
                End If

            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                If cmdCommand.GetType IsNot GetType(OleDbCommand) Then
                    Dim strMessage As String = "指定された種別とコマンドの型が一致しません。" & _
                                               "(Jet *.mdb)"
                    Throw New ExceptionDbSelect(strMessage)
                End If

        End Select

        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return mSql.GetDataTable(cmdCommand)
            Case DatabaseKind.MdbJet
                Return mMdb(0).GetDataTable(cmdCommand)
            Case DatabaseKind.MdbJetDouble
                If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                    Return mMdb(0).GetDataTable(cmdCommand)
                Else
                    Return mMdb(1).GetDataTable(cmdCommand)
                End If
        End Select
        Return Nothing
    End Function

    ''' <summary>SQL文リテラル取得関数(時刻型)</summary>
    ''' <param name="datDate">DATETIME</param>
    ''' <returns>DATETIME文字列</returns>
    Public Function GetSqlDateTimeValue(ByRef datDate As DateTime) As String
        ' Jet kinds get the # form. Every other kind, None included, gets the SQL Server form.
        Select Case Kind
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Return GetSqlDateTimeValue(datDate, False)
            Case Else
                Return GetSqlDateTimeValue(datDate, True)
        End Select
    End Function

    ''' <summary>SQL文リテラル取得関数(時刻型)</summary>
    ''' <param name="datDate">DATETIME</param>
    ''' <param name="isSqlServer">Sql Serverの場合にTrueを </param>
    ''' <returns>DATETIME文字列</returns>
    Public Function GetSqlDateTimeValue( _
         ByRef datDate As DateTime, _
         ByRef isSqlServer As Boolean) As String

        '------------------------------------------
        ' 最小値判定
        '------------------------------------------
        If datDate = DateTime.MinValue Then
            ' DateTime.MinValue acts as the "no value" marker and becomes the unquoted SQL
            ' NULL.
            Return "NULL"
        End If

        '------------------------------------------
        ' データベース種別ごとの状態チェック
        ' フォーマット作成
        '------------------------------------------
        If isSqlServer Then
            ' SQL Server gets a quoted string with milliseconds, in the form 'yyyy/MM/dd
            ' HH:mm:ss.fff'. Jet gets #yyyy/MM/dd HH:mm:ss# without milliseconds.
            Return "'" & AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd HH:mm:ss.fff") & "'"
        Else
            Return "#" & AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd HH:mm:ss") & "#"
        End If

    End Function

    ''' <summary>SQL文リテラル取得関数(日付型)</summary>
    ''' <param name="datDate">DATETIME</param>
    ''' <returns>DATETIME文字列</returns>
    Public Function GetSqlTimeValue(ByRef datDate As DateTime) As String
        Return GetSqlTimeValue(datDate, False)
    End Function

    ''' <summary>SQL文リテラル取得関数(日付型)</summary>
    ''' <param name="datDate">DATETIME</param>
    ''' <param name="isOnlyTime">時刻部分のみ取得する場合Trueを設定</param>
    ''' <returns>DATETIME文字列</returns>
    Public Function GetSqlTimeValue( _
         ByRef datDate As DateTime, _
         ByRef isOnlyTime As Boolean) As String

        Dim strValue As String

        '------------------------------------------
        ' 最小値判定
        '------------------------------------------
        If datDate = DateTime.MinValue Then
            Return "NULL"
        End If

        '------------------------------------------
        ' データベース種別ごとの状態チェック
        ' フォーマット作成
        '------------------------------------------
        If isOnlyTime Then
            strValue = AppGlobal.Format.ToGG(datDate, "HH:mm:ss")
        Else
            strValue = AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd HH:mm:ss")
        End If
        ' The delimiter follows the current Kind, not a parameter. With isOnlyTime True, only
        ' HH:mm:ss is placed between the delimiters.
        Select Case Kind
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Return "#" & strValue & "#"
            Case Else
                Return "'" & strValue & "'"
        End Select

    End Function

    ''' <summary>SQL文リテラル取得関数(日付型)</summary>
    ''' <param name="datDate">DATETIME</param>
    ''' <returns>DATETIME文字列</returns>
    Public Function GetSqlDayValue(ByRef datDate As DateTime) As String
        Return GetSqlDayValue(datDate, True)
    End Function

    ''' <summary>SQL文リテラル取得関数(日付型)</summary>
    ''' <param name="datDate">DATETIME</param>
    ''' <param name="bolMinValueNull">MinValue = Nullフラグ(True:MinValueは"Null"とする)</param>
    ''' <returns>DATETIME文字列</returns>
    Public Function GetSqlDayValue( _
         ByRef datDate As DateTime, _
         ByRef bolMinValueNull As Boolean) As String
        Dim strValue As String

        '------------------------------------------
        ' 最小値判定
        '------------------------------------------
        If datDate = DateTime.MinValue And bolMinValueNull Then
            Return "NULL"
        End If

        '------------------------------------------
        ' フォーマット作成
        '------------------------------------------
        strValue = AppGlobal.Format.ToGG(datDate, "yyyy/MM/dd")
        Select Case Kind
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Return "#" & strValue & "#"
            Case Else
                Return "'" & strValue & "'"
        End Select

    End Function

    ''' <summary>サーバーの現在時刻を取得する</summary>
    ''' <returns>現在時刻を配置した文字列</returns>
    Public Function GetServerNowSql() As String
        Return GetServerNowSql(mKind)
    End Function

    ''' <summary>サーバーの現在時刻を取得する</summary>
    ''' <param name="enmKind">データベース種類</param>
    ''' <returns>現在時刻を配置した文字列</returns>
    Public Function GetServerNowSql(ByRef enmKind As DatabaseKind) As String
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ' SQL Server uses the server's clock at execution time.
                Return "(" & SQL_SERVER_NOW & ")"
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                ' Jet has no server, so the clock of this machine is used, fixed at the moment
                ' the string is built.
                Return "(#" & AppGlobal.Format.ToGG(Date.Now, "yyyy/MM/dd HH:mm:ss") & "#)"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' サーバーの現在日付を取得する
    ''' </summary>
    ''' <returns>現在日付を配置した文字列</returns>
    Public Function GetServerDateSql() As String
        Return GetServerDateSql(mKind)
    End Function

    ''' <summary>
    ''' サーバーの現在日付を取得する
    ''' </summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <returns>現在日付を配置した文字列</returns>
    Public Function GetServerDateSql(ByRef enmKind As DatabaseKind) As String
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ' GETDATE() goes through nvarchar style 111 (yyyy/mm/dd) and back. This drops
                ' the time, leaving midnight of the current server date.
                Return "(" + SQL_SERVER_DATE + ")"
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Return "(#" & AppGlobal.Format.ToGG(Date.Now, "yyyy/MM/dd") & "#)"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' 指定された列の値を大文字に変換して返す関数を返す
    ''' </summary>
    ''' <param name="strItem">大文字変換する列名</param>
    ''' <returns></returns>
    Public Function GetUpperSql(ByRef strItem As String) As String
        Return GetUpperSql(strItem, mKind)
    End Function

    ''' <summary>
    ''' 指定された列の値を大文字に変換して返す関数を返す
    ''' </summary>
    ''' <param name="strItem">大文字変換する列名</param>
    ''' <param name="enmKind">データベース種別</param>
    ''' <returns></returns>
    Public Function GetUpperSql(ByRef strItem As String, ByRef enmKind As DatabaseKind) As String
        ' An unknown kind gives an empty string, which leaves an empty expression in any SQL
        ' built from it.
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Return "(Upper(" & strItem & "))"
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                ' In Jet SQL, StrConv with conversion 1 converts to upper case.
                Return "(StrConv(" & strItem & ",1))"
            Case Else
                Return String.Empty
        End Select
    End Function

#End Region
    ''' <summary>Coalesce文を生成する</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="cols">列名変数の配列</param>
    ''' <returns>Coalesce文の文字列</returns>
    ''' <remarks>SQL Serverの場合、Coalesce関数の文字列を返す</remarks>
    Public Function QueryCoalesce(enmKind As DatabaseKind, ParamArray cols() As String) As String
        ' For Jet, the value is built with Switch instead of COALESCE. An empty string also
        ' counts as missing there, whereas COALESCE only skips NULL. For cols a, b, c the
        ' result is "Switch(Not IsNull(a) And a <> '', a, Not IsNull(b) And b <> '', b, 1 = 1,
        ' c)".
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ' Column expressions are joined as given. Callers must pass valid SQL, because
                ' nothing is quoted here.
                Return "COALESCE" & "(" & String.Join(", ", cols) & ")"
            Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                Dim strResult As String
                Dim iEnd As Integer = cols.Length - 1
                strResult = "Switch("
                For i As Integer = 0 To iEnd - 1
                    strResult += "Not IsNull(" + cols(i) + ") " + _
                                 "And " + cols(i) + " <> '', " + _
                                 cols(i) + ", "
                Next
                ' The last column is returned unconditionally through 1 = 1, even when it is
                ' NULL or empty. With a single column the loop is skipped and the result is
                ' "Switch(1 = 1, a)". With no columns, cols(iEnd) is cols(-1), which throws.
                strResult += "1 = 1, " + cols(iEnd) + ")"
                Return strResult
            Case Else
                Return "COALESCE" & "(" & String.Join(", ", cols) & ")"
        End Select
    End Function

    ''' <summary>Coalesce文を生成する</summary>
    ''' <param name="cols">列名変数の配列</param>
    ''' <returns>Coalesce文の文字列</returns>
    Public Function QueryCoalesce(ParamArray cols() As String) As String
        Return QueryCoalesce(Me.Kind, cols)
    End Function

    ''' <summary>テーブルに対象の列が存在するかどうかを返す</summary>
    ''' <param name="strTableName">対象のテーブル名</param>
    ''' <param name="strColName">対象の列名</param>
    ''' <returns>列が存在する場合にTrue、存在しない場合にFalseを返す。</returns>
    Public Function HasColumn(ByRef strTableName As String, ByRef strColName As String) As Boolean
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Dim result() As Boolean = HasColumn(enmKind, strTableName, New String() {strColName})
        If result Is Nothing Then
            Return False
        Else
            Return result(0)
        End If
    End Function

    ''' <summary>テーブルに対象の列が存在するかどうかを返す</summary>
    ''' <param name="strTableName">対象のテーブル名</param>
    ''' <param name="strColNames">対象の列の配列</param>
    ''' <returns>列が存在する場合にTrue、存在しない場合にFalseを返す。</returns>
    Public Function HasColumn(ByRef strTableName As String, ByRef strColNames() As String) As Boolean()
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return HasColumn(enmKind, strTableName, strColNames)
    End Function

    ''' <summary>指定されたテーブルに対象の列が存在するかどうかを返す</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="strTableName">対象のテーブル名</param>
    ''' <param name="strColNames">対象の列名</param>
    ''' <returns>列が存在する場合は、列の配列の要素順にTrue、存在しない場合はFalseを返す。
    ''' 確認中にエラーが発生した場合はEXCEPTIONをthrowする。</returns>
    Public Function HasColumn(ByRef enmKind As DatabaseKind, _
                              ByRef strTableName As String, _
                              ByRef strColNames() As String) As Boolean()

        '------------------------------------------
        ' パラメータチェック
        '------------------------------------------
        If strColNames Is Nothing Then
            ' Column and table names are checked before any query is run. Each failure throws
            ' ExceptionCommon.
            Dim strMsg As String = "列名の指定が無効です。"
            Throw New ExceptionCommon(strMsg)
        End If

        If strColNames.Length < 1 Then
            Dim strMsg As String = "列名が指定されていません。"
            Throw New ExceptionCommon(strMsg)
        End If

        If String.IsNullOrEmpty(strTableName) Then
            Dim strMsg As String = "テーブル名が指定されていません。"
            Throw New ExceptionCommon(strMsg)
        End If

        '------------------------------------------
        ' 確認対象のテーブル・列を作成
        '------------------------------------------
        Dim bolResult(0 To strColNames.Length - 1) As Boolean
        Dim errException As MessageDialogErrorException = Nothing

        Dim strSql As String = Nothing
        Dim datTable As DataTable = Nothing
        Dim i As Integer

        Try

            ' TOP 1 reads at most one row, yet DataTable still gets every column, even when
            ' the table is empty. The table name is inserted unquoted, so it must already be a
            ' valid identifier.
            strSql = "SELECT TOP 1 * FROM " & strTableName & ";"
            datTable = GetDataTable(enmKind, strSql)
            For i = 0 To strColNames.Length - 1
                ' DataColumnCollection looks names up without regard to case when there is
                ' only one match, and returns Nothing when the column is absent.
                bolResult(i) = (datTable.Columns(strColNames(i)) IsNot Nothing)
            Next

        Catch ex As MessageDialogErrorException
            errException = ex

        Catch ex As Exception
            Dim strMsg As String = "列の確認中にエラーが発生しました。"
            errException = New ExceptionDbSelect(strMsg, ex, strSql)

        Finally
            If datTable IsNot Nothing Then
                datTable.Dispose()
                datTable = Nothing
            End If
        End Try

        If errException IsNot Nothing Then
            ' On failure the partial results are dropped and the exception is thrown, so
            ' callers never see a half-filled array.
            bolResult = Nothing
            Throw errException
        End If

        Return bolResult

    End Function

    ''' <summary>テーブルが存在するかどうか確認する</summary>
    ''' <param name="strTableName">対象テーブル名</param>
    ''' <returns>存在する場合にTrue、存在しない場合にFalseを返す</returns>
    Public Function HasTable(ByRef strTableName As String) As Boolean
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Dim result() As Boolean = HasTable(enmKind, New String() {strTableName})
        If result Is Nothing Then
            Return False
        Else
            Return result(0)
        End If
    End Function

    ''' <summary>指定されたデータベースにテーブルが存在するかどうか確認する。</summary>
    ''' <param name="strTableNames">確認するテーブル名</param>
    ''' <returns>テーブルが存在する場合、その要素がTrueの配列</returns>
    Public Function HasTable(ByRef strTableNames() As String) As Boolean()
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return HasTable(enmKind, strTableNames)
    End Function

    ''' <summary>指定されたデータベースにテーブルが存在するかどうか確認する。</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="strTableNames">確認するテーブル名</param>
    ''' <returns>テーブルが存在する場合、その要素がTrueの配列</returns>
    Public Function HasTable(ByRef enmKind As DatabaseKind, _
                             ByRef strTableNames() As String) As Boolean()
        Dim bolResult() As Boolean = Nothing
        Dim errException As MessageDialogErrorException

        errException = getDatabaseTableSchema(enmKind, strTableNames, Nothing, bolResult)

        If errException IsNot Nothing Then
            Throw errException
        End If

        Return bolResult

    End Function

    ''' <summary>テーブル名からスキーマ名を返す</summary>
    ''' <param name="strTableName">対象のテーブル名</param>
    ''' <returns>スキーマ名</returns>
    Public Function GetSchemaName(ByRef strTableName As String) As String

        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Dim strSchemaNames() As String = GetSchemaName(enmKind, New String() {strTableName})
        If strSchemaNames Is Nothing Then
            Return String.Empty
        Else
            Return strSchemaNames(0)
        End If

    End Function

    ''' <summary>現在の設定におけるスキーマ名配列を返す</summary>
    ''' <param name="strTableNames">テーブル名の配列</param>
    ''' <returns>スキーマ名の配列</returns>
    Public Function GetSchemaName(ByRef strTableNames() As String) As String()
        Dim enmKind As DatabaseKind = GetSettingDatabaseKind()
        Return GetSchemaName(enmKind, strTableNames)
    End Function

    ''' <summary>現在の設定におけるスキーマ名配列を返す</summary>
    ''' <param name="enmKind">データベース種別</param>
    ''' <param name="strTableNames">テーブル名の配列</param>
    ''' <returns>スキーマ名の配列</returns>
    Public Function GetSchemaName(ByRef enmKind As DatabaseKind, _
                                  ByRef strTableNames() As String) As String()

        Dim strSchemaNames() As String = Nothing
        Dim errException As MessageDialogErrorException = _
            getDatabaseTableSchema(enmKind, strTableNames, strSchemaNames, Nothing)

        If errException IsNot Nothing Then
            Throw errException
        Else
            Return strSchemaNames
        End If

    End Function

    ''' <summary>テーブルが参照できるかどうか確認する</summary>
    ''' <param name="strTable">対象テーブル名</param>
    ''' <returns>参照できる場合にTrue</returns>
    Public Function IsTable(ByVal strTable As String) As Boolean
        ' COUNT(*) makes the database resolve the table. Any failure, such as a missing table,
        ' missing rights or no connection, yields False rather than an exception.
        Dim strSql As String = "SELECT COUNT(*) FROM " & strTable
        Dim bolResult As Boolean = False
        Try
            GetDataTable(strSql)
            bolResult = True
        Catch ex As Exception
        End Try
        Return bolResult
    End Function

    ''' <summary>ビュー名を対応するSQLに置き換える</summary>
    ''' <param name="strTable">ビュー名</param>
    ''' <returns>対応するSQL文字列</returns>
    Public Function FromViewToSQL(ByVal strTable As String) As String
        Dim strResult As String = ""
        ' Only this one view name is mapped. Every other name gives an empty string, so
        ' callers must check for "".
        If strTable.Equals("速報集計時刻当日マスタ") Then
            strResult = "(SELECT * FROM 汎用マスタ WHERE ([ID]='TIM20')) As a"
        End If
        Return strResult
    End Function

#Region "接続設定関連"

    '------------------------------------------------------------
    ' コネクション生成
    ' Public Methods
    '------------------------------------------------------------
    Public Sub CreatConnection(Optional ByVal intMainSub As Integer = -1)
        ' An unset or unknown DbKind stops here, before any existing connection is destroyed.
        Dim kind As DatabaseKind = GetSettingDatabaseKind()
        If kind = DatabaseKind.None Then
            Dim strMsg As String = "使用するデータベースの種類が指定されていません。"
            Throw New ExceptionDbConnect(strMsg)
        End If
        ' mKind is set before delegating, so every later call without a kind argument uses
        ' this kind.
        mKind = kind
        CreatConnection(mKind, intMainSub)
    End Sub

    Public Sub CreatConnection( _
      ByRef enmKind As DatabaseKind, _
      Optional ByVal intMainSub As Integer = -1)
        ' Any connection of this kind is dropped first, so calling this twice does not leave
        ' the old one behind.
        DestroyConnection(enmKind)
        Select Case enmKind
            Case DatabaseKind.SqlServer
                Dim isMdbTmp As Boolean = False
                ' Asking for the sub connection while the sub-server kind is stored as MDB
                ' switches this object into Jet mode. mKind becomes MdbJet, slot 0 opens the
                ' sub-server MDB, and mIsSubServerMDB is set. From then on
                ' GetSettingDatabaseKind() reports MdbJet, and DestroyConnection(MdbJet) puts
                ' the object back to SqlServer on the main server.
                If intMainSub = DB_SUB Then
                    isMdbTmp = (GetSettingSubServerDbKind() = DatabaseKind.MdbJet)
                End If
                If isMdbTmp Then
                    mMainSub = DB_SUB
                    mKind = DatabaseKind.MdbJet
                    mMdb(0).CreatConnection(GetConnectionStringMdb(DB_MDB_SUBSERVER))
                    mIsSubServerMDB = True
                Else
                    mSql.CreatConnection(GetConnectionStringSql(intMainSub))
                    ' -1 leaves mMainSub as it is. GetConnectionStringSql(-1) has already
                    ' resolved -1 to the current mMainSub, so the connection and mMainSub stay
                    ' in step.
                    If intMainSub <> -1 Then
                        mMainSub = intMainSub
                    End If
                End If
            Case DatabaseKind.MdbJet
                mMdb(0).CreatConnection(GetConnectionStringMdb(DB_MAIN))
            Case DatabaseKind.MdbJetDouble
                ' Only files whose Alive bit is set get a connection. This agrees with
                ' IsCreated and OpenConnection.
                If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                    mMdb(0).CreatConnection(GetConnectionStringMdb(DB_MAIN))
                End If
                If (mOperateState And DatabaseOperateState.AliveSub) = DatabaseOperateState.AliveSub Then
                    mMdb(1).CreatConnection(GetConnectionStringMdb(DB_SUB))
                End If
        End Select
    End Sub

    Public Sub CreatConnectionSpecifiedSettings( _
      ByVal enmKind As DatabaseKind, _
      ByRef strServer As String, _
      ByVal intPort As Integer, _
      ByRef strDataBase As String, _
      ByRef bolLoginWindows As Boolean, _
      ByRef strUser As String, _
      ByRef strPassword As String)
        ' mKind is set even for Jet kinds, but only SqlServer gets a new connection here.
        ' Other kinds are left destroyed.
        mKind = enmKind
        DestroyConnection(enmKind)
        Select Case enmKind
            Case DatabaseKind.SqlServer
                ' A port of 0 or more is appended as "server,port", so "host" with 1433
                ' becomes "host,1433". Because strServer is ByRef, the caller's variable
                ' changes too. A negative port leaves the server name as it is.
                If intPort >= 0 Then
                    strServer = strServer + "," + intPort.ToString()
                End If
                mSql.CreatConnection( _
                  createSqlConnectionStringBuilder( _
                    strServer, strDataBase, bolLoginWindows, strUser, strPassword))
        End Select
    End Sub

    Public Function GetSettingDatabaseKind(Optional ByVal pSetting As Boolean = False) As DatabaseKind
        ' pSetting True reads the stored kind, ignoring the temporary sub-server MDB mode.
        If Not pSetting AndAlso mIsSubServerMDB Then
            Return DatabaseKind.MdbJet
        End If
        Dim strTmp As String
        strTmp = ConfigurationManager.AppSettings.Item(KEY_DB_KIND)
        If strTmp IsNot Nothing Then
            ' The stored value is compared without regard to case. Anything unrecognised gives
            ' None.
            strTmp = strTmp.ToUpper()
            If strTmp = VALUE_KIND_SQL Then
                Return DatabaseKind.SqlServer
            ElseIf strTmp = VALUE_KIND_JET Then
                Return DatabaseKind.MdbJet
            ElseIf strTmp = VALUE_KIND_JET_DOUBLE Then
                Return DatabaseKind.MdbJetDouble
            End If
        End If
        Return DatabaseKind.None
    End Function

    Public Sub SaveConnectionStringMdb( _
      ByRef intIndex As Integer, _
      ByRef strDataSourcePath As String, _
      ByRef strDbPassword As String)

        Dim con As OleDbConnectionStringBuilder
        con = createMdbConnectionStringBuilder(strDataSourcePath, strDbPassword)

        Dim appConfig As Configuration = Nothing
        Try
            appConfig = ConfigurationManager.OpenExeConfiguration( _
                          ConfigurationUserLevel.None)
        Catch ex As Exception
            Throw New ExceptionCommon(ex.Message, ex)
        End Try
        Dim key As String = KEY_CONNECT_JET
        ' Index 1 writes ConnectMdbSub and index 2 writes ConnectSubserverMdb. Every other
        ' index writes ConnectMdb.
        If intIndex = DB_SUB Then
            key = key + KEY_CONNECT_ADD_SUB
        End If
        If intIndex = DB_MDB_SUBSERVER Then
            key = KEY_CONNECT_SUBSERVER_JET
        End If
        ' Removing the entry first turns the Add into a replace of any entry with the same
        ' name.
        appConfig.ConnectionStrings.ConnectionStrings.Remove(key)
        Dim conStrSettings As New ConnectionStringSettings
        conStrSettings.Name = key
        conStrSettings.ProviderName = "System.Data.OleDb"
        conStrSettings.ConnectionString = con.ConnectionString
        appConfig.ConnectionStrings.ConnectionStrings.Add(conStrSettings)
        ' Only modified sections are written. RefreshSection makes the next
        ' ConfigurationManager read load the new value instead of the cached one.
        appConfig.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("connectionStrings")

    End Sub

    Public Sub SaveConnectionStringSql( _
      ByRef strServer As String, _
      ByRef strDataBase As String, _
      ByRef bolLoginWindows As Boolean, _
      ByRef strUser As String, _
      ByRef strPassword As String, _
      Optional ByVal intMainSub As Integer = DB_MAIN)

        '---------------------------------
        ' 共通
        '---------------------------------
        Dim key As String = KEY_CONNECT_SQL
        ' DB_SUB writes ConnectSqlSub. Every other value writes ConnectSql.
        If intMainSub = DB_SUB Then
            key = key + KEY_CONNECT_ADD_SUB
        End If
        Dim con As SqlConnectionStringBuilder
        con = createSqlConnectionStringBuilder(strServer, strDataBase, bolLoginWindows, strUser, strPassword)

        '---------------------------------
        ' App.Configファイル更新
        '---------------------------------
        Dim appConfig As Configuration = Nothing
        Try
            appConfig = ConfigurationManager.OpenExeConfiguration( _
                          ConfigurationUserLevel.None)
        Catch ex As Exception
            Throw New ExceptionCommon(ex.Message, ex)
        End Try
        appConfig.ConnectionStrings.ConnectionStrings.Remove(key)
        Dim conStrSettings As New ConnectionStringSettings
        conStrSettings.Name = key
        conStrSettings.ProviderName = "System.Data.SqlClient"
        conStrSettings.ConnectionString = con.ConnectionString
        appConfig.ConnectionStrings.ConnectionStrings.Add(conStrSettings)
        appConfig.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("connectionStrings")

    End Sub

    Public Sub SaveSettingDatabaseKind(ByRef enmKind As DatabaseKind)

        '---------------------------------
        ' ストリング値に変換
        '---------------------------------
        Dim strKind As String = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                strKind = VALUE_KIND_SQL
            Case DatabaseKind.MdbJet
                strKind = VALUE_KIND_JET
            Case DatabaseKind.MdbJetDouble
                strKind = VALUE_KIND_JET_DOUBLE
        End Select
        ' Kinds without a stored name are rejected before the config file is opened, so
        ' nothing is written.
        If strKind Is Nothing Then
            Dim strMsg As String = "使用できないデータベース種別が指定されています。"
            Throw New ExceptionCommon(strMsg)
        End If

        '---------------------------------
        ' App.Configファイル更新
        '---------------------------------
        Dim appConfig As Configuration = Nothing
        Try
            appConfig = ConfigurationManager.OpenExeConfiguration( _
                          ConfigurationUserLevel.None)
        Catch ex As Exception
            Throw New ExceptionCommon(ex.Message, ex)
        End Try
        appConfig.AppSettings.Settings.Remove(KEY_DB_KIND)
        appConfig.AppSettings.Settings.Add(KEY_DB_KIND, strKind)
        appConfig.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")

    End Sub

    Public Sub SaveSettingUseSubServer(pUse As Boolean)
        ' Either "USE" or an empty string is stored. GetSettingUseSubServer treats anything
        ' but "USE" as off.
        SaveAppSettings(KEY_USE_SUBSERVER, IIf(pUse, VALUE_USE_SUBSERVER, "").ToString)
    End Sub

    Public Sub SaveSettingSubConnectingShowing(pShowing As String)
        SaveAppSettings(KEY_SUB_CONNECTING_SHOWING, pShowing)
    End Sub

    Public Sub SaveSettingSwitchingSubPWD(pPWD As String)
        SaveAppSettings(KEY_SWITCHING_SUB_PWD, pPWD)
    End Sub

    Public Sub SaveSettingMainMdbSavePath(pPath As String)
        SaveAppSettings(KEY_MAIN_MDB_SAVE_PATH, pPath)
    End Sub

    Public Sub SaveSettingSubServerDbKind(pSubServerDbKind As DatabaseKind)
        ' Only SqlServer and MdbJet have a stored value. For any other kind, Nothing is passed
        ' as the value.
        Dim strKindForAppConfig As String = Nothing
        Select Case pSubServerDbKind
            Case DatabaseKind.SqlServer
                strKindForAppConfig = VALUE_KIND_SQL
            Case DatabaseKind.MdbJet
                strKindForAppConfig = VALUE_KIND_JET
        End Select
        SaveAppSettings(KEY_SUBSERVER_DB_KIND, strKindForAppConfig)
    End Sub

    Public Function GetSettingUseSubServer() As Boolean
        ' A missing key is read as "". The comparison ignores case, so "use" also counts as
        ' on.
        Return (IIf(IsNothing(ConfigurationManager.AppSettings.Item(KEY_USE_SUBSERVER)), "", ConfigurationManager.AppSettings.Item(KEY_USE_SUBSERVER)).ToString.ToUpper = VALUE_USE_SUBSERVER)
    End Function

    Public Function GetSettingSubConnectingShowing() As String
        Return IIf(IsNothing(ConfigurationManager.AppSettings.Item(KEY_SUB_CONNECTING_SHOWING)), "", ConfigurationManager.AppSettings.Item(KEY_SUB_CONNECTING_SHOWING)).ToString
    End Function

    Public Function GetSettingSwitchingSubPWD() As String
        Return IIf(IsNothing(ConfigurationManager.AppSettings.Item(KEY_SWITCHING_SUB_PWD)), "", ConfigurationManager.AppSettings.Item(KEY_SWITCHING_SUB_PWD)).ToString
    End Function

    Public Function GetSettingServerName() As String
        Dim result As String = ""
        ' Leading backslashes and any instance name are removed, leaving the host to ping. For
        ' example, "\\host\INST" and "host\INST" both give "host".
        Dim s As String = Me.GetConnectionStringSql(DB_MAIN).DataSource
        s = s.TrimStart("\"c)
        Dim idx As Integer = s.IndexOf("\")
        If idx < 0 Then
            result = s
        Else
            result = s.Substring(0, idx)
        End If
        Return result
    End Function

    Public Function GetSettingMainMdbSavePath() As String
        Return IIf(IsNothing(ConfigurationManager.AppSettings.Item(KEY_MAIN_MDB_SAVE_PATH)), "", ConfigurationManager.AppSettings.Item(KEY_MAIN_MDB_SAVE_PATH)).ToString
    End Function

    Public Function GetSettingSubServerDbKind() As DatabaseKind
        Dim str As String = ConfigurationManager.AppSettings.Item(KEY_SUBSERVER_DB_KIND)
        Dim result As DatabaseKind = DatabaseKind.None
        If str IsNot Nothing Then
            Dim tmp As String
            tmp = str.ToUpper
            If tmp = VALUE_KIND_SQL Then
                result = DatabaseKind.SqlServer
            ElseIf tmp = VALUE_KIND_JET Then
                result = DatabaseKind.MdbJet
            End If
        End If
        Return result
    End Function

    Public Function GetConnectionStringSql(Optional ByVal intMainSub As Integer = -1) As SqlConnectionStringBuilder
        ' -1 means the current target (main or sub) of this object.
        If intMainSub = -1 Then
            intMainSub = mMainSub
        End If
        Dim key As String = KEY_CONNECT_SQL
        If intMainSub = DB_SUB Then
            key = key + KEY_CONNECT_ADD_SUB
        End If
        Dim setting As ConnectionStringSettings
        setting = ConfigurationManager.ConnectionStrings.Item(key)
        If setting IsNot Nothing Then
            Return New SqlConnectionStringBuilder(setting.ConnectionString)
        End If
        ' A missing key gives an empty builder, not an exception.
        Return New SqlConnectionStringBuilder
    End Function

    Public Function GetConnectionStringMdb(ByRef intIndex As Integer, Optional ByVal pSetting As Boolean = False) As OleDbConnectionStringBuilder
        ' Key mapping: index 0 uses ConnectMdb, 1 uses ConnectMdbSub, 2 uses
        ' ConnectSubserverMdb. Any other index falls back to ConnectMdb.
        Dim key As String = KEY_CONNECT_JET
        If intIndex = DB_SUB Then
            key = key + KEY_CONNECT_ADD_SUB
        End If
        ' In sub-server MDB mode, index 0 is read from the sub-server key unless pSetting is
        ' True. Pass pSetting True to read or edit the stored main MDB entry itself.
        If intIndex = DB_MDB_SUBSERVER OrElse (Not pSetting AndAlso mIsSubServerMDB AndAlso intIndex = DB_MAIN) Then
            key = KEY_CONNECT_SUBSERVER_JET
        End If
        Dim setting As ConnectionStringSettings
        setting = ConfigurationManager.ConnectionStrings.Item(key)
        If setting IsNot Nothing Then
            ' A non-empty MainMdbHddPath replaces the file path for index 0 and 2, but only
            ' when pSetting is False. Index 1 always keeps the path stored in the config.
            If MainMdbHddPath <> "" AndAlso intIndex <> DB_SUB AndAlso Not pSetting Then
                Dim Builder As New OleDbConnectionStringBuilder(setting.ConnectionString)
                Builder.DataSource = MainMdbHddPath
                Return Builder
            Else
                Return New OleDbConnectionStringBuilder(setting.ConnectionString)
            End If
        End If
        ' A missing key yields an empty builder, not an exception. Opening it fails later, in
        ' the connection layer.
        Return New OleDbConnectionStringBuilder
    End Function

    Friend Function GetMdbPassword(ByRef bldBuilder As OleDbConnectionStringBuilder) As String
        Return DatabaseOperateJet.GetPassword(bldBuilder)
    End Function

    Public Sub SaveAppSettings(ByVal pKey As String, ByVal pValue As String)
        Dim cnfg As Configuration = Nothing
        Try
            cnfg = ConfigurationManager.OpenExeConfiguration( _
                          ConfigurationUserLevel.None)
        Catch ex As Exception
            Throw New ExceptionCommon(ex.Message, ex)
        End Try
        cnfg.AppSettings.Settings.Remove(pKey)
        cnfg.AppSettings.Settings.Add(pKey, pValue)
        cnfg.Save(ConfigurationSaveMode.Modified)
        ConfigurationManager.RefreshSection("appSettings")
    End Sub

    ''' <summary>
    ''' A missing key gives True with pValue Nothing. False is returned only when reading the
    ''' settings throws.
    ''' </summary>
    Public Function GetAppSettings(ByVal pKey As String, ByRef pValue As String) As Boolean
        Try
            pValue = ConfigurationManager.AppSettings(pKey)
        Catch ex As Exception
            pValue = ""
            GetAppSettings = False
            Exit Function
        End Try
        Return True
    End Function

#End Region

#Region "Private methods"
    ''' <summary>SqlClient用ConnectionStringBuilderを作成</summary>
    ''' <param name="strServer">サーバー名</param>
    ''' <param name="strDataBase">データベース名</param>
    ''' <param name="bolLoginWindows">WindowsNT統合セキュリティを使用する場合、
    ''' Trueを設定</param>
    ''' <param name="strUser">ユーザーID</param>
    ''' <param name="strPassword">パスワード</param>
    ''' <returns>ConnectionStringBuilderオブジェクト</returns>
    Private Function createSqlConnectionStringBuilder( _
      ByRef strServer As String, _
      ByRef strDataBase As String, _
      ByRef bolLoginWindows As Boolean, _
      ByRef strUser As String, _
      ByRef strPassword As String) As SqlConnectionStringBuilder

        '------------------------------------
        '変数宣言
        '------------------------------------
        Dim bldBuilder As New SqlConnectionStringBuilder

        '------------------------------------
        ' パラメータ設定
        '------------------------------------
        bldBuilder.DataSource = strServer
        bldBuilder.InitialCatalog = strDataBase
        bldBuilder.IntegratedSecurity = bolLoginWindows
        ' The user ID and password are set even when integrated security is on.
        bldBuilder.UserID = strUser
        bldBuilder.Password = strPassword
        ' PersistSecurityInfo False keeps the password out of the connection's
        ' ConnectionString once it is open.
        bldBuilder.PersistSecurityInfo = False

        ' プール
        bldBuilder.Pooling = True

        Return bldBuilder
    End Function

    ''' <summary>OleDb用ConnectionStringBuilderを作成</summary>
    ''' <param name="strDataSourcePath">mdbファイルの場所</param>
    ''' <param name="strDbPassword">mdbのパスワード</param>
    ''' <returns>ConnectionStringBuilderオブジェクト</returns>
    Private Function createMdbConnectionStringBuilder( _
      ByRef strDataSourcePath As String, _
      ByRef strDbPassword As String) As OleDbConnectionStringBuilder

        '------------------------------------
        '変数宣言
        '------------------------------------
        Dim bldBuilder As New OleDbConnectionStringBuilder

        '------------------------------------
        ' パラメータ設定
        '------------------------------------
        bldBuilder.DataSource = strDataSourcePath
        ' The password key is added only when a password is given. An empty password leaves it
        ' out completely.
        If Not String.IsNullOrEmpty(strDbPassword) Then
            bldBuilder.Add("Jet OLEDB:Database Password", strDbPassword)
        End If
        ' The Jet 4.0 OLE DB provider exists only for 32-bit processes.
        bldBuilder.Provider = "Microsoft.Jet.OLEDB.4.0"
        bldBuilder.PersistSecurityInfo = False

        Return bldBuilder

    End Function

    Private Function getDatabaseTableSchema(ByRef enmKind As DatabaseKind, _
                                            ByRef strTableNames() As String, _
                                            ByRef strSchemaNames() As String, _
                                            ByRef bolHasTables() As Boolean) As MessageDialogErrorException

        '------------------------------------------
        ' パラメータ妥当性確認
        '------------------------------------------
        Select Case enmKind
            Case DatabaseKind.SqlServer, _
                 DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
            Case Else
                Dim strMsg As String = "使用できないデータベース種別が指定されています。"
                Return New ExceptionDbConnect(strMsg)
        End Select
        If strTableNames Is Nothing Then
            Dim strMsg As String = "確認対象のテーブル名に無効な値が設定されています。"
            Return New ExceptionDbConnect(strMsg)
        End If
        If strTableNames.Length < 1 Then
            Dim strMsg As String = "確認対象のテーブル名が指定されていません。"
            Return New ExceptionDbConnect(strMsg)
        End If
        ' For MdbJetDouble, what counts as created depends on OperateState, matching how the
        ' connection is chosen below.
        If Not Me.IsCreated(enmKind) Then
            Dim strMsg As String = "接続が作成されていません。"
            Return New ExceptionDbConnect(strMsg)
        End If

        '------------------------------------------
        ' データベース接続用変数の取得
        '------------------------------------------
        Dim cnnTmp As DbConnection = Nothing
        Select Case enmKind
            Case DatabaseKind.SqlServer
                cnnTmp = mSql.Connection
            Case DatabaseKind.MdbJet
                cnnTmp = mMdb(0).Connection
            Case DatabaseKind.MdbJetDouble
                ' The schema is read from one file only: the main MDB when it is alive,
                ' otherwise the sub MDB.
                If (mOperateState And DatabaseOperateState.AliveMain) = DatabaseOperateState.AliveMain Then
                    cnnTmp = mMdb(0).Connection
                Else
                    cnnTmp = mMdb(1).Connection
                End If

        End Select

        '------------------------------------------
        ' テーブル名を配列化
        ' 結果配列を初期化する
        '------------------------------------------
        ReDim strSchemaNames(0 To strTableNames.Length - 1)
        ReDim bolHasTables(0 To strTableNames.Length - 1)

        Dim i As Integer
        ' Each requested name starts as not found with an empty schema. This is what a name
        ' gets if it is absent from the schema table.
        For i = 0 To strTableNames.Length - 1
            strSchemaNames(i) = String.Empty
            bolHasTables(i) = False
        Next

        '------------------------------------------
        ' データベースのテーブル一覧を取得する
        ' 戻り値のDataRow[]を作成
        ' 作成できたDataRow[]をスキャンして情報取得
        '------------------------------------------
        Dim errException As MessageDialogErrorException = Nothing

        Dim bolDbConnected As Boolean = False
        ' A connection is opened only when it is not already open, and bolDbConnected records
        ' this. That way, the close at the end touches only what this method opened.
        If cnnTmp.State <> ConnectionState.Open Then
            Try
                OpenConnection(enmKind, False)
                bolDbConnected = True
            Catch ex As MessageDialogErrorException
                errException = ex
            End Try
        End If

        If errException Is Nothing Then

            Dim tblTables As DataTable = Nothing
            Dim strFilter As String
            Dim datRows() As DataRow
            Dim vntEntry As Object

            Try
                ' GetSchema("Tables") returns one row per table, with TABLE_NAME and
                ' TABLE_SCHEMA columns. For Jet, TABLE_SCHEMA is DBNull, so the schema name
                ' stays empty.
                tblTables = cnnTmp.GetSchema("Tables")

                For i = 0 To strTableNames.Length - 1

                    ' Single quotes are doubled for the DataTable.Select filter syntax. For
                    ' example, a'b becomes [TABLE_NAME]='a''b'.
                    strFilter = "[TABLE_NAME]='" & _
                            strTableNames(i).Replace("'", "''") & "'"
                    ' DataTable.Select compares strings without regard to case unless
                    ' CaseSensitive is set on the table, so table names match regardless of
                    ' case.
                    datRows = tblTables.Select(strFilter)

                    bolHasTables(i) = (datRows.Length > 0)
                    If bolHasTables(i) Then

                        vntEntry = datRows(0)("TABLE_SCHEMA")
                        If Not IsDBNull(vntEntry) Then
                            strSchemaNames(i) = CType(vntEntry, String)
                        End If
                    End If
                Next

            Catch ex As Exception
                Dim strMsgHeader As String = "データベースの情報を取得中にエラーが発生しました。"

                Select Case enmKind
                    Case DatabaseKind.SqlServer
                        strMsgHeader &= "(SqlServer)"
                    Case DatabaseKind.MdbJet, DatabaseKind.MdbJetDouble
                        strMsgHeader &= "(Jet *.mdb)"
                End Select

                Dim strMsgReportBody As String = strMsgHeader & vbCrLf & _
                                       ex.Message
                errException = New ExceptionDbSelect(strMsgReportBody, ex)
            Finally
                If tblTables IsNot Nothing Then
                    tblTables.Dispose()
                End If
                tblTables = Nothing
            End Try

        End If

        '------------------------------------------
        ' 接続解除
        '------------------------------------------
        If bolDbConnected Then
            Try
                CloseConnection(enmKind, False)
            Catch ex As MessageDialogErrorException
                ' The first error is kept. A close failure is reported only if the lookup
                ' itself succeeded.
                If errException Is Nothing Then
                    errException = ex
                End If
            End Try
        End If 'If bolDbConnected Then

        '------------------------------------------
        ' 終了処理
        '------------------------------------------
        Return errException
    End Function

#End Region

#Region "設定関連"
    '------------------------------------------------------------
    ' DB接続規定値設定済み判定
    '------------------------------------------------------------
    ' Args    :
    ' Return  :(Boolean ) 判定結果
    '------------------------------------------------------------
    Public Function IsSetting() As Boolean
        ' Only the presence of a non-empty DbKind is checked here. An unknown value still
        ' counts as set, and GetSettingDatabaseKind then returns None.
        Return _
          ConfigurationManager.AppSettings.Item(KEY_DB_KIND) _
            IsNot Nothing AndAlso _
          ConfigurationManager.AppSettings.Item(KEY_DB_KIND) _
            .Length > 0
    End Function

    ''' <summary>
    ''' Pings the specified p host.
    ''' </summary>
    ''' <param name="pHost">The p host.</param>
    ''' <returns>Boolean.</returns>
    Public Function Ping(ByVal pHost As String, ByRef pEx As Exception) As Boolean
        Dim result As Boolean = False
        Dim p As System.Net.NetworkInformation.Ping = _
            New System.Net.NetworkInformation.Ping
        Dim reply As System.Net.NetworkInformation.PingReply = Nothing
        Try
            ' Wait at most 3000 ms for a reply. An exception, for example when the host name
            ' cannot be resolved, is returned through pEx and counts as unreachable. Callers
            ' passing Nothing discard it.
            reply = p.Send(pHost, 3000)
            If reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
                result = True
            End If
        Catch ex As Exception
            pEx = ex
        End Try
        If IsNothing(reply) Then
        ElseIf reply.Status = System.Net.NetworkInformation.IPStatus.Success Then
            result = True
        End If
        p.Dispose()
        Return result
    End Function

    ''' <summary>回線の切断を判断する</summary>
    ''' <param name="pException">判断した元の例外</param>
    ''' <returns>これが回線の切断と判断する場合にTrue</returns>
    ''' <remarks></remarks>
    Public Function IsDisconnected(ByRef pException As Exception) As Boolean
        Dim result As Boolean = False
        ' Only a SQL Server connection to the main server, with the sub server enabled, is
        ' ever judged disconnected. Otherwise the result is always False, so no switch to the
        ' sub server is offered.
        If Me.Kind = DatabaseKind.SqlServer AndAlso _
           Me.MainSub = DB_MAIN AndAlso _
           Me.GetSettingUseSubServer AndAlso _
           Not IsNothing(pException) Then
            ' The innermost exception is tested. This means a SqlException wrapped in another
            ' exception still counts.
            Dim ex As Exception = pException.GetBaseException
            ' The type is matched by its name only.
            If ex.GetType.Name = "SqlException" Then
                Dim Mes As String = ex.Message
                ' Matching is done on the Japanese SqlClient message text. With messages in
                ' another language, neither branch matches and the result is False.
                If Mes.Contains("トランスポート レベルのエラー") Then
                    ' SQLサーバーへの仮想回線を張る際にキューに空きが無く、
                    ' CAP-Dが仮想回線を張れない状態で、一定時間が経つと発生する例外
                    result = True
                ElseIf Mes.Contains("タイムアウトに達しました") Then
                    ' 回線切断でSQLサーバーに繋がらない場合に発生する例外
                    ' PingしてもPing ErrorUnreachableの時、OffLineと判断する
                    If Not Me.Ping(Me.GetSettingServerName, Nothing) Then
                        result = True
                    End If
                End If
            End If
        End If
        Return result
    End Function

#End Region


End Class
