Imports System.Text

'----------------------------------------------------------------------------
' The ledger query and F8 ＣＳＶ: the ledger as the CSV shows it, through the program.
'----------------------------------------------------------------------------
Public Class LedgerTests

    Private ReadOnly mstrCsv As String = Path.Combine(Path.GetTempPath(), "MT0904A_test.csv")

    ' Sets the screen's inputs, presses F8, answers the save dialog and returns the file's lines
    Private Function Csv(ByVal strKey As String, ByVal strFrom As String, ByVal strTo As String, ByVal blnStore As Boolean, ByVal blnTotal As Boolean,
                         ByVal blnItem As Boolean, Optional ByVal strYM As String = "2026/11") As String()
        File.Delete(mstrCsv)
        With gFrmプリント範囲
            Ui(Sub()
                   .txt年月From.Text = strYM
                   .txtレポートFrom.Focus()
                   .txtレポートFrom.Text = strKey
                   .txt得意先From.Focus()
                   If strFrom <> "" Then .txt日付From.Text = strFrom
                   If strTo <> "" Then .txt日付To.Text = strTo
                   .chk1_1.Checked = blnStore
                   .chk1_2.Checked = blnTotal
                   .chk2_1.Checked = blnItem
               End Sub)
        End With
        Press(8)
        Return Saved()
    End Function

    ' Answers the save dialog of F8 and returns the written file's lines
    Private Function Saved() As String()
        AnswerSave(mstrCsv)
        WaitFor(Function() FooterMessage() = "処理を終了しました。")
        Return File.ReadAllLines(mstrCsv, Encoding.GetEncoding("Shift_JIS"))
    End Function

    ' 締日 0, 2026/10, both store boxes, detail lines, code order: checked by hand against stubs/sample.sql
    <Fact>
    Public Sub F8_WritesTheLedgerWithBalancesAndDetails()
        If Not InProgram() Then Return
        Start()
        Dim strLine() As String = Csv("0", "2026/10/01", "2026/10/31", True, True, True)
        Assert.Equal(49, strLine.Length)
        Assert.Equal("売掛元帳(MT0904A)", strLine(0))
        Assert.Equal("店舗,店舗名称,得意先,得意先名称,,伝票日付,伝票番号,取引区分,,明細名（商・部）,売掛売上,売掛返品,売掛入金,残高,備考", strLine(1))
        Assert.Equal({"1,本店,1001,山田商店,前残,,,,,,,,,11000,,",
                      "1,本店,1001,山田商店,明細,,,,,ボールペン,5000,0,,,,",
                      "1,本店,1001,山田商店,明細,,,,,消費税等,500,0,,,,",
                      "1,本店,1001,山田商店,伝票計,20261005,102,1,売上,,5500,0,0,16500,十月分,",
                      "1,本店,1001,山田商店,明細,,,,,ボールペン,0,-1000,,,,",
                      "1,本店,1001,山田商店,明細,,,,,消費税等,-100,0,,,,",
                      "1,本店,1001,山田商店,伝票計,20261025,103,2,返品,,0,-1100,0,15400,破損,",
                      "1,本店,1001,山田商店,伝票計,20261031,104,31,現金入金,,0,0,11000,4400,,"}, strLine.Skip(2).Take(8).ToArray())
        Assert.Contains("1,本店,1002,青木工務店,明細,,,,,事務用品,8000,0,,,,", strLine)
        Assert.Contains("1,本店,1005,伊藤電機,前残,,,,,,,,,1100,,", strLine)
        Assert.Equal({"2,駅前店,1001,山田商店,前残,,,,,,,,,0,,",
                      "2,駅前店,1001,山田商店,明細,,,,,文具*,2200,0,,,,",
                      "2,駅前店,1001,山田商店,明細,,,,,商品未登録*,1100,0,,,,",
                      "2,駅前店,1001,山田商店,伝票計,20261020,201,1,売上,,3300,0,0,3300,,"}, strLine.Skip(22).Take(4).ToArray())
        ' the store total runs over both stores' slips in date order
        Assert.Equal({"16500", "19800", "18700", "7700"},
                     strLine.Where(Function(l) l.StartsWith(",店舗合計,1001,山田商店,伝票計")).Select(Function(l) l.Split(","c)(13)).ToArray())
    End Sub

    ' 締日 20/25/10 with 2026/11: only the customers with that closing day, each over its own period
    <Fact>
    Public Sub F8_ClosingDayKey_TakesEachCustomersPeriod()
        If Not InProgram() Then Return
        Start()
        Dim strLine() As String = Csv("20", "", "", False, True, False)
        Assert.Equal({",店舗合計,1002,青木工務店,前残,,,,,,,,,8800,,",
                      ",店舗合計,1002,青木工務店,伝票計,20261025,112,1,売上,,4400,0,0,13200,,",
                      ",店舗合計,1002,青木工務店,伝票計,20261118,211,33,手形入金,,0,0,8800,4400,,"}, strLine.Skip(2).ToArray())
        Assert.Equal({"1002:20261021-20261120", "1004:20261021-20261120"}, Periods())
        Csv("25", "", "", False, True, False)
        Assert.Equal({"1003:20261111-20261125"}, Periods())
        Csv("10", "", "", False, True, False)
        Assert.Equal({"1003:20261026-20261110"}, Periods())
        ' 31 typed and F8 pressed at once: the key leaves the field first, so 31 becomes 99
        File.Delete(mstrCsv)
        Ui(Sub()
               gFrmプリント範囲.txtレポートFrom.Focus()
               gFrmプリント範囲.txtレポートFrom.Text = "31"
           End Sub)
        Key(Keys.F8)
        Assert.Equal({"1001", "1005", "1006"}, Saved().Skip(2).Select(Function(l) l.Split(","c)(2)).Distinct().ToArray())
    End Sub

    Private Sub Customers(ByVal strFrom As String, ByVal strTo As String)
        Ui(Sub()
               gFrmプリント範囲.txt得意先From.Text = strFrom
               gFrmプリント範囲.txt得意先To.Text = strTo
           End Sub)
    End Sub

    Private Function Periods() As String()
        Dim dtb As New DataTable
        Using adp As New Npgsql.NpgsqlDataAdapter("SELECT KYAKU || ':' || DATE_S || '-' || DATE_E FROM KAURKAN ORDER BY KYAKU", Connection)
            adp.Fill(dtb)
        End Using
        Return dtb.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
    End Function

    ' 取引有のみ drops customers with no balance and no slips, 全て keeps them within the store range; the three orders
    <Fact>
    Public Sub F8_PrintConditionAndOrder()
        If Not InProgram() Then Return
        Start()
        Dim fncOrder = Function() Csv("0", "2026/10/01", "2026/10/31", False, True, False).Skip(2).Select(Function(l) l.Split(","c)(2)).Distinct().ToArray()
        Assert.Equal({"1001", "1002", "1003", "1005"}, fncOrder())
        Ui(Sub() gFrmプリント範囲.rbn2_1.Checked = False)
        Assert.Equal({"1001", "1002", "1003", "1004", "1005", "1006"}, fncOrder())
        Ui(Sub() gFrmプリント範囲.rbn1_3.Checked = True)
        Assert.Equal({"1002", "1005", "1004", "1003", "1001", "1006"}, fncOrder())
        Ui(Sub() gFrmプリント範囲.rbn1_2.Checked = True)
        Dim strName() As String = {"山田商店", "青木工務店", "中村食品", "佐藤建設", "伊藤電機", "渡辺物産"}
        Assert.Equal(strName.Select(Function(n, i) New With {n, .Cd = CStr(1001 + i)}).OrderBy(Function(x) x.n, StringComparer.CurrentCulture).Select(Function(x) x.Cd).ToArray(), fncOrder())
        ' 全て over store 2 only, in code order: every customer under that store, none under another
        Ui(Sub()
               gFrmプリント範囲.rbn1_1.Checked = True
               gFrmプリント範囲.txt店舗From.Text = "2"
               gFrmプリント範囲.txt店舗To.Text = "2"
           End Sub)
        Assert.Equal({"2,駅前店,1001,山田商店,前残,,,,,,,,,3300,,",
                      "2,駅前店,1001,山田商店,伝票計,20261115,202,32,振込入金,,0,0,5000,-1700,,",
                      "2,駅前店,1002,青木工務店,前残,,,,,,,,,0,,",
                      "2,駅前店,1002,青木工務店,伝票計,20261118,211,33,手形入金,,0,0,8800,-8800,,",
                      "2,駅前店,1003,中村食品,前残,,,,,,,,,0,,", "2,駅前店,1004,佐藤建設,前残,,,,,,,,,0,,",
                      "2,駅前店,1005,伊藤電機,前残,,,,,,,,,0,,", "2,駅前店,1006,渡辺物産,前残,,,,,,,,,0,,"},
                     Csv("0", "2026/11/01", "2026/11/30", True, False, False).Skip(2).ToArray())
    End Sub

    ' The errors the code checks, with the save dialog's statuses
    <Fact>
    Public Sub F8_Errors()
        If Not InProgram() Then Return
        File.Delete(mstrCsv)
        Start()
        Customers("1004", "1004")
        Press(8)
        Assert.Equal("該当するデーターがありません。", AnswerMsgBox())
        Customers("1", "2")
        PressAndWait(8)
        Customers("0", "9999999999999")
        Ui(Sub() gFrmプリント範囲.chk1_2.Checked = False)
        PressAndWait(8)
        Assert.Equal("店舗を正しく入力してください。", FooterMessage())
        Ui(Sub() gFrmプリント範囲.chk1_2.Checked = True)
        For Each udt In {New With {.File = CStr(Nothing), .Msg = "処理を中止しました。"},
                         New With {.File = Path.ChangeExtension(mstrCsv, ".txt"), .Msg = "ＣＳＶファイルの拡張子は .csv にしてください。"},
                         New With {.File = Directory.CreateDirectory(mstrCsv & ".d.csv").FullName, .Msg = "ファイルは既にオープンされています。"}}
            Press(8)
            AnswerSave(udt.File)
            WaitFor(Function() FooterMessage() = udt.Msg)
        Next
        Assert.False(File.Exists(mstrCsv) OrElse File.Exists(Path.ChangeExtension(mstrCsv, ".txt")))
        Directory.Delete(mstrCsv & ".d.csv")
    End Sub

    ' A query that fails (the balance query first, then only the detail query) sets gblnCancel, the
    ' caller shows its error message once, and no partial ledger is written
    <Fact>
    Public Sub QueryFailure_ShowsTheErrorMessage()
        If Not InProgram() Then Return
        Start()
        Ui(Sub() gFrmプリント範囲.chk2_1.Checked = True)
        For Each strTable In {"URTZT", "URTZM"}
            Sql("ALTER TABLE " & strTable & " RENAME TO " & strTable & "_X")
            Try
                Press(8)
                Assert.Equal("エラーが発生しましたので、処理を中止してください。", AnswerMsgBox())
                Threading.Thread.Sleep(1000)
                Assert.Null(Ui(Function() OpenForm(Of Form)(Function(f) f IsNot gFrmプリント範囲 AndAlso f.Visible AndAlso f.Modal)))
                Assert.True(gFrm買掛売掛明細.gblnCancel)
            Finally
                Sql("ALTER TABLE " & strTable & "_X RENAME TO " & strTable)
            End Try
        Next
    End Sub

    ' After a saved CSV, F1 keeps its folder; with CSV_WRITE_Last 1 the next dialog opens there
    <Fact>
    Public Sub F8_LastFolderIsKept()
        If Not InProgram() Then Return
        Start()
        Csv("0", "2026/10/01", "2026/10/31", False, True, False)
        Press(1)
        Assert.True(Ended())
        Dim strIni As String = File.ReadAllText(IniFile, Encoding.GetEncoding("Shift_JIS"))
        Assert.Contains("<XmlCSV_WRITE_PATHLast>" & Path.GetDirectoryName(mstrCsv) & "</XmlCSV_WRITE_PATHLast>", strIni)
        Start(blnFresh:=False)
        Press(8)
        WaitDialog(Function(f) f.GetType().Name = "DialogForm")
        Assert.Equal(Path.GetDirectoryName(mstrCsv), gobjCommDB.mstrCSV_Write_Path)
        AnswerSave(Nothing)
    End Sub

End Class
