Imports System.Data.Common
Imports Mirenia

''' <summary>Database and the host-link records against the SQL Server stand-in.</summary>
Public Class DatabaseTests

    ''' <summary>
    ''' All tests share one Database through AppGlobal.DB. It is built and connected only on first
    ''' use, so a later test reuses the same connection settings and state.
    ''' </summary>
    Private Shared Function Db() As Database
        If AppGlobal.DB Is Nothing Then AppGlobal.DB = New Database
        If Not AppGlobal.DB.IsCreated Then AppGlobal.DB.CreatConnection(-1)
        Return AppGlobal.DB
    End Function

    <Fact>
    Public Sub Connection_ReadsTablesAndCommitsOrRollsBack()
        ResetHostLink()
        Dim objDb As Database = Db()
        Assert.Equal(DatabaseKind.SqlServer, objDb.Kind)
        Assert.Equal("明治", objDb.GetDataTable("SELECT * FROM 和暦マスタ ORDER BY c_key").Rows(0)("c_data"))
        ' The rollback pass runs first. The count check expects 0 after it and 1 after the commit
        ' pass, which holds only if no 'ZZ' row exists when the loop starts.
        For Each blnCommit As Boolean In {False, True}
            objDb.OpenConnection()
            Dim trans() As DbTransaction = objDb.GetDataTransaction(IsolationLevel.Serializable)
            Dim cmd() As DbCommand = objDb.GetDataCommand()
            cmd(0).Transaction = trans(0)
            cmd(0).CommandText = "INSERT INTO ホスト連携情報 (c_id, c_key, c_skey) VALUES ('ZZ', '1', '1')"
            ' ExecuteNonQuery reports one affected row for the single-row INSERT inside the open
            ' transaction.
            Assert.Equal(1, cmd(0).ExecuteNonQuery())
            If blnCommit Then trans(0).Commit() Else trans(0).Rollback()
            objDb.CloseConnection()
            ' The count is read after CloseConnection through a separate query, so it shows what
            ' the transaction left committed.
            Assert.Equal(If(blnCommit, 1, 0), Scalar("SELECT COUNT(*) FROM ホスト連携情報 WHERE c_id = 'ZZ'"))
        Next
        ' A query on a table that does not exist comes back as ExceptionDbSelect tagged DB_SELECT,
        ' not as the provider's own exception.
        Dim ex As ExceptionDbSelect = Assert.Throws(Of ExceptionDbSelect)(Function() objDb.GetDataTable("SELECT * FROM 無いテーブル"))
        Assert.Equal(ErrorActionKind.DB_SELECT, ex.ActionKind)
    End Sub

    <Fact>
    Public Sub Settings_ComeFromTheExesConfig()
        Dim objDb As Database = Db()
        Assert.True(objDb.IsSetting())
        Assert.Equal("127.0.0.1", objDb.GetConnectionStringSql(Database.DB_MAIN).DataSource)
        Assert.Equal("127.0.0.1", objDb.GetSettingServerName())
        Assert.True(objDb.Ping(objDb.GetSettingServerName(), Nothing))
        ' Without a configured sub-server no switch is possible, and IsDisconnected below answers
        ' False for any exception.
        Assert.False(objDb.CanChangeToSubServer)
    End Sub

    <Fact>
    Public Sub SqlTextHelpers_FollowTheKind()
        Dim objDb As Database = Db()
        Dim d As New DateTime(2019, 5, 1, 13, 4, 5, 6)
        ' With the default kind, a date becomes a quoted literal with milliseconds (13:04:05.006).
        ' With False it becomes a #-delimited literal without them. DateTime.MinValue becomes
        ' NULL.
        Assert.Equal("'2019/05/01 13:04:05.006'", objDb.GetSqlDateTimeValue(d))
        Assert.Equal("#2019/05/01 13:04:05#", objDb.GetSqlDateTimeValue(d, False))
        Assert.Equal("NULL", objDb.GetSqlDateTimeValue(DateTime.MinValue))
        Assert.Equal("'13:04:05'", objDb.GetSqlTimeValue(d, True))
        Assert.Equal("'2019/05/01'", objDb.GetSqlDayValue(d))
        Assert.Equal("(GETDATE())", objDb.GetServerNowSql())
        Assert.Equal("(Upper(c_id))", objDb.GetUpperSql("c_id"))
        ' Passing DatabaseKind.MdbJet overrides the connection's kind, giving the Jet spelling
        ' (StrConv(...,1)) instead of Upper.
        Assert.Equal("(StrConv(c_id,1))", objDb.GetUpperSql("c_id", DatabaseKind.MdbJet))
        Assert.Equal("COALESCE(a, b)", objDb.QueryCoalesce("a", "b"))
        Assert.Equal("Switch(Not IsNull(a) And a <> '', a, 1 = 1, b)", objDb.QueryCoalesce(DatabaseKind.MdbJet, "a", "b"))
        ' FromViewToSQL gives an empty string for a name it does not know as a view.
        Assert.Equal("", objDb.FromViewToSQL("x"))
    End Sub

    <Fact>
    Public Sub SchemaChecks_AnswerFromTheServer()
        Dim objDb As Database = Db()
        Assert.True(objDb.HasTable("ホスト連携情報"))
        ' The array overloads answer per name, in the order given.
        Assert.Equal({True, False}, objDb.HasTable({"和暦マスタ", "無いテーブル"}))
        Assert.Equal("dbo", objDb.GetSchemaName("和暦マスタ"))
        Assert.Equal({True, False}, objDb.HasColumn("和暦マスタ", {"c_wk", "c_none"}))
        Assert.True(objDb.IsTable("和暦マスタ"))
        Assert.False(objDb.IsTable("無いテーブル"))
        ' An empty table name is rejected with ExceptionCommon instead of returning False.
        Assert.Throws(Of ExceptionCommon)(Function() objDb.HasColumn("", {"c_wk"}))
    End Sub

    <Fact>
    Public Sub Disconnection_IsJudgedOnlyWithASubServer()
        Dim objDb As Database = Db()
        Assert.False(objDb.IsDisconnected(New Exception("x")))
        Dim ex As Exception = Nothing
        ' Names under .invalid never resolve, so Ping must give False.
        Assert.False(objDb.Ping("no-such-host.invalid", ex))
    End Sub

    <Fact>
    Public Sub HostLink_SavesPatternsAndLogsAndUpdatesConfirmation()
        ResetHostLink()
        Db()
        Dim objSettings As New Cホスト連携_異動データ自動取込設定
        Dim pattern As New Cホスト連携_異動データ自動取込設定.st異動データ自動取込設定 With {.異動データファイル名 = "a.txt", .異動データ監視フォルダ = "/tmp"}
        ' An empty pattern number asks データ登録 for the next one. The number it assigns is written
        ' back into pattern as five zero-padded digits: 00001, then 00002.
        Assert.True(objSettings.データ登録(pattern, ""))
        Assert.Equal("00001", pattern.設定パターン番号)
        pattern.設定パターン番号 = ""
        Assert.True(objSettings.データ登録(pattern, ""))
        Assert.Equal("00002", pattern.設定パターン番号)
        pattern.異動データファイル名 = "b.txt"
        ' With the number already set, データ登録 updates pattern 00002 instead of adding a third, so
        ' the search still finds two.
        Assert.True(objSettings.データ登録(pattern, ""))
        Assert.True(objSettings.データ検索())
        Assert.Equal(2, objSettings.データ件数)
        Assert.Equal("b.txt", objSettings.データ(0).異動データファイル名)
        ' The default property maps a processing-state value to its text.
        Assert.Equal("処理状態取込実行完了", objSettings(Cホスト連携_異動データ自動取込設定.取込処理状態.取込実行完了))
        ResetHostLink()   ' a search after the patterns are gone finds none
        Assert.True(objSettings.データ検索())
        Assert.Equal(0, objSettings.データ件数)

        Dim objLogs As New Cホスト連携_異動データ自動取込ログ
        Dim log As New Cホスト連携_異動データ自動取込ログ.st異動データ自動取込ログ With {.取込ファイル保存先 = "/tmp/x", .正常件数 = 5, .登録エラー件数 = 1, .自動取込開始日時 = New Date(2025, 1, 2, 3, 4, 5), .確認状態 = "0"}
        Assert.True(objLogs.データ登録(log))
        ' A log ID is fourteen zero-padded digits; the first one is 1.
        Assert.Equal("00000000000001", log.データID)
        ' The search range takes the whole of its start and end days, so a start time of 03:04:05
        ' on the 2nd is found.
        Assert.True(objLogs.データ検索(New Date(2025, 1, 2), New Date(2025, 1, 2)))
        Assert.Equal(5, objLogs(0).正常件数)
        log.確認状態 = "1"
        Assert.True(objLogs.ログ確認状態更新(New List(Of Cホスト連携_異動データ自動取込ログ.st異動データ自動取込ログ) From {log}))
        ' With only a start date of the 3rd, the log started on the 2nd falls outside.
        Assert.True(objLogs.データ検索(New Date(2025, 1, 3)))
        Assert.Equal(0, objLogs.データ件数)
        Assert.True(objLogs.データ検索())
        Assert.Equal("1", objLogs(0).確認状態)
        ' SqlString doubles embedded quotes, and True adds the N prefix for Unicode literals.
        ' SqlSpaceToNULL turns an empty string into NULL.
        Assert.Equal("'it''s'", objLogs.SqlString("it's"))
        Assert.Equal("N'a'", objLogs.SqlString("a", True))
        Assert.Equal("NULL", objLogs.SqlSpaceToNULL(""))
    End Sub

End Class
