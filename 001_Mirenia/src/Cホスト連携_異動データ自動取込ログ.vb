''' <summary>
''' ホスト連携_異動データ自動取込ログ。
''' </summary>
''' <remarks></remarks>
Public Class Cホスト連携_異動データ自動取込ログ
    Inherits Cホスト連携管理2

#Region "定数、構造体＆列挙型定義"

    ''' <summary>
    ''' 異動データ自動取込ログデータ項目ID。
    ''' </summary>
    ''' <remarks></remarks>
    Private Enum データ項目ID As Integer
        グループ1 = 1

        項目最大 = 1
    End Enum

    ''' <summary>
    ''' One log entry, rebuilt from a single ホスト連携情報 row whose c_skey is 1. データID maps to c_key, and
    ''' the other fields map to c_data, c_ad1, c_wk, c_swk, c_ad, c_seki and c_scd, as データ登録SUB
    ''' writes them. データ検索 never fills 自動取込終了日時, and データ登録SUB never stores it.
    ''' </summary>
    Friend Structure st異動データ自動取込ログ
        Dim データID As String
        Dim 取込ファイル保存先 As String
        Dim 処理結果 As String
        Dim 正常件数 As Integer
        Dim 論理エラー件数 As Integer
        Dim 登録エラー件数 As Integer
        Dim 自動取込開始日時 As Date
        Dim 自動取込終了日時 As Date
        ''' <summary>
        ''' Holds the raw c_scd text; ログ確認状態enum defines 0 and 1 for its states, but nothing in this
        ''' class converts between the enum and this string.
        ''' </summary>
        Dim 確認状態 As String
    End Structure

    ''' <summary>
    ''' ログ確認状態enumです。
    ''' </summary>
    ''' <remarks></remarks>
    Friend Enum ログ確認状態enum As Integer
        未確認 = 0
        確認済 = 1
    End Enum
#End Region

#Region "メンバー変数定義"

    ''' <summary>
    ''' Rebuilt by every データ検索 call and read through データ件数 and the default indexer; it starts empty,
    ''' so データ件数 is 0 before any search.
    ''' </summary>
    Private mlstデータ As New List(Of st異動データ自動取込ログ)

#End Region

#Region "プロパティ定義"
    ''' <summary>
    ''' データ件数。
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend ReadOnly Property データ件数() As Integer
        Get
            Return mlstデータ.Count
        End Get
    End Property

    ''' <summary>
    ''' データ。
    ''' </summary>
    ''' <param name="intIndex"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Friend ReadOnly Property データ(ByVal intIndex As Integer) As st異動データ自動取込ログ
        Get
            ' intIndex must lie in 0 to データ件数 - 1, otherwise List.Item throws
            ' ArgumentOutOfRangeException.
            Return mlstデータ.Item(intIndex)
        End Get
    End Property
#End Region

#Region "メソッド定義"
    ''' <summary>
    ''' データ検索を行います。
    ''' </summary>
    ''' <param name="dat抽出日付From">抽出対象日付From</param>
    ''' <param name="dat抽出日付To">抽出対象日付To</param>
    ''' <returns></returns>
    ''' <remarks>ホスト連携情報テーブルよりデータを取得し、事前に設定された項目に格納します。</remarks>
    Friend Function データ検索(Optional ByVal dat抽出日付From As Date = #12:00:00 AM#, _
                           Optional ByVal dat抽出日付To As Date = #12:00:00 AM#) As Boolean
        Dim bln戻り値 As Boolean
        Dim int項目ID As Integer
        Dim intInd As Integer
        Dim objホスト連携情報() As Cホスト連携管理2.stホスト連携情報 = Nothing
        Dim objホスト連携情報Item As Cホスト連携管理2.stホスト連携情報
        Dim str抽出キー As String = ""
        Dim str抽出項目その他 As String
        Dim objログ As st異動データ自動取込ログ = Nothing
        Dim dat自動取込開始日時 As Date

        objホスト連携情報Item = Nothing
        intInd = -1

        ' Cleared first so that a failed or empty search never leaves entries from a previous
        ' call.
        mlstデータ.Clear()

        str抽出項目その他 = ""
        ' 抽出対象日付Fromが指定されている場合
        If dat抽出日付From <> #12:00:00 AM# Then
            ' The 12:00:00 AM literal is the Date default, so omitting the argument means no lower
            ' bound. c_seki is compared as text against ToGG output for the day alone, while
            ' データ登録SUB writes c_seki through ToGG with a time part appended, so every entry
            ' starting on the From day sorts at or after the bound.
            str抽出項目その他 = "c_seki >= " & SqlString(AppGlobal.Format.ToGG(dat抽出日付From, "yyyy/MM/dd"), False)
        End If
        ' 抽出対象日付Toが指定されている場合
        If dat抽出日付To <> #12:00:00 AM# Then
            ' AND is only inserted when the From condition already exists, so either bound can be
            ' used alone.
            If str抽出項目その他 <> "" Then
                str抽出項目その他 = str抽出項目その他 & " AND "
            End If
            ' One day is added and a strict less-than is used so the whole To day is included: a
            ' To of day D becomes c_seki < D+1, which still keeps an entry stamped D 23:59:59.
            str抽出項目その他 = str抽出項目その他 & "c_seki < " & SqlString(AppGlobal.Format.ToGG(dat抽出日付To.AddDays(1), "yyyy/MM/dd"), False)
        End If

        ' The condition is appended to the WHERE clause by the base search, which orders rows by
        ' c_key descending and then c_skey, so the newest log comes first and all rows of one key
        ' are adjacent.
        bln戻り値 = ホスト連携情報データ検索(Me.ホスト連携情報データID, objホスト連携情報, str抽出項目その他)
        If bln戻り値 Then
            For intInd = 0 To objホスト連携情報.GetUpperBound(0)
                objホスト連携情報Item = objホスト連携情報(intInd)
                ' Because rows of one key are adjacent, a change of c_key marks a new log, so the
                ' finished previous entry is added before the structure is reset.
                If str抽出キー <> objホスト連携情報Item.c_key.Trim Then
                    ' On the first row objログ is still the default structure with a Nothing データID,
                    ' which VB treats as equal to "", so nothing is added yet.
                    If objログ.データID <> "" Then
                        mlstデータ.Add(objログ)
                    End If
                    str抽出キー = objホスト連携情報Item.c_key.Trim
                    ' Assigning Nothing resets every field of the structure to its default, so
                    ' values from the previous key never leak into the next log.
                    objログ = Nothing
                    objログ.データID = str抽出キー
                End If
                ' c_skey is text converted to Integer here, so "1" and "001" both match グループ1.
                int項目ID = objホスト連携情報Item.c_skey
                ' Only グループ1 rows fill the entry; rows with any other c_skey are ignored.
                Select Case int項目ID
                    Case データ項目ID.グループ1
                        objログ.取込ファイル保存先 = objホスト連携情報Item.c_data
                        objログ.処理結果 = objホスト連携情報Item.c_ad1
                        AppGlobal.Format.TryParseInteger(objホスト連携情報Item.c_wk, objログ.正常件数)
                        AppGlobal.Format.TryParseInteger(objホスト連携情報Item.c_swk, objログ.論理エラー件数)
                        AppGlobal.Format.TryParseInteger(objホスト連携情報Item.c_ad, objログ.登録エラー件数)
                        ' The start time is only overwritten when parsing succeeds; otherwise it
                        ' keeps the default Date left by the reset.
                        If AppGlobal.Format.TryParseDate(objホスト連携情報Item.c_seki, dat自動取込開始日時) Then objログ.自動取込開始日時 = dat自動取込開始日時
                        objログ.確認状態 = objホスト連携情報Item.c_scd
                End Select
            Next intInd
        End If

        ' The loop only adds an entry when the key changes, so the last log is added here; after a
        ' failed search or zero rows データID is empty and nothing is added.
        If objログ.データID <> "" Then
            mlstデータ.Add(objログ)
        End If

        ' Returns the base search result, so True with zero rows means an empty list, not an
        ' error.
        Return bln戻り値
    End Function

    ''' <summary>
    ''' ログの確認状態を更新します
    ''' </summary>
    ''' <param name="lst確認状態">更新するログの確認状態を格納したリスト</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ログ確認状態更新(ByRef lst確認状態 As List(Of st異動データ自動取込ログ)) As Boolean
        Dim bln戻り値 As Boolean = False
        Dim bln処理結果 As Boolean = False
        Dim int処理件数 As Integer = 0

        処理内容 = "異動データ自動取込ログデータ確認状態更新"
        mstrエラー内容 = ""
        実行SQL = ""
        発生例外 = Nothing

        Try
            ' After BeginTransEx the same update is run once per command in mobjCommand, one for
            ' each entry of mobjTransaction, and bln戻り値 becomes True only when the last index
            ' succeeds. With zero transactions the loop does not run and the method returns False.
            BeginTransEx(mobjTransaction, mobjCommand)
            For intInd As Integer = 0 To mobjTransaction.Length - 1
                bln処理結果 = ホスト連携情報データ確認状態更新(mobjCommand(intInd), lst確認状態, int処理件数)
                If bln処理結果 = False Then
                    ' Exit Try skips the remaining commands and leaves bln戻り値 False, which is what
                    ' EndTransEx then receives.
                    Exit Try
                End If
                If intInd = mobjTransaction.Length - 1 Then
                    bln戻り値 = True
                End If
            Next intInd
        Catch ex As Exception
            発生例外 = ex
            If mstrエラー内容 = "" Then
                mstrエラー内容 = 処理内容 & "でエラーが発生しました。"
            End If
        End Try
        ' EndTransEx runs on both success and failure and receives the outcome flag; its own
        ' result can only turn a success into a failure, never the reverse.
        bln処理結果 = EndTransEx(bln戻り値, mobjTransaction, mobjCommand)
        If bln戻り値 = True Then
            bln戻り値 = bln処理結果
        End If
        Return bln戻り値
    End Function

    ''' <summary>
    ''' Issues one UPDATE per list entry, setting c_scd on the c_skey "1" row of that entry's key.
    ''' It returns True only when the last entry succeeds, so an empty list returns False.
    ''' </summary>
    Private Function ホスト連携情報データ確認状態更新(ByRef objCommand As System.Data.Common.DbCommand, _
                                                   ByRef lst確認状態 As List(Of st異動データ自動取込ログ), _
                                                   ByRef int処理件数 As Integer) As Boolean
        Dim bln戻り値 As Boolean = False
        Dim str更新SQL As String = ""

        int処理件数 = 0
        For intInd As Integer = 0 To lst確認状態.Count - 1
            str更新SQL = ""
            str更新SQL &= "UPDATE ホスト連携情報"
            str更新SQL &= " " & "SET"
            str更新SQL &= " " & "c_scd = " & SqlString(lst確認状態(intInd).確認状態, False)
            str更新SQL &= " " & "WHERE"
            str更新SQL &= " " & "c_id = " & SqlString(Me.ホスト連携情報データID, False)
            str更新SQL &= " " & "AND c_key = " & SqlString(lst確認状態(intInd).データID, False)
            ' Matches the "1" that データ登録SUB writes via グループ1.ToString("d"); a padded value such as
            ' "001" would not match here.
            str更新SQL &= " " & "AND c_skey = " & SqlString("1", False)
            Try
                int処理件数 += SQL実行EX(objCommand, str更新SQL, 30)
                If intInd = lst確認状態.Count - 1 Then
                    bln戻り値 = True
                End If
            Catch ex As Exception
                発生例外 = ex
                mstrエラー内容 = "ホスト連携情報の更新でエラーが発生しました。"
            End Try
            ' Stops at the first failed statement, leaving earlier updates of this call on the
            ' command for EndTransEx to settle.
            If Not 発生例外 Is Nothing Then
                Exit For
            End If
        Next intInd

        Return bln戻り値
    End Function

    ''' <summary>
    ''' データを登録します。
    ''' </summary>
    ''' <param name="obj異動データ自動取込ログ"></param>
    ''' <returns></returns>
    ''' <remarks>ホスト連携情報テーブルにログを登録します。</remarks>
    Friend Function データ登録(ByRef obj異動データ自動取込ログ As st異動データ自動取込ログ) As Boolean

        Dim bln処理結果 As Boolean
        Dim bln戻り値 As Boolean = False
        処理内容 = "異動データ自動取込ログデータ登録"
        mstrエラー内容 = ""
        実行SQL = ""
        発生例外 = Nothing
        Try
            ' Same transaction pattern as ログ確認状態更新. Because the entry is passed ByRef, the データID
            ' assigned in データ登録SUB is visible to the caller; each command computes its own next
            ' key.
            BeginTransEx(mobjTransaction, mobjCommand)
            For intInd As Integer = 0 To mobjTransaction.Length - 1
                bln処理結果 = データ登録SUB(mobjCommand(intInd), obj異動データ自動取込ログ)
                If bln処理結果 = False Then
                    Exit Try
                End If
                If intInd = mobjTransaction.Length - 1 Then
                    bln戻り値 = True
                End If
            Next intInd
        Catch ex As Exception
            発生例外 = ex
            If mstrエラー内容 = "" Then
                mstrエラー内容 = 処理内容 & "でエラーが発生しました。"
            End If
        End Try

        bln処理結果 = EndTransEx(bln戻り値, mobjTransaction, mobjCommand)
        If bln戻り値 = True Then
            bln戻り値 = bln処理結果
        End If
        Return bln戻り値

    End Function

    Private Function データ登録SUB(ByRef objCommand As System.Data.Common.DbCommand, _
                                   ByRef obj登録データ As st異動データ自動取込ログ) As Boolean

        Dim bln戻り値 As Boolean = True
        Dim strkey As String = ""
        Dim int処理件数 As Integer = 0

        If bln戻り値 Then
            ' The new key is MAX(c_key) + 1 for this c_id, padded to 14 digits and read on the
            ' same command, e.g. a maximum of 00000000000041 gives 00000000000042.
            bln戻り値 = ホスト連携情報c_key最大値取得(Me.ホスト連携情報データID, strkey, Me.ホスト連携情報c_key桁数, objCommand)
            If bln戻り値 Then
                obj登録データ.データID = strkey
            End If
        End If

        If bln戻り値 Then
            With obj登録データ
                ' A log occupies exactly one row, so the array has a single element (upper bound
                ' 0).
                Dim objホスト連携情報(0) As stホスト連携情報
                Dim intInd As Integer = 0

                objホスト連携情報(intInd).c_key = obj登録データ.データID

                objホスト連携情報(intInd).c_skey = データ項目ID.グループ1.ToString("d")
                objホスト連携情報(intInd).c_data = obj登録データ.取込ファイル保存先
                objホスト連携情報(intInd).c_ad1 = obj登録データ.処理結果
                objホスト連携情報(intInd).c_wk = obj登録データ.正常件数.ToString
                objホスト連携情報(intInd).c_swk = obj登録データ.論理エラー件数.ToString
                objホスト連携情報(intInd).c_ad = obj登録データ.登録エラー件数.ToString
                ' c_seki keeps the start time including seconds, and this text is what the date
                ' filter in データ検索 compares against.
                objホスト連携情報(intInd).c_seki = AppGlobal.Format.ToGG(obj登録データ.自動取込開始日時, "yyyy/MM/dd HH:mm:ss")
                objホスト連携情報(intInd).c_scd = obj登録データ.確認状態
                bln戻り値 = Me.ホスト連携情報データ登録(objCommand, Me.ホスト連携情報データID, objホスト連携情報, int処理件数)
            End With
        End If

        Return bln戻り値
    End Function

#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' コンストラクタ。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        MyBase.New()
        ' Every query in this class uses this c_id and 14-digit key width; they are set after
        ' MyBase.New, which clears them.
        Me.ホスト連携情報データID = "A9"
        Me.ホスト連携情報c_key桁数 = 14

    End Sub
#End Region

End Class
