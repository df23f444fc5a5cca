Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

'----------------------------------------------------------------------------
' 機能：設定画面（帳票のプリンターを選び、画面定義 XML の Xmlプリンター へ保存）
'----------------------------------------------------------------------------
Public Class FrmMT0904A_設定
    Inherits Form

    ''' <summary>
    ''' Filled from the installed printers. DropDownList allows only those names to be chosen.
    ''' </summary>
    Public cboプリンター As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 320}
    ''' <summary>
    ''' With DialogResult OK, clicking also closes the form when it is shown modally, after
    ''' btnOK_Click runs.
    ''' </summary>
    Public WithEvents btnOK As New Button With {.Text = "登録", .DialogResult = DialogResult.OK}
    Public btnCancel As New Button With {.Text = "取消", .DialogResult = DialogResult.Cancel}

    ''' <summary>
    ''' The path to the screen definition XML, built from gstrAPL_PATH when the form is constructed;
    ''' it is read and rewritten by btnOK_Click.
    ''' </summary>
    Private mstrXml画面定義_File As String = gstrAPL_PATH & "\INI\MT0904A_売掛元帳.xml"
    ''' <summary>
    ''' The XML file is both read and written in Shift_JIS.
    ''' </summary>
    Private Shift_JIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    Private serializer As New XmlSerializer(GetType(mFrmMT0904A.XmlData))

    Public Sub New()
        Me.Text = gstrPGMID & " 設定"
        Me.ClientSize = New Size(440, 110)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Dim lbl As New Label With {.Text = "プリンター", .AutoSize = True, .Location = New Point(12, 22)}
        cboプリンター.Location = New Point(100, 18)
        btnOK.Location = New Point(240, 64)
        btnCancel.Location = New Point(340, 64)
        Me.Controls.AddRange(New Control() {lbl, cboプリンター, btnOK, btnCancel})
        For Each strName As String In PrinterSettings.InstalledPrinters
            cboプリンター.Items.Add(strName)
        Next
        ' If gstrPrinterNm is not among the installed printers, nothing is selected and
        ' SelectedIndex stays -1.
        cboプリンター.SelectedItem = gstrPrinterNm
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Dim udtXml As mFrmMT0904A.XmlData

        ' Without a chosen printer, the file is left untouched.
        If cboプリンター.SelectedIndex < 0 Then Exit Sub
        ' The whole definition is deserialized and only Xmlプリンター is changed before writing it
        ' back. This keeps the other serialized fields as they were.
        Using sr As New StreamReader(mstrXml画面定義_File, Shift_JIS)
            udtXml = CType(serializer.Deserialize(sr), mFrmMT0904A.XmlData)
        End Using
        udtXml.Xmlプリンター = CStr(cboプリンター.SelectedItem)
        ' append False: the file is overwritten with the full serialized document.
        Using sw As New StreamWriter(mstrXml画面定義_File, False, Shift_JIS)
            serializer.Serialize(sw, udtXml)
        End Using
        ' The global printer name changes only after the write finished; an exception above skips
        ' this line.
        gstrPrinterNm = udtXml.Xmlプリンター
    End Sub

End Class
