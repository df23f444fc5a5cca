Imports System.Text.RegularExpressions

'----------------------------------------------------------------------------
' F5 表示, F6 即印字, F7 ＰＤＦ and Shift+F5 設定: the report, through the program.
' The November ledger of the store total runs to 4 pages with detail lines and 2 without.
'----------------------------------------------------------------------------
Public Class ReportTests

    ''' <summary>
    ''' Path that F7 writes to; each pass deletes it first, so a later File.Exists check can only
    ''' see the new write.
    ''' </summary>
    Private ReadOnly mstrPdf As String = Path.Combine(Path.GetTempPath(), "MT0904A_test.pdf")

    ''' <summary>
    ''' Sets the date range to November 2026 and the detail-line switch; the page counts asserted
    ''' below (4 with details, 2 without) hold only for this range.
    ''' </summary>
    Private Sub November(ByVal blnItem As Boolean)
        Ui(Sub()
               gFrmプリント範囲.txt日付From.Text = "2026/11/01"
               gFrmプリント範囲.txt日付To.Text = "2026/11/30"
               gFrmプリント範囲.chk2_1.Checked = blnItem
           End Sub)
    End Sub

    ''' <summary>
    ''' Starts a command-line tool without the shell so its standard output can be redirected, and
    ''' returns all of that output once the tool closes it.
    ''' </summary>
    Private Function Run(ByVal strFile As String, ByVal strArgs As String) As String
        Dim psi As New ProcessStartInfo(strFile, strArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using prc As Process = Process.Start(psi)
            Return prc.StandardOutput.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Reads the number after "Pages:" in pdfinfo's output; if the line is missing, the group is
    ''' empty and CInt throws.
    ''' </summary>
    Private Function Pages(ByVal strPdf As String) As Integer
        Return CInt(Regex.Match(Run("pdfinfo", """" & strPdf & """"), "Pages:\s+(\d+)").Groups(1).Value)
    End Function

    ''' <summary>
    ''' Every PDF under the cups-pdf spool folder, subfolders included; callers take this list
    ''' before printing and compare it with a later one.
    ''' </summary>
    Private Function PrintedFiles() As String()
        Return Directory.GetFiles("/var/spool/cups-pdf", "*.pdf", SearchOption.AllDirectories)
    End Function

    ' Waits for the next job that the printer finishes and returns its queue and file
    Private Function Printed(ByVal strBefore() As String) As String()
        ' Waits, with a limit of 60 passed to WaitFor, for a file missing from the earlier list
        ' that already has content, then pauses a second before asking lpstat.
        Dim strNew As String = Nothing
        WaitFor(Function()
                    strNew = PrintedFiles().Except(strBefore).FirstOrDefault()
                    Return strNew IsNot Nothing AndAlso New FileInfo(strNew).Length > 0
                End Function, 60)
        Threading.Thread.Sleep(1000)
        ' Each completed-job line starts with an id such as "PDF-12"; ordering by the number after
        ' the dash picks the newest job, and the part before the dash is its queue.
        Dim strQueue As String = Run("lpstat", "-W completed -o").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(l) l.Split(" "c)(0)).OrderBy(Function(j) CInt(j.Split("-"c)(1))).Last().Split("-"c)(0)
        Return {strQueue, strNew}
    End Function

    ''' <summary>
    ''' F5 opens the preview of every page; a customer range with no rows gives the no-data message
    ''' in a box and in the footer, and no preview.
    ''' </summary>
    <Fact>
    Public Sub F5_PreviewShowsEveryPage_AndNoRowsShowsMessage15()
        If Not InProgram() Then Return
        Start()
        November(True)
        Press(5)
        Dim frm As Form = WaitDialog(Function(f) TypeOf f Is mFrmRptPrint)
        Dim ctl As PrintPreviewControl = Ui(Function() Controls(frm).OfType(Of PrintPreviewControl).First())
        ' The preview shows the pages in a grid of 3 columns by 2 rows.
        Assert.Equal({3, 2}, {ctl.Columns, ctl.Rows})
        ' The first button closes the preview; the test waits until it is hidden and the range
        ' screen is visible again.
        Ui(Sub() Controls(frm).OfType(Of Button).First().PerformClick())
        WaitFor(Function() Ui(Function() Not frm.Visible AndAlso gFrmプリント範囲.Visible))

        Ui(Sub()
               gFrmプリント範囲.txt得意先From.Text = "1004"
               gFrmプリント範囲.txt得意先To.Text = "1004"
           End Sub)
        Press(5)
        Assert.Equal("該当するデーターがありません。", AnswerMsgBox())
        WaitFor(Function() FooterMessage() = "該当するデーターがありません。")
        Assert.Null(Ui(Function() OpenForm(Of mFrmRptPrint)(Function(f) f.Visible)))
    End Sub

    ' F6 prints A4 landscape on the default queue while neither the report nor the settings name a printer
    <Fact>
    Public Sub F6_PrintsTheSamePagesOnThePrinter()
        If Not InProgram() Then Return
        Start()
        November(True)
        ' Snapshot taken before F6, so Printed can tell the new job from earlier ones.
        Dim strBefore() As String = PrintedFiles()
        PressAndWait(6)
        Dim strJob() As String = Printed(strBefore)
        Assert.Equal("PDF", strJob(0))
        Assert.Equal(4, Pages(strJob(1)))
        ' A4 is about 842 x 595 points, so the wider side coming first means landscape.
        Assert.Matches("Page size: +84\d[.\d]* x 59\d[.\d]* pts \(A4\)", Run("pdfinfo", """" & strJob(1) & """"))
    End Sub

    <Fact>
    Public Sub F7_WritesThePdf_PageBreaksAndDetailSwitch()
        If Not InProgram() Then Return
        Start()
        ' One pass with detail lines and one without, each writing the PDF afresh.
        For Each blnItem As Boolean In {True, False}
            File.Delete(mstrPdf)
            November(blnItem)
            Press(7)
            AnswerSave(mstrPdf)
            WaitFor(Function() File.Exists(mstrPdf) AndAlso Ui(Function() OpenForm(Of mFrmRptPrint)(Function(f) f.Visible)) Is Nothing)
            ' With -layout, pdftotext writes the text to standard output and puts a form feed
            ' (character 12) between pages; splitting on it and dropping blank pieces gives one
            ' string per page.
            Dim strPage() As String = Run("pdftotext", "-layout """ & mstrPdf & """ -").Split(ChrW(12)).Where(Function(p) p.Trim() <> "").ToArray()
            Assert.Equal(If(blnItem, 4, 2), Pages(mstrPdf))
            ' every page has the title and its number; a page that starts inside a customer repeats its heading
            Assert.Matches("^売掛元帳 +作成日 \d{4}/\d\d/\d\d +2 / " & If(blnItem, 4, 2) & " 頁", strPage(1))
            Assert.Matches("伝票日付 +伝票番号[^\n]+\n+店舗合計 +得意先 1006 渡辺物産\n", strPage(1))
            Assert.Equal(blnItem, strPage.Any(Function(p) p.Contains("ノート")))
            ' The last page ends with slip 530 of 2026/11/30, a sale of 1,100 that leaves a
            ' balance of 33,000.
            Assert.Matches("2026/11/30 +530 +売上 +1,100 +0 +0 +33,000", strPage.Last())
        Next
        ' A cancelled dialog and a name without .csv... rather, without .pdf, each end with their
        ' own footer message and leave neither file behind.
        For Each udt In {New With {.File = CStr(Nothing), .Msg = "処理を中止しました。"},
                         New With {.File = Path.ChangeExtension(mstrPdf, ".txt"), .Msg = "ＰＤＦファイルの拡張子は .pdf にしてください。"}}
            File.Delete(mstrPdf)
            Press(7)
            AnswerSave(udt.File)
            WaitFor(Function() FooterMessage() = udt.Msg)
            Assert.False(File.Exists(mstrPdf) OrElse File.Exists(Path.ChangeExtension(mstrPdf, ".txt")))
        Next
    End Sub

    ' The printer chosen in 設定 is saved in the screen definition, used by F6 and shown after a restart
    <Fact>
    Public Sub ShiftF5_ChoosesTheReportsPrinter()
        If Not InProgram() Then Return
        Start()
        ' Key 17 is Shift+F5, the 設定 dialog.
        Press(17)
        Dim frm As FrmMT0904A_設定 = CType(WaitDialog(Function(f) TypeOf f Is FrmMT0904A_設定), FrmMT0904A_設定)
        Ui(Sub()
               frm.cboプリンター.SelectedItem = "LEDGER"
               frm.btnOK.PerformClick()
           End Sub)
        WaitFor(Function() Ui(Function() Not frm.Visible))
        AssertButton5Shows()
        Assert.Contains("<Xmlプリンター>LEDGER</Xmlプリンター>", File.ReadAllText(ScreenFile, Text.Encoding.GetEncoding("Shift_JIS")))
        Dim strBefore() As String = PrintedFiles()
        PressAndWait(6)
        ' With a printer chosen, the F6 job goes to the LEDGER queue instead of the default PDF
        ' queue.
        Assert.Equal("LEDGER", Printed(strBefore)(0))
        Press(1)
        Assert.True(Ended())
        ' Restarting without a fresh setup keeps the screen definition, and header slot 11 shows
        ' the saved printer.
        Start(blnFresh:=False)
        Assert.Equal("LEDGER", gFrmプリント範囲.CntHP.mcntHP_NAME(11))
    End Sub

End Class
