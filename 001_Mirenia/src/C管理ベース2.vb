Public Class C管理ベース2
    Protected 処理内容 As String = ""                               'エラーの為
    Protected mstrエラー内容 As String                              'エラーの為
    Protected mobjTransaction() As System.Data.Common.DbTransaction = Nothing    'トランザクション
    Protected mobjCommand() As System.Data.Common.DbCommand = Nothing           'トランザクション

    Private mintSQL処理件数 As Integer

    Friend 発生例外 As System.Exception = Nothing
    Friend 実行SQL As String = ""

    Public ReadOnly Property エラー内容() As String
        Get
            Return (mstrエラー内容)
        End Get
    End Property

    'コンストラクタ
    Sub New()
    End Sub

    ''' <summary>
    ''' Opens the connection and starts serializable transactions. Each command is bound to the
    ''' transaction at the same index, so objCommand needs at least as many entries as
    ''' objTransaction.
    ''' </summary>
    Protected Sub BeginTransEx(ByRef objTransaction() As System.Data.Common.DbTransaction, ByRef objCommand() As System.Data.Common.DbCommand)

        処理内容 = "ＤＢ接続の開始"
        AppGlobal.DB.OpenConnection(False)

        処理内容 = "トランザクションの設定"

        objTransaction = AppGlobal.DB.GetDataTransaction(System.Data.IsolationLevel.Serializable)
        objCommand = AppGlobal.DB.GetDataCommand()
        For intInd As Integer = 0 To objTransaction.Length - 1
            objCommand(intInd).Transaction = objTransaction(intInd)
        Next

    End Sub

    ''' <summary>
    ''' Commits or rolls back every transaction. Afterwards the connection is always closed and both
    ''' arrays are disposed and set to Nothing, even after a failure. Returns False if any commit or
    ''' rollback threw. Entries after the failing one are skipped by the loop.
    ''' </summary>
    Protected Function EndTransEx(ByVal blnCommit As Boolean, ByRef objTransaction() As System.Data.Common.DbTransaction, _
                             ByRef objCommand() As System.Data.Common.DbCommand) As Boolean

        Dim blnReturn As Boolean = False        '関数の戻り値
        Dim intLoop1 As Integer                 'ループ用
        Dim excExcept As Exception = Nothing    '例外

        Try

            If Not (objTransaction Is Nothing) Then
                For intLoop1 = 0 To objTransaction.Length - 1
                    If (blnCommit) Then
                        objTransaction(intLoop1).Commit()
                    Else
                        objTransaction(intLoop1).Rollback()
                    End If
                Next
            End If

            blnReturn = True

        Catch ex As Exception

            ' An exception recorded earlier is kept, so the first cause is the one reported.
            If (発生例外 Is Nothing) Then 発生例外 = ex
            mstrエラー内容 = "トランザクションの終了でエラーが発生しました。"

        End Try

        処理内容 = "ＤＢ接続の終了"
        If (AppGlobal.DB.IsOpened()) Then AppGlobal.DB.CloseConnection(False)

        If Not (objCommand Is Nothing) Then
            For intLoop1 = 0 To objCommand.Length - 1
                objCommand(intLoop1).Dispose()
                objCommand(intLoop1) = Nothing
            Next
            objCommand = Nothing
        End If

        If Not (objTransaction Is Nothing) Then
            For intLoop1 = 0 To objTransaction.Length - 1
                objTransaction(intLoop1).Dispose()
                objTransaction(intLoop1) = Nothing
            Next
            objTransaction = Nothing
        End If

        Return (blnReturn)

    End Function

    'SQL文実行
    Protected Function SQL実行EX(ByRef objCommand As System.Data.Common.DbCommand, ByVal strSql As String, Optional ByVal intCommandTimeout As Integer = 30) As Integer

        Dim intReturn As Integer = 0    '関数の戻り値
        実行SQL = strSql
        発生例外 = Nothing
        ' 実行SQL is cleared only after success. If the statement throws, it keeps the failing SQL
        ' for error reporting. The timeout is in seconds. The return value is the affected row
        ' count.
        With objCommand
            .CommandText = strSql
            .CommandTimeout = intCommandTimeout
            intReturn = objCommand.ExecuteNonQuery
        End With
        実行SQL = ""

        Return (intReturn)

    End Function

    'データの抽出
    Protected Sub データ抽出EX(ByVal strSql As String, ByRef objDataTable As DataTable)

        実行SQL = strSql
        発生例外 = Nothing
        ' Uses AppGlobal.DB directly rather than a passed command. 実行SQL also stays set if this
        ' throws.
        objDataTable = AppGlobal.DB.GetDataTable(strSql)

        実行SQL = ""

    End Sub

    'データの抽出
    Protected Sub データ抽出ScalarEX(ByRef objCommand As System.Data.Common.DbCommand, ByVal strSql As String, ByRef objValue As Object, Optional ByVal intCommandTimeout As Integer = 30)

        実行SQL = strSql
        発生例外 = Nothing
        With objCommand
            .CommandText = strSql
            .CommandTimeout = intCommandTimeout
            ' Gives Nothing when no row comes back and DBNull when the first column is null.
            objValue = .ExecuteScalar
        End With
        実行SQL = ""

    End Sub

    'SQL文の変換（数値）--------------------------------------------------------------- 

    Friend Function SqlNumeric(ByVal strValue As String) As String

        ' In VB, Nothing compares equal to "", so both become NULL.
        If strValue = "" Then
            Return ("NULL")
        Else
            Dim decWork As Decimal
            ' This only validates and returns the caller's text unchanged, so "1.5E3" passes as
            ' is. With invariant culture and no thousands flag, "1,5" is rejected.
            If Not Decimal.TryParse(strValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, decWork) Then
                Throw New ArgumentException("数値ではありません。", "strValue")
            End If
            Return (strValue)
        End If

    End Function

    'SQL文の変換（文字）--------------------------------------------------------------- 

    Friend Function SqlString(ByVal strValue As String, Optional ByVal blnユニコード対応 As Boolean = False) As String

        ' Only Nothing yields NULL. An empty string yields the literal ''.
        If strValue Is Nothing Then
            Return ("NULL")
        End If

        ' Doubling quotes keeps the value inside the literal, so it's becomes 'it''s'.
        strValue = Replace(strValue, "'", "''")
        strValue = "'" & strValue & "'"

        If blnユニコード対応 Then
            ' An empty literal gets no N prefix.
            If Not (strValue = "''") Then
                strValue = "N" & strValue
            End If
        End If

        Return (strValue)

    End Function

    'SQL文の変換（文字列。スペースならNULL）------------------------------------------------

    Friend Function SqlSpaceToNULL(ByVal strValue As String, Optional ByVal blnユニコード対応 As Boolean = False) As String

        ' Unlike SqlString, the empty string gives NULL here too. The N prefix is added here, not
        ' by SqlString.
        Dim strWork As String = "NULL"
        If Not (strValue = "") Then
            strWork = SqlString(strValue, False)
            If (blnユニコード対応) Then
                strWork = "N" & strWork
            End If
        End If

        Return (strWork)

    End Function

    'NULLならスペースに変換------------------------------------------------

    Friend Function NullToSpace(ByVal var As Object) As Object

        ' Only DBNull is replaced. Nothing is returned as is.
        If IsDBNull(var) Then
            Return ("")
        Else
            Return (var)
        End If

    End Function

End Class
