Imports System.Drawing.Printing
Imports System.IO
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

'----------------------------------------------------------------------------
' 機能：売掛元帳の帳票（gdtbMain を並び順のまま出力）
'　　　　gintPrintType 1:プレビュー表示 2:即印字 3:PDF（gobjCommDB.mstrCSV_Write_File_Name）
'----------------------------------------------------------------------------
Public Class mFrmRptPrint
    Inherits Form

    ''' <summary>
    ''' Counts heading lines too, so a page holds at most 32 printed lines.
    ''' </summary>
    Private Const mintRows As Integer = 32                      '１頁の行数
    Private Const mstrFont As String = "IPAGothic"
    ''' <summary>
    ''' Read only by the PDF font resolver; preview and printing find the font by family name.
    ''' </summary>
    Private Const mstrFontFile As String = "/usr/share/fonts/opentype/ipafont-gothic/ipag.ttf"
    ' 列（伝票日付～備考）の位置（pt）と右寄せ
    Private ReadOnly msngColX() As Single = {30, 100, 160, 225, 520, 590, 660, 740, 750}
    Private ReadOnly mblnColRight() As Boolean = {False, False, False, False, True, True, True, True, False}

    ''' <summary>
    ''' A row with one element is drawn as a store and customer heading; all other rows have nine
    ''' column texts.
    ''' </summary>
    Private mlstPage As New List(Of List(Of String()))          '頁ごとの行（要素１つの行は見出し）
    Private WithEvents mdocPrint As New PrintDocument
    ''' <summary>
    ''' Reset in BeginPrint, so each new rendering of the preview starts again at the first page.
    ''' </summary>
    Private mintPrintPage As Integer

    ''' <summary>
    ''' Drawing is passed in as a delegate, so subPage_Draw lays out pages the same way for GDI+ and
    ''' for PDF.
    ''' </summary>
    Private Delegate Sub dlgText(ByVal strText As String, ByVal sngX As Single, ByVal sngY As Single, ByVal blnRight As Boolean, ByVal sngSize As Single)

    Private Sub mFrmRptPrint_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Pages are built before any output so the page total is known for the "n / total" header
        ' and for the preview grid.
        sub帳票_Make()
        mdocPrint.DocumentName = gHeaderTitle.Trim
        mdocPrint.PrinterSettings.PrinterName = FncPrinter_Get()

        Select Case gintPrintType
            Case 1
                Me.Text = gstrPGMID & gHeaderTitle.Trim
                Me.Size = New Size(1000, 720)
                Me.KeyPreview = True
                ' Mono のプレビューは用紙の向きを見ないので、横長の用紙（1/100 インチ）で表示する
                mdocPrint.DefaultPageSettings.PaperSize = New PaperSize("A4", 1169, 827)
                Dim btn As New Button With {.Text = "F1 閉じる", .Dock = DockStyle.Bottom, .Height = 32}
                AddHandler btn.Click, Sub() Me.Close()
                ' Up to three pages across and ceiling(pages / 3) down, e.g. 7 pages give 3
                ' columns and 3 rows.
                Me.Controls.Add(New PrintPreviewControl With {.Document = mdocPrint, .Dock = DockStyle.Fill, .AutoZoom = True,
                                .Columns = Math.Min(3, mlstPage.Count), .Rows = (mlstPage.Count + 2) \ 3})
                Me.Controls.Add(btn)
            Case 2
                ' Landscape is set only here; the preview uses the swapped paper size instead.
                mdocPrint.DefaultPageSettings.Landscape = True
                ' StandardPrintController prints without showing a progress dialog.
                mdocPrint.PrintController = New StandardPrintController
                mdocPrint.Print()
                Me.Close()
            Case 3
                ' Writes to the path chosen earlier through the shared file dialog in gobjCommDB.
                subPDF_Write(gobjCommDB.mstrCSV_Write_File_Name)
                Me.Close()
        End Select
    End Sub

    Private Sub mFrmRptPrint_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F1 OrElse e.KeyCode = Keys.Escape Then Me.Close()
    End Sub

    ' 帳票のプリンター、無ければ初期設定のプリンター、無ければ既定
    Private Function FncPrinter_Get() As String
        ' A report-specific printer comes first, then the settings printer, then the system
        ' default.
        If Trim(gstrPrinterNm) <> "" Then Return gstrPrinterNm
        If Trim(gstrIniプリンター) <> "" Then Return gstrIniプリンター
        Return New PrinterSettings().PrinterName
    End Function

    '----------------------------------------------------------------------------
    ' 機能：行の作成と改頁（店舗・得意先の見出しは頁の先頭で繰り返す）
    '----------------------------------------------------------------------------
    Private Sub sub帳票_Make()
        Dim lstRow As New List(Of String())
        Dim intTenpo As Integer = -1
        Dim lngKyaku As Long = -1
        Dim decZan As Decimal
        Dim strHead() As String = Nothing
        Dim strData() As String

        ' Rows are expected grouped by TENPO and KYAKUCD; a heading is emitted whenever either
        ' value changes, and TENPO 99999 is labelled as the store total.
        For Each row As DataRow In gdtbMain.Rows
            If CInt(row("TENPO")) <> intTenpo OrElse CLng(row("KYAKUCD")) <> lngKyaku Then
                intTenpo = CInt(row("TENPO"))
                lngKyaku = CLng(row("KYAKUCD"))
                strHead = {If(intTenpo = 99999, "店舗合計", "店舗 " & Format(intTenpo, "00000") & " " & gFnc店舗名称取得(intTenpo)) &
                           "　　得意先 " & lngKyaku & " " & CStr(row("KYAKUNM"))}
                ' With 31 or more lines already on the page, a new page is started first, so a
                ' heading never ends up as the last line with its data on the next page.
                If lstRow.Count >= mintRows - 1 Then subPage_Add(lstRow)
                lstRow.Add(strHead)
            End If
            Select Case CInt(row("TYPE"))
                Case 0
                    ' TYPE 0 carries the opening balance and restarts the running balance for this
                    ' customer.
                    decZan = CDec(row("ZAN"))
                    strData = {"", "", "", "前残", "", "", "", FncKingaku(decZan), ""}
                Case 1
                    ' TYPE 1 item lines are printed only when gblnItem is set and never change the
                    ' balance.
                    If Not gblnItem Then Continue For
                    strData = {"", "", "", CStr(row("JANNM")), FncKingaku(row("URIAGE")), FncKingaku(row("HENPIN")), "", "", ""}
                Case Else
                    ' Other types change the balance by sales plus returns minus payments, returns
                    ' added as stored, e.g. 10,000 + 3,000 + (-500) - 2,000 = 10,500.
                    decZan += CDec(row("URIAGE")) + CDec(row("HENPIN")) - CDec(row("NYUKIN"))
                    strData = {Format(CInt(row("SDATE")), "0000/00/00"), CStr(row("DENP")), CStr(row("KUBNNM")), "",
                               FncKingaku(row("URIAGE")), FncKingaku(row("HENPIN")), FncKingaku(row("NYUKIN")), FncKingaku(decZan), CStr(row("MEMO"))}
            End Select
            ' 頁が満ちたら改頁し、見出しを繰り返す
            If lstRow.Count = mintRows Then
                subPage_Add(lstRow)
                ' A full page gets its heading repeated at the top of the next page before the
                ' data line.
                lstRow.Add(strHead)
            End If
            lstRow.Add(strData)
        Next
        ' Adds the last partial page; an empty table still produces one empty page so preview,
        ' print and PDF always have a page.
        If lstRow.Count > 0 OrElse mlstPage.Count = 0 Then subPage_Add(lstRow)
    End Sub

    ''' <summary>
    ''' ByRef lets the caller's variable receive a fresh list, while the filled list now belongs to
    ''' mlstPage.
    ''' </summary>
    Private Sub subPage_Add(ByRef lstRow As List(Of String()))
        mlstPage.Add(lstRow)
        lstRow = New List(Of String())
    End Sub

    Private Function FncKingaku(ByVal objData As Object) As String
        ' Whole numbers with thousands separators; fractions are rounded and negative amounts keep
        ' the minus sign.
        Return Format(CDec(objData), "#,##0")
    End Function

    '----------------------------------------------------------------------------
    ' 機能：１頁の描画（位置は pt、横 A4）
    '----------------------------------------------------------------------------
    Private Sub subPage_Draw(ByVal intPage As Integer, ByVal subText As dlgText)
        ' Data starts at 74 pt and moves 15 pt per line, so 32 lines end at 74 + 31 × 15 = 539 pt,
        ' inside the 595 pt height of landscape A4.
        Dim sngY As Single = 74
        ' Column titles come from element 1 of the header array; only the first nine names are
        ' used.
        With gudt帳票ヘッダー項目Data(1)
            Dim strTitle() As String = {.mstrHeaderNm1, .mstrHeaderNm2, .mstrHeaderNm3, .mstrHeaderNm4, .mstrHeaderNm5,
                                        .mstrHeaderNm6, .mstrHeaderNm7, .mstrHeaderNm8, .mstrHeaderNm9}
            subText(gHeaderTitle.Trim, 30, 20, False, 16)
            ' Right-aligned at 812 pt, near the right edge of the 842 pt landscape page.
            subText("作成日 " & Format(gintSTART_Date, "0000/00/00") & "　　" & (intPage + 1) & " / " & mlstPage.Count & " 頁", 812, 26, True, 9)
            For intC As Integer = 0 To 8
                subText(strTitle(intC).Trim, msngColX(intC), 56, mblnColRight(intC), 9)
            Next
        End With
        For Each strRow As String() In mlstPage(intPage)
            If strRow.Length = 1 Then
                subText(strRow(0), 30, sngY, False, 10)
            Else
                For intC As Integer = 0 To 8
                    subText(strRow(intC), msngColX(intC), sngY, mblnColRight(intC), 9)
                Next
            End If
            sngY += 15
        Next
    End Sub

    Private Sub mdocPrint_BeginPrint(ByVal sender As Object, ByVal e As PrintEventArgs) Handles mdocPrint.BeginPrint
        mintPrintPage = 0
    End Sub

    Private Sub mdocPrint_PrintPage(ByVal sender As Object, ByVal e As PrintPageEventArgs) Handles mdocPrint.PrintPage
        If gintPrintType = 1 Then
            ' プレビューは 1/100 インチの用紙へ pt を縮尺して描く（Mono のプレビューは Point 単位を縮尺しない）
            e.Graphics.ScaleTransform(100 / 72, 100 / 72)
        Else
            e.Graphics.PageUnit = GraphicsUnit.Point
        End If
        subPage_Draw(mintPrintPage,
            Sub(strText, sngX, sngY, blnRight, sngSize)
                ' A World-unit font follows the graphics transform, so the same size value is
                ' right for both the point unit and the scaled preview.
                Using fnt As New Font(mstrFont, sngSize, GraphicsUnit.World),
                      sf As New StringFormat With {.Alignment = If(blnRight, StringAlignment.Far, StringAlignment.Near)}
                    e.Graphics.DrawString(strText, fnt, Brushes.Black, sngX, sngY, sf)
                End Using
            End Sub)
        mintPrintPage += 1
        ' Asks for another page until every built page has been drawn.
        e.HasMorePages = mintPrintPage < mlstPage.Count
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：PDF 書出し（PDFsharp）
    '----------------------------------------------------------------------------
    Private Sub subPDF_Write(ByVal strFile As String)
        ' The resolver is set once per process and reused by later PDF exports.
        If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New clsFontResolver
        Using doc As New PdfDocument
            doc.Info.Title = gHeaderTitle.Trim
            For intP As Integer = 0 To mlstPage.Count - 1
                Dim page As PdfPage = doc.AddPage()
                page.Size = PageSize.A4
                page.Orientation = PageOrientation.Landscape
                Using gfx As XGraphics = XGraphics.FromPdfPage(page)
                    subPage_Draw(intP,
                        Sub(strText, sngX, sngY, blnRight, sngSize)
                            ' Text goes into a box 300 pt wide and 1.4 times the font size tall;
                            ' right-aligned text uses a box that ends at sngX.
                            gfx.DrawString(strText, New XFont(mstrFont, sngSize), XBrushes.Black,
                                           New XRect(If(blnRight, sngX - 300, sngX), sngY, 300, sngSize * 1.4),
                                           If(blnRight, XStringFormats.TopRight, XStringFormats.TopLeft))
                        End Sub)
                End Using
            Next
            ' Errors while saving are not caught here and propagate out of the Load handler.
            doc.Save(strFile)
        End Using
    End Sub

    ' PDF 用の書体（IPA ゴシック）
    Private Class clsFontResolver
        Implements IFontResolver

        Public Function ResolveTypeface(ByVal familyName As String, ByVal bold As Boolean, ByVal italic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            ' Every family and style resolves to the same face, so bold or italic requests get the
            ' regular face.
            Return New FontResolverInfo(mstrFont)
        End Function

        Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
            ' The font file is read from disk on every call.
            Return File.ReadAllBytes(mstrFontFile)
        End Function
    End Class

End Class
