Imports Npgsql

'----------------------------------------------------------------------------
' 機能：売掛明細の問合せ（ShowDialog 毎にパラメータから１回問合せて閉じる）
'　　　　結果は gudtOutTable_1、エラー時は gblnCancel = True
'----------------------------------------------------------------------------
Public Class Frm買掛売掛明細
    Inherits Form

    Public gcnnMate As NpgsqlConnection
    ''' <summary>
    ''' Used only by FncKAURKAN_URInsert; the delete and the query run without it.
    ''' </summary>
    Public mtrnOracle As NpgsqlTransaction
    Public gintIni会社 As Integer
    Public gintDataTableNo As Integer
    Public gintBaraType As Integer
    ''' <summary>
    ''' Decides whether the dialog appears normally or minimised while it queries.
    ''' </summary>
    Public gblnFrmDisp As Boolean
    Public gblnCancel As Boolean
    Public gudtOutTable_1 As New DataTable
    Private mintKAURKAN_Tenpo As Integer        '売掛範囲の自店舗・端末（削除時に受け取る）
    Private mintKAURKAN_Tanmatsu As Integer

    ''' <summary>
    ''' Fixed sizes. The query reads gPara基本 1–10 and gPara取得 51, 53 and 54.
    ''' </summary>
    Public gParaヒント(10) As Paraヒント
    Public gPara基本(10) As Para基本
    Public gPara取得(60) As Para取得
    Public gPara明細(30) As Para取得

    Public Structure Paraヒント
        Public strHinto As String
    End Structure

    Public Structure Para基本
        Public intGroup As Integer          '出力順（-1:出力しない）
        Public blnWhereFlag As Boolean
        Public lngFrom As Long
        Public lngTo As Long
    End Structure

    Public Structure Para取得
        Public blnGetFlag As Boolean
        Public intTotal41 As Integer
    End Structure

    ' gPara基本 の番号ごとの列（"" は未使用）と出力名
    Private ReadOnly mstr基本列() As String = {"", "T.KUBN", "P.TENPO", "", "K.KYAKU", "T.DENP", "T.REGNO", "", "T.DKUBN", "T.SDATE", "M.GYO"}
    ''' <summary>
    ''' Output column names, double-quoted in the SQL so PostgreSQL keeps their upper case.
    ''' </summary>
    Private ReadOnly mstr基本名() As String = {"", "GKUBN", "GTENPO", "", "GKAYKU", "GDENP", "GREGNO", "", "GDKUBN", "GDATE", "GGYO"}

    Private mlblMsg As New Label With {.Text = "集計中です。", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}

    Public Sub New()
        Me.Size = New Size(240, 90)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ControlBox = False
        Me.ShowInTaskbar = False
        Me.Controls.Add(mlblMsg)
        subPara_new()
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：パラメータ初期化
    '----------------------------------------------------------------------------
    Public Sub subPara_new()
        ' Array.Clear resets each structure's fields to False, 0 or Nothing.
        Array.Clear(gParaヒント, 0, gParaヒント.Length)
        Array.Clear(gPara取得, 0, gPara取得.Length)
        Array.Clear(gPara明細, 0, gPara明細.Length)
        For intI As Integer = 0 To gPara基本.Length - 1
            ' intGroup starts at -1, not 0. A cleared 0 would put every column into GROUP BY.
            gPara基本(intI) = New Para基本 With {.intGroup = -1}
        Next
    End Sub

    ' 表示される度に（ShowDialog 毎に）１回問合せる
    Private Sub Frm買掛売掛明細_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        ' VisibleChanged also fires when the form hides; only the show triggers a query.
        If Not Me.Visible Then Exit Sub
        Me.WindowState = If(gblnFrmDisp, FormWindowState.Normal, FormWindowState.Minimized)
        ' BeginInvoke runs the query after the current message finishes, so the form appears
        ' first.
        Me.BeginInvoke(New MethodInvoker(AddressOf sub問合せ))
    End Sub

    Private Sub sub問合せ()
        ' Paints the "集計中です。" label before the UI thread blocks on the query.
        Me.Refresh()
        gblnCancel = False
        Try
            ' A new table is created for each query; the previous one is not reused.
            gudtOutTable_1 = New DataTable
            Using cmd As NpgsqlCommand = FncSQL_Make()
                Using adp As New NpgsqlDataAdapter(cmd)
                    adp.Fill(gudtOutTable_1)
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, from building the SQL to Fill, only sets the flag. gudtOutTable_1 may
            ' then be empty or partly filled.
            gblnCancel = True
        End Try
        ' Closing ends the caller's ShowDialog; the next ShowDialog queries again.
        Me.Close()
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：パラメータから問合せを作成
    '　　　　伝票(URTZT)を、この店舗・端末の売掛範囲(KAURKAN)の得意先・店舗範囲・日付範囲で絞る
    '　　　　取得51:前残（開始日前）　53:伝票合計　54:明細合計
    '----------------------------------------------------------------------------
    Private Function FncSQL_Make() As NpgsqlCommand
        Dim cmd As New NpgsqlCommand
        Dim lstGroup As New List(Of String)
        Dim lstSelect As New List(Of String)
        Dim strWhere As String = ""
        Dim strHint As String = ""
        ' The detail table URTZM is joined when detail totals are requested or when grouping by
        ' line (item 10, M.GYO).
        Dim blnMeisai As Boolean = gPara取得(54).blnGetFlag OrElse gPara基本(10).intGroup >= 0

        For Each udt As Paraヒント In gParaヒント
            ' Hint strings are joined in index order directly after SELECT; unset entries add
            ' nothing.
            strHint &= udt.strHinto
        Next

        ' Columns are ordered by intGroup value, with ties broken by index. For example,
        ' 基本(9).intGroup = 0 and 基本(2).intGroup = 1 give "T.SDATE, P.TENPO". Values above 10 are
        ' never reached.
        For intG As Integer = 0 To gPara基本.Length - 1
            For intI As Integer = 1 To gPara基本.Length - 1
                If gPara基本(intI).intGroup = intG AndAlso mstr基本列(intI) <> "" Then
                    lstGroup.Add(mstr基本列(intI))
                    lstSelect.Add(mstr基本列(intI) & " AS """ & mstr基本名(intI) & """")
                End If
            Next
        Next
        For intI As Integer = 1 To gPara基本.Length - 1
            If gPara基本(intI).blnWhereFlag AndAlso mstr基本列(intI) <> "" Then
                ' For example, item 4 adds " AND K.KYAKU BETWEEN @F4 AND @T4". This text is placed
                ' in the URTZT join condition, before the URTZM join.
                strWhere &= " AND " & mstr基本列(intI) & " BETWEEN @F" & intI & " AND @T" & intI
                cmd.Parameters.AddWithValue("F" & intI, gPara基本(intI).lngFrom)
                cmd.Parameters.AddWithValue("T" & intI, gPara基本(intI).lngTo)
            End If
        Next

        If gPara取得(51).blnGetFlag Then
            ' Sales plus returns minus payments before the range start. With the LEFT JOIN, stores
            ' without slips get NULL, which COALESCE turns into 0.
            lstSelect.Add("COALESCE(SUM(T.URI + T.HENPIN - T.NYUKIN), 0) AS ""TOT1_KURI""")
        End If
        If gPara取得(53).blnGetFlag Then
            ' Text columns use MAX so they fit the grouping, with NULL shown as ''.
            lstSelect.Add("SUM(T.URI) AS ""UR_MEISAI_URI"", SUM(T.HENPIN) AS ""UR_MEISAI_HENPIN"", SUM(T.NYUKIN) AS ""UR_MEISAI_NYUKIN"", " &
                          "SUM(T.TAX) AS ""UR_MEISAI_TAX"", COALESCE(MAX(T.BIKOU), '') AS ""UR_MEISAI_BIKOU"", COALESCE(MAX(T.BIKOU1), '') AS ""UR_MEISAI_BIKOU1""")
        End If
        If gPara取得(54).blnGetFlag Then
            ' Line-level totals, available only because blnMeisai adds the URTZM join.
            lstSelect.Add("MAX(M.JAN) AS ""UR_URTZM_JAN"", MAX(M.BUMON) AS ""UR_URTZM_BUMON"", MAX(M.TAXKUBN) AS ""UR_URTZM_TAXKUBN"", " &
                          "SUM(M.KOSU) AS ""UR_URTZM_KOSU"", SUM(M.URI) AS ""UR_URTZM_URI"", SUM(M.HENPIN) AS ""UR_URTZM_HENPIN"", " &
                          "SUM(M.URI_ZEINUKI) AS ""UR_URTZM_URI_ZEINUKI"", SUM(M.HENPIN_ZEINUKI) AS ""UR_URTZM_HENPIN_ZEINUKI""")
        End If

        ' 前残は売掛範囲の全得意先を店舗範囲の店舗(TENPO)毎に出す（伝票の無い店舗は残高 0）
        cmd.CommandText = "SELECT " & strHint & String.Join(", ", lstSelect) &
            " FROM KAURKAN K JOIN TENPO P ON P.KAISYA = K.KAISYA AND P.TENPO BETWEEN K.TENPO_S AND K.TENPO_E" &
            If(gPara取得(51).blnGetFlag, " LEFT", "") & " JOIN URTZT T ON T.KAISYA = K.KAISYA AND T.KYAKU = K.KYAKU AND T.TENPO = P.TENPO" &
            If(gPara取得(51).blnGetFlag, " AND T.SDATE < K.DATE_S", " AND T.SDATE BETWEEN K.DATE_S AND K.DATE_E") & strWhere &
            If(blnMeisai, " JOIN URTZM M ON M.KAISYA = T.KAISYA AND M.TENPO = T.TENPO AND M.SDATE = T.SDATE AND M.REGNO = T.REGNO AND M.DENP = T.DENP", "") &
            " WHERE K.KAISYA = @KAISYA AND K.TENPO = @TENPO AND K.TANMATSU = @TANMATSU" &
            If(lstGroup.Count > 0, " GROUP BY " & String.Join(", ", lstGroup) & " ORDER BY " & String.Join(", ", lstGroup), "")
        ' No transaction is set, so the query runs outside mtrnOracle.
        cmd.Connection = gcnnMate
        cmd.Parameters.AddWithValue("KAISYA", gintIni会社)
        ' These are the store and terminal last passed to FncKAURkan_Delete, 0 if it was never
        ' called. Call the delete first so the query reads the same KAURKAN rows.
        cmd.Parameters.AddWithValue("TENPO", mintKAURKAN_Tenpo)
        cmd.Parameters.AddWithValue("TANMATSU", mintKAURKAN_Tanmatsu)
        Return cmd
    End Function

    '----------------------------------------------------------------------------
    ' 機能：売掛範囲(KAURKAN)のこの店舗・端末分を削除
    '----------------------------------------------------------------------------
    Public Function FncKAURkan_Delete(ByVal intTenpo As Integer, ByVal intTanmatsu As Integer) As Boolean
        ' Stored before the delete is attempted, so they apply to later queries even if the delete
        ' fails.
        mintKAURKAN_Tenpo = intTenpo
        mintKAURKAN_Tanmatsu = intTanmatsu
        Try
            ' Runs without mtrnOracle.
            Using cmd As New NpgsqlCommand("DELETE FROM KAURKAN WHERE KAISYA = @K AND TENPO = @T AND TANMATSU = @N", gcnnMate)
                cmd.Parameters.AddWithValue("K", gintIni会社)
                cmd.Parameters.AddWithValue("T", intTenpo)
                cmd.Parameters.AddWithValue("N", intTanmatsu)
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            ' Exceptions are swallowed; the caller sees only False.
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------------
    ' 機能：売掛範囲(KAURKAN)へ得意先１件を追加（呼出元のトランザクション mtrnOracle 内）
    '----------------------------------------------------------------------------
    Public Function FncKAURKAN_URInsert(ByVal intTenpo As Integer, ByVal intTanmatsu As Integer, ByVal lngKyaku As Long,
                                        ByVal intTenpo_S As Integer, ByVal intTenpo_E As Integer,
                                        ByVal intDate_S As Integer, ByVal intDate_E As Integer) As Boolean
        Try
            ' Runs inside the caller's transaction mtrnOracle, and the caller commits.
            Using cmd As New NpgsqlCommand("INSERT INTO KAURKAN (KAISYA, TENPO, TANMATSU, KYAKU, TENPO_S, TENPO_E, DATE_S, DATE_E) " &
                                           "VALUES (@K, @T, @N, @C, @TS, @TE, @DS, @DE)", gcnnMate, mtrnOracle)
                cmd.Parameters.AddWithValue("K", gintIni会社)
                cmd.Parameters.AddWithValue("T", intTenpo)
                cmd.Parameters.AddWithValue("N", intTanmatsu)
                cmd.Parameters.AddWithValue("C", lngKyaku)
                cmd.Parameters.AddWithValue("TS", intTenpo_S)
                cmd.Parameters.AddWithValue("TE", intTenpo_E)
                cmd.Parameters.AddWithValue("DS", intDate_S)
                cmd.Parameters.AddWithValue("DE", intDate_E)
                cmd.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            ' A failure rolls back the whole caller transaction, undoing earlier inserts in it as
            ' well.
            mtrnOracle.Rollback()
            Return False
        End Try
    End Function

End Class
