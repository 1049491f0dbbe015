''' <summary>
''' ホスト連携_異動データ自動取込設定。
''' </summary>
''' <remarks></remarks>
Public Class Cホスト連携_異動データ自動取込設定
	Inherits Cホスト連携管理2

#Region "定数、構造体&列挙定義"

#End Region

#Region "定数、構造体定義"

	''' <summary>
	''' 異動データ自動取込設定データ項目ID。
	''' </summary>
	''' <remarks></remarks>
	Private Enum データ項目ID As Integer
		異動データファイル名 = 1
		異動データ監視フォルダ = 2
		異動データ保存先フォルダ = 3
		実行バッチパターン番号 = 4
		取込対象執行日 = 5
		取込対象名簿区分 = 6
		使用レイアウト番号 = 7

		項目最大 = 7
	End Enum

	''' <summary>
	''' 異動データ自動取込設定用構造体。
	''' </summary>
	''' <remarks></remarks>
	Friend Structure st異動データ自動取込設定
		''' <summary>
		''' Becomes c_key; each of the other seven fields is stored as its own row, with c_skey 1 to
		''' 7 and the value in c_data.
		''' </summary>
		Dim 設定パターン番号 As String
		Dim 異動データファイル名 As String
		Dim 異動データ監視フォルダ As String
		Dim 異動データ保存先フォルダ As String
		Dim 実行バッチパターン番号 As String
		Dim 取込対象執行日 As String
		Dim 取込対象名簿区分 As String
		Dim 使用レイアウト番号 As String
	End Structure

	''' <summary>
	''' 取込処理状態列挙体。
	''' </summary>
	''' <remarks></remarks>
	Friend Enum 取込処理状態
		処理状態 = 0
		画面初期表示
		操作待ち
		取込実行中
		取込実行中止
		取込実行完了
		エラー発生 = 99
	End Enum

#End Region

