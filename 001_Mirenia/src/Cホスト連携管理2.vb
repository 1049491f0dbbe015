''' <summary>
''' ホスト連携管理2。
''' </summary>
''' <remarks></remarks>
Public Class Cホスト連携管理2
	Inherits C管理ベース2

#Region "定数、列挙、構造体定義"

	''' <summary>
	''' ホスト連携情報構造体。
	''' </summary>
	''' <remarks></remarks>
	Protected Structure stホスト連携情報
		''' <summary>
		''' Mirrors the ホスト連携情報 columns; the search does not select c_id, so that field stays empty
		''' in results.
		''' </summary>
		Dim c_id As String
		Dim c_key As String
		Dim c_skey As String
		Dim c_data As String
		Dim c_wk As String
		Dim c_swk As String
		Dim c_ad As String
		Dim c_seki As String
		Dim c_scd As String
		Dim c_ad1 As String
		Dim c_ad2 As String
	End Structure

#End Region

#Region "メンバー変数定義"

	'' ホスト連携値格納変数
	Private mobjValue As Object = Nothing
	''' <summary>
	''' Shared only by ホスト連携情報データ検索, which disposes it and sets it to Nothing in its Finally block.
	''' </summary>
	Private mobjDataTable As DataTable = Nothing

	'' ホスト連携情報項目ID格納変数
	Protected ホスト連携情報データID As String
	'' ホスト連携キー桁数情報格納変数
	Protected ホスト連携情報c_key桁数 As Integer
#End Region

#Region "メソッド定義"

	''' <summary>
	''' ホスト連携情報データ登録SUB処理です。
	''' </summary>
	''' <param name="objCommand"></param>
	''' <param name="c_id">ホスト連携情報ID</param>
	''' <param name="objホスト連携情報">登録処理を行うホスト連携情報の構造体</param>
	''' <returns>戻り値として登録処理結果を返します。</returns>
	''' <remarks></remarks>
	Protected Function ホスト連携情報データ登録(ByRef objCommand As System.Data.Common.DbCommand, _
									   ByVal c_id As String, _
									   ByRef objホスト連携情報() As stホスト連携情報, _
									   ByRef int処理件数 As Integer) As Boolean
		Dim bln戻り値 As Boolean = False
		Dim str追加SQL As String = ""

		int処理件数 = 0
		' One INSERT per element, with int処理件数 summing the affected rows. True is returned only
		' when the last element succeeds; a zero-length array skips the loop and returns False.
		For intInd As Integer = 0 To objホスト連携情報.GetUpperBound(0)
			str追加SQL = ""
			str追加SQL &= "INSERT INTO ホスト連携情報"
			str追加SQL &= " " & "("
			str追加SQL &= " " & "c_id"
			str追加SQL &= "," & "c_key"
			str追加SQL &= "," & "c_skey"
			str追加SQL &= "," & "c_data"
			str追加SQL &= "," & "c_wk"
			str追加SQL &= "," & "c_swk"
			str追加SQL &= "," & "c_ad"
			str追加SQL &= "," & "c_seki"
			str追加SQL &= "," & "c_scd"
			str追加SQL &= "," & "c_ad1"
			str追加SQL &= "," & "c_ad2"
			str追加SQL &= ") VALUES ("
			str追加SQL &= " " & SqlString(c_id, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_key, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_skey, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_data, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_wk, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_swk, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_ad, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_seki, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_scd, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_ad1, False)
			str追加SQL &= "," & SqlString(objホスト連携情報(intInd).c_ad2, False)

			str追加SQL &= ")"
			Try
				int処理件数 = int処理件数 + SQL実行EX(objCommand, str追加SQL, 30)
				If intInd = objホスト連携情報.GetUpperBound(0) Then
					bln戻り値 = True
				End If
			Catch ex As Exception
				発生例外 = ex
				mstrエラー内容 = "ホスト連携情報の登録でエラーが発生しました。"
			End Try
			' Stops at the first failed INSERT; rows already inserted in this call stay on the
			' command for the caller's EndTransEx to settle.
			If Not 発生例外 Is Nothing Then
				Exit For
			End If

		Next intInd

		Return bln戻り値
	End Function

	''' <summary>
	''' ホスト連携情報データ削除処理です。
	''' </summary>
	''' <param name="objCommand"></param>
	''' <param name="c_id">ホスト連携情報ID</param>
	''' <param name="c_key">ホスト連携情報PK</param>
	''' <param name="int処理件数">処理件数を格納する変数</param>
	''' <returns>戻り値として削除処理結果を返します。</returns>
	''' <remarks>ホスト連携情報テーブルよりデータを削除します。</remarks>
	Protected Function ホスト連携情報データ削除(ByRef objCommand As System.Data.Common.DbCommand, _
								   ByVal c_id As String, _
								   ByVal c_key As String, _
								   ByRef int処理件数 As Integer) As Boolean
		Dim bln戻り値 As Boolean = False
		Dim str削除SQL As String = ""

		str削除SQL &= "DELETE FROM ホスト連携情報"
		str削除SQL &= " " & "WHERE"
		str削除SQL &= " " & "c_id = " & SqlString(c_id, False)
		' With an empty c_key only c_id is matched, so every row of that c_id is deleted.
		If c_key <> "" Then
			str削除SQL &= " " & "AND c_key = " & SqlString(c_key, False)
		End If
		Try
			int処理件数 = SQL実行EX(objCommand, str削除SQL, 30)
			' Success means no exception, so deleting zero rows still returns True, with int処理件数
			' at 0.
			bln戻り値 = True
		Catch ex As Exception
			発生例外 = ex
			mstrエラー内容 = "ホスト連携情報の削除でエラーが発生しました。"
		End Try

		Return bln戻り値
	End Function

	''' <summary>
	''' ホスト連携情報データの検索処理です。
	''' </summary>
	''' <param name="c_id">ホスト連携情報ID</param>
	''' <param name="objホスト連携情報"></param>
	''' <param name="strWhere">検索対象の抽出条件</param>
	''' <returns>戻り値として検索処理結果を返します。</returns>
	''' <remarks></remarks>
	Protected Function ホスト連携情報データ検索(ByVal c_id As String, _
									   ByRef objホスト連携情報() As stホスト連携情報, _
									   Optional ByVal strWhere As String = "") As Boolean
		Dim bln戻り値 As Boolean = False
		Dim strSQL As String = ""
		Dim intInd As Integer
		Dim drow As DataRow

		strSQL &= "SELECT"
		strSQL &= " " & "c_key"
		strSQL &= "," & "c_skey"
		strSQL &= "," & "c_data"
		strSQL &= "," & "c_wk"
		strSQL &= "," & "c_swk"
		strSQL &= "," & "c_ad"
		strSQL &= "," & "c_seki"
		strSQL &= "," & "c_scd"
		strSQL &= "," & "c_ad1"
		strSQL &= "," & "c_ad2"
		strSQL &= " FROM"
		strSQL &= " " & "ホスト連携情報"
		strSQL &= " WHERE"
		strSQL &= " " & "c_id = " & SqlString(c_id, False)
		If strWhere <> "" Then
			strSQL &= " " & "AND " & strWhere
		End If

		' Descending c_key with ascending c_skey puts each key's rows together, newest key first,
		' which both subclasses rely on for grouping.
		strSQL &= " " & "ORDER BY c_key DESC,c_skey"

		intInd = -1
		' ReDim to -1 yields a zero-length array, so a caller's GetUpperBound(0) loop runs zero
		' times when there are no rows or the query fails.
		ReDim objホスト連携情報(intInd)
		mobjDataTable = Nothing
		Try
			データ抽出EX(strSQL, mobjDataTable)
			With mobjDataTable
				For int件数 As Integer = 0 To .Rows.Count - 1
					drow = .Rows(int件数)
					intInd = intInd + 1
					ReDim Preserve objホスト連携情報(intInd)
					With objホスト連携情報(intInd)
						.c_key = NullToSpace(drow.Item("c_key")).ToString
						.c_skey = NullToSpace(drow.Item("c_skey")).ToString
						.c_data = NullToSpace(drow.Item("c_data")).ToString
						.c_wk = NullToSpace(drow.Item("c_wk")).ToString
						.c_swk = NullToSpace(drow.Item("c_swk")).ToString
						.c_ad = NullToSpace(drow.Item("c_ad")).ToString
						.c_seki = NullToSpace(drow.Item("c_seki")).ToString
						.c_scd = NullToSpace(drow.Item("c_scd")).ToString
						.c_ad1 = NullToSpace(drow.Item("c_ad1")).ToString
						.c_ad2 = NullToSpace(drow.Item("c_ad2")).ToString
					End With
				Next int件数
			End With

			bln戻り値 = True

		Catch ex As Exception
			発生例外 = ex
			mstrエラー内容 = "ホスト連携情報の取得でエラーが発生しました。"
		Finally
			' Runs on success and failure, so the table never outlives a single call.
			If Not mobjDataTable Is Nothing Then
				mobjDataTable.Dispose()
				mobjDataTable = Nothing
			End If
		End Try

		Return bln戻り値
	End Function

	''' <summary>
	''' ホスト連携情報テーブルに設定されているc_key値の最大値取得処理。
	''' </summary>
	''' <param name="c_id">最大から1つず加算するホスト連携情報データID</param>
	''' <param name="str最大c_key">DB上に設定されている最大から1つず加算した値の取得及び格納を行う変数</param>
	''' <param name="int桁数">対象キーの設定桁数</param>
	''' <param name="objCommand"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Function ホスト連携情報c_key最大値取得(ByVal c_id As String, _
										   ByRef str最大c_key As String, _
										   ByVal int桁数 As Integer, _
										   ByRef objCommand As System.Data.Common.DbCommand) As Boolean

		Dim strSQL As String = ""
		Dim str設定値 As String = ""
		Dim int設定値 As Integer = 0
		Dim bln戻り値 As Boolean = False

		strSQL &= "SELECT"
		' MAX runs on text, which equals the numeric maximum only because keys are written at a
		' fixed padded width, e.g. "00010" sorts after "00009".
		strSQL &= " " & "MAX(c_key) AS Max_c_key"
		strSQL &= " " & "FROM"
		strSQL &= " " & "ホスト連携情報"
		strSQL &= " " & "WHERE"
		strSQL &= " " & "c_id = " & SqlString(c_id, False)

		Try
			データ抽出ScalarEX(objCommand, strSQL, mobjValue, 30)

			' With no rows for this c_id, MAX returns NULL, so numbering starts at 1, e.g. "00001"
			' for a width of 5.
			If mobjValue Is DBNull.Value Then
				int設定値 = 1
			Else
				' A stored key above Integer.MaxValue makes CInt throw, which the Catch turns into
				' a False result.
				int設定値 = CInt(mobjValue) + 1
			End If

			str設定値 = int設定値.ToString
			' PadLeft never truncates, so a number wider than int桁数 is returned at its full
			' length.
			str最大c_key = str設定値.PadLeft(int桁数, "0"c)

			bln戻り値 = True

		Catch ex As Exception
			発生例外 = ex
			mstrエラー内容 = "ホスト連携情報の最大値取得でエラーが発生しました。"

		End Try

		Return bln戻り値
	End Function

#End Region


#Region "コンストラクタ"
	''' <summary>
	''' コンストラクタ。
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		' Subclasses overwrite both values in their own constructors after this runs.
		MyBase.New()

		ホスト連携情報データID = ""
		ホスト連携情報c_key桁数 = 0

	End Sub
#End Region

End Class
