Imports Npgsql

'----------------------------------------------------------------------------
' 機能：MT0904A 売掛元帳の共通変数・共通関数
'----------------------------------------------------------------------------
Public Module mdlMT0904A

    ''' <summary>
    ''' Shown in front of the report title in the preview window caption.
    ''' </summary>
    Public Const gstrPGMID As String = "MT0904A"
    Public gstrVER As String
    Public gstrAPL_PATH As String

    '----------------------------------------------------------------------------
    ' 共通クラス・マスタクラス・フォーム
    '----------------------------------------------------------------------------
    Public mcnnMate As New NpgsqlConnection     '共有接続（開始時は未接続）
    ''' <summary>
    ''' Shared instances used by the whole program; the name functions below work through gobjTenpo
    ''' and gobjKmf.
    ''' </summary>
    Public gobjCommDB As New clsCommDB
    Public gobjTenpo As New clsTenpo
    Public gobjBumon As New clsBumon
    Public gobjSyohn As New clsSyohn
    Public gobjSname As New clsSname
    Public gobjKmf As New clsKmf
    Public gobjSystm As New clsSystm
    Public gobj日付管理 As New cls日付管理
    Public gFrmプリント範囲 As New Frmプリント範囲
    Public gFrm買掛売掛明細 As New Frm買掛売掛明細
    Public gFrmMs_Get As New FrmMs_Get

    '----------------------------------------------------------------------------
    ' 初期設定（INI\初期設定.xml）の値
    '----------------------------------------------------------------------------
    Public gintIni会社 As Integer
    Public gintIni店舗 As Integer
    Public gstrIni名称 As String
    Public gintIni端末 As Integer
    Public gstrIni端末名称 As String
    Public glngIni担当者 As Long
    Public gintIni複数起動 As Integer
    Public gstrIniオラクル As String
    Public gstrIniCSV_READ_PATH As String
    Public gstrIniCSV_READ_PATHLast As String
    Public gintIniCSV_READ_Last As Integer
    Public gstrIniCSV_WRITE_PATH As String
    Public gstrIniCSV_WRITE_PATHLast As String
    Public gintIniCSV_WRITE_Last As Integer
    Public gstrIniEXCEL_PATH As String
    Public gstrIniPDF_PATH As String
    Public gstrIniLOG_PATH As String
    Public gstrIniLOG As String
    Public gintIni端末Level As Integer
    Public gintIni担当Level As Integer
    Public gintIniメンテMode As Integer
    Public gblnIni実行chk As Boolean
    Public gintIniSuperPassWord As Integer
    Public gintIniPrintNo As Integer
    Public gintIni検索 As Integer
    Public gintIni処理店舗 As Integer
    ''' <summary>
    ''' Fallback printer for the report when gstrPrinterNm is blank.
    ''' </summary>
    Public gstrIniプリンター As String
    Public gintIni週開始曜日 As Integer
    Public gintIniTotalPage As Integer

    '----------------------------------------------------------------------------
    ' 作業用
    '----------------------------------------------------------------------------
    Public gintSTART_Date As Integer
    ''' <summary>
    ''' gintSTART_Date is printed as the creation date in the report header in 0000/00/00 form.
    ''' </summary>
    Public gintSTART_Time As Integer
    Public gint期首 As Integer
    Public gint締日 As Integer
    Public gintSyohnTenpoLock As Integer
    Public gintParTenpoFlag As Integer
    Public gHeaderTitle As String = ""
    Public gstrPrinterNm As String = ""
    ''' <summary>
    ''' Chooses the branch in the report form's Load handler.
    ''' </summary>
    Public gintPrintType As Integer             '1:表示 2:即印字 3:PDF
    Public gintSortType As Integer              '0:コード順 1:名称順 2:カナ順
    Public gblnZanariOnly As Boolean            '取引有のみ
    Public gblnTenpo_Item As Boolean            '個別店舗
    Public gblnTenpo_All As Boolean             '店舗合計
    ''' <summary>
    ''' When False, the report skips TYPE 1 item lines.
    ''' </summary>
    Public gblnItem As Boolean                  '明細行プリント
    Public gintTenpo_S As Integer
    Public gintTenpo_E As Integer
    Public gdtmS_Date As Date
    Public gdtmE_Date As Date
    ''' <summary>
    ''' Input of the report: it reads TENPO, KYAKUCD, KYAKUNM, TYPE, ZAN, JANNM, URIAGE, HENPIN,
    ''' NYUKIN, SDATE, DENP, KUBNNM and MEMO from each row, in the table's row order.
    ''' </summary>
    Public gdtbMain As New DataTable
    Public dtbKmf As New DataTable
    Public gKyaku_Item() As Kyaku_Item
    Public gKyaku_Max As Integer

    ' 退避色（表示・即印字・ＰＤＦ・ＣＳＶボタン）
    Public gcolB表示 As Color = Color.LightSkyBlue
    Public gcolF表示 As Color = Color.Black
    Public gcolB即印字 As Color = Color.LightGreen
    Public gcolF即印字 As Color = Color.Black
    Public gcolBＰＤＦ As Color = Color.Khaki
    Public gcolFＰＤＦ As Color = Color.Black
    Public gcolBＣＳＶ As Color = Color.Plum
    Public gcolFＣＳＶ As Color = Color.Black

    ''' <summary>
    ''' A VB array bound is the last index, so (15) holds 16 entries, 0 to 15.
    ''' </summary>
    Public gudt項目Data(15) As 項目Data
    Public gudtチェックボックス項目Data(2) As ボックス項目Data
    Public gudtラジオボックス項目Data(3) As ボックス項目Data
    ''' <summary>
    ''' The report reads only element 1 of this array.
    ''' </summary>
    Public gudt帳票ヘッダー項目Data(4) As 帳票ヘッダー項目Data
    Public gudtCommandData(5) As CommandData

    '----------------------------------------------------------------------------
    ' 構造体
    '----------------------------------------------------------------------------
    Public Structure 項目Data
        Public mstrName As String
        Public mintFlag As Integer
        Public mintKey As Integer
        Public mintPosX As Integer
        Public mintPosY As Integer
        Public mintIndex As Integer
        Public mintTabStop As Integer
        Public mintHome As Integer
        Public mintOrder As Integer
        Public mintNoteFlag As Integer
        Public mstrNoteContents As String
        Public mintToTxtFlag As Integer
        Public mlngInitFrom As Long
        Public mlngInitTo As Long
        Public mintNnsMaxByte As Integer
        Public mintCopyFlag As Integer
        Public mstrMemo1 As String
        Public mstrMemo2 As String
    End Structure

    ' チェックボックス・ラジオボックスのグループ定義（各6項目）
    Public Structure ボックス項目Data
        Public mintFlag As Integer
        Public mstrGbxNm As String
        Public mintLocationX As Integer
        Public mintLocationY As Integer
        Public mintSizeWidth As Integer
        Public mintSizeHeight As Integer
        Public mblnchkNm1Flag As Boolean
        Public mintchkNm1_X As Integer
        Public mintchkNm1_Y As Integer
        Public mstrchkNm1 As String
        Public mblnchkNm1_Chk As Boolean
        Public mblnchkNm2Flag As Boolean
        Public mintchkNm2_X As Integer
        Public mintchkNm2_Y As Integer
        Public mstrchkNm2 As String
        Public mblnchkNm2_Chk As Boolean
        Public mblnchkNm3Flag As Boolean
        Public mintchkNm3_X As Integer
        Public mintchkNm3_Y As Integer
        Public mstrchkNm3 As String
        Public mblnchkNm3_Chk As Boolean
        Public mblnchkNm4Flag As Boolean
        Public mintchkNm4_X As Integer
        Public mintchkNm4_Y As Integer
        Public mstrchkNm4 As String
        Public mblnchkNm4_Chk As Boolean
        Public mblnchkNm5Flag As Boolean
        Public mintchkNm5_X As Integer
        Public mintchkNm5_Y As Integer
        Public mstrchkNm5 As String
        Public mblnchkNm5_Chk As Boolean
        Public mblnchkNm6Flag As Boolean
        Public mintchkNm6_X As Integer
        Public mintchkNm6_Y As Integer
        Public mstrchkNm6 As String
        Public mblnchkNm6_Chk As Boolean
    End Structure

    ''' <summary>
    ''' Thirty header names per entry; the report uses the first nine as column titles.
    ''' </summary>
    Public Structure 帳票ヘッダー項目Data
        Public mstrHeaderNm1, mstrHeaderNm2, mstrHeaderNm3, mstrHeaderNm4, mstrHeaderNm5 As String
        Public mstrHeaderNm6, mstrHeaderNm7, mstrHeaderNm8, mstrHeaderNm9, mstrHeaderNm10 As String
        Public mstrHeaderNm11, mstrHeaderNm12, mstrHeaderNm13, mstrHeaderNm14, mstrHeaderNm15 As String
        Public mstrHeaderNm16, mstrHeaderNm17, mstrHeaderNm18, mstrHeaderNm19, mstrHeaderNm20 As String
        Public mstrHeaderNm21, mstrHeaderNm22, mstrHeaderNm23, mstrHeaderNm24, mstrHeaderNm25 As String
        Public mstrHeaderNm26, mstrHeaderNm27, mstrHeaderNm28, mstrHeaderNm29, mstrHeaderNm30 As String
    End Structure

    Public Structure CommandData
        Public mstrCommand As String
    End Structure

    Public Structure Kyaku_Item
        Public lngKyaku As Long
        Public intSime_DateS As Integer
        Public intSime_DateE As Integer
    End Structure

    '----------------------------------------------------------------------------
    ' 機能：名称取得（見つからない時は空文字）
    '----------------------------------------------------------------------------
    Public Function gFnc店舗名称取得(ByVal intTenpo As Integer) As String
        ' Sets the key on the shared gobjTenpo, so its name field reflects the last store looked
        ' up; each call runs one query and the report calls this for every heading.
        With gobjTenpo
            .mintKAISYA = gintIni会社
            .mintCd = intTenpo
            If .fncTenpo_Check() Then Return .mstrTenpo_Name
        End With
        Return ""
    End Function

    Public Function gFnc顧客名称取得(ByVal lngKyaku As Long) As String
        ' fncKmf_Get reloads the whole buffer of gobjKmf, so afterwards mudtKMF(0) and the closing
        ' days describe this customer.
        If gobjKmf.fncKmf_Get(gintIni会社, lngKyaku) Then Return gobjKmf.mudtKMF(0).mstrNAME
        Return ""
    End Function

    Public Function gFnc顧客カナ氏名取得(ByVal lngKyaku As Long) As String
        ' Runs its own query, so getting both name and kana means two lookups of the same
        ' customer.
        If gobjKmf.fncKmf_Get(gintIni会社, lngKyaku) Then Return gobjKmf.mudtKMF(0).mstrKANA
        Return ""
    End Function

End Module
