' Produces a receivables ledger per customer and store. Main runs this small host form. Its Load
' event opens or reuses the shared database connection, copies the initial settings into globals,
' reads or creates the screen-definition XML and builds the gdtbMain columns. Its Shown event sets
' up the shared print-range dialog and shows it modally. The dialog raises events back into this
' form, and each output request runs the same path: validate the input, list the target customers
' with their closing-date ranges, run three queries through gFrm買掛売掛明細, and merge their rows into
' gdtbMain by an eight-column key. The sorted, filtered table then goes to the report form or to a
' CSV file, and mdecRec_Cnt tells the callers whether any rows exist.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

''' <summary>
''' The class is both the program's entry point and the receiver of the print-range dialog's events,
''' and most of its state lives in globals that it shares with that dialog and with the query form.
''' </summary>
Public Class mFrmMT0904A

    ''' <summary>
    ''' アプリケーションのメイン エントリ ポイントです。
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Load and Shown drive all the work, and the message loop ends when this form closes after
        ' the dialog returns.
        Application.Run(New mFrmMT0904A())
    End Sub

    ''' <summary>
    ''' This is True only when Load opened the connection itself, so FormClosed closes the
    ''' connection only in that case and leaves a connection that was already open for its owner.
    ''' </summary>
    Dim mblnDBOpen As Boolean
    ''' <summary>
    ''' This is a relative path: subXml_画面定義_Read appends it to the startup folder, and Shown passes
    ''' the same value to the dialog.
    ''' </summary>
    Private mstr画面定義_File As String = "\INI\MT0904A_売掛元帳.xml"
    Private mstrXml画面定義_File As String
    ''' <summary>
    ''' The same encoding is used both to read and to write the definition file, so the Japanese
    ''' captions survive the round trip.
    ''' </summary>
    Private Shift_JIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' Each field holds one comma-separated definition line. The lines come from the XML file, or
    ''' from the defaults in subXML_NoFile when the file does not exist.
    ''' </summary>
    Public mXml画面定義 As New XmlData
    ''' <summary>
    ''' XmlSerializer maps each public field of XmlData to an XML element. One instance serves for
    ''' both Deserialize and Serialize.
    ''' </summary>
    Private serializer As New XmlSerializer(GetType(XmlData))
    ''' <summary>
    ''' This count gates every output action. sub対象得意先条件取得 sets it to the number of customers, each
    ''' query step sets it to 1 on success, subErr_Syori sets it to 0, and sub問合せ実行処理 finally sets
    ''' it to the number of rows in gdtbMain.
    ''' </summary>
    Private mdecRec_Cnt As Decimal = 0 'Deciimalパラメータ設定用（マスタ用）
    Private mdecRec_Cnt_M As Decimal = 0 'Deciimalパラメータ設定用（マスタ用）
    Private mdecRec_Cnt_T As Decimal = 0 'Deciimalパラメータ設定用（トラン用）

    Private mTxtBox As NnsTextBox.NnsTextBox
    Private mintTag As Integer
    Private mstrCommand As String
    Private mintStepCo As Integer
    Private mintZan_S As Integer
    Private mintSiire As Integer
    Private mintHenpin As Integer
    Private mintTax As Integer
    Private mintSonota As Integer
    Private mintHarai As Integer
    Private mintZan_E As Integer
    Private mintBakGot_e As Integer

    ''' <summary>
    ''' On exit, the staff code, the staff level and the last CSV folder are written into the
    ''' settings object before psb共通終了 runs, so the values the user changed in this session are the
    ''' ones that get saved.
    ''' </summary>
    Private Sub mFrmMT0904A_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' The staff code is written as five digits, so 12 is saved as "00012". Its value may have
        ' been replaced from the dialog by the end action.
        gobjCommDB.Xml初期設定.Xml担当者 = Format(glngIni担当者, "00000")
        gobjCommDB.Xml初期設定.Xml担当Level = Format(gintIni担当Level, "0")
        ' This path changes only after a successful CSV write. The next run opens the file dialog
        ' there when the setting CSV_WRITE_Last is 1.
        gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast = gstrIniCSV_WRITE_PATHLast

        'Xmlへ書込
        gobjCommDB.psb共通終了()

        'データーベース切断
        '-------------------------------------
        If mblnDBOpen = True Then
            '共有接続のため開いてた場合のみ、閉じる
            gobjCommDB.mcnnMate.Close()
        End If
        ' The shared helper objects are released only after the connection has been closed,
        ' because the close goes through gobjCommDB.
        gobjCommDB = Nothing
        gobjTenpo = Nothing
        gobjBumon = Nothing
        gobjSystm = Nothing
        gobjSname = Nothing

        '-------------------------------------

        gFrmMs_Get = Nothing
        gFrm買掛売掛明細 = Nothing
        gFrmプリント範囲 = Nothing

    End Sub
    '----------------------------------------------------------------------------
    '　機能：　ロード時の処理
    '　引数：  sender            :システムが渡してきます
    '　　　　　e                 :システムが渡してきます
    '　戻値：  なし
    '----------------------------------------------------------------------------
    Private Sub mFrmMT0904A_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                              Handles Me.Load

        ' The version text ends up in slot 2 of the dialog's header.
        gstrVER = "Ver " & Me.ProductVersion
        ' The startup folder is also the base for the screen-definition file path, and it is given
        ' to the common object before its start routine runs.
        gstrAPL_PATH = Application.StartupPath
        gobjCommDB.mstrPATH = gstrAPL_PATH
        '共通クラスの共通初期値を取得
        If Not gobjCommDB.pfc共通開始(Nothing) Then
            ' End stops execution at once, so FormClosed does not run and nothing is written back
            ' to the settings file.
            MsgBox("プログラム開始できませんでした。強制終了いたします。")
            End
        End If

        '-------------------------------------
        'データーベース接続
        '-------------------------------------

        'ログインしてる場合
        If mcnnMate.State = ConnectionState.Closed Then
            '未接続時は接続
            If gobjCommDB.pfcDBOpen() = False Then
                ' A failed connection also ends the program immediately, before any helper object
                ' receives a connection.
                MsgBox("データベースに接続できませんでした。強制終了いたします。")
                End
            End If
            ' The global takes the new connection, so later screens that check mcnnMate find it
            ' open and reuse it.
            mcnnMate = gobjCommDB.mcnnMate
            ' Because this form opened the connection, FormClosed must close it.
            mblnDBOpen = True
        Else
            '既に接続がある場合は、それを使う
            gobjCommDB.mcnnMate = mcnnMate
            ' A connection that already existed is only borrowed, so it stays open after this
            ' program closes.
            mblnDBOpen = False
        End If


        ' Every helper object and both dialogs get the same connection. This must happen before
        ' the name-table and company lookups below, which already run queries.
        gobjTenpo.mcnnMate = gobjCommDB.mcnnMate
        gobjBumon.mcnnMate = gobjCommDB.mcnnMate
        gobjSyohn.mcnnMate = gobjCommDB.mcnnMate
        gobjSname.mcnnMate = gobjCommDB.mcnnMate
        gobjKmf.mcnnMate = gobjCommDB.mcnnMate
        gobjSystm.mcnnMate = gobjCommDB.mcnnMate
        gFrmMs_Get.mcnnMate = gobjCommDB.mcnnMate
        gFrm買掛売掛明細.gcnnMate = gobjCommDB.mcnnMate
        gFrmプリント範囲.mcnnMate = gobjCommDB.mcnnMate

        ' The common object is shared as well, because the helpers take their messages and
        ' settings from it.
        gobjTenpo.mobjcommDB = gobjCommDB
        gobjBumon.mobjcommDB = gobjCommDB
        gobjSystm.mobjcommDB = gobjCommDB
        gobjSyohn.mobjcommDB = gobjCommDB
        gobjSname.mobjcommDB = gobjCommDB
        gobjKmf.mobjcommDB = gobjCommDB
        gFrmプリント範囲.gobjCommDB = gobjCommDB
        'クラスから値取得
        gobjCommDB.pfcGetSysdate()
        ' The start date and time come from the database clock, not from the local machine.
        gintSTART_Date = gobjCommDB.mintSYSDATE
        gintSTART_Time = gobjCommDB.mintSYSDATE_Time

        ' CInt, CLng and CBool raise an exception on text that is not numeric or boolean, so every
        ' numeric setting in the file must hold a valid value.
        gintIni会社 = CInt(gobjCommDB.Xml初期設定.Xml会社)
        gintIni店舗 = CInt(gobjCommDB.Xml初期設定.Xml店舗)
        gstrIni名称 = gobjCommDB.Xml初期設定.Xml名称
        gintIni端末 = CInt(gobjCommDB.Xml初期設定.Xml端末)
        gstrIni端末名称 = gobjCommDB.Xml初期設定.Xml端末名称
        glngIni担当者 = CLng(gobjCommDB.Xml初期設定.Xml担当者)
        gintIni複数起動 = CInt(gobjCommDB.Xml初期設定.Xml複数起動)
        gstrIniオラクル = gobjCommDB.Xml初期設定.Xmlオラクル
        gstrIniCSV_READ_PATH = gobjCommDB.Xml初期設定.XmlCSV_READ_PATH
        gstrIniCSV_READ_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_READ_PATHLast
        gintIniCSV_READ_Last = CInt(gobjCommDB.Xml初期設定.XmlCSV_READ_Last)
        gstrIniCSV_WRITE_PATH = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATH
        gstrIniCSV_WRITE_PATHLast = gobjCommDB.Xml初期設定.XmlCSV_WRITE_PATHLast
        gintIniCSV_WRITE_Last = CInt(gobjCommDB.Xml初期設定.XmlCSV_WRITE_Last)
        gstrIniEXCEL_PATH = gobjCommDB.Xml初期設定.XmlEXCEL_PATH
        gstrIniPDF_PATH = gobjCommDB.Xml初期設定.XmlPDF_PATH
        gstrIniLOG_PATH = gobjCommDB.Xml初期設定.XmlLOG_PATH
        gstrIniLOG = gobjCommDB.Xml初期設定.XmlLOG
        gintIni端末Level = CInt(gobjCommDB.Xml初期設定.Xml端末Level)
        gintIni担当Level = CInt(gobjCommDB.Xml初期設定.Xml担当Level)
        gintIniメンテMode = CInt(gobjCommDB.Xml初期設定.XmlメンテMode)
        gblnIni実行chk = CBool(gobjCommDB.Xml初期設定.Xml実行チェック)
        gintIniSuperPassWord = CInt(gobjCommDB.Xml初期設定.XmlSuperPassWord)
        gintIniPrintNo = CInt(gobjCommDB.Xml初期設定.XmlPrintNo)
        gintIni検索 = CInt(gobjCommDB.Xml初期設定.Xml検索)
        gintIni処理店舗 = CInt(gobjCommDB.Xml初期設定.Xml処理店舗)
        gstrIniプリンター = gobjCommDB.Xml初期設定.Xmlプリンター
        gintIni週開始曜日 = CInt(gobjCommDB.Xml初期設定.Xml週開始曜日)
        gintIniTotalPage = CInt(gobjCommDB.Xml初期設定.XmlTotalPage)

        ' The lock flag stays 0 when the name-table entry with main code 999 and sub code 40 is
        ' missing.
        gintSyohnTenpoLock = 0
        With gobjSname
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 40
            ' When the entry exists, its VALUE1 becomes the lock flag that the product object uses
            ' in its own lookups.
            If .fncその他名_get() Then
                gintSyohnTenpoLock = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If
        End With
        gobjSyohn.mintSyohnTenpoLock = gintSyohnTenpoLock

        '引数情報をコントロール初期値用情報にセット
        mstrCommand = Command()    '引数を取得

        ' The command line is captured before this call, because the conversion that ends this
        ' call splits mstrCommand into gudtCommandData.
        subXml_画面定義_Read() '画面座標等情報取得

        ' The flag stays 0 when the name-table entry with main code 999 and sub code 234 is
        ' missing. When it is 1 and the processing store is 99999, the dialog's store range is
        ' locked to this terminal's store.
        gintParTenpoFlag = 0
        With gobjSname
            .mudtSNAME(0).mintKAISYA = gintIni会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 234
            If .fncその他名_get() Then
                gintParTenpoFlag = Convert.ToInt32(.mudtSNAME(0).mdecVALUE1)
            End If
        End With

        '******************************************************************
        '   会社マスタ(SYSTM)読込
        '******************************************************************
        gobjSystm.subシステム_Clear_All()
        ' The company record is cleared and reloaded for this company. It supplies the fiscal
        ' start (期首) and the closing day (締日) that the date manager uses.
        gobjSystm.mudtSYSTM(0).mintKAISYA = gintIni会社
        gobjSystm.fncシステム_get()
        gint期首 = gobjSystm.mudtSYSTM(0).mintHAJIME
        gint締日 = gobjSystm.mudtSYSTM(0).mintSIME

        ' The columns are built only once. Later runs clear the rows but keep the schema.
        subMainDataTable_Set()

    End Sub

    ''' <summary>
    ''' Shown runs once. Everything the dialog needs must be set before ShowDialog, because all
    ''' later work happens inside the dialog's modal loop.
    ''' </summary>
    Private Sub FrmMT0904A_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim intI As Integer

        With gFrmプリント範囲
            ' Only these four dialog events are attached here. Through them the dialog reports
            ' output keys, text entry, its first display and focus loss.
            AddHandler .Frmプリント範囲_Out, AddressOf gFrmプリント範囲_Out
            AddHandler .Frmプリント範囲_TxtIn, AddressOf gFrmプリント範囲_TxtIn
            AddHandler .Frmプリント範囲_ShownGo, AddressOf gFrmプリント範囲_ShownGo
            AddHandler .Frmプリント範囲_Lost, AddressOf gFrmプリント範囲_Lost

            ' The ledger prints no date-range specification.
            .PblnRbn2_Date_Syori = False '帳票の日付指定はない

            ' The dialog receives the same relative definition path as this form.
            .mstr画面定義_File = mstr画面定義_File

            ReDim .gudtCommandData(gudtCommandData.Length)
            ' After this assignment the dialog's field refers to the same array object as the
            ' global, so item flags changed through either name are seen by both, and
            ' FncTenpo_Nm_Get relies on that.
            .gudtCommandData = gudtCommandData

            ReDim .gudtチェックボックス項目Data(gudtチェックボックス項目Data.Length)
            .gudtチェックボックス項目Data = gudtチェックボックス項目Data

            ReDim .gudtラジオボックス項目Data(gudtラジオボックス項目Data.Length)
            .gudtラジオボックス項目Data = gudtラジオボックス項目Data

            ReDim .gudt項目Data(gudt項目Data.Length)
            .gudt項目Data = gudt項目Data

            '画面の初期値セット
            gHeaderTitle = gudt項目Data(0).mstrMemo1.TrimEnd()
            ' With the default definition, gHeaderTitle is "売掛元帳", and the caption becomes
            ' gstrPGMID followed by that title, with all full-width and half-width spaces removed.
            .Text = gstrPGMID & Replace(Replace(gHeaderTitle, "　", ""), " ", "")

            'ヘッダー用項目セット
            With .CntHP
                ' Header slots 0 to 8 hold the program name, the company name, the version, and
                ' the store, terminal and staff numbers with their labels.
                .mcntHP_Init()
                .mcntHP_NAME(0) = gHeaderTitle   'プログラム名
                .mcntHP_NAME(1) = gstrIni名称
                .mcntHP_NAME(2) = gstrVER
                .mcntHP_NAME(3) = "店舗番号:"
                .mcntHP_NAME(4) = Format(gintIni店舗, "####0")

                .mcntHP_NAME(5) = "端末番号:"
                .mcntHP_NAME(6) = Format(gintIni端末, "####0")
                .mcntHP_NAME(7) = "担当者:"
                .mcntHP_NAME(8) = Format(glngIni担当者, "####0")
                ' The printer name from the definition is shown in slot 11 only when it is not
                ' blank, so the default definition (an empty printer) leaves the slot as
                ' mcntHP_Init set it.
                If Len(mXml画面定義.Xmlプリンター.Trim) > 0 Then
                    .mcntHP_NAME(11) = mXml画面定義.Xmlプリンター
                End If
                .mcntHP_Disp()
            End With

            'フッタ設定
            With .CntFP
                ' The footer slot index is the function-key number. Slots 13 to 24 form a second
                ' bank of twelve, as the copy loop below shows, so slots 13 and 17 sit at F1 and
                ' F5 of that bank.
                .mcntFP_Init()

                '共通
                .mcntFPintF_FUNC(0) = True      'デリートキーの文字
                ' Slot 1 (F1) is the key that ends the program. It is dispatched to gFrmプリント範囲_Out
                ' as 1.
                .mcntFPintF_FUNC(1) = True      'エスケープキーの文字
                .mcntFPstrL_NAME(1) = "F1"        'エスケープボタン上の文字
                .mcntFPstrB_NAME(1) = "終了"      'エスケープボタン下の文字
                .mcntFPcolBColor(1) = Color.LightCoral
                .mcntFPcolFColor(1) = Color.Black
                .mcntFPintF_FUNC(3) = False       'デリートキーの文字
                .mcntFPstrL_NAME(3) = "F3"        'デリートボタン上の文字
                .mcntFPstrB_NAME(3) = "中止"      'デリートボタン下の文字
                .mcntFPcolBColor(3) = Color.LightPink
                .mcntFPcolFColor(3) = Color.Red
                .mcntFPintF_FUNC(5) = True      'Ｆ５キーの文字
                .mcntFPstrL_NAME(5) = "F5"        'Ｆ５ボタン上の文字
                .mcntFPstrB_NAME(5) = "表示"      'Ｆ５ボタン下の文字
                .mcntFPcolBColor(5) = gcolB表示
                .mcntFPcolFColor(5) = gcolF表示
                .mcntFPintF_FUNC(6) = True      'Ｆ６キーの文字
                .mcntFPstrL_NAME(6) = "F6"        'Ｆ６ボタン上の文字
                .mcntFPstrB_NAME(6) = "即印字"    'Ｆ６ボタン下の文字
                .mcntFPcolBColor(6) = gcolB即印字
                .mcntFPcolFColor(6) = gcolF即印字
                .mcntFPintF_FUNC(7) = True      'Ｆ７キーの文字
                .mcntFPstrL_NAME(7) = "F7"        'Ｆ７ボタン上の文字
                .mcntFPstrB_NAME(7) = "ＰＤＦ"      'Ｆ７ボタン下の文字
                .mcntFPcolBColor(7) = gcolBＰＤＦ
                .mcntFPcolFColor(7) = gcolFＰＤＦ
                .mcntFPintF_FUNC(8) = False      'Ｆ８キーの文字
                .mcntFPstrL_NAME(8) = "F8"        'Ｆ８ボタン上の文字
                .mcntFPstrB_NAME(8) = "ＣＳＶ"      'Ｆ８ボタン下の文字
                .mcntFPcolBColor(8) = gcolBＣＳＶ
                .mcntFPcolFColor(8) = gcolFＣＳＶ

                ' F12 is defined but disabled, and no Fkey override below enables it.
                .mcntFPintF_FUNC(12) = False      'Ｆ12キーの文字
                .mcntFPstrL_NAME(12) = "F12"        'Ｆ12ボタン上の文字
                .mcntFPstrB_NAME(12) = "実行"      'Ｆ12ボタン下の文字
                .mcntFPcolBColor(12) = Color.White
                .mcntFPcolFColor(12) = Color.Black

                ' Slot 13 is F1 in the second bank. It is labelled as the staff-change key.
                .mcntFPintF_FUNC(13) = False      'Ｆ１キーの文字
                .mcntFPstrL_NAME(13) = "F1 "      'Ｆ１ボタン上の文字
                .mcntFPstrB_NAME(13) = "担当者"   'Ｆ１ボタン下の文字
                .mcntFPcolBColor(13) = Color.LightGray
                .mcntFPcolFColor(13) = Color.Black

                ' Slot 17 is F5 in the second bank. Out handles it as 17 and opens the settings
                ' dialog.
                .mcntFPintF_FUNC(17) = False      '実行Encキーの文字
                .mcntFPstrL_NAME(17) = "F5 "      '実行Encボタン上の文字
                .mcntFPstrB_NAME(17) = "設定"     '実行Encボタン下の文字
                .mcntFPcolBColor(17) = Color.LightGray
                .mcntFPcolFColor(17) = Color.Black

                '--------------------------------------
                '= ファンクションキーの使用可否をセット
                For intI = 1 To 12 * 2
                    gFrmプリント範囲.Fkey(intI) = .mcntFPintF_FUNC(intI)
                Next
                ' The footer is drawn once with the flags as they were set above.
                .cntsubFP_Disp(1)

            End With

            ' The cancel flag starts cleared, so the first focus loss runs its validation.
            .mblnChk_Cancel = False '初期化

            ' The staff number is shown again with five digits ("00012" for 12), replacing the
            ' "####0" form set in the header block.
            .CntHP.mcntHP_NAME(8) = Format(glngIni担当者, "00000")

            .CntHP.mcntHP_Disp()


            ' These overrides follow the copy loop, so keys that the footer setup marked False,
            ' such as F3, F8, slot 13 and slot 17, end up enabled.
            .Fkey(1) = True
            .Fkey(3) = True

            .Fkey(5) = True
            .Fkey(6) = True
            .Fkey(7) = True
            .Fkey(8) = True

            .Fkey(13) = True '担当者
            .Fkey(17) = True '設定

            ' subFkey_Function applies the final Fkey flags to the dialog.
            .subFkey_Function()

            ' With the default definition, these set the initial checks: 店舗合計 in the first check
            ' group, 顧客コード order in the first radio group and 取引有のみ in the second.
            .gudtチェックボックス項目Data(1).mblnchkNm2_Chk = True
            .gudtラジオボックス項目Data(1).mblnchkNm1_Chk = True
            .gudtラジオボックス項目Data(2).mblnchkNm1_Chk = True
            ' ShowDialog blocks until the dialog closes, and all queries and outputs run meanwhile
            ' in the handlers below.
            .ShowDialog()

            ' This form is tiny and serves only as the host; the dialog's modal loop disables it
            ' while the screen is open. Closing it when the dialog returns ends the application.
            Me.Close() 'メイン画面を閉じる
        End With

    End Sub


    Private Sub subCommand_処理()

        With gFrmプリント範囲

            '--------------------------------
            '=   日指定チェック
            If .gudtラジオボックス項目Data(2).mintFlag = 1 Then
                If gudtCommandData(1).mstrCommand = Nothing Then
                    .gudtラジオボックス項目Data(2).mblnchkNm6_Chk = True
                Else
                    If IsNumeric(gudtCommandData(1).mstrCommand) = False Then
                        .gudtラジオボックス項目Data(2).mblnchkNm6_Chk = True
                    Else
                        If CInt(gudtCommandData(1).mstrCommand) = 0 Then
                            .gudtラジオボックス項目Data(2).mblnchkNm6_Chk = True
                        Else
                            Select Case CInt(gudtCommandData(1).mstrCommand)
                                Case 1
                                    .gudtラジオボックス項目Data(2).mblnchkNm1_Chk = True
                                Case 2
                                    .gudtラジオボックス項目Data(2).mblnchkNm2_Chk = True
                                Case 3
                                    .gudtラジオボックス項目Data(2).mblnchkNm3_Chk = True
                                Case 4
                                    .gudtラジオボックス項目Data(2).mblnchkNm4_Chk = True
                                Case 5
                                    .gudtラジオボックス項目Data(2).mblnchkNm5_Chk = True
                                Case 6
                                    .gudtラジオボックス項目Data(2).mblnchkNm6_Chk = True
                                Case Else
                                    .gudtラジオボックス項目Data(2).mblnchkNm6_Chk = True
                            End Select
                        End If
                    End If
                End If
            End If
        End With

    End Sub

    '----------------------------------------------------------------------------
    ' 機能：画面定義XMLの読込
    '----------------------------------------------------------------------------
    Private Sub subXml_画面定義_Read()
        Dim sr As StreamReader

        ' The full path is the startup folder followed by "\INI\MT0904A_売掛元帳.xml".
        mstrXml画面定義_File = gstrAPL_PATH & mstr画面定義_File

        ' Both branches end in subXml_to_項目Data. When the file is missing, the defaults are first
        ' written to disk and then parsed exactly like a file that was read.
        If File.Exists(mstrXml画面定義_File) Then
            sr = New StreamReader(mstrXml画面定義_File, Shift_JIS)
            Try
                ' The conversion call is inside the Try, so a line with too few comma-separated
                ' fields or a non-numeric number also falls into the Catch, and not only a
                ' malformed XML document.
                mXml画面定義 = CType(serializer.Deserialize(sr), XmlData)
                sr.Close()
                subXml_to_項目Data()
            Catch ex As Exception
                With gobjCommDB
                    ' Message 90 is shown only if the message table returns it. The program ends
                    ' in either case.
                    If .FncGET_MSG(90, 90) Then
                        MsgBox(.mstrMsg_1)
                    End If
                End With
                ' A file that cannot be read shows message 90 and ends the program (Close during
                ' Load does not stop the form from showing under Mono). Item data is not filled.
                sr.Close()
                End
            End Try
        Else
            ' The defaults are written to disk here, so the next start reads them from the file.
            subXML_NoFile()
            subXml_to_項目Data()
        End If

    End Sub

    '----------------------------------------------------------------------------
    ' 機能：画面定義XMLが無い場合、初期値で作成
    '----------------------------------------------------------------------------
    Private Sub subXML_NoFile()
        ' The writer is opened with append False, so the file is created or fully overwritten.
        Dim sw As StreamWriter

        ' This first line is only a header that names the fields. Field 0 of every definition line
        ' is a usage label that the parsers skip, and fields 1 to 18 map to Name, Flag, Key, PosX,
        ' PosY, Index, TabStop, Home, Order, NoteFlag, NoteContents, ToTxtFlag, InitFrom, InitTo,
        ' NnsMaxByte, CopyFlag, Memo1 and Memo2.
        mXml画面定義.Xml名称 = "Dummy,Name              ,Flag,Key,PosX,PosY,Inde,Tabs,Home,Order,Note,NoteContents          ,ToTxtFlag,InitFrom,     InitTo       ,NnsMaxByte,CopyFlag,Memo1                                                      ,Meno2             ,"
        ' The title line becomes item 0. Its Memo1 field, "売掛元帳" followed by spaces, is trimmed
        ' into gHeaderTitle in Shown.
        mXml画面定義.Xmlタイトル = "Use   ,             ,0001,000,0000,0000,0000,0000,0999,00000,0000,                      ,000000000,0000000000000,0000000000000,0000000000,00000000,売掛元帳                                ,                  ,"
        ' The store item is item 1, for example Flag 1 (used), position (220,124), range 0 to
        ' 99999 (InitTo "0000000099999" parses to 99999) and a maximum of 5 bytes.
        mXml画面定義.Xml店舗 = "Use   　　,店舗コード*: ,0001,001,0220,0124,0001,0001,0003,00001,0000,店舗                  ,000000001,0000000000000,0000000099999,0000000005,00000001,店舗を設定してください。　０－９９９９９                   ,                  ,"
        mXml画面定義.Xml年月 = "Use       ,基準年月*:   ,0001,002,0220,0176,0002,0001,0900,00000,0002,年月                  ,000000000,0000000000000,0000000999999,0000000008,00000000,年月を設定してください。                                   ,                  ,"
        mXml画面定義.Xml日付 = "Use       ,基準日付*:   ,0001,003,0220,0201,0003,0001,0900,00000,0002,日付                  ,000000001,0000000000000,0000099999999,0000000008,00000000,日付を設定してください。                                   ,                  ,"
        mXml画面定義.Xml大分類 = "Notuse  ,大分類*:     ,0000,004,0220,0232,0000,0001,0007,00000,0000,大分類                ,000000001,0000000000000,0000000009999,0000000004,00000001,大分類を設定してください。　０－９９９９                   ,                  ,"
        mXml画面定義.Xml分類 = "Notuse    ,分類*:       ,0000,005,0220,0232,0000,0001,0006,00000,0000,分類                  ,000000001,0000000000000,0000000009999,0000000004,00000001,分類を設定してください。　０－９９９９                     ,                  ,"
        mXml画面定義.Xml部門 = "Notuse    ,部門*:       ,0000,006,0220,0282,0000,0001,0005,00001,0000,部門                  ,000000000,0000000000000,0000000009999,0000000004,00000001,部門を設定してください。　０－９９９９                     ,                  ,"
        mXml画面定義.Xml仕入先 = "NotUse  ,仕入先*:     ,0000,007,0220,0293,0000,0001,0008,00001,0000,仕入先                ,000000001,0000000000000,0000000999999,0000000006,00000001,仕入先を設定してください。　０－９９９９９９               ,                  ,"
        mXml画面定義.Xmlメーカー = "Notuse,メーカー*:   ,0000,008,0220,0382,0000,0001,0009,00001,0000,メーカー              ,000000000,0000000000000,0000999999999,0000000009,00000001,メーカーを設定してください。　０－９９９９９９９９９       ,                  ,"
        mXml画面定義.Xml商品 = "Notuse    ,商品*:       ,0000,009,0220,0332,0000,0001,0101,00001,0000,商品　　              ,000000000,0000000000000,9999999999999,0000000013,00000001,商品を設定してください。　０－９９９９９９９９９           ,                  ,"
        mXml画面定義.Xml得意先 = "Use     ,得意先*:     ,0001,010,0220,0293,0005,0001,0022,00001,0000,得意先　              ,000000001,0000000000000,9999999999999,0000000013,00000001,得意先を設定してください。　０－９９９９９９９９９         ,                  ,"
        mXml画面定義.Xml担当者 = "Notuse  ,担当者*:   　,0000,011,0220,0234,0000,0001,0014,00001,0000,担当者　　            ,000000001,0000000000000,0000000099999,0000000005,00000001,担当者を設定してください。　０－９９９９９９９９９         ,                  ,"
        mXml画面定義.Xmlクラス = "Notuse  ,クラス*:   　,0000,012,0220,0432,0000,0001,0023,00001,0000,クラス　　            ,000000001,0000000000000,0000000009999,0000000004,00000001,クラスを設定してください。　０－９９９９                   ,                  ,"
        mXml画面定義.Xml委託 = "Notuse    ,委託   :     ,0000,013,0220,0554,0000,0001,0999,00001,0000,委託　　　            ,000000001,0000000000000,0000000000009,0000000001,00000001,委託を設定してください。　０－９  　　               　　　,                  ,"
        ' The closing-day item, item 14, takes two bytes. Its text is read back by Sub締日処理, where
        ' 0 means a base-date range and 99 means month end.
        mXml画面定義.Xmlレポート = "Use　 ,締日 :    　 ,0001,015,0220,0236,0004,0001,0999,00001,0001,00-基準日付 ??-締日基準 ,000000000,0000000000000,0000000009999,0000000002,00000001,締日を設定してください。０＝基準日付範囲　？？＝締日　９９＝月末,                  ,"
        mXml画面定義.Xmlレジ = "NotUse    ,レジ番号 :   ,0000,015,0220,0480,0000,0001,0999,00001,0000,レジ番号　            ,000000001,0000000000000,0000000009999,0000000004,00000001,レジ番号を設定してください。　０－９９９９  　　      　　 ,                  ,"
        ' A check or radio line has the group flag in field 1, the group caption in field 2, the
        ' box position and size in fields 3 to 6, and then four fields per option (flag, X, Y,
        ' caption) for six options, ending at field 30.
        mXml画面定義.Xmlチェック1 = "Use     ,1,プリント店舗  ,220,430,590,062,1,152,024,個別店舗  ,1,388,024,店舗合計  ,0,588,024,NotUse    ,0,788,024,NotUse    ,0,588,024,NotUse    ,0,588,024,box6    ,,,"
        mXml画面定義.Xmlチェック2 = "Use     ,1,明細プリント  ,220,500,590,062,1,152,024,明細行プリントする,0,388,024,店舗合計  ,0,588,024,NotUse    ,0,788,024,NotUse    ,0,588,024,NotUse    ,0,588,024,box6    ,,,"
        ' The leading full-width space sits in field 0, which the parser ignores.
        mXml画面定義.Xmlラジオ1 = "　Use     ,1,出力順    　  ,820,110,180,150,1,030,040,顧客コード,1,030,080,顧  客  名,1,030,120,カナ名,0,040,150,クラス別  ,0,588,024,NotUse    ,0,588,024,NotUse  ,,,"
        mXml画面定義.Xmlラジオ2 = "　Use     ,1,プリント条件  ,820,280,180,150,1,030,040,取引有のみ,1,030,080,全  て    ,0,040,120,メーカー  ,0,040,160,４半期    ,0,040,200,年　次    ,1,040,240,期間指定,,,"
        ' Field 1 is 0, so the third radio group (月範囲は) is switched off.
        mXml画面定義.Xmlラジオ3 = "　使用禁止,0,月範囲は      ,220,480,590,062,1,152,024,カレンダー,1,338,024,締日単位  ,0,040,110,NotUse    ,0,040,150,NotUse    ,0,040,190,NotUse    ,0,060,240,NotUse  ,,,"
        ' Each report-header line needs at least 31 comma-separated fields, because fields 1 to 30
        ' are read by position.
        mXml画面定義.Xml帳票ヘッダーA = "Dummy,伝票日付,伝票番号,取引区分,明細部（商・部）,売掛売上,売掛返品,売掛入金,残高,備考,,,,,,,,,,,,,,,,,,,,,,,"
        mXml画面定義.Xml帳票ヘッダーB = "Dummy,    ,        ,         ,        ,        ,      ,      ,        ,        ,      ,      ,        ,        ,      ,      ,,,,,,,,,,,,,,,,,"
        mXml画面定義.Xml帳票ヘッダーC = "Dummy,商品,商品名称,売上数量,売上金額,構成比,前年比,売上数量,売上金額,構成比,前年比,売上数量,売上金額,構成比,前年比,,,,,,,,,,,,,,,,,"
        mXml画面定義.Xml帳票ヘッダーD = "Dummy,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,"
        ' An empty printer name keeps header slot 11 at the value mcntHP_Init gave it.
        mXml画面定義.Xmlプリンター = ""

        sw = New StreamWriter(mstrXml画面定義_File, False, Shift_JIS)
        serializer.Serialize(sw, mXml画面定義)
        sw.Close()

    End Sub

    '----------------------------------------------------------------------------
    ' 機能：画面定義を各項目Dataへ変換
    '----------------------------------------------------------------------------
    Private Sub subXml_to_項目Data()
        ' The fixed indices matter: item 1 is the store, which FncTenpo_Nm_Get and the
        ' common-condition builder read, and item 14 is the closing day.
        Dim strData() As String

        gudt項目Data(0).mintHome = 14

        ' Items 0 to 15 are filled in this fixed order. Each line is split on commas and parsed by
        ' position.
        strData = Split(mXml画面定義.Xmlタイトル, ",")
        sub各項目定義変換処理(strData, 0)
        strData = Split(mXml画面定義.Xml店舗, ",")
        sub各項目定義変換処理(strData, 1)
        strData = Split(mXml画面定義.Xml年月, ",")
        sub各項目定義変換処理(strData, 2)
        strData = Split(mXml画面定義.Xml日付, ",")
        sub各項目定義変換処理(strData, 3)
        strData = Split(mXml画面定義.Xml大分類, ",")
        sub各項目定義変換処理(strData, 4)
        strData = Split(mXml画面定義.Xml分類, ",")
        sub各項目定義変換処理(strData, 5)
        strData = Split(mXml画面定義.Xml部門, ",")
        sub各項目定義変換処理(strData, 6)
        strData = Split(mXml画面定義.Xml仕入先, ",")
        sub各項目定義変換処理(strData, 7)
        strData = Split(mXml画面定義.Xmlメーカー, ",")
        sub各項目定義変換処理(strData, 8)
        strData = Split(mXml画面定義.Xml商品, ",")
        sub各項目定義変換処理(strData, 9)
        strData = Split(mXml画面定義.Xml得意先, ",")
        sub各項目定義変換処理(strData, 10)
        strData = Split(mXml画面定義.Xml担当者, ",")
        sub各項目定義変換処理(strData, 11)
        strData = Split(mXml画面定義.Xmlクラス, ",")
        sub各項目定義変換処理(strData, 12)
        strData = Split(mXml画面定義.Xml委託, ",")
        sub各項目定義変換処理(strData, 13)
        strData = Split(mXml画面定義.Xmlレポート, ",")
        sub各項目定義変換処理(strData, 14)
        strData = Split(mXml画面定義.Xmlレジ, ",")
        sub各項目定義変換処理(strData, 15)

        ' The check groups, the radio groups and the report headers are numbered from 1, and
        ' element 0 of those arrays is not filled.
        strData = Split(mXml画面定義.Xmlチェック1, ",")
        subチェックボックス定義変換処理(strData, 1)
        strData = Split(mXml画面定義.Xmlチェック2, ",")
        subチェックボックス定義変換処理(strData, 2)

        strData = Split(mXml画面定義.Xmlラジオ1, ",")
        subラジオボックス定義変換処理(strData, 1)
        strData = Split(mXml画面定義.Xmlラジオ2, ",")
        subラジオボックス定義変換処理(strData, 2)
        strData = Split(mXml画面定義.Xmlラジオ3, ",")
        subラジオボックス定義変換処理(strData, 3)

        strData = Split(mXml画面定義.Xml帳票ヘッダーA, ",")
        sub帳票ヘッダー項目定義変換処理(strData, 1)
        strData = Split(mXml画面定義.Xml帳票ヘッダーB, ",")
        sub帳票ヘッダー項目定義変換処理(strData, 2)
        strData = Split(mXml画面定義.Xml帳票ヘッダーC, ",")
        sub帳票ヘッダー項目定義変換処理(strData, 3)
        strData = Split(mXml画面定義.Xml帳票ヘッダーD, ",")
        sub帳票ヘッダー項目定義変換処理(strData, 4)

        ' The printer name is published globally for the report side.
        gstrPrinterNm = mXml画面定義.Xmlプリンター

        '引数
        strData = Split(mstrCommand, ",")
        ' Up to five comma-separated command-line arguments go into gudtCommandData(1) to (5). An
        ' empty command line yields one empty string in slot 1.
        subＣｏｍｍａｎｄ項目定義変換処理(strData)

    End Sub

    ''' <summary>
    ''' Argument n goes into slot n+1. Arguments after the fifth are ignored, and slots with no
    ''' argument keep their previous values.
    ''' </summary>
    Private Sub subＣｏｍｍａｎｄ項目定義変換処理(ByVal strData() As String)
        Dim intI As Integer

        For intI = 0 To strData.GetUpperBound(0)
            Select Case intI
                Case 0
                    gudtCommandData(1).mstrCommand = strData(0)
                Case 1
                    gudtCommandData(2).mstrCommand = strData(1)
                Case 2
                    gudtCommandData(3).mstrCommand = strData(2)
                Case 3
                    gudtCommandData(4).mstrCommand = strData(3)
                Case 4
                    gudtCommandData(5).mstrCommand = strData(4)
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Field 0 ("Dummy") is skipped, and fields 1 to 30 become header names 1 to 30. A shorter line
    ''' raises an out-of-range exception, which the caller's Catch turns into message 90 and the end
    ''' of the program.
    ''' </summary>
    Private Sub sub帳票ヘッダー項目定義変換処理(ByVal strData() As String, ByVal intI As Integer)

        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm1 = strData(1)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm2 = strData(2)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm3 = strData(3)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm4 = strData(4)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm5 = strData(5)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm6 = strData(6)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm7 = strData(7)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm8 = strData(8)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm9 = strData(9)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm10 = strData(10)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm11 = strData(11)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm12 = strData(12)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm13 = strData(13)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm14 = strData(14)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm15 = strData(15)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm16 = strData(16)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm17 = strData(17)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm18 = strData(18)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm19 = strData(19)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm20 = strData(20)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm21 = strData(21)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm22 = strData(22)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm23 = strData(23)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm24 = strData(24)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm25 = strData(25)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm26 = strData(26)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm27 = strData(27)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm28 = strData(28)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm29 = strData(29)
        gudt帳票ヘッダー項目Data(intI).mstrHeaderNm30 = strData(30)

    End Sub

    ''' <summary>
    ''' With the default first check line, the flag is 1, the caption is プリント店舗, the box sits at
    ''' (220,430) and is 590 wide and 62 high, and option 1 is enabled at (152,24) with the caption
    ''' 個別店舗.
    ''' </summary>
    Private Sub subチェックボックス定義変換処理(ByVal strData() As String, ByVal intI As Integer)

        gudtチェックボックス項目Data(intI).mintFlag = CInt(strData(1))
        gudtチェックボックス項目Data(intI).mstrGbxNm = strData(2)
        gudtチェックボックス項目Data(intI).mintLocationX = CInt(strData(3))
        gudtチェックボックス項目Data(intI).mintLocationY = CInt(strData(4))
        gudtチェックボックス項目Data(intI).mintSizeWidth = CInt(strData(5))
        gudtチェックボックス項目Data(intI).mintSizeHeight = CInt(strData(6))
        ' CBool accepts the numeric text "1" or "0" and turns it into True or False.
        gudtチェックボックス項目Data(intI).mblnchkNm1Flag = CBool(strData(7))
        gudtチェックボックス項目Data(intI).mintchkNm1_X = CInt(strData(8))
        gudtチェックボックス項目Data(intI).mintchkNm1_Y = CInt(strData(9))
        gudtチェックボックス項目Data(intI).mstrchkNm1 = strData(10)
        gudtチェックボックス項目Data(intI).mblnchkNm2Flag = CBool(strData(11))
        gudtチェックボックス項目Data(intI).mintchkNm2_X = CInt(strData(12))
        gudtチェックボックス項目Data(intI).mintchkNm2_Y = CInt(strData(13))
        gudtチェックボックス項目Data(intI).mstrchkNm2 = strData(14)
        gudtチェックボックス項目Data(intI).mblnchkNm3Flag = CBool(strData(15))
        gudtチェックボックス項目Data(intI).mintchkNm3_X = CInt(strData(16))
        gudtチェックボックス項目Data(intI).mintchkNm3_Y = CInt(strData(17))
        gudtチェックボックス項目Data(intI).mstrchkNm3 = strData(18)
        gudtチェックボックス項目Data(intI).mblnchkNm4Flag = CBool(strData(19))
        gudtチェックボックス項目Data(intI).mintchkNm4_X = CInt(strData(20))
        gudtチェックボックス項目Data(intI).mintchkNm4_Y = CInt(strData(21))
        gudtチェックボックス項目Data(intI).mstrchkNm4 = strData(22)
        gudtチェックボックス項目Data(intI).mblnchkNm5Flag = CBool(strData(23))
        gudtチェックボックス項目Data(intI).mintchkNm5_X = CInt(strData(24))
        gudtチェックボックス項目Data(intI).mintchkNm5_Y = CInt(strData(25))
        gudtチェックボックス項目Data(intI).mstrchkNm5 = strData(26)
        gudtチェックボックス項目Data(intI).mblnchkNm6Flag = CBool(strData(27))
        gudtチェックボックス項目Data(intI).mintchkNm6_X = CInt(strData(28))
        gudtチェックボックス項目Data(intI).mintchkNm6_Y = CInt(strData(29))
        gudtチェックボックス項目Data(intI).mstrchkNm6 = strData(30)

    End Sub

    ''' <summary>
    ''' Radio lines use the same field layout as check lines. Only the target array differs.
    ''' </summary>
    Private Sub subラジオボックス定義変換処理(ByVal strData() As String, ByVal intI As Integer)

        gudtラジオボックス項目Data(intI).mintFlag = CInt(strData(1))
        gudtラジオボックス項目Data(intI).mstrGbxNm = strData(2)
        gudtラジオボックス項目Data(intI).mintLocationX = CInt(strData(3))
        gudtラジオボックス項目Data(intI).mintLocationY = CInt(strData(4))
        gudtラジオボックス項目Data(intI).mintSizeWidth = CInt(strData(5))
        gudtラジオボックス項目Data(intI).mintSizeHeight = CInt(strData(6))
        gudtラジオボックス項目Data(intI).mblnchkNm1Flag = CBool(strData(7))
        gudtラジオボックス項目Data(intI).mintchkNm1_X = CInt(strData(8))
        gudtラジオボックス項目Data(intI).mintchkNm1_Y = CInt(strData(9))
        gudtラジオボックス項目Data(intI).mstrchkNm1 = strData(10)
        gudtラジオボックス項目Data(intI).mblnchkNm2Flag = CBool(strData(11))
        gudtラジオボックス項目Data(intI).mintchkNm2_X = CInt(strData(12))
        gudtラジオボックス項目Data(intI).mintchkNm2_Y = CInt(strData(13))
        gudtラジオボックス項目Data(intI).mstrchkNm2 = strData(14)
        gudtラジオボックス項目Data(intI).mblnchkNm3Flag = CBool(strData(15))
        gudtラジオボックス項目Data(intI).mintchkNm3_X = CInt(strData(16))
        gudtラジオボックス項目Data(intI).mintchkNm3_Y = CInt(strData(17))
        gudtラジオボックス項目Data(intI).mstrchkNm3 = strData(18)
        gudtラジオボックス項目Data(intI).mblnchkNm4Flag = CBool(strData(19))
        gudtラジオボックス項目Data(intI).mintchkNm4_X = CInt(strData(20))
        gudtラジオボックス項目Data(intI).mintchkNm4_Y = CInt(strData(21))
        gudtラジオボックス項目Data(intI).mstrchkNm4 = strData(22)
        gudtラジオボックス項目Data(intI).mblnchkNm5Flag = CBool(strData(23))
        gudtラジオボックス項目Data(intI).mintchkNm5_X = CInt(strData(24))
        gudtラジオボックス項目Data(intI).mintchkNm5_Y = CInt(strData(25))
        gudtラジオボックス項目Data(intI).mstrchkNm5 = strData(26)
        gudtラジオボックス項目Data(intI).mblnchkNm6Flag = CBool(strData(27))
        gudtラジオボックス項目Data(intI).mintchkNm6_X = CInt(strData(28))
        gudtラジオボックス項目Data(intI).mintchkNm6_Y = CInt(strData(29))
        gudtラジオボックス項目Data(intI).mstrchkNm6 = strData(30)

    End Sub

    ''' <summary>
    ''' Captions are stored with their padding, so "店舗コード*: " keeps its trailing spaces. Numbers
    ''' such as "0000000099999" parse to 99999 regardless of the leading zeros.
    ''' </summary>
    Private Sub sub各項目定義変換処理(ByVal strData() As String, ByVal intI As Integer)

        gudt項目Data(intI).mstrName = strData(1)
        gudt項目Data(intI).mintFlag = CInt(strData(2))
        gudt項目Data(intI).mintKey = CInt(strData(3))
        gudt項目Data(intI).mintPosX = CInt(strData(4))
        gudt項目Data(intI).mintPosY = CInt(strData(5))
        gudt項目Data(intI).mintIndex = CInt(strData(6))
        gudt項目Data(intI).mintTabStop = CInt(strData(7))
        gudt項目Data(intI).mintHome = CInt(strData(8))
        gudt項目Data(intI).mintOrder = CInt(strData(9))
        gudt項目Data(intI).mintNoteFlag = CInt(strData(10))
        gudt項目Data(intI).mstrNoteContents = strData(11)
        gudt項目Data(intI).mintToTxtFlag = CInt(strData(12))
        ' The From and To limits are read as Long, so values up to the thirteen nines of the
        ' product and customer items fit.
        gudt項目Data(intI).mlngInitFrom = CLng(strData(13))
        gudt項目Data(intI).mlngInitTo = CLng(strData(14))
        gudt項目Data(intI).mintNnsMaxByte = CInt(strData(15))
        gudt項目Data(intI).mintCopyFlag = CInt(strData(16))
        gudt項目Data(intI).mstrMemo1 = strData(17)
        gudt項目Data(intI).mstrMemo2 = strData(18)

    End Sub

    ''' <summary>
    ''' This returns the dialog's store name for a code. It is used when the store range is locked
    ''' to this terminal's store.
    ''' </summary>
    Public Function FncTenpo_Nm_Get(intCd As Integer) As String
        Dim strNm As String = ""

        With gFrmプリント範囲
            ' The store item is forced on for the name lookup. The dialog shares gudt項目Data, so
            ' its flag is kept aside to be put back.
            Dim intFlag As Integer = .gudt項目Data(1).mintFlag
            .gudt項目Data(1).mintFlag = 1
            strNm = .fncTenpo_Nm_Get(intCd)
            .gudt項目Data(1).mintFlag = intFlag
        End With

        Return strNm

    End Function

    'テキスト入力されたら、次の項目へ
    Public Sub gFrmプリント範囲_TxtIn(e As Integer)

        Select Case e

            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' This runs when the dialog first appears. A processing store of 99999 normally leaves the
    ''' store range editable, unless the name-table flag locks it to this terminal's store.
    ''' </summary>
    Private Sub gFrmプリント範囲_ShownGo()  '初動フォーカス設定用

        With gFrmプリント範囲

            If gintIni処理店舗 = 99999 Then

                If gintParTenpoFlag = 1 Then
                    ' From and To are both set to the terminal's store, for example "12" and "12".
                    ' The check function uses From for both ends when the To box is hidden.
                    .txt店舗From.Text = CStr(gintIni店舗)
                    .txt店舗To.Text = CStr(gintIni店舗)

                    ' Only the From name label is filled, because the To label is hidden.
                    .lbl店舗NmFrom.Text = (FncTenpo_Nm_Get(gintIni店舗))
                    .lbl店舗NmTo.Text = ""
                    ' The store boxes are disabled and the To side is hidden, so the user cannot
                    ' widen the range.
                    .txt店舗From.Enabled = False
                    .txt店舗To.Enabled = False
                    .lbl店舗.Enabled = True
                    .lbl店舗NmFrom.Enabled = True
                    .lbl店舗NmTo.Enabled = False
                    .lbl店舗から.Enabled = False
                    .cbo店舗From.Enabled = False
                    .cbo店舗To.Enabled = False

                    .txt店舗From.Visible = True
                    .txt店舗To.Visible = False
                    .lbl店舗.Visible = True
                    .lbl店舗NmFrom.Visible = True
                    .lbl店舗NmTo.Visible = False
                    .lbl店舗から.Visible = False
                    .cbo店舗From.Visible = True
                    .cbo店舗To.Visible = False

                End If
            Else
                ' For a specific processing store, the store item's ToTxtFlag is cleared and the
                ' year-month text is preselected for typing.
                gFrmプリント範囲.gudt項目Data(1).mintToTxtFlag = 0
                gFrmプリント範囲.txt年月From.SelectAll()

            End If
        End With

    End Sub

    ''' <summary>
    ''' The first focus goes to the store From box only when every store may be processed and the
    ''' store item is in use. Otherwise it goes to the year-month, or to the date From box when a
    ''' specific processing store is set.
    ''' </summary>
    Public Sub gFrmプリント範囲_Disp_New_Go()
        With gFrmプリント範囲
            If gintIni処理店舗 = 99999 Then
                If .gudt項目Data(1).mintFlag = 1 Then
                    .txt店舗From.Focus()
                Else
                    .txt年月From.Focus()
                End If
            Else
                .txt日付From.Focus()

            End If
        End With

    End Sub

    'テキストChg時の処理
    Public Sub gFrmプリント範囲_TxtChg(e As Integer)

        With gFrmプリント範囲

            Select Case e

                Case Else

            End Select
        End With

    End Sub

    Public Sub gFrmプリント範囲_Lost(e As Integer)  '各コントロールでフォーカスを失った時の処理

        ' FormClosed sets the dialog reference to Nothing, so a late focus event must not touch
        ' it.
        If gFrmプリント範囲 Is Nothing Then Exit Sub

        With gFrmプリント範囲

            ' While the cancel flag is set, one focus-loss validation is skipped. The flag is
            ' cleared below, so only that one event is affected.
            If .mblnChk_Cancel = False Then

                Select Case e

                    ' Leaving control 3 or control 27 recomputes the date fields from the
                    ' year-month and closing-day texts.
                    Case 3, 27
                        Sub締日処理()


                    Case Else

                        '未処理項目
                End Select
            End If

            .mblnChk_Cancel = False 'ここで初期化
        End With

    End Sub
    ''' <summary>
    ''' This turns the closing-day text into visible date fields. Key 0 lets the user type a date
    ''' range, and any other key hides the From date and derives the To date from the selected
    ''' year-month.
    ''' </summary>
    Private Sub Sub締日処理()

        Dim intYM As Integer
        Dim intKey As Integer
        Dim intD As Integer

        With gFrmプリント範囲
            ' Val yields 0 for blank or partial text where CInt would raise an exception, so
            ' "YYYY/MM" becomes the integer YYYYMM.
            intYM = CInt(Val(Replace(.txt年月From.Text, "/", "")))
            ' Val also makes an empty closing-day box count as 0, which is the base-date mode.
            intKey = CInt(Val(.txtレポートFrom.Text))

            intD = 0

            ' Key 0 means base-date mode: both date boxes and the From combo are shown for manual
            ' entry.
            If intKey = 0 Then
                .txt日付From.Visible = True
                .cbo日付From.Visible = True
                .txt日付To.Visible = True
            Else
                .txt日付From.Visible = False
                .cbo日付From.Visible = False
                .txt日付To.Visible = True

                ' Keys 1 to 27 are treated as a day of the month.
                If intKey < 28 Then
                    ' For example, key 20 gives YYYYMM * 100 + 20, which is shown as YYYY/MM/20.
                    intD = intYM * 100 + intKey
                    .txt日付To.Text = Format(intD, "0000/00/00")  '年月
                Else

                    ' Any key of 28 or more is normalised to 99 in both the text box and the local
                    ' value, so 28, 31 and 99 all mean month end.
                    .txtレポートFrom.Text = "99"
                    intKey = 99
                    ' The date manager starts from day 1 of the selected month, with the company's
                    ' fiscal start, its closing day and the week start.
                    intD = intYM * 100 + 1
                    With gobj日付管理
                        .mint期首 = gint期首
                        .mint締日 = gint締日
                        .mint週開始 = gintIni週開始曜日
                        .mintStartDate = intD
                        .mintEndDate = intD
                        .Fnc日付範囲取得()
                        .Fnc年月範囲取得()

                        ' The To date becomes the end date of the month that the date manager
                        ' computed.
                        gFrmプリント範囲.txt日付To.Text = Format(.mintEnd月日付, "0000/00/00")
                    End With
                End If

            End If
        End With

    End Sub


    'ラジオボックスが変更になったら
    Public Sub gFrmプリント範囲_Rbn1Chg(e As Integer)

        Select Case e
            Case 1

            Case 2

            Case 3

            Case 4

            Case 5

        End Select

    End Sub

    Public Sub gFrmプリント範囲_Rbn2Chg(e As Integer)

        Select Case e
            Case 1

            Case 2

            Case 3

            Case 4

            Case 5

        End Select

    End Sub

    Public Sub gFrmプリント範囲_Rbn3Chg(e As Integer)

        Select Case e
            Case 1

            Case 2

            Case 3

            Case 4

            Case 5

        End Select

    End Sub

    Public Sub gFrmプリント範囲_Chk1Chg(e As Integer)

        Select Case e
            Case 1

            Case 2

            Case 3

            Case 4

            Case 5

        End Select

    End Sub

    Public Sub gFrmプリント範囲_Chk2Chg(e As Integer)

        Select Case e
            Case 1

            Case 2

            Case 3

            Case 4

            Case 5

        End Select

    End Sub

    Public Sub gFrmプリント範囲_Got(e As Integer)  '各コントロールでフォーカス取得時

        If mintBakGot_e <> e Then  '以前のフォーカス位置てコメント表示
            mintBakGot_e = e
            With gFrmプリント範囲

                Select Case e
                    Case Else
                        '未処理項目
                End Select

            End With
        End If
    End Sub

    ''' <summary>
    ''' This is the dispatcher for the dialog's function keys. Before every action, the progress bar
    ''' is reset and the message line is cleared.
    ''' </summary>
    Public Sub gFrmプリント範囲_Out(e As Integer)  '表示、印字等のアクション要求（フォームやファンクションボタンのアクション）


        Dim objrptPrint As mFrmRptPrint
        Dim intMsgNo As Integer = 0
        objrptPrint = New mFrmRptPrint()

        With gFrmプリント範囲
            ' The progress value is set to 0 before the progress bar is drawn, so no bar from an
            ' earlier run remains.
            .CntFP.mcntFPintPbar(1) = 0
            .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示
            '= メッセージクリア
            .CntFP.mcntFPstrMsg = ""
            ' The empty message line is drawn here.
            .CntFP.cntsubFP_Disp(5)
            ' Key codes: 17 is the settings key, 1 ends the program, 5 shows the report on screen,
            ' 6 prints immediately, 7 writes a PDF, 8 writes a CSV and 3 cancels.
            Select Case e
                ' The settings dialog opens modally on top of the print-range dialog.
                Case 17  '設定
                    Dim frm As FrmMT0904A_設定
                    frm = New FrmMT0904A_設定()
                    frm.ShowDialog()
                    frm = Nothing
                    ' The footer is redrawn without Shift after the settings dialog closes (Shift's key-up went to the dialog).
                    .CntFP.mcntFPblnShift = False
                    ' The footer is drawn again so the unshifted labels come back.
                    .CntFP.cntsubFP_Disp(1)

                Case 1   'End

                    ' The staff code from the dialog is copied into the global, so FormClosed
                    ' saves it.
                    glngIni担当者 = .glngIni担当者

                    ' The dialog closes first; Shown then closes this hidden main form, which ends the
                    ' program (closing it here, inside the dialog's loop, leaves Mono's main loop running).
                    gFrmプリント範囲.Close()

                ' Display, immediate print and PDF share the same steps: check the input, run the
                ' query, and continue only if gdtbMain has rows.
                Case 5  '表示
                    ' When the check fails, nothing is queried and mdecRec_Cnt keeps its previous
                    ' value.
                    If Fnc実行条件チェック() = True Then
                        '初期検索処理   
                        sub問合せ実行処理()
                        ' mdecRec_Cnt now holds the row count of gdtbMain, set at the end of
                        ' sub問合せ実行処理.
                        If mdecRec_Cnt > 0 Then
                            ' gintPrintType tells the report form which output to make: 1 for
                            ' screen display, 2 for immediate print, 3 for PDF.
                            gintPrintType = 1
                            objrptPrint.ShowDialog()
                            objrptPrint = Nothing
                        Else
                            ' Message 15 appears in the footer here, in addition to the message
                            ' box the query already showed.
                            If gobjCommDB.FncGET_MSG(15, 15) Then
                                gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1 '該当するデーターがありません
                            End If
                            gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
                        End If
                    End If

                ' An empty result needs no footer message here, because the query has already
                ' shown message 15 in a message box.
                Case 6   '即印字
                    If Fnc実行条件チェック() = True Then
                        '初期検索処理   
                        sub問合せ実行処理()
                        If mdecRec_Cnt > 0 Then
                            gintPrintType = 2
                            objrptPrint.ShowDialog()
                            objrptPrint = Nothing
                        End If
                    End If

                ' For PDF, message 28 is shown first, then the file dialog opens. The report runs
                ' only when the file dialog returns status 0.
                Case 7   'PDF
                    If Fnc実行条件チェック() = True Then
                        '初期検索処理   
                        sub問合せ実行処理()
                        If mdecRec_Cnt > 0 Then
                            ' The message is fetched only after data was found, so an empty result
                            ' leaves the footer blank.
                            If gobjCommDB.FncGET_MSG(28, 28) Then
                                gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1   'PDFファイル書出しします。しばらくお待ちください。
                            End If
                            gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
                            ' The returned value is the file dialog's status, and subPDFFile_Out
                            ' has already shown a message for every status.
                            intMsgNo = subPDFFile_Out()
                            ' Status 0 means a file was chosen, so the report form runs with type
                            ' 3.
                            If intMsgNo = 0 Then
                                gintPrintType = 3
                                objrptPrint.ShowDialog()
                                objrptPrint = Nothing
                            End If
                        Else
                            gFrmプリント範囲.CntFP.mcntFPstrMsg = ""
                            .CntFP.cntsubFP_Disp(5)
                        End If
                    End If

                ' The CSV rows are written straight from gdtbMain without the report form.
                Case 8   'ｃｓｖ
                    If Fnc実行条件チェック() = True Then
                        '初期検索処理   
                        sub問合せ実行処理()
                        ' When there are no rows, the footer message is only cleared.
                        If mdecRec_Cnt > 0 Then
                            subＣＳＶ書出処理()
                        Else
                            .CntFP.mcntFPstrMsg = ""
                            .CntFP.cntsubFP_Disp(5)
                        End If
                    End If

                ' Cancel puts the locked store range back when the range is tied to the terminal's
                ' store.
                Case 3   '中止時戻し
                    ' Only the locked mode is restored. In the other modes the user's entries stay
                    ' as they are.
                    If gintParTenpoFlag = 1 Then
                        .txt店舗From.Text = CStr(gintIni店舗)
                        .txt店舗To.Text = CStr(gintIni店舗)
                        .lbl店舗NmFrom.Text = (FncTenpo_Nm_Get(gintIni店舗))
                        .lbl店舗NmTo.Text = ""
                    End If

            End Select
            ' The cancel flag is cleared after every action, so the next focus loss validates
            ' normally.
            .mblnChk_Cancel = False 'ここで初期化
        End With

    End Sub

    ''' <summary>
    ''' This returns True only when the dialog reports no field error, at least one store mode is
    ''' checked, and the customer range contains customers. As a side effect, it fills gKyaku_Item
    ''' and the store range.
    ''' </summary>
    Private Function Fnc実行条件チェック() As Boolean
        Dim intCnt As Integer

        Dim lngCCD_From As Long
        Dim lngCCD_To As Long

        ' Both customer boxes must hold numbers when this runs, because CLng converts them before
        ' the dialog's error flag is looked at.
        lngCCD_From = CLng(gFrmプリント範囲.txt得意先From.Text)
        lngCCD_To = CLng(gFrmプリント範囲.txt得意先To.Text)

        '項目チェック
        If gFrmプリント範囲.mblnERR_On Then
            ' The dialog keeps its own field errors, so this function adds only the checks that
            ' cover several fields.
            Return False
        End If

        '共通条件設定

        gblnTenpo_Item = gFrmプリント範囲.chk1_1.Checked
        ' Individual-store mode (chk1_1) and total mode (chk1_2) can both be on. Each source row
        ' then feeds a per-store row and a row under store 99999.
        gblnTenpo_All = gFrmプリント範囲.chk1_2.Checked

        ' The detail checkbox controls whether the item-detail query runs and whether tax rows are
        ' added.
        gblnItem = gFrmプリント範囲.chk2_1.Checked
        With gFrmプリント範囲

            ' The store range is taken from the text boxes as they are.
            gintTenpo_S = CInt(.txt店舗From.Text)
            ' A hidden To box means the range is locked to one store, so From is used for both
            ' ends.
            If .txt店舗To.Visible = True Then
                gintTenpo_E = CInt(.txt店舗To.Text)
            Else
                gintTenpo_E = CInt(.txt店舗From.Text)
            End If

        End With

        ' Without either store mode there would be no key to store rows under, so the run is
        ' refused with message 17.
        If gblnTenpo_Item = False And gblnTenpo_All = False Then
            ' The message appears in the footer only if the message table returns it. The refusal
            ' happens either way.
            If gobjCommDB.FncGET_MSG(17, 17) Then
                gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1  '店舗を正しく入力してください
            End If
            gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            Return False
        End If

        '顧客範囲取得 処理
        '---------------
        With gobjKmf
            ' The customer lookup is limited to this company.
            .mintKaisya = gintIni会社
            ' This fills dtbKmf with the customers in the code range. If the lookup itself fails,
            ' False is returned without a message.
            If .Fnc顧客売掛範囲取得_CCD(dtbKmf, lngCCD_From, lngCCD_To, 0, 99) = True Then
                intCnt = dtbKmf.Rows.Count
                ' An empty customer range sets the count to 0 and returns False. The caller then
                ' shows no message, because the query never runs.
                If intCnt = 0 Then
                    mdecRec_Cnt = 0
                    Return False
                End If
                ' This builds one gKyaku_Item entry per customer that qualifies, each with its own
                ' date range.
                sub対象得意先条件取得(intCnt)

            Else
                ' A failed lookup leaves mdecRec_Cnt unchanged.
                Return False
            End If
        End With

        Return True

    End Function

    ''' <summary>
    ''' This writes gdtbMain to a CSV file the user picks. The title line, the column header and the
    ''' data rows are written in that order, and only status 0 from the file dialog leads to a
    ''' write.
    ''' </summary>
    Private Sub subＣＳＶ書出処理()

        'ファイル書出　処理中です。しばらくお待ちください。
        If gobjCommDB.FncGET_MSG(26, 26) Then
            gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1   'ＣＳＶファイル書出し中です。
        End If
        gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

        ' The dialog title is the header title without spaces followed by "ＣＳＶ書出し", for example
        ' "売掛元帳ＣＳＶ書出し".
        gobjCommDB.mstrCSV_Write_Title = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "ＣＳＶ書出し"

        ' When the setting is 1, the dialog opens in the last folder used. Otherwise it opens in
        ' the fixed CSV folder from the settings.
        If gintIniCSV_WRITE_Last = 1 Then
            gobjCommDB.mstrCSV_Write_Path = gstrIniCSV_WRITE_PATHLast
        Else
            gobjCommDB.mstrCSV_Write_Path = gstrIniCSV_WRITE_PATH
        End If

        ' The suggested file name is the title plus "_" plus the program ID plus ".csv".
        gobjCommDB.mstrCSV_Write_Name = Replace(Replace(gHeaderTitle, "　", ""), " ", "") &
                                             "_" & gstrPGMID & ".csv"

        ' The filter and the extension check restrict the choice to .CSV files.
        gobjCommDB.mstrCSV_Write_Filter = "CSVファイル(*.csv)|*.CSV"
        gobjCommDB.mstrCSV_Write_Filter_Chk = ".CSV"
        'ファイル選択ダイアログ表示
        gobjCommDB.pfcCSV_Write_Main()

        '戻り値によって、処理を振分
        Select Case gobjCommDB.mintCSV_Write_Status
            ' Status 0 means a file was chosen. The last-folder setting is updated only if every
            ' row was written.
            Case 0
                'CSVファイル出力処理Call
                If fncCSV_Write_Head() = True Then
                    If fncCSV_Write_Item() = True Then
                        If gobjCommDB.FncGET_MSG(27, 27) Then
                            gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1   '処理を終了しました
                        End If
                        gFrmプリント範囲.CntFP.cntsubFP_Disp(5)

                        'Saveの成功時のみパスを保存
                        gstrIniCSV_WRITE_PATHLast = gobjCommDB.mstrCSV_Write_Path
                    End If
                Else
                    'ｴﾗｰ処理
                End If
            ' Status 1 is reported with message 21, the message for a file that is already open.
            Case 1
                If gobjCommDB.FncGET_MSG(21, 21) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1  'ファイルは既にオープンされています
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            ' Status 2 is reported with message 22.
            Case 2
                If gobjCommDB.FncGET_MSG(22, 22) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            ' Any other status is reported with message 20 and nothing is written.
            Case Else
                If gobjCommDB.FncGET_MSG(20, 20) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1 '処理を中止しました
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
        End Select

    End Sub

    ''' <summary>
    ''' This writes the first line (the title and the program ID), then the column header. It
    ''' returns False as soon as either write fails.
    ''' </summary>
    Private Function fncCSV_Write_Head() As Boolean
        Dim strWork As String

        ' The title line carries its own vbCrLf after the program ID in brackets.
        strWork = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "(" & gstrPGMID & ")" & vbCrLf

        ' This first write passes False as the second argument, while the header and the data rows
        ' pass True.
        If gobjCommDB.pfcCSV_Write_Item(gstrPGMID, False, strWork) Then
            If fncCSV_Write_Title() = True Then
                Return True
            Else
                'ｴﾗｰ処理
                Return False
            End If
        Else
            'ｴﾗｰ処理
            If gobjCommDB.FncGET_MSG(20, 20) Then
                MsgBox(gobjCommDB.mstrMsg_1) '処理を中止しました
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' The header has 15 columns, and the data rows match them: store, store name, customer,
    ''' customer name, row label, slip date, slip number, transaction class, class name, item name,
    ''' sales, returns, receipts, balance and note.
    ''' </summary>
    Private Function fncCSV_Write_Title() As Boolean

        Dim strWork As String

        ' The blank column after the customer name holds each row's label (前残, 明細 or 伝票計). The
        ' blank column after the class holds the class name.
        strWork = "店舗,店舗名称,得意先,得意先名称,,"
        strWork += "伝票日付,伝票番号,取引区分,,明細名（商・部）,"
        strWork += "売掛売上,売掛返品,売掛入金,残高,備考"

        ' A write failure shows message 20 in a message box and stops the CSV output.
        If gobjCommDB.pfcCSV_Write_Item(gstrPGMID, True, strWork) Then
            Return True
        Else
            'ｴﾗｰ処理
            If gobjCommDB.FncGET_MSG(20, 20) Then
                MsgBox(gobjCommDB.mstrMsg_1) '処理を中止しました
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' Rows are written in the physical order of gdtbMain, which sub問合せ実行処理 has already sorted. The
    ''' running balance depends on that order.
    ''' </summary>
    Private Function fncCSV_Write_Item() As Boolean
        Dim strWork As String
        Dim intCW As Integer
        Dim decZan As Decimal

        intCW = 0
        ' The progress bar's maximum is the number of rows, and it advances by one per row
        ' written.
        gFrmプリント範囲.CntFP.mcntFPintPbar(0) = gdtbMain.Rows.Count
        gFrmプリント範囲.CntFP.mcntFPintPbar(1) = intCW
        ' The function returns True unless a write fails, in which case the loop ends with False.
        fncCSV_Write_Item = True
        ' Each store/customer group starts with its type 0 row, because that row's SDATE of 0
        ' sorts first, so the balance restarts at each group.
        For Each ExcelRow As DataRow In gdtbMain.Rows

            intCW += 1
            gFrmプリント範囲.CntFP.mcntFPintPbar(1) = intCW
            gFrmプリント範囲.CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示
            ' A store code of 99999 marks the all-store total, which is written with a blank store
            ' code and the name 店舗合計.
            strWork = ""
            '= データ書込処理

            If CInt(ExcelRow("TENPO")) = 99999 Then
                '店舗
                strWork = strWork & ","
                '店舗名称
                strWork = strWork & "店舗合計,"
            Else
                '店舗
                strWork = strWork & ExcelRow("TENPO").ToString & ","
                '店舗名称
                strWork = strWork & gFnc店舗名称取得(CInt(ExcelRow("TENPO"))) & ","
            End If
            '得意先
            strWork = strWork & ExcelRow("KYAKUCD").ToString & ","
            '得意先名称
            strWork = strWork & gFnc顧客名称取得(CLng(ExcelRow("KYAKUCD"))) & ","
            ' TYPE 0 is the opening balance, TYPE 1 an item line and TYPE 2 a slip total. decZan
            ' carries the balance from the opening row through the slip totals of the same group.
            Select Case CInt(ExcelRow("TYPE"))
                ' The opening-balance row writes eight empty columns and then the balance,
                ' matching the positions in the header.
                Case 0 'Zan
                    decZan = 0
                    strWork = strWork & "前残,"        '前残
                    strWork = strWork & ","        '伝票日付
                    strWork = strWork & ","        '伝票番号
                    strWork = strWork & ","        '取引区分
                    strWork = strWork & ","        '区分名称
                    strWork = strWork & ","        '明細名
                    strWork = strWork & ","        '売掛売上
                    strWork = strWork & ","        '売掛返品
                    strWork = strWork & ","        '売掛入金
                    strWork = strWork & ExcelRow("ZAN").ToString & ","        '残高
                    strWork = strWork & ","        '備考
                    ' The running balance restarts from this customer's opening balance.
                    decZan = CDec(ExcelRow("ZAN"))
                ' Item lines show the item name with its sales and returns. Their receipt and
                ' balance columns stay empty, so they do not change the running balance.
                Case 1 ' 明細
                    ' Type 1 rows exist only when detail output is on, either from the detail
                    ' query or as 消費税等 rows.
                    If gblnItem = True Then
                        strWork = strWork & "明細" & ","        '明細
                        strWork = strWork & ","        '伝票日付
                        strWork = strWork & ","        '伝票番号
                        strWork = strWork & ","        '取引区分
                        strWork = strWork & ","        '区分名称
                        strWork = strWork & ExcelRow("JANNM").ToString & ","        '明細名
                        strWork = strWork & ExcelRow("URIAGE").ToString & ","        '売掛売上
                        strWork = strWork & ExcelRow("HENPIN").ToString & ","        '売掛返品
                        strWork = strWork & ","        '売掛入金
                        strWork = strWork & ","        '残高
                        strWork = strWork & ","        '備考
                    End If
                ' Slip totals carry the date, the slip number, the class and its name, and the
                ' three amounts.
                Case 2
                    strWork = strWork & "伝票計" & ","        '合計
                    strWork = strWork & ExcelRow("SDATE").ToString & ","        '年月日
                    strWork = strWork & ExcelRow("DENP").ToString & ","        '伝票番号
                    strWork = strWork & ExcelRow("KUBN").ToString & ","        '取引区分
                    strWork = strWork & ExcelRow("KUBNNM").ToString & ","        '名称
                    strWork = strWork & ","        '明細名
                    strWork = strWork & ExcelRow("URIAGE").ToString & ","        '売掛売上
                    strWork = strWork & ExcelRow("HENPIN").ToString & ","        '売掛返品
                    strWork = strWork & ExcelRow("NYUKIN").ToString & ","        '売掛入金
                    ' The balance is the previous balance plus sales plus returns minus receipts.
                    ' For example, 1000 + 500 + 0 - 200 gives 1300.
                    decZan += CDec(ExcelRow("URIAGE")) + CDec(ExcelRow("HENPIN")) - CDec(ExcelRow("NYUKIN"))

                    ' The balance is written from the running total, not from the row's ZAN
                    ' column, which stays 0 for slip totals.
                    strWork = strWork & decZan & ","        '残高額
                    strWork = strWork & ExcelRow("MEMO").ToString & ","        '備考

            End Select


            ' Each row is written as soon as it is built, so a failure leaves the rows before it
            ' in the file.
            If gobjCommDB.pfcCSV_Write_Item(gstrPGMID, True, strWork) Then
                '正常
            Else
                'ｴﾗｰ処理
                If gobjCommDB.FncGET_MSG(20, 20) Then
                    MsgBox(gobjCommDB.mstrMsg_1) '処理を中止しました
                End If
                ' A failed write skips the success message and leaves the last-folder setting
                ' unchanged.
                Return False
            End If
        Next

    End Function

    '========================================================
    '   データーテーブル作成
    '========================================================
    Private Sub subMainDataTable_Set()

        '初期化時に、全画面で展開するテーブルを初期化する．
        gdtbMain.Clear()

        ' プライマリキーの設定を行う
        Dim pk(7) As DataColumn
        ' The primary key is TENPO, KYAKUCD, SDATE, DENP, TYPE, SEQ, LINE and KUBN, in that order.
        ' Every Rows.Find call below passes its eight values in this order. This must run only
        ' once, because adding the same column names a second time raises an exception.
        pk(0) = gdtbMain.Columns.Add("TENPO", GetType(Integer))
        gdtbMain.Columns("TENPO").DefaultValue = 0
        pk(1) = gdtbMain.Columns.Add("KYAKUCD", GetType(Long))
        gdtbMain.Columns("KYAKUCD").DefaultValue = 0
        pk(2) = gdtbMain.Columns.Add("SDATE", GetType(Integer))
        gdtbMain.Columns("SDATE").DefaultValue = 0
        pk(3) = gdtbMain.Columns.Add("DENP", GetType(Integer))
        gdtbMain.Columns("DENP").DefaultValue = 0
        pk(4) = gdtbMain.Columns.Add("TYPE", GetType(Integer))
        ' The key separates the three row kinds. An opening-balance row has zeros everywhere
        ' except the store and the customer.
        gdtbMain.Columns("TYPE").DefaultValue = 0 '()=0前残  =1 伝票明細   =2 伝票合計
        pk(5) = gdtbMain.Columns.Add("SEQ", GetType(Integer))
        gdtbMain.Columns("SEQ").DefaultValue = 0
        pk(6) = gdtbMain.Columns.Add("LINE", GetType(Long))
        gdtbMain.Columns("LINE").DefaultValue = 0   '  ソート用行番号
        pk(7) = gdtbMain.Columns.Add("KUBN", GetType(Long))
        gdtbMain.Columns("KUBN").DefaultValue = 0   '  取引区分
        ' Setting the key lets Find locate a row. Adding a second row with the same eight values
        ' would raise an exception, so every Insert is guarded by a Find.
        gdtbMain.PrimaryKey = pk

        ' The columns after the key carry values only: names, amounts and notes.
        gdtbMain.Columns.Add("KUBNNM", GetType(String))  '区分名称
        gdtbMain.Columns("KUBNNM").DefaultValue = ""

        gdtbMain.Columns.Add("JAN", GetType(Long))  'JANコード
        gdtbMain.Columns("JAN").DefaultValue = 0
        gdtbMain.Columns.Add("JANNM", GetType(String))  '商品名
        gdtbMain.Columns("JANNM").DefaultValue = ""

        gdtbMain.Columns.Add("KOSU", GetType(Long))     '個数
        gdtbMain.Columns("KOSU").DefaultValue = 0
        ' The amount columns are Long. The Decimal sums computed in the update routines are
        ' converted when they are stored.
        gdtbMain.Columns.Add("URIAGE", GetType(Long))     '売上額・金額（税抜き)
        gdtbMain.Columns("URIAGE").DefaultValue = 0
        gdtbMain.Columns.Add("HENPIN", GetType(Long))     '返品額・金額（税抜き)
        gdtbMain.Columns("HENPIN").DefaultValue = 0
        gdtbMain.Columns.Add("NYUKIN", GetType(Long))     '入金額・金額（税抜き)
        gdtbMain.Columns("NYUKIN").DefaultValue = 0
        ' ZAN is used only on opening-balance rows.
        gdtbMain.Columns.Add("ZAN", GetType(Long))     '残額・金額（税抜き)
        gdtbMain.Columns("ZAN").DefaultValue = 0
        gdtbMain.Columns.Add("MEMO", GetType(String))  '案内
        gdtbMain.Columns("MEMO").DefaultValue = ""
        gdtbMain.Columns.Add("MEMO1", GetType(String))  '案内
        gdtbMain.Columns("MEMO1").DefaultValue = ""
        gdtbMain.Columns.Add("KYAKUNM", GetType(String))  '得意先名称
        gdtbMain.Columns("KYAKUNM").DefaultValue = ""
        gdtbMain.Columns.Add("KYAKUKANA", GetType(String))  '得意先カナ名称
        gdtbMain.Columns("KYAKUKANA").DefaultValue = ""

    End Sub
    '------------------------------------------------------------------------------------
    '=  前残データーセット
    '------------------------------------------------------------------------------------
    Private Sub Sub前残データ_Set(ByVal dROW As DataRow)

        Dim intTenpo As Integer
        Dim lngkyaku As Long
        Dim ROW(7) As Object

        'Key値でデーターがあるか検索
        'データーが無ければ、追加
        '   無ければ更新

        intTenpo = CInt(dROW("GTENPO"))
        ' GTENPO and GKAYKU come from the query's result table.
        lngkyaku = CLng(dROW("GKAYKU"))

        ' In individual-store mode, each result row adds to the opening row of its own store and
        ' customer.
        If gblnTenpo_Item = True Then
            '個別店舗設定時
            ROW(0) = intTenpo
            ROW(1) = lngkyaku
            ROW(2) = 0
            ROW(3) = 0
            ROW(4) = 0
            ROW(5) = 0
            ROW(6) = 0
            ROW(7) = 0

            ' The key is zero apart from the store and the customer, which is exactly the key that
            ' sub前残行のチェック creates.
            Dim rowFIND As DataRow = gdtbMain.Rows.Find(ROW)
            'Data探し
            '探す

            If rowFIND Is Nothing Then
                'データーが無ければ追加
                subMain_Insert_前残(dROW, intTenpo, lngkyaku)
            Else
                ' When the row already exists, for example one created by sub前残行のチェック or by an
                ' earlier result row, the amount is added to it.
                subMain_Update_前残(rowFIND, dROW)
            End If

        End If

        ' In total mode, balances from every store go into one row under store 99999. For example,
        ' customer 5 with 300 at store 1 and 200 at store 2 gets rows of 300 and 200, plus a 99999
        ' row of 500.
        If gblnTenpo_All = True Then
            '合計店舗設定時
            ROW(0) = 99999
            ROW(1) = lngkyaku
            ROW(2) = 0
            ROW(3) = 0
            ROW(4) = 0
            ROW(5) = 0
            ROW(6) = 0
            ROW(7) = 0

            ' The same Find and Insert-or-Update step runs for the total key.
            Dim rowFIND As DataRow = gdtbMain.Rows.Find(ROW)
            'Data探し
            '探す

            If rowFIND Is Nothing Then
                'データーが無ければ追加
                subMain_Insert_前残(dROW, 99999, lngkyaku)
            Else
                ' Repeated rows for the same customer keep adding to its total.
                subMain_Update_前残(rowFIND, dROW)
            End If

        End If

    End Sub
    '------------------------------------
    '=  データー追加
    '------------------------------------
    Private Sub subMain_Insert_前残(ByVal Row As DataRow, ByVal intTenpo As Integer, ByVal lngkyaku As Long)

        ' The new row starts at zero and receives its amount through the update routine, so
        ' inserting and updating use the same formula. LINE keeps its default of 0.
        Dim rowData As DataRow = gdtbMain.NewRow()  '行データーを作成

        rowData("TENPO") = intTenpo
        rowData("KYAKUCD") = lngkyaku
        rowData("SDATE") = 0
        rowData("DENP") = 0
        rowData("TYPE") = 0
        rowData("SEQ") = 0
        rowData("KUBN") = 0
        rowData("KUBNNM") = ""
        rowData("JAN") = 0
        rowData("JANNM") = ""
        rowData("KOSU") = 0
        rowData("URIAGE") = 0
        rowData("HENPIN") = 0
        rowData("NYUKIN") = 0
        rowData("ZAN") = 0
        rowData("MEMO1") = ""  '備考
        rowData("MEMO1") = ""  '備考
        rowData("KYAKUNM") = gFnc顧客名称取得(lngkyaku)  '得意先名称取得
        rowData("KYAKUKANA") = gFnc顧客カナ氏名取得(lngkyaku) '得意先なカナ名称取得

        ' The amount is applied before Rows.Add, so the row enters the table complete.
        subMain_Update_前残(rowData, Row)
        '新たに作成した行データーをテーブルに追加
        gdtbMain.Rows.Add(rowData)

    End Sub
    '------------------------------------
    '= データー更新
    '------------------------------------
    Private Sub subMain_Update_前残(ByVal rowFind As DataRow, ByVal ROW As DataRow)
        ' The carried-over amount TOT1_KURI is added to the current balance.
        rowFind("ZAN") = CDec(rowFind("ZAN")) + CDec(ROW("TOT1_KURI"))

    End Sub
    '==============================================================================
    Private Sub Sub伝票合計データ_Set(ByVal dROW As DataRow)

        Dim intTenpo As Integer
        Dim lngkyaku As Long
        Dim ROW(7) As Object

        'Key値でデーターがあるか検索
        'データーが無ければ、追加
        '   無ければ更新

        intTenpo = CInt(dROW("GTENPO"))
        ' Each result row becomes one slip-total row per active store mode.
        lngkyaku = CLng(dROW("GKAYKU"))

        ' An opening row is created first when missing, so every group that has slips starts with
        ' a type 0 row. CSV output and the zero-balance filter both depend on that row.
        If gblnTenpo_Item = True Then
            '個別店舗設定時
            sub前残行のチェック(intTenpo, lngkyaku)

            ROW(0) = intTenpo
            ROW(1) = lngkyaku
            ROW(2) = CInt(dROW("GDATE"))
            ROW(3) = CInt(dROW("GDENP"))
            ' TYPE 2 puts the total after the slip's item lines, which are TYPE 1, when the rows
            ' are sorted.
            ROW(4) = 2                                'TYPEは、2
            ' GREGNO fills the SEQ key column.
            ROW(5) = CInt(dROW("GREGNO"))
            ROW(6) = 0
            ' When GKUBN is 30, the key and the stored class use GDKUBN, so such slips are split
            ' by GDKUBN and not grouped under 30.
            If CInt(dROW("GKUBN")) = 30 Then
                ROW(7) = CInt(dROW("GDKUBN"))
            Else
                ROW(7) = CInt(dROW("GKUBN"))
            End If
            ' Result rows with the same key are merged into one total by summing.
            Dim rowFIND As DataRow = gdtbMain.Rows.Find(ROW)
            'Data探し
            '探す

            If rowFIND Is Nothing Then
                'データーが無ければ追加
                subMain_Insert_伝票合計(dROW, intTenpo, lngkyaku)
            Else
                subMain_Update_伝票合計(rowFIND, dROW)
            End If

        End If

        ' The total row under 99999 gets the same treatment as the per-store row.
        If gblnTenpo_All = True Then
            sub前残行のチェック(99999, lngkyaku)
            '合計店舗設定時
            ROW(0) = 99999
            ROW(1) = lngkyaku
            ROW(2) = CInt(dROW("GDATE"))
            ROW(3) = CInt(dROW("GDENP"))
            ROW(4) = 2
            ROW(5) = CInt(dROW("GREGNO"))
            ROW(6) = 0
            If CInt(dROW("GKUBN")) = 30 Then
                ROW(7) = CInt(dROW("GDKUBN"))
            Else
                ROW(7) = CInt(dROW("GKUBN"))
            End If


            Dim rowFIND As DataRow = gdtbMain.Rows.Find(ROW)
            'Data探し
            '探す

            If rowFIND Is Nothing Then
                'データーが無ければ追加
                subMain_Insert_伝票合計(dROW, 99999, lngkyaku)
            Else
                subMain_Update_伝票合計(rowFIND, dROW)
            End If

        End If

    End Sub
    '------------------------------------
    '=  データー追加
    '------------------------------------
    Private Sub subMain_Insert_伝票合計(ByVal Row As DataRow, ByVal intTenpo As Integer, ByVal lngkyaku As Long)

        Dim rowData As DataRow

        ' With detail output on, a slip with a nonzero tax amount gets an extra 消費税等 line. Its tax
        ' is carried in URIAGE.
        If gblnItem = True Then
            ' The tax line is created only when a slip total is inserted, not when an existing one
            ' is updated.
            If CDec(Row("UR_MEISAI_TAX")) <> 0 Then
                'if 消費税額
                rowData = gdtbMain.NewRow() '行データーを作成

                rowData("TENPO") = intTenpo
                rowData("KYAKUCD") = lngkyaku
                rowData("SDATE") = CInt(Row("GDATE"))   '年月日（上段用設定）
                rowData("DENP") = CInt(Row("GDENP"))    '伝票番号（上段用設定）
                rowData("TYPE") = 1    '種別（上段用設定）
                rowData("SEQ") = CInt(Row("GREGNO"))    '
                rowData("LINE") = 9999   'ソート用
                rowData("KUBNNM") = Fnc区分名称(CInt(Row("GKUBN")))
                ' The tax line's KUBN stays at its default of 0, the same as on item lines.
                rowData("JANNM") = "消費税等"   '商品コード
                ' URIAGE starts at the column default of 0, so it ends up equal to the tax amount.
                rowData("URIAGE") = CDec(rowData("URIAGE")) + CDec(Row("UR_MEISAI_TAX"))
                rowData("KYAKUNM") = gFnc顧客名称取得(lngkyaku)  '得意先名称取得
                rowData("KYAKUKANA") = gFnc顧客カナ氏名取得(lngkyaku) '得意先なカナ名称取得
                'データー追加
                gdtbMain.Rows.Add(rowData)

            End If

        End If

        ' This is the slip-total row itself.
        rowData = gdtbMain.NewRow() '行データーを作成

        rowData("TENPO") = intTenpo
        rowData("KYAKUCD") = lngkyaku
        rowData("SDATE") = CInt(Row("GDATE"))   '年月日（上段用設定）
        rowData("DENP") = CInt(Row("GDENP"))    '伝票番号（上段用設定）
        rowData("TYPE") = 2    '種別（上段用設定）
        rowData("SEQ") = CInt(Row("GREGNO"))    '
        ' LINE is 0, so the total's key differs from the slip's item lines and its tax line
        ' through both TYPE and LINE.
        rowData("LINE") = 0   'ソート用
        ' The same choice between GDKUBN and GKUBN as in the caller keeps the stored key equal to
        ' the key that was searched for.
        If CInt(Row("GKUBN")) = 30 Then
            rowData("KUBN") = CInt(Row("GDKUBN"))    '取引区分
            rowData("KUBNNM") = Fnc区分名称(CInt(Row("GDKUBN")))
        Else
            rowData("KUBN") = CInt(Row("GKUBN"))    '取引区分
            rowData("KUBNNM") = Fnc区分名称(CInt(Row("GKUBN")))
        End If
        rowData("JAN") = 0
        rowData("JANNM") = ""   '商品コード
        rowData("KOSU") = 0
        rowData("URIAGE") = 0
        rowData("HENPIN") = 0
        rowData("NYUKIN") = 0
        rowData("ZAN") = 0
        rowData("MEMO") = ""
        rowData("MEMO1") = ""
        rowData("KYAKUNM") = gFnc顧客名称取得(lngkyaku)  '得意先名称取得
        rowData("KYAKUKANA") = gFnc顧客カナ氏名取得(lngkyaku) '得意先なカナ名称取得

        ' The amounts and notes come from the update routine, which also handles later rows with
        ' the same key.
        subMain_Update_伝票合計(rowData, Row)

        'データー追加
        gdtbMain.Rows.Add(rowData)

    End Sub

    '------------------------------------
    '= データー更新
    '------------------------------------
    Private Sub subMain_Update_伝票合計(ByVal rowFind As DataRow, ByVal ROW As DataRow)

        ' Sales, returns and receipts are summed across all result rows that share the key.
        rowFind("URIAGE") = CDec(rowFind("URIAGE")) + CDec(ROW("UR_MEISAI_URI"))
        rowFind("HENPIN") = CDec(rowFind("HENPIN")) + CDec(ROW("UR_MEISAI_HENPIN"))
        rowFind("NYUKIN") = CDec(rowFind("NYUKIN")) + CDec(ROW("UR_MEISAI_NYUKIN"))
        ' The note columns are overwritten, so the last merged row's notes are the ones kept.
        rowFind("MEMO") = CStr(ROW("UR_MEISAI_BIKOU"))
        rowFind("MEMO1") = CStr(ROW("UR_MEISAI_BIKOU1"))

    End Sub

    Private Sub Sub伝票明細データ_Set(ByVal dROW As DataRow)

        Dim intTenpo As Integer
        Dim lngkyaku As Long
        Dim ROW(7) As Object

        'Key値でデーターがあるか検索
        'データーが無ければ、追加
        '   無ければ更新

        intTenpo = CInt(dROW("GTENPO"))
        ' Each item result becomes one TYPE 1 row per active store mode.
        lngkyaku = CLng(dROW("GKAYKU"))

        ' The opening row is guaranteed before any item line is added, as for slip totals.
        If gblnTenpo_Item = True Then
            '個別店舗設定時
            sub前残行のチェック(intTenpo, lngkyaku)

            ROW(0) = intTenpo
            ROW(1) = lngkyaku
            ROW(2) = CInt(dROW("GDATE"))
            ROW(3) = CInt(dROW("GDENP"))
            ' TYPE 1 sorts item lines ahead of the slip's TYPE 2 total.
            ROW(4) = 1
            ROW(5) = CInt(dROW("GREGNO"))
            ' GGYO, the line number, fills LINE, so each slip line keeps its own row and order.
            ROW(6) = CInt(dROW("GGYO"))
            ROW(7) = 0
            '枝番をキーに入れると親がダブる
            Dim rowFIND As DataRow = gdtbMain.Rows.Find(ROW)
            'Data探し
            '探す

            If rowFIND Is Nothing Then
                'データーが無ければ追加
                subMain_Insert_伝票明細(dROW, intTenpo, lngkyaku)
            Else
                subMain_Update_伝票明細(rowFIND, dROW)
            End If

        End If

        ' In total mode, the same line is also collected under store 99999.
        If gblnTenpo_All = True Then
            sub前残行のチェック(99999, lngkyaku)

            '合計店舗設定時
            ROW(0) = 99999
            ROW(1) = lngkyaku
            ROW(2) = CInt(dROW("GDATE"))
            ROW(3) = CInt(dROW("GDENP"))
            ROW(4) = 1
            ROW(5) = CInt(dROW("GREGNO"))
            ROW(6) = CInt(dROW("GGYO"))
            ROW(7) = 0
            '枝番をキーに入れると、親がダブる
            Dim rowFIND As DataRow = gdtbMain.Rows.Find(ROW)
            'Data探し
            '探す

            If rowFIND Is Nothing Then
                'データーが無ければ追加
                subMain_Insert_伝票明細(dROW, 99999, lngkyaku)
            Else
                subMain_Update_伝票明細(rowFIND, dROW)
            End If

        End If

    End Sub
    '------------------------------------
    '=  データー追加　伝票明細
    '------------------------------------
    Private Sub subMain_Insert_伝票明細(ByVal Row As DataRow, ByVal intTenpo As Integer, ByVal lngkyaku As Long)
        ' This creates an item row named after its product or its department. The amounts are
        ' added through the update routine.
        Dim rowData As DataRow  '行データーを作成

        Dim intTTENPO As Integer
        Dim lngTJAN As Long
        Dim intTBMNcode As Integer

        ' The product name is looked up under the transaction's own store (GTENPO), even for a
        ' total row under 99999.
        intTTENPO = CInt(Row("GTENPO"))
        ' A nonzero JAN marks a product line, and a JAN of 0 marks a department line.
        lngTJAN = CLng(Row("UR_URTZM_JAN"))
        intTBMNcode = CInt(Row("UR_URTZM_BUMON"))

        rowData = gdtbMain.NewRow() '行データーを作成
        rowData("TENPO") = intTenpo
        rowData("KYAKUCD") = lngkyaku
        rowData("SDATE") = CInt(Row("GDATE"))   '年月日（上段用設定）
        rowData("DENP") = CInt(Row("GDENP"))    '伝票番号（上段用設定）
        rowData("TYPE") = 1    '種別（上段用設定）
        rowData("SEQ") = CInt(Row("GREGNO"))    '
        rowData("LINE") = CInt(Row("GGYO"))   'ソート用
        rowData("KUBN") = 0
        rowData("KUBNNM") = ""

        ' A product code not found in the product master is shown as 商品未登録.
        If lngTJAN <> 0 Then
            rowData("JAN") = lngTJAN
            '商品名称取得
            gobjSyohn.mintKaisya = gintIni会社
            ' The store given to the product lookup is the source row's store, not the key's
            ' store.
            gobjSyohn.mintTenpo = intTTENPO
            gobjSyohn.mlngCd = lngTJAN
            If gobjSyohn.fncSyohn_Check() = True Then
                rowData("JANNM") = gobjSyohn.mstrSyohn_Name
            Else
                rowData("JANNM") = "商品未登録"   '商品コード
            End If
        Else
            ' For a department line, the JAN column stores the department code, and a department
            ' not found leaves the name blank.
            rowData("JAN") = intTBMNcode
            '部門
            gobjBumon.mintKaisya = gintIni会社
            gobjBumon.mintCd = intTBMNcode
            ' The department lookup is limited to this company and the given code.
            If gobjBumon.fncBumon_Check() = True Then
                rowData("JANNM") = gobjBumon.mstrBumon_Name   '部門名称
            Else
                rowData("JANNM") = ""   '部門名称
            End If
        End If

        ' When UR_URTZM_TAXKUBN is 1, a "*" is appended to the item name. The update routine then
        ' picks the other amount columns as well.
        If CInt(Row("UR_URTZM_TAXKUBN")) = 1 Then
            '外税は*表示
            rowData("JANNM") = CStr(rowData("JANNM")) & "*"
        End If

        rowData("KOSU") = 0
        rowData("URIAGE") = 0
        rowData("HENPIN") = 0
        rowData("NYUKIN") = 0
        rowData("ZAN") = 0
        rowData("MEMO") = ""
        rowData("MEMO1") = ""
        rowData("KYAKUNM") = gFnc顧客名称取得(lngkyaku)  '得意先名称取得
        rowData("KYAKUKANA") = gFnc顧客カナ氏名取得(lngkyaku) '得意先なカナ名称取得

        ' The amounts are applied before the row is added, so the row goes in complete.
        subMain_Update_伝票明細(rowData, Row)
        'データー追加
        gdtbMain.Rows.Add(rowData)

    End Sub

    '------------------------------------
    '= データー更新
    '------------------------------------
    Private Sub subMain_Update_伝票明細(ByVal rowFind As DataRow, ByVal ROW As DataRow)
        ' Quantities are summed regardless of the tax class.
        rowFind("KOSU") = CDec(rowFind("KOSU")) + CDec(ROW("UR_URTZM_KOSU"))

        ' A tax class of 1 takes UR_URTZM_URI and UR_URTZM_HENPIN. Any other value takes the
        ' _ZEINUKI columns.
        If CInt(ROW("UR_URTZM_TAXKUBN")) = 1 Then
            '税込み(内税)
            rowFind("URIAGE") = CDec(rowFind("URIAGE")) + CDec(ROW("UR_URTZM_URI"))
            rowFind("HENPIN") = CDec(rowFind("HENPIN")) + CDec(ROW("UR_URTZM_HENPIN"))
        Else
            '税額(外税)
            rowFind("URIAGE") = CDec(rowFind("URIAGE")) + CDec(ROW("UR_URTZM_URI_ZEINUKI"))
            rowFind("HENPIN") = CDec(rowFind("HENPIN")) + CDec(ROW("UR_URTZM_HENPIN_ZEINUKI"))
        End If

    End Sub

    ''' <summary>
    ''' This adds a zero-balance opening row for a store and customer when none exists, and leaves
    ''' an existing row alone. Because slip rows follow it, such a row survives the zero-balance
    ''' filter.
    ''' </summary>
    Private Sub sub前残行のチェック(ByVal intTenpo As Integer, ByVal lngKyaku As Long)
        Dim rowFind As DataRow
        Dim rowData As DataRow
        Dim ROW(7) As Object

        'Key値でデーターがあるか検索
        'データーが無ければ、追加

        ROW(0) = intTenpo
        ROW(1) = lngKyaku
        ROW(2) = 0
        ROW(3) = 0
        ROW(4) = 0
        ROW(5) = 0
        ROW(6) = 0
        ROW(7) = 0
        'Data探し
        '探す
        rowFind = gdtbMain.Rows.Find(ROW)

        ' A row created here has ZAN 0. A later opening-balance result for the same customer finds
        ' it and adds to it.
        If rowFind Is Nothing Then
            rowData = gdtbMain.NewRow() '行データーを作成

            rowData("TENPO") = intTenpo
            rowData("KYAKUCD") = lngKyaku
            rowData("SDATE") = 0
            rowData("DENP") = 0
            rowData("TYPE") = 0
            rowData("SEQ") = 0
            rowData("KUBN") = 0
            rowData("KUBNNM") = ""
            rowData("JAN") = 0
            rowData("JANNM") = ""
            rowData("KOSU") = 0
            rowData("URIAGE") = 0
            rowData("HENPIN") = 0
            rowData("NYUKIN") = 0
            rowData("ZAN") = 0
            rowData("MEMO") = ""
            rowData("MEMO1") = ""
            rowData("KYAKUNM") = gFnc顧客名称取得(lngKyaku)  '得意先名称取得

            ' The kana name is filled so that sorting by kana keeps this row in its customer's
            ' group.
            rowData("KYAKUKANA") = gFnc顧客カナ氏名取得(lngKyaku)

            ' No amounts are applied here. The row only marks the start of the group.
            gdtbMain.Rows.Add(rowData)
        End If
    End Sub
    '   区分名称取得
    Private Function Fnc区分名称(ByVal intKUBN As Integer) As String

        ' Any code other than 1, 2 or 30 to 39 yields an empty name.
        Fnc区分名称 = ""
        ' Codes 1 and 2 are fixed names. Codes 30 to 39 come from the name table.
        Select Case intKUBN
            Case 1
                Fnc区分名称 = "売上"
            Case 2
                Fnc区分名称 = "返品"
            ' The name table is read with main code 2 and the class code as the sub code.
            Case 30, 31, 32, 33, 34, 35, 36, 37, 38, 39
                With gobjSname
                    .mintKaisya = gintIni会社
                    .mintMain = 2
                    .mlngSub = intKUBN
                    ' The result of the check is not tested, so the name is whatever the object
                    ' holds after the call.
                    .fncSname_Check()
                    Fnc区分名称 = .mstrSname_Name
                End With
        End Select

    End Function
    ''' <summary>
    ''' This fills gKyaku_Item with one entry per qualifying customer from dtbKmf, each with a start
    ''' and end date as yyyymmdd integers, and sets gKyaku_Max and mdecRec_Cnt to their number.
    ''' </summary>
    Private Sub sub対象得意先条件取得(ByVal intMax As Integer)

        Dim intI As Integer
        Dim intD As Integer

        Dim intNo As Integer
        Dim intSTime As Integer
        Dim intETime As Integer

        Dim intKey As Integer

        Dim drowKmf As DataRow

        ' The closing-day text must be numeric here. Sub締日処理 has already rewritten any value of 28
        ' or more to 99.
        intKey = CInt(gFrmプリント範囲.txtレポートFrom.Text)
        ' Both date boxes are read even when the From box is hidden, so both must hold dates,
        ' because CInt raises an exception on blank text.
        intSTime = CInt(Replace(gFrmプリント範囲.txt日付From.Text, "/", ""))
        intETime = CInt(Replace(gFrmプリント範囲.txt日付To.Text, "/", ""))

        ' The index starts at -1, so the first accepted customer goes to index 0 and gKyaku_Max
        ' ends as the number accepted, or 0 when none is.
        intD = -1
        For intI = 0 To intMax - 1

            drowKmf = dtbKmf.Rows(intI)

            ' In base-date mode every customer is accepted with the same range from the two date
            ' boxes.
            If intKey = 0 Then

                intD += 1
                ' In this branch intD equals intI, so the array grows by one entry per customer.
                ReDim Preserve gKyaku_Item(intI)

                gKyaku_Item(intD).lngKyaku = CLng(drowKmf("TOKUI"))

                gKyaku_Item(intD).intSime_DateS = intSTime
                gKyaku_Item(intD).intSime_DateE = intETime
            Else

                ' In closing-day mode, the customer record is loaded so its closing-day slots can
                ' be compared with the key.
                With gobjKmf

                    Call .sub顧客_Clear_All()
                    .mudtKMF(0).mintKAISYA = gintIni会社
                    .mudtKMF(0).mlngCD = CLng(drowKmf("TOKUI"))
                    '検索キーのセット
                    intNo = .Fnc締日のチェック(intKey)
                    ' A slot number of 0 means the customer does not close on that day, so the
                    ' customer is left out.
                    If intNo <> 0 Then
                        intD += 1
                        ' Preserve keeps the entries already filled while the array grows by one.
                        ReDim Preserve gKyaku_Item(intD)
                        ' The date range is then computed from the slot number that matched.
                        gKyaku_Item(intD).lngKyaku = CLng(drowKmf("TOKUI"))
                        Call sub範囲日付を取得する(intNo, intD)
                    End If
                End With
            End If

        Next

        ' When no customer qualifies, this gives 0 and FncKAURKAN_Set runs no insert.
        gKyaku_Max = intD + 1
        ' The query overwrites this count again, so here it only records the number of customers.
        mdecRec_Cnt = gKyaku_Max

    End Sub

    ''' <summary>
    ''' This computes the closing-period start and end for one customer from the selected year-month
    ''' and the customer's closing-day slots 1 to 4, where 99 means month end.
    ''' </summary>
    Private Sub sub範囲日付を取得する(ByVal intNo As Integer, ByVal intJ As Integer)

        Dim dtmDate As Date
        Dim intD As Integer
        Dim intTmp As Integer

        Dim intWork As Integer

        ' YYYYMM * 100 is day 0 of the month, so adding a day number gives yyyymmdd directly.
        intD = CInt(Replace(gFrmプリント範囲.txt年月From.Text, "/", "")) * 100
        ' This is the first day of the selected month, as a Date for month arithmetic.
        dtmDate = CDate(Format(CInt(Replace(gFrmプリント範囲.txt年月From.Text, "/", "")) * 100 + 1, "0000/00/00"))

        ' Slot 99 means month end, so a 30-day month ends at YYYYMM30.
        If gobjKmf.mintSime_date(intNo) = 99 Then
            intTmp = Date.DaysInMonth(dtmDate.Year, dtmDate.Month)
            gKyaku_Item(intJ).intSime_DateE = intD + intTmp
        Else
            ' Any other slot value is the day itself, so a closing day of 20 gives YYYYMM20.
            gKyaku_Item(intJ).intSime_DateE = intD + gobjKmf.mintSime_date(intNo)
        End If

        ' For slot 2 or higher, the period starts the day after the previous slot's closing day in
        ' the same month. For example, slots 10 and 25 give YYYYMM11 to YYYYMM25 for slot 2.
        If intNo > 1 Then
            intNo -= 1
            If gobjKmf.mintSime_date(intNo) = 99 Then
                intTmp = Date.DaysInMonth(dtmDate.Year, dtmDate.Month)
                gKyaku_Item(intJ).intSime_DateS = intD + intTmp
            Else
                ' The +1 makes the period start the day after the earlier closing day.
                gKyaku_Item(intJ).intSime_DateS = intD + gobjKmf.mintSime_date(intNo) + 1
            End If

            Exit Sub
        End If

        ' 前月の締日から範囲を求める
        For intWork = 4 To 1 Step -1
            ' For slot 1, the start comes from the highest nonzero slot, which the loop finds by
            ' scanning slots 4 down to 1 and which is treated as the previous month's last closing
            ' day.
            If gobjKmf.mintSime_date(intWork) <> 0 Then
                intNo = intWork
                ' The date moves to the first day of the previous month before the offset is
                ' added.
                dtmDate = dtmDate.AddMonths(-1)
                If gobjKmf.mintSime_date(intNo) = 99 Then
                    intTmp = Date.DaysInMonth(dtmDate.Year, dtmDate.Month)
                    ' With a previous closing day of 99, the first of the previous month plus that
                    ' month's length is the first day of the selected month.
                    gKyaku_Item(intJ).intSime_DateS = CInt(Format(dtmDate.AddDays(intTmp), "yyyyMMdd"))
                Else

                    ' With a previous closing day of 20, the first of the previous month plus 20
                    ' days is the 21st of the previous month.
                    gKyaku_Item(intJ).intSime_DateS = CInt(Format(dtmDate.AddDays(gobjKmf.mintSime_date(intNo)), "yyyyMMdd"))
                End If

                Exit Sub
            End If
        Next

    End Sub

    '----------------------------------------------------------------------------
    ' 機能：共通項目部分作成
    '----------------------------------------------------------------------------
    Private Sub sub買掛売掛明細_共通項目作成()

        ' This sets the query conditions shared by all three steps. It runs after subPara_new in
        ' each step, so every step filters the same stores.
        With gFrm買掛売掛明細

            'オプティマイザヒント
            .gParaヒント(4).strHinto = " /*+ INDEX(urtzm urtzm_idx_1) */ "

            ' The store condition is set only when the store item is in use. Otherwise gPara基本(2)
            ' stays as subPara_new left it.
            If gudt項目Data(1).mintFlag = 1 Then

                ' When every store may be processed, the range typed in the dialog decides the
                ' condition.
                If gintIni処理店舗 = 99999 Then
                    ' A range from 0 to 99999 or more covers every store, so no store condition is
                    ' added. A range such as 1 to 5 filters those stores.
                    If CLng(gFrmプリント範囲.txt店舗From.Text) = 0 And CLng(gFrmプリント範囲.txt店舗To.Text) >= 99999 Then
                        .gPara基本(2).blnWhereFlag = False
                    Else
                        .gPara基本(2).blnWhereFlag = True
                        .gPara基本(2).lngFrom = CLng(gFrmプリント範囲.txt店舗From.Text)
                        .gPara基本(2).lngTo = CLng(gFrmプリント範囲.txt店舗To.Text)
                    End If
                Else
                    ' A specific processing store forces the condition to that one store, whatever
                    ' the dialog shows.
                    .gPara基本(2).blnWhereFlag = True
                    .gPara基本(2).lngFrom = gintIni処理店舗
                    .gPara基本(2).lngTo = gintIni処理店舗
                End If

            End If

        End With

    End Sub

    ''' <summary>
    ''' This opens the file dialog for the PDF name, using the same common-object fields as the CSV
    ''' output, and returns the dialog status. Only status 0 lets the caller produce the PDF.
    ''' </summary>
    Private Function subPDFFile_Out() As Integer
        Dim intRetCode As Integer

        gobjCommDB.mstrCSV_Write_Title = Replace(Replace(gHeaderTitle, "　", ""), " ", "") & "ＰＤＦ書出し"

        ' The PDF dialog always starts in the PDF folder from the settings, because no last-used
        ' PDF folder is kept.
        gobjCommDB.mstrCSV_Write_Path = gstrIniPDF_PATH

        gobjCommDB.mstrCSV_Write_Name = Replace(Replace(gHeaderTitle, "　", ""), " ", "") &
                                             "_" & gstrPGMID & ".PDF"

        ' The filter and the extension check restrict the choice to .PDF files.
        gobjCommDB.mstrCSV_Write_Filter = "PDFファイル(*.pdf)|*.PDF"
        gobjCommDB.mstrCSV_Write_Filter_Chk = ".PDF"
        'ファイル選択ダイアログ表示
        gobjCommDB.pfcCSV_Write_Main()

        ' The status is kept so that it can both choose the message and be returned.
        intRetCode = gobjCommDB.mintCSV_Write_Status

        '戻り値によって、処理を振分
        Select Case intRetCode
            ' Status 0 shows message 29. Statuses 1 and 2 show messages 21 and 23, and any other
            ' status shows message 20.
            Case 0
                If gobjCommDB.FncGET_MSG(29, 29) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            Case 1
                If gobjCommDB.FncGET_MSG(21, 21) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1  'ファイルは既にオープンされています
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            Case 2
                If gobjCommDB.FncGET_MSG(23, 23) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            Case Else
                If gobjCommDB.FncGET_MSG(20, 20) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = gobjCommDB.mstrMsg_1 '処理を中止しました
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
        End Select
        ' The caller produces the PDF only when this value is 0.
        Return intRetCode
    End Function

    '--------------------------------------------
    '=    一覧表示　実行処理
    '--------------------------------------------
    Private Sub sub問合せ実行処理()

        ' This runs the three queries, merges them into gdtbMain, sorts the rows and optionally
        ' drops empty customers. The final row count goes into mdecRec_Cnt.
        Dim i As Integer
        Dim intTenpo As Integer
        Dim intTenpo_Bak As Integer
        Dim lngKyaku As Long
        Dim lngKyaku_Bak As Long
        Dim intType As Integer
        Dim ROW As DataRowView
        Dim rowData As DataRow
        Dim dtbData As DataTable
        Dim dataview As DataView
        ' This default order (customer code) is replaced below according to gintSortType, which
        ' the first radio group sets.
        Dim KEY_STR As String = "TENPO , KYAKUCD , SDATE , SEQ , DENP , TYPE ,  LINE "
        mintStepCo = 1  'ステップカウントに１

        '----------------------------
        '-   並び順の確定
        If gFrmプリント範囲.rbn1_1.Checked Then
            '得意先順
            gintSortType = 0
        ElseIf gFrmプリント範囲.rbn1_2.Checked Then
            '名称順
            gintSortType = 1
        ElseIf gFrmプリント範囲.rbn1_3.Checked Then
            'カナ名順
            gintSortType = 2
        End If

        '----------------------------
        '- 抽出先の設定
        '
        gblnZanariOnly = True
        ' The zero-balance filter is on by default. When the second radio group is in use, it
        ' follows the 取引有のみ option.
        If gudtラジオボックス項目Data(2).mintFlag = 1 Then
            'プリント条件 使用する場合
            gblnZanariOnly = gFrmプリント範囲.rbn2_1.Checked
        End If

        ' The progress bar has seven steps, and the footer is redrawn between the queries so the
        ' user sees which step is running.
        With gFrmプリント範囲
            With gobjCommDB
                ' Message 37 is shown while the data is collected.
                If .FncGET_MSG(37, 37) Then
                    gFrmプリント範囲.CntFP.mcntFPstrMsg = .mstrMsg_1  '集計中です。。。。
                End If
                gFrmプリント範囲.CntFP.cntsubFP_Disp(5)
            End With

            ' The maximum is 7. Each finished step moves the value from 2 up to 7.
            .CntFP.mcntFPintPbar(0) = 7
            .CntFP.mcntFPintPbar(1) = 0
            .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示

            ' Clearing removes the rows but keeps the columns and the key.
            gdtbMain.Clear()

            ' The query form needs the company before it deletes the previous work data.
            gFrm買掛売掛明細.gintIni会社 = gintIni会社
            '前処理
            If gFrm買掛売掛明細.FncKAURkan_Delete(gintIni店舗, gintIni端末) Then

                ' FncKAURkan_Delete must succeed for this store and terminal before anything is
                ' inserted. If it fails, no query runs and the count ends at 0.
                .CntFP.mcntFPintPbar(1) = 2
                .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示
                .CntFP.Refresh()
                ' The work data holds one insert per target customer, with that customer's date
                ' range and the store range.
                If FncKAURKAN_Set() Then
                    '売掛前残のみ取得
                    .CntFP.mcntFPintPbar(1) = 3
                    .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示
                    .CntFP.Refresh()
                    ' Each step below stops the whole run when its query sets gblnCancel. The
                    ' error has then already been shown and the count is 0.
                    sub前残高取得()
                    ' A failed query has shown its error and set the count to 0; nothing more is read.
                    If gFrm買掛売掛明細.gblnCancel Then Exit Sub

                    '売掛伝票(合計)取得
                    'データー取得処理
                    .CntFP.mcntFPintPbar(1) = 4
                    .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示
                    .CntFP.Refresh()
                    ' The slip totals also create any missing opening rows.
                    sub伝票合計取得()
                    If gFrm買掛売掛明細.gblnCancel Then Exit Sub

                    'データー取得処理
                    .CntFP.mcntFPintPbar(1) = 5
                    .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示
                    .CntFP.Refresh()

                    ' The item-detail query runs only when detail output is on, which matches the
                    ' tax lines added with the totals.
                    If gblnItem = True Then '商品明細含めで処理
                        ' Running this query after the totals adds the item lines to slip groups
                        ' that the totals have already started.
                        sub伝票明細取得()
                        If gFrm買掛売掛明細.gblnCancel Then Exit Sub
                    End If
                    'データー取得処理
                    .CntFP.mcntFPintPbar(1) = 6
                    .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示
                    .CntFP.Refresh()

                    ' Only the second sort column changes: customer code, name or kana. Within a
                    ' group, rows go by date, SEQ, slip number, TYPE and LINE, so the opening row
                    ' (SDATE 0) comes first.
                    If gintSortType = 0 Then
                        KEY_STR = "TENPO , KYAKUCD , SDATE , SEQ , DENP , TYPE ,  LINE "
                    ElseIf gintSortType = 1 Then
                        KEY_STR = "TENPO , KYAKUNM , SDATE , SEQ , DENP , TYPE ,  LINE "
                    ElseIf gintSortType = 2 Then
                        KEY_STR = "TENPO , KYAKUKANA , SDATE , SEQ , DENP , TYPE ,  LINE "
                    End If

                    ' Sorting through the DefaultView does not reorder the table's rows, so the
                    ' rows are copied in view order into a clone.
                    dataview = gdtbMain.DefaultView
                    ' Clone copies the columns and the primary key but no rows.
                    dtbData = gdtbMain.Clone
                    ' The sort string names the columns, separated by commas.
                    dataview.Sort = KEY_STR

                    ' Each row is imported in the order of the sorted view.
                    For Each ROW In dataview   '	1-- DVのカウント
                        ' ImportRow copies the values into the new table.
                        dtbData.ImportRow(ROW.Row)
                    Next

                    gdtbMain.Clear()

                    ' gdtbMain now refers to the sorted table. The CSV writer and the filter below
                    ' read Rows in this physical order.
                    gdtbMain = dtbData

                    ' The filter drops only groups whose single row is a zero-balance opening row.
                    ' Any group with slips keeps its opening row.
                    If gblnZanariOnly = True Then
                        ' These values are not expected to match a real row, so the last row is
                        ' always treated as the end of its group.
                        lngKyaku_Bak = 9999999999999
                        intTenpo_Bak = 99999
                        ' Walking backwards lets rows be removed without shifting rows that are
                        ' still to be visited.
                        For i = gdtbMain.Rows.Count - 1 To 0 Step -1
                            rowData = gdtbMain.Rows(i)
                            lngKyaku = CLng(rowData("KYAKUCD"))
                            intTenpo = CInt(rowData("TENPO"))
                            intType = CInt(rowData("TYPE"))
                            ' A row whose store or customer differs from the next row is the last
                            ' row of its group.
                            If (intTenpo <> intTenpo_Bak Or lngKyaku <> lngKyaku_Bak) Then
                                ' If that last row is the opening row and its balance is 0, the
                                ' group has nothing else and is removed.
                                If intType = 0 And CDec(rowData("ZAN")) = 0 Then
                                    gdtbMain.Rows.Remove(rowData)
                                End If
                            End If
                            ' The current row becomes the next row for the following iteration.
                            lngKyaku_Bak = lngKyaku
                            intTenpo_Bak = intTenpo
                        Next
                    End If
                End If
            End If

            '終了処理
            .CntFP.mcntFPintPbar(1) = 7   '進捗バーの値（表示画面を閉じることを示す）
            ' Value 7 marks the end of the run.
            .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示

            .CntFP.mcntFPstrMsg = ""
            .CntFP.cntsubFP_Disp(5)

            ' The count is the number of rows that remain after the filter. Every caller looks at
            ' it to decide whether to output anything.
            mdecRec_Cnt = gdtbMain.Rows.Count

            ' An empty result shows message 15 in a message box and moves the focus back to the
            ' first input field.
            If mdecRec_Cnt = 0 Then
                If gobjCommDB.FncGET_MSG(15, 15) Then
                    MsgBox(gobjCommDB.mstrMsg_1) '該当するデーターがありません
                End If

                ' Focus goes to store From if that box is editable. Otherwise it goes to the date
                ' From box.
                If .txt店舗From.Enabled = True Then
                    .txt店舗From.Focus()
                Else
                    .txt日付From.Focus()
                End If

                .CntFP.mcntFPintPbar(1) = 0
                .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示

            End If
        End With

    End Sub

    '==================================================================================================
    Private Function FncKAURKAN_Set() As Boolean
        ' The result stays True unless one of the customer inserts fails.
        Dim i As Integer
        ' On the first failed insert, the loop stops and the transaction is not committed.
        Dim intRet As Boolean = True

        With gFrm買掛売掛明細

            ' The transaction starts on the shared connection and is handed to the query form,
            ' whose inserts use it.
            .mtrnOracle = mcnnMate.BeginTransaction  'トランザクション開始 

            .gintIni会社 = gintIni会社
            ' There is one insert per target customer, each with its own closing-period dates and
            ' the common store range.
            For i = 0 To gKyaku_Max - 1
                ' The store and terminal identify the work data, matching the delete done earlier.
                If Not .FncKAURKAN_URInsert(gintIni店舗, gintIni端末, gKyaku_Item(i).lngKyaku,
                                            gintTenpo_S, gintTenpo_E, gKyaku_Item(i).intSime_DateS, gKyaku_Item(i).intSime_DateE) Then
                    intRet = False
                    Exit For
                End If
            Next

            ' The commit happens only after every customer has been inserted.
            If intRet = True Then
                .mtrnOracle.Commit()
            End If

        End With

        ' A False result skips all three queries, so the count ends at 0.
        Return intRet

    End Function

    '********************************************************
    '*****　 残高集計単位を選択します            *************
    '********************************************************
    Private Sub subDate_get(intSouYyyyMm As Integer)
        With gobj日付管理
            .mint期首 = gint期首
            .mint締日 = gint締日
            .mintStart年月度 = intSouYyyyMm
            .mintEnd年月度 = intSouYyyyMm
            .Fnc年月範囲取得()
            gdtmS_Date = CDate(Format(.mintStart月日付, "0000/00/00"))
            gdtmE_Date = CDate(Format(.mintEnd月日付, "0000/00/00"))
        End With

    End Sub

    Private Sub subMain_Table_Date_set()

        gobjTenpo.mintKAISYA = gintIni会社
        gobjTenpo.Fnc店舗をDataTableへ(gdtbMain, CInt(gFrmプリント範囲.txt店舗From.Text), CInt(gFrmプリント範囲.txt店舗To.Text))

    End Sub


    '=================================================================================================
    '   機能：　　前残高取得処理
    '=================================================================================================
    Private Sub sub前残高取得()

        ' The query form is reused for all three steps, so its parameters are reset at the start
        ' of each one.
        With gFrm買掛売掛明細
            ' subPara_new clears the conditions and flags left over from the previous step.
            Call .subPara_new()    'パラメータ初期化

            ' With these settings the results arrive in gudtOutTable_1.
            .gintDataTableNo = 1  'お計算データを作成させる
            .gintBaraType = 0      'データ作成は全てSession情報にセットする

            ' The opening-balance query runs without showing the query form. The later steps show
            ' it.
            .gblnFrmDisp = False    '画面を表示しない

            ' The form is also minimised, so it does not appear during this step.
            .WindowState = FormWindowState.Minimized '最小化

            ' Each step uses its own hint slot: 7 here, 5 for the totals and 6 for the item lines.
            .gParaヒント(7).strHinto = " /* +INDEX(sitzt_idx_1) */ "

            ' The shared store condition is set after the reset, so the reset does not remove it.
            Call sub買掛売掛明細_共通項目作成()

            .gPara基本(2).intGroup = 0  '
            .gPara基本(4).intGroup = 1  '

            ' The gPara取得 and gPara明細 flags choose which values the query returns, and the gPara基本
            ' group numbers set its grouping.
            .gPara取得(51).blnGetFlag = True    '残高額
            .gPara取得(51).intTotal41 = 1       '

            .gPara取得(52).blnGetFlag = True    '返品数量
            .gPara取得(52).intTotal41 = 1       '

            .gPara取得(41).blnGetFlag = True    '明細フラグ

            .gPara明細(1).blnGetFlag = True     '大分類コード

            ' ShowDialog runs the query. gblnCancel reports whether it failed.
            .ShowDialog()

            ' On success, the count is set to 1 as a marker, and the rows are merged into
            ' gdtbMain.
            If .gblnCancel = False Then
                ' This is only a marker. The real count is set from gdtbMain at the end of the
                ' run.
                mdecRec_Cnt = 1 'Deciimalパラメータ設定用（マスタ用）

                'データの作成処理
                sub前残取得処理_1()
            Else
                'ｴﾗｰが発生した場合
                subErr_Syori()
                Exit Sub
            End If
        End With

    End Sub

    '----------------------------------------------------------------------
    '   前段でQuery 処理したデータからDataTable作成
    '----------------------------------------------------------------------
    Private Sub sub前残取得処理_1()
        ' Each result row is merged by Sub前残データ_Set into the opening rows of its store, its total,
        ' or both.
        Dim i As Integer
        Dim intCnt As Integer
        Dim ROW As DataRow

        ' An empty result leaves gdtbMain unchanged, and the opening rows are then created by the
        ' later steps.
        intCnt = gFrm買掛売掛明細.gudtOutTable_1.Rows.Count
        With gFrm買掛売掛明細
            ' With no rows, nothing is merged.
            If intCnt <> 0 Then  'データーがあればテーブルに追加

                For i = 0 To intCnt - 1

                    ROW = .gudtOutTable_1.Rows(i)
                    ' Rows are merged in the order the query returned them, because the table is
                    ' sorted only at the end.
                    Sub前残データ_Set(ROW)

                Next
            End If

        End With

    End Sub

    ''' <summary>
    ''' This queries the slip totals and merges them as TYPE 2 rows.
    ''' </summary>
    Private Sub sub伝票合計取得()

        With gFrm買掛売掛明細
            ' The reset clears the settings of the opening-balance step.
            Call .subPara_new()    'パラメータ初期化

            .gintDataTableNo = 1  'お計算データを作成させる
            .gintBaraType = 0      'データ作成は全てSession情報にセットする

            ' This step shows the query form while it runs.
            .gblnFrmDisp = True    '画面を表示する

            .gParaヒント(5).strHinto = " /* +INDEX(urtzt_idx_1) */ "

            Call sub買掛売掛明細_共通項目作成()

            .gPara基本(2).intGroup = 0
            .gPara基本(4).intGroup = 1

            .gPara基本(1).intGroup = 2  '売上区分
            .gPara基本(9).intGroup = 3

            .gPara基本(5).intGroup = 4  '
            .gPara基本(6).intGroup = 5  '

            .gPara基本(8).intGroup = 6  '
            ' The fields selected here must match the columns that the total routines read: GDATE,
            ' GDENP, GREGNO, GKUBN, GDKUBN and the UR_MEISAI amounts.
            .gPara取得(53).blnGetFlag = True    '返品消費税額

            .gPara明細(3).blnGetFlag = True
            .gPara明細(7).blnGetFlag = True
            .gPara明細(8).blnGetFlag = True     '数量

            .gPara明細(16).blnGetFlag = True
            .gPara明細(17).blnGetFlag = True
            .gPara明細(4).blnGetFlag = True     '伝票明細フラグ

            ' This blocks until the query finishes. Failure is reported through gblnCancel.
            .ShowDialog()
            ' The merge runs only after the whole query has succeeded.
            If .gblnCancel = False Then
                mdecRec_Cnt = 1 'Deciimalパラメータ設定用（マスタ用）

                'データの作成処理
                sub伝票合計取得処理_1()
            Else
                'ｴﾗｰが発生した場合
                subErr_Syori()
                Exit Sub
            End If
        End With
    End Sub

    '----------------------------------------------------------------------
    '   前段でQuery 処理したデータからDataTable作成
    '----------------------------------------------------------------------
    Private Sub sub伝票合計取得処理_1()
        Dim i As Integer
        Dim intCnt As Integer
        Dim ROW As DataRow

        ' Result rows are read from the same table that the first step used. The query form
        ' replaces its contents on each run.
        intCnt = gFrm買掛売掛明細.gudtOutTable_1.Rows.Count
        With gFrm買掛売掛明細
            If intCnt <> 0 Then  'データーがあればテーブルに追加

                For i = 0 To intCnt - 1

                    ROW = .gudtOutTable_1.Rows(i)
                    ' Rows whose GDKUBN is 0 are skipped and never become slip totals.
                    If CInt(ROW("GDKUBN")) <> 0 Then   'データーがあればテーブルに追加
                        Sub伝票合計データ_Set(ROW)
                    End If

                Next
            End If
        End With

    End Sub


    ''' <summary>
    ''' This queries the item lines and merges them as TYPE 1 rows. It runs only when detail output
    ''' is on.
    ''' </summary>
    Private Sub sub伝票明細取得()

        ' The parameters are reset so that the totals step's grouping does not carry over.
        With gFrm買掛売掛明細
            Call .subPara_new()    'パラメータ初期化

            .gintDataTableNo = 1  'お計算データを作成させる
            .gintBaraType = 0      'データ作成は全てSession情報にセットする

            ' This step also shows the query form.
            .gblnFrmDisp = True    '画面を表示する

            .gParaヒント(6).strHinto = " /* +INDEX(sitzM_idx_1) */ "

            ' The same store condition is applied again after the reset.
            Call sub買掛売掛明細_共通項目作成()

            .gPara基本(2).intGroup = 0  '
            .gPara基本(4).intGroup = 1  '
            .gPara基本(1).intGroup = 2  '売上区分
            .gPara基本(9).intGroup = 3
            .gPara基本(5).intGroup = 4  '
            .gPara基本(6).intGroup = 5  '
            ' The line-level grouping adds a seventh group to the six used for the totals.
            .gPara基本(10).intGroup = 6  '大分類

            '消費税額は伝票のデータを利用する
            .gPara取得(54).blnGetFlag = True    '返品消費税額

            .gPara明細(7).blnGetFlag = True     '大分類コード
            .gPara明細(3).blnGetFlag = True     '伝票明細フラグ

            .gPara明細(9).blnGetFlag = True     '売上totalフラグ
            .gPara明細(10).blnGetFlag = True    '返品totalフラグ
            .gPara明細(11).blnGetFlag = True    '売上消費税額totalフラグ
            .gPara明細(12).blnGetFlag = True    '返品消費税額totalフラグ

            .gPara明細(21).blnGetFlag = True    '入金totalフラグ

            .gPara明細(22).blnGetFlag = True    '売上totalフラグ
            .gPara明細(23).blnGetFlag = True    '返品totalフラグ
            .gPara明細(24).blnGetFlag = True    '売上消費税額totalフラグ


            ' This blocks until the query finishes. Failure sets gblnCancel.
            .ShowDialog()

            If .gblnCancel = False Then
                mdecRec_Cnt = 1 'Deciimalパラメータ設定用（マスタ用）

                'データの作成処理
                sub伝票明細取得処理_1()
            Else
                'ｴﾗｰが発生した場合
                subErr_Syori()
                Exit Sub
            End If
        End With

    End Sub
    '----------------------------------------------------------------------
    '   前段でQuery 処理したデータからDataTable作成
    '----------------------------------------------------------------------
    Private Sub sub伝票明細取得処理_1()
        ' Each result row becomes or updates one item row per active store mode.
        Dim i As Integer
        Dim intCnt As Integer
        Dim ROW As DataRow

        ' The results come from the same shared table as in the previous steps.
        intCnt = gFrm買掛売掛明細.gudtOutTable_1.Rows.Count
        With gFrm買掛売掛明細
            If intCnt <> 0 Then  'データーがあればテーブルに追加

                For i = 0 To intCnt - 1

                    ROW = .gudtOutTable_1.Rows(i)
                    ' Each row needs the UR_URTZM columns read by the insert and update routines,
                    ' or the row lookup raises an exception.
                    Sub伝票明細データ_Set(ROW)

                Next
            End If
        End With

    End Sub
    '************************************************************
    '****************      その他関数           *****************
    '************************************************************
    'エラー時の処理
    Private Sub subErr_Syori()

        ' The fixed message is shown first. The query form's own error message, if any, has
        ' already appeared.
        MsgBox("エラーが発生しましたので、処理を中止してください。")

        ' A count of 0 stops every output action.
        mdecRec_Cnt = 0
        ' The progress bar and the footer message are reset so the dialog looks idle again.
        With gFrmプリント範囲
            .CntFP.mcntFPintPbar(1) = 0
            .CntFP.cntsubFP_Disp(6)    '実行中の進捗バー表示

            .CntFP.mcntFPstrMsg = ""
            .CntFP.cntsubFP_Disp(5)
        End With

    End Sub

    '画面定義XMLの内容
    Public Structure XmlData
        ''' <summary>
        ''' The structure holds one comma-separated definition line per field. XmlSerializer writes
        ''' and reads each public field as an element of the same name, in this field order.
        ''' </summary>
        Public Xml名称 As String
        Public Xmlタイトル As String
        Public Xml店舗 As String
        Public Xml年月 As String
        Public Xml日付 As String
        Public Xml大分類 As String
        Public Xml分類 As String
        Public Xml部門 As String
        Public Xml仕入先 As String
        Public Xmlメーカー As String
        Public Xml商品 As String
        Public Xml得意先 As String
        Public Xml担当者 As String
        Public Xmlクラス As String
        Public Xml委託 As String
        Public Xmlレポート As String
        Public Xmlレジ As String
        Public Xmlチェック1 As String
        Public Xmlチェック2 As String
        Public Xmlラジオ1 As String
        Public Xmlラジオ2 As String
        Public Xmlラジオ3 As String
        Public Xml帳票ヘッダーA As String
        Public Xml帳票ヘッダーB As String
        Public Xml帳票ヘッダーC As String
        Public Xml帳票ヘッダーD As String
        ''' <summary>
        ''' An empty printer name leaves the report on the printer it would use by default.
        ''' </summary>
        Public Xmlプリンター As String
    End Structure

End Class