#Region "メンバー変数定義"

	''' <summary>
	''' Starts as an empty array so データ件数 is 0 (UBound -1 plus 1) before any search.
	''' </summary>
	Private mobj異動データ自動取込設定() As st異動データ自動取込設定 = New st異動データ自動取込設定() {}

#End Region

#Region "プロパティ定義"

	''' <summary>
	''' 処理状態情報格納アクセスプロパティ。
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Default Friend ReadOnly Property 処理状態名(ByVal enm取込処理状態 As 取込処理状態) As String
		Get
			' Builds the name from enum member names, e.g. 取込実行中 gives "処理状態取込実行中", while 処理状態
			' itself gives just "処理状態". The members run from 0 to 5, and エラー発生 is 99.
			Dim str戻り値 As String = 取込処理状態.処理状態.ToString()


			If enm取込処理状態 <> 取込処理状態.処理状態 Then
				str戻り値 &= enm取込処理状態.ToString
			End If

			Return str戻り値
		End Get
	End Property

	''' <summary>
	''' 取得している設定データの件数取得アクセスプロパティ。
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend ReadOnly Property データ件数() As Integer
		Get
			Return UBound(mobj異動データ自動取込設定) + 1
		End Get
	End Property

	''' <summary>
	''' データ格納アクセスプロパティ。
	''' </summary>
	''' <param name="intIndex"></param>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend ReadOnly Property データ(ByVal intIndex As Integer) As st異動データ自動取込設定
		Get
			' intIndex must lie in 0 to データ件数 - 1, otherwise an IndexOutOfRangeException is
			' thrown.
			Return mobj異動データ自動取込設定(intIndex)
		End Get
	End Property

#End Region

#Region "イベント定義"

#End Region

#Region "メソッド定義"

	''' <summary>
	''' データ検索
	''' </summary>
	''' <returns></returns>
	''' <remarks>ホスト連携情報データを取得します。</remarks>
	Friend Function データ検索() As Boolean
		Dim bln戻り値 As Boolean
		Dim int項目ID As Integer
		Dim intInd As Integer
		Dim objホスト連携情報() As Cホスト連携管理2.stホスト連携情報 = Nothing
		Dim str変換value As String
		Dim str抽出キー As String = ""

		intInd = -1
		' Reset before the query so a failed search leaves no stale patterns.
		mobj異動データ自動取込設定 = New st異動データ自動取込設定() {}

		' No extra condition is passed, so every pattern of this c_id is read, with rows ordered
		' by key descending and c_skey ascending.
		bln戻り値 = ホスト連携情報データ検索(Me.ホスト連携情報データID, objホスト連携情報, "")
		If bln戻り値 Then
			For int取得Ind As Integer = 0 To objホスト連携情報.GetUpperBound(0)
				' A change of key starts a new element grown by ReDim Preserve, e.g. seven rows
				' for 00002 followed by seven for 00001 give two elements, with 00002 at index 0.
				If str抽出キー <> objホスト連携情報(int取得Ind).c_key.Trim() Then
					str抽出キー = objホスト連携情報(int取得Ind).c_key.Trim()
					intInd = intInd + 1
					ReDim Preserve mobj異動データ自動取込設定(intInd)
					mobj異動データ自動取込設定(intInd).設定パターン番号 = str抽出キー
				End If
				' A c_skey such as "003" converts implicitly to 3; rows with ids outside 1 to 7
				' match no Case and are dropped.
				int項目ID = objホスト連携情報(int取得Ind).c_skey
				str変換value = objホスト連携情報(int取得Ind).c_data
				Select Case int項目ID
					Case データ項目ID.異動データファイル名
						mobj異動データ自動取込設定(intInd).異動データファイル名 = str変換value
					Case データ項目ID.異動データ監視フォルダ
						mobj異動データ自動取込設定(intInd).異動データ監視フォルダ = str変換value
					Case データ項目ID.異動データ保存先フォルダ
						mobj異動データ自動取込設定(intInd).異動データ保存先フォルダ = str変換value
					Case データ項目ID.実行バッチパターン番号
						mobj異動データ自動取込設定(intInd).実行バッチパターン番号 = str変換value
					Case データ項目ID.取込対象執行日
						mobj異動データ自動取込設定(intInd).取込対象執行日 = str変換value
					Case データ項目ID.取込対象名簿区分
						mobj異動データ自動取込設定(intInd).取込対象名簿区分 = str変換value
					Case データ項目ID.使用レイアウト番号
						mobj異動データ自動取込設定(intInd).使用レイアウト番号 = str変換value
				End Select
			Next int取得Ind
		End If
		Return bln戻り値
	End Function

	''' <summary>
	''' データ登録
	''' </summary>
	''' <param name="obj異動データ自動取込設定">異動データ自動取込設定格納用変数</param>
	''' <param name="strエラーメッセージ">エラーメッセージ内容文格納用変数</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Function データ登録(ByRef obj異動データ自動取込設定 As st異動データ自動取込設定, _
							   ByRef strエラーメッセージ As String) As Boolean

		Dim bln処理結果 As Boolean = False
		Dim bln戻り値 As Boolean = False

		Me.処理内容 = "異動データ自動取込設定データ登録"
		mstrエラー内容 = ""
		実行SQL = ""
		発生例外 = Nothing
		Try

			BeginTransEx(mobjTransaction, mobjCommand)
			For intInd As Integer = 0 To mobjTransaction.Length - 1
				' Each command runs the full delete-and-insert, and the ByRef structure receives a
				' newly assigned pattern number for the caller.
				bln処理結果 = データ登録SUB(mobjCommand(intInd), obj異動データ自動取込設定)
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
				mstrエラー内容 = Me.処理内容 & "でエラーが発生しました。"
			End If
		End Try

		bln処理結果 = EndTransEx(bln戻り値, mobjTransaction, mobjCommand)
		If bln戻り値 = True Then
			bln戻り値 = bln処理結果
		End If
		Return bln戻り値

	End Function

	''' <summary>
	''' データ登録処理（サブ）
	''' </summary>
	''' <param name="objCommand">実行対象データコマンドオブジェクト</param>
	''' <param name="obj異動データ自動取込設定">異動データ自動取込設定格納用変数</param>
	''' <returns></returns>
	''' <remarks>登録処理を行います。</remarks>
	Private Function データ登録SUB(ByRef objCommand As System.Data.Common.DbCommand, _
								   ByRef obj異動データ自動取込設定 As st異動データ自動取込設定) As Boolean

		Dim bln戻り値 As Boolean = True
		Dim strkey As String = ""
		Dim int処理件数 As Integer = 0

		' An empty pattern number means a new pattern: the key becomes the stored maximum plus 1,
		' padded to 5 digits, e.g. 00003 becomes 00004.
		If obj異動データ自動取込設定.設定パターン番号 = "" Then
			bln戻り値 = ホスト連携情報c_key最大値取得(Me.ホスト連携情報データID, strkey, Me.ホスト連携情報c_key桁数, objCommand)
			If bln戻り値 Then
				obj異動データ自動取込設定.設定パターン番号 = strkey
			End If
		Else
			' An existing pattern is replaced by deleting all its rows and reinserting them on the
			' same command; the key is never empty here, so the delete never widens to the whole
			' c_id.
			bln戻り値 = ホスト連携情報データ削除(objCommand, Me.ホスト連携情報データID, obj異動データ自動取込設定.設定パターン番号, int処理件数)
		End If

		If bln戻り値 Then
			With obj異動データ自動取込設定
				' Seven elements (indexes 0 to 6), one per item id, so the loop below fills each
				' of them.
				Dim objホスト連携情報(データ項目ID.項目最大 - 1) As stホスト連携情報
				Dim intInd As Integer = 0

				For int項目取得 As Integer = 1 To データ項目ID.項目最大
					intInd = int項目取得 - 1
					objホスト連携情報(intInd).c_key = obj異動データ自動取込設定.設定パターン番号
					' c_skey is stored zero-padded to three characters ("001" to "007"), and データ検索
					' converts it back to an Integer.
					objホスト連携情報(intInd).c_skey = int項目取得.ToString.PadLeft(3, "0"c)

					Select Case int項目取得
						Case データ項目ID.異動データファイル名
							objホスト連携情報(intInd).c_data = obj異動データ自動取込設定.異動データファイル名
						Case データ項目ID.異動データ監視フォルダ
							objホスト連携情報(intInd).c_data = obj異動データ自動取込設定.異動データ監視フォルダ
						Case データ項目ID.異動データ保存先フォルダ
							objホスト連携情報(intInd).c_data = obj異動データ自動取込設定.異動データ保存先フォルダ
						Case データ項目ID.実行バッチパターン番号
							objホスト連携情報(intInd).c_data = obj異動データ自動取込設定.実行バッチパターン番号
						Case データ項目ID.取込対象執行日
							objホスト連携情報(intInd).c_data = obj異動データ自動取込設定.取込対象執行日
						Case データ項目ID.取込対象名簿区分
							objホスト連携情報(intInd).c_data = obj異動データ自動取込設定.取込対象名簿区分
						Case データ項目ID.使用レイアウト番号
							objホスト連携情報(intInd).c_data = obj異動データ自動取込設定.使用レイアウト番号
					End Select

				Next int項目取得
				' All seven rows are inserted in one call, which fails as a whole if any single
				' INSERT throws.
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
		' All queries of this class use this c_id and a 5-digit key width, set after MyBase.New
		' clears them.
		Me.ホスト連携情報データID = "A1"
		Me.ホスト連携情報c_key桁数 = 5

	End Sub
#End Region

End Class
