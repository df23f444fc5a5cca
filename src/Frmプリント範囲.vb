Imports Npgsql

'----------------------------------------------------------------------------
' 機能：プリント範囲画面（画面定義の各項目・チェック・ラジオを配置して入力する）
'　　　　項目 i のコントロール番号は From = 2i-1、To = 2i
'----------------------------------------------------------------------------
Public Class Frmプリント範囲
    Inherits Form

    ''' <summary>
    ''' Raised with the function key number when a function is accepted by subFkey. For key 3 it is
    ''' raised after the inputs are reset.
    ''' </summary>
    Public Event Frmプリント範囲_Out(ByVal e As Integer)
    ''' <summary>
    ''' Raised with the Tag of the active text box when Enter is pressed, before focus moves on.
    ''' </summary>
    Public Event Frmプリント範囲_TxtIn(ByVal e As Integer)
    ''' <summary>
    ''' Raised once the form is first shown, before the first field gets focus.
    ''' </summary>
    Public Event Frmプリント範囲_ShownGo()
    ''' <summary>
    ''' Raised with the Tag on every Leave, even when validation failed or was skipped.
    ''' </summary>
    Public Event Frmプリント範囲_Lost(ByVal e As Integer)

    Public Property PblnRbn2_Date_Syori As Boolean
    Public mstr画面定義_File As String
    ''' <summary>
    ''' The caller must fill these definitions before Load. subLayout reads 項目Data 1–15, checkbox
    ''' data 1–2 and radio data 1–3.
    ''' </summary>
    Public gudtCommandData() As CommandData
    Public gudtチェックボックス項目Data() As ボックス項目Data
    Public gudtラジオボックス項目Data() As ボックス項目Data
    Public gudt項目Data() As 項目Data
    ''' <summary>
    ''' Indexed by key number (1–24). subFkey ignores any key whose entry is False, and
    ''' subFkey_Function copies it to the footer.
    ''' </summary>
    Public Fkey(24) As Boolean
    ''' <summary>
    ''' While True, leaving a text box skips validation. F3 sets it, and nothing in this form sets
    ''' it back to False.
    ''' </summary>
    Public mblnChk_Cancel As Boolean
    ''' <summary>
    ''' While True, entering a box keeps the current error message instead of replacing it with the
    ''' item guidance.
    ''' </summary>
    Public mblnERR_On As Boolean
    Public glngIni担当者 As Long
    Public mcnnMate As NpgsqlConnection
    Public gobjCommDB As clsCommDB

    Public CntHP As New CntHP
    Public WithEvents CntFP As New CntFP

    ''' <summary>
    ''' Item arrays are indexed 1–15; index 0 is never created.
    ''' </summary>
    Private Const mintItemMax As Integer = 15
    Private mlbl(mintItemMax) As Label
    Private mtxtFrom(mintItemMax) As NnsTextBox.NnsTextBox
    Private mtxtTo(mintItemMax) As NnsTextBox.NnsTextBox
    Private mlblから(mintItemMax) As Label
    Private mlblNote(mintItemMax) As Label
    Private mgbx(5) As GroupBox                 '1～2:チェック 3～5:ラジオ1～3
    ''' <summary>
    ''' mchk(g, n) has g 1–2 and n 1–6. mrbn(g, n) has g 1–3, for GroupBoxes 3–5.
    ''' </summary>
    Private mchk(2, 6) As CheckBox
    Private mrbn(3, 6) As RadioButton

    Public lbl店舗, lbl店舗から, lbl得意先 As Label
    Public lbl店舗NmFrom As New Label, lbl店舗NmTo As New Label
    Public txt店舗From, txt店舗To, txt年月From, txt日付From, txt日付To, txt得意先From, txt得意先To, txtレポートFrom As NnsTextBox.NnsTextBox
    Public WithEvents cbo店舗From As New ComboBox, cbo店舗To As New ComboBox
    Public WithEvents cbo日付From As New DateTimePicker
    Public chk1_1, chk1_2, chk2_1 As CheckBox
    Public rbn1_1, rbn1_2, rbn1_3, rbn2_1 As RadioButton

    Public Sub New()
        Me.Size = New Size(1040, 720)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.KeyPreview = True
        Me.Controls.Add(CntHP)
        Me.Controls.Add(CntFP)
        For intI As Integer = 1 To mintItemMax
            mlbl(intI) = New Label With {.TextAlign = ContentAlignment.MiddleRight}
            ' The item number is recovered as (Tag + 1) \ 2. For example, Tag 19 (From) and Tag 20
            ' (To) both give item 10.
            mtxtFrom(intI) = New NnsTextBox.NnsTextBox With {.Tag = intI * 2 - 1}
            mtxtTo(intI) = New NnsTextBox.NnsTextBox With {.Tag = intI * 2}
            mlblから(intI) = New Label With {.Text = "～", .AutoSize = True}
            mlblNote(intI) = New Label With {.AutoSize = True}
            Me.Controls.AddRange(New Control() {mlbl(intI), mtxtFrom(intI), mtxtTo(intI), mlblから(intI), mlblNote(intI)})
            For Each txt As NnsTextBox.NnsTextBox In {mtxtFrom(intI), mtxtTo(intI)}
                AddHandler txt.Enter, AddressOf subTxt_Enter
                AddHandler txt.Leave, AddressOf subTxt_Leave
            Next
        Next
        ' These named fields are aliases for the same array controls: item 1 store, 2 year/month,
        ' 3 date, 10 customer, 14 report.
        lbl店舗 = mlbl(1) : txt店舗From = mtxtFrom(1) : txt店舗To = mtxtTo(1) : lbl店舗から = mlblから(1)
        txt年月From = mtxtFrom(2)
        txt日付From = mtxtFrom(3) : txt日付To = mtxtTo(3)
        lbl得意先 = mlbl(10) : txt得意先From = mtxtFrom(10) : txt得意先To = mtxtTo(10)
        txtレポートFrom = mtxtFrom(14)
        For Each cbo As ComboBox In {cbo店舗From, cbo店舗To}
            cbo.DropDownStyle = ComboBoxStyle.DropDownList
            cbo.DropDownWidth = 220
            cbo.TabStop = False
        Next
        cbo日付From.TabStop = False
        ' The combo boxes and date picker are not tab stops, so Tab and Enter move only between
        ' text boxes.
        Me.Controls.AddRange(New Control() {lbl店舗NmFrom, lbl店舗NmTo, cbo店舗From, cbo店舗To, cbo日付From})

        For intG As Integer = 1 To 5
            mgbx(intG) = New GroupBox
            Me.Controls.Add(mgbx(intG))
            For intN As Integer = 1 To 6
                If intG <= 2 Then
                    mchk(intG, intN) = New CheckBox With {.AutoSize = True}
                    mgbx(intG).Controls.Add(mchk(intG, intN))
                Else
                    ' Each radio group has its own GroupBox container, so selecting one button
                    ' clears only the others in that box.
                    mrbn(intG - 2, intN) = New RadioButton With {.AutoSize = True}
                    mgbx(intG).Controls.Add(mrbn(intG - 2, intN))
                End If
            Next
        Next
        chk1_1 = mchk(1, 1) : chk1_2 = mchk(1, 2) : chk2_1 = mchk(2, 1)
        rbn1_1 = mrbn(1, 1) : rbn1_2 = mrbn(1, 2) : rbn1_3 = mrbn(1, 3) : rbn2_1 = mrbn(2, 1)
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：ロード時　画面定義から配置し、初期値をセット
    '----------------------------------------------------------------------------
    Private Sub Frmプリント範囲_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim dtb As New DataTable

        ' A local copy of the staff number; sub担当者_Input changes only this copy.
        glngIni担当者 = mdlMT0904A.glngIni担当者
        ' Layout must come first: it applies the item flags that the default and name lookups
        ' below depend on.
        subLayout()

        ' 店舗のドロップダウン
        gobjTenpo.mintKAISYA = gintIni会社
        ' Loads stores 0–99999 of the current company into dtb.
        gobjTenpo.Fnc店舗をDataTableへ(dtb, 0, 99999)
        For Each cbo As ComboBox In {cbo店舗From, cbo店舗To}
            cbo.Items.Clear()
            For Each row As DataRow In dtb.Rows
                ' The item text is the 5-digit code, a space, then the name, e.g. TENPO 12 gives
                ' "00012 Name…". cbo店舗_SelectedIndexChanged parses the code back from the first
                ' space-separated token.
                cbo.Items.Add(Format(CInt(row("TENPO")), "00000") & " " & CStr(row("NAME")))
            Next
        Next

        subDefault_Set()
    End Sub

    Private Sub Frmプリント範囲_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        ' Handlers of ShownGo run before the first field is focused, so they can change enabled or
        ' visible state first.
        RaiseEvent Frmプリント範囲_ShownGo()
        subFirst_Focus()
    End Sub

    Private Sub subLayout()
        Dim intX As Integer

        For intI As Integer = 1 To mintItemMax
            With gudt項目Data(intI)
                ' An item is shown only when mintFlag = 1, and its To box only when mintToTxtFlag
                ' = 1 as well.
                Dim blnUse As Boolean = (.mintFlag = 1)
                Dim blnTo As Boolean = blnUse And .mintToTxtFlag = 1
                mlbl(intI).Text = .mstrName.Trim
                ' The label is right-aligned in the 196 px that end 4 px before the From box.
                mlbl(intI).SetBounds(.mintPosX - 200, .mintPosY, 196, 20)
                ' Items 2 and 3 get a fixed 84 px and 10 characters, enough for "0000/00/00".
                ' Others get 9 px per byte plus 12, e.g. 5 bytes gives 57 px.
                mtxtFrom(intI).SetBounds(.mintPosX, .mintPosY, If(intI = 2 Or intI = 3, 84, .mintNnsMaxByte * 9 + 12), 20)
                mtxtFrom(intI).MaxLength = If(intI = 2 Or intI = 3, 10, .mintNnsMaxByte)
                ' From gets 2×mintIndex and To gets 2×mintIndex+1, so tab order follows mintIndex
                ' with From before To.
                mtxtFrom(intI).TabIndex = .mintIndex * 2
                ' intX tracks the next free x after the From box. Item 1 reserves 176 px for the
                ' combo and store name, item 3 reserves 22 px for the date picker.
                intX = mtxtFrom(intI).Right + 2
                Select Case intI
                    Case 1
                        cbo店舗From.SetBounds(intX, .mintPosY, 20, 20)
                        lbl店舗NmFrom.SetBounds(intX + 22, .mintPosY + 3, 150, 18)
                        intX += 176
                    Case 3
                        cbo日付From.SetBounds(intX, .mintPosY, 20, 20)
                        intX += 22
                End Select
                mlblNote(intI).Text = If(.mintNoteFlag = 1, .mstrNoteContents.Trim, "")
                ' The note and "～" share one position; the flags below decide which of them is
                ' visible.
                mlblNote(intI).Location = New Point(intX + 4, .mintPosY + 3)
                mlblから(intI).Location = New Point(intX + 4, .mintPosY + 3)
                ' The To box starts 26 px past that point, with the same width and MaxLength as
                ' From.
                mtxtTo(intI).SetBounds(intX + 26, .mintPosY, mtxtFrom(intI).Width, 20)
                mtxtTo(intI).MaxLength = mtxtFrom(intI).MaxLength
                mtxtTo(intI).TabIndex = .mintIndex * 2 + 1
                If intI = 1 Then
                    cbo店舗To.SetBounds(mtxtTo(1).Right + 2, .mintPosY, 20, 20)
                    lbl店舗NmTo.SetBounds(mtxtTo(1).Right + 24, .mintPosY + 3, 150, 18)
                    cbo店舗From.Visible = blnUse : lbl店舗NmFrom.Visible = blnUse
                    cbo店舗To.Visible = blnTo : lbl店舗NmTo.Visible = blnTo
                End If
                If intI = 3 Then cbo日付From.Visible = blnUse
                mlbl(intI).Visible = blnUse
                mtxtFrom(intI).Visible = blnUse
                mlblNote(intI).Visible = blnUse And .mintNoteFlag = 1
                mlblから(intI).Visible = blnTo
                mtxtTo(intI).Visible = blnTo
            End With
        Next

        For intG As Integer = 1 To 5
            ' Groups 1–2 take checkbox definitions 1–2; groups 3–5 take radio definitions 1–3.
            Dim udt As ボックス項目Data = If(intG <= 2, gudtチェックボックス項目Data(intG), gudtラジオボックス項目Data(intG - 2))
            mgbx(intG).Text = udt.mstrGbxNm.Trim
            mgbx(intG).SetBounds(udt.mintLocationX, udt.mintLocationY, udt.mintSizeWidth, udt.mintSizeHeight)
            mgbx(intG).Visible = (udt.mintFlag = 1)
            For intN As Integer = 1 To 6
                ' The CType gives both branches of If the common type Control.
                Dim ctl As Control = If(intG <= 2, CType(mchk(intG, intN), Control), mrbn(intG - 2, intN))
                ' Fields are read by name; for n = 4, "mstrchkNm{0}" reads field mstrchkNm4 of the
                ' definition.
                ctl.Text = CStr(FncBox(udt, "mstrchkNm{0}", intN)).Trim
                ctl.Location = New Point(CInt(FncBox(udt, "mintchkNm{0}_X", intN)), CInt(FncBox(udt, "mintchkNm{0}_Y", intN)))
                ctl.Visible = CBool(FncBox(udt, "mblnchkNm{0}Flag", intN))
            Next
        Next
    End Sub

    ' ボックス定義の n 番目の項目（例 "mstrchkNm{0}"）
    Private Function FncBox(ByVal udt As ボックス項目Data, ByVal strField As String, ByVal intN As Integer) As Object
        ' GetField finds a public instance field by its exact name. A name that does not exist
        ' returns Nothing, and GetValue then throws NullReferenceException.
        Return GetType(ボックス項目Data).GetField(String.Format(strField, intN)).GetValue(udt)
    End Function

    '----------------------------------------------------------------------------
    ' 機能：入力の初期値（起動時と中止時）
    '----------------------------------------------------------------------------
    Private Sub subDefault_Set()
        ' mintSYSDATE is formatted below as an 8-digit "0000/00/00" value, so \ 100 drops the last
        ' two digits.
        Dim intSys As Integer = gobjCommDB.mintSYSDATE

        For intI As Integer = 1 To mintItemMax
            mtxtFrom(intI).Text = CStr(gudt項目Data(intI).mlngInitFrom)
            mtxtTo(intI).Text = CStr(gudt項目Data(intI).mlngInitTo)
        Next
        ' The year/month item becomes the first six digits shown as "0000/00".
        txt年月From.Text = Format(intSys \ 100, "0000/00")
        ' Multiplying back by 100 and adding 1 replaces the last two digits with 01, so the date
        ' range runs from day 01 to the system date.
        txt日付From.Text = Format((intSys \ 100) * 100 + 1, "0000/00/00")
        txt日付To.Text = Format(intSys, "0000/00/00")
        ' Recomputed here as well as in subLayout, so F3 restores the date field's visibility.
        txt日付From.Visible = (gudt項目Data(3).mintFlag = 1)
        cbo日付From.Visible = txt日付From.Visible
        ' CInt requires the store text to be numeric; the name stays empty when item 1 is not in
        ' use.
        lbl店舗NmFrom.Text = fncTenpo_Nm_Get(CInt(txt店舗From.Text))
        lbl店舗NmTo.Text = fncTenpo_Nm_Get(CInt(txt店舗To.Text))

        For intG As Integer = 1 To 2
            For intN As Integer = 1 To 6
                mchk(intG, intN).Checked = CBool(FncBox(gudtチェックボックス項目Data(intG), "mblnchkNm{0}_Chk", intN))
            Next
        Next
        For intG As Integer = 1 To 3
            For intN As Integer = 1 To 6
                ' Setting Checked on a radio button clears the others in its GroupBox, so if
                ' several defaults are True, the last one set wins.
                mrbn(intG, intN).Checked = CBool(FncBox(gudtラジオボックス項目Data(intG), "mblnchkNm{0}_Chk", intN))
            Next
        Next
        ' Clears the error state so guidance messages show again on the next Enter.
        mblnERR_On = False
    End Sub

    Private Sub subFirst_Focus()
        ' Passing Nothing with wrap selects the focusable tab stop with the lowest TabIndex. The
        ' header, footer and combos are not tab stops.
        Me.SelectNextControl(Nothing, True, True, True, True)
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：店舗名称（店舗項目を使う時のみ）
    '----------------------------------------------------------------------------
    Public Function fncTenpo_Nm_Get(ByVal intCd As Integer) As String
        ' When item 1 is unused, no name lookup is made.
        If gudt項目Data(1).mintFlag <> 1 Then Return ""
        Return gFnc店舗名称取得(intCd)
    End Function

    '----------------------------------------------------------------------------
    ' 機能：項目の入力チェック（数値は InitFrom～InitTo、年月・日付は日付として）
    '----------------------------------------------------------------------------
    Private Function FncItem_Check(ByVal txt As NnsTextBox.NnsTextBox) As Boolean
        ' Maps the box back to its item; From and To share the same rules and limits.
        Dim intI As Integer = (CInt(txt.Tag) + 1) \ 2
        Dim strData As String = txt.Text.Trim
        Dim blnOK As Boolean

        Select Case intI
            Case 2
                ' Six plain digits are reformatted first. For example, "123456" becomes "1234/56",
                ' which IsDate below then rejects because month 56 is invalid.
                If strData Like "######" Then strData = Format(CInt(strData), "0000/00")
                ' Appending "/01" lets IsDate judge a year and month.
                blnOK = strData Like "####/##" AndAlso IsDate(strData & "/01")
            Case 3
                If strData Like "########" Then strData = Format(CInt(strData), "0000/00/00")
                blnOK = strData Like "####/##/##" AndAlso IsDate(strData)
            Case Else
                ' Numeric items use their initial From and To values as the allowed bounds.
                blnOK = FncNum_Check(strData, gudt項目Data(intI).mlngInitFrom, gudt項目Data(intI).mlngInitTo)
        End Select

        ' Only the normalised text of a passing item is written back. A failing item keeps the
        ' typed text and shows the item's memo as an error.
        If blnOK Then
            txt.Text = strData
        Else
            CntFP.mcntFPstrMsg = "入力エラー　" & gudt項目Data(intI).mstrMemo1.Trim
            CntFP.cntsubFP_Disp(5)
        End If
        Return blnOK
    End Function

    ' 整数で lngFrom～lngTo の内か
    Private Function FncNum_Check(ByVal strData As String, ByVal lngFrom As Long, ByVal lngTo As Long) As Boolean
        ' "#*" requires a leading digit, so signs, spaces and a leading "." fail. AndAlso stops
        ' before CDec on non-numeric text. Comparing with Int rejects fractions: "12.5" fails,
        ' "12" passes.
        Return strData Like "#*" AndAlso IsNumeric(strData) AndAlso CDec(strData) = Int(CDec(strData)) AndAlso
               CDec(strData) >= lngFrom AndAlso CDec(strData) <= lngTo
    End Function

    ' 表示中の全項目をチェックし、最初の誤りへ移動
    Private Function FncAll_Check() As Boolean
        ' Checked in item order 1–15, From before To, not in tab order.
        For intI As Integer = 1 To mintItemMax
            For Each txt As NnsTextBox.NnsTextBox In {mtxtFrom(intI), mtxtTo(intI)}
                ' Hidden or disabled boxes are skipped, so unused items never block a function.
                If txt.Visible AndAlso txt.Enabled AndAlso Not FncItem_Check(txt) Then
                    mblnERR_On = True           '移動先の案内で入力エラーを消さない
                    txt.Focus()
                    Return False
                End If
            Next
        Next
        Return True
    End Function

    Private Sub subTxt_Enter(ByVal sender As Object, ByVal e As EventArgs)
        Dim txt As NnsTextBox.NnsTextBox = CType(sender, NnsTextBox.NnsTextBox)
        ' The guidance comes from the item's mstrMemo1.
        If Not mblnERR_On Then
            CntFP.mcntFPstrMsg = gudt項目Data((CInt(txt.Tag) + 1) \ 2).mstrMemo1.Trim
            CntFP.cntsubFP_Disp(5)
        End If
        ' The whole text is selected so typing replaces it.
        txt.SelectAll()
    End Sub

    Private Sub subTxt_Leave(ByVal sender As Object, ByVal e As EventArgs)
        Dim txt As NnsTextBox.NnsTextBox = CType(sender, NnsTextBox.NnsTextBox)
        If Not mblnChk_Cancel Then
            ' Each Leave re-validates and resets the error flag from the result. Moving focus to a
            ' footer button by F-key also goes through here.
            mblnERR_On = Not FncItem_Check(txt)
            If Not mblnERR_On Then
                ' Runs only after a passing check, so the text is an integer within that item's
                ' bounds.
                If txt Is txt店舗From Then lbl店舗NmFrom.Text = fncTenpo_Nm_Get(CInt(txt.Text))
                If txt Is txt店舗To Then lbl店舗NmTo.Text = fncTenpo_Nm_Get(CInt(txt.Text))
            End If
        End If
        ' Raised whether or not the check ran or passed.
        RaiseEvent Frmプリント範囲_Lost(CInt(txt.Tag))
    End Sub

    Private Sub cbo店舗_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbo店舗From.SelectedIndexChanged, cbo店舗To.SelectedIndexChanged
        Dim cbo As ComboBox = CType(sender, ComboBox)
        ' -1 (no selection, e.g. after Items.Clear) is ignored.
        If cbo.SelectedIndex < 0 Then Exit Sub
        Dim txt As NnsTextBox.NnsTextBox = If(cbo Is cbo店舗From, txt店舗From, txt店舗To)
        ' "00012 Name…" gives "00012", then 12, then "12".
        txt.Text = CStr(CInt(Split(CStr(cbo.SelectedItem), " ")(0)))
        ' Focusing the box means the next Leave validates the code and updates the name label.
        txt.Focus()
    End Sub

    Private Sub cbo日付From_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbo日付From.ValueChanged
        ' The picker writes straight into the box; the date is validated when the box is left.
        txt日付From.Text = Format(cbo日付From.Value, "yyyy/MM/dd")
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：キー操作　Enter は次項目へ、F1～F12（Shift で 13～24）は機能へ（入力中の項目を離れてから）
    '----------------------------------------------------------------------------
    Private Sub Frmプリント範囲_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' KeyPreview lets the form see keys first. The flag stops repeated ShiftKey presses from
        ' redrawing each time.
        If e.KeyCode = Keys.ShiftKey AndAlso Not CntFP.mcntFPblnShift Then
            CntFP.mcntFPblnShift = True
            CntFP.cntsubFP_Disp(1)
        ElseIf e.KeyCode >= Keys.F1 AndAlso e.KeyCode <= Keys.F12 Then
            e.Handled = True
            ' CntFP adds its label and progress bar first, so its buttons in add order are F1–F12.
            ' Focusing one makes the active text box fire Leave and validate before subFkey runs.
            CntFP.Controls.OfType(Of Button)().ElementAt(e.KeyCode - Keys.F1).Focus()  'ボタンのクリックと同じく入力中の項目を離れる
            ' For example, Shift+F1 gives 0 + 1 + 12 = 13, the staff number input.
            subFkey(e.KeyCode - Keys.F1 + 1 + If(e.Shift, 12, 0))
        ElseIf e.KeyCode = Keys.Enter AndAlso TypeOf Me.ActiveControl Is NnsTextBox.NnsTextBox Then
            ' SuppressKeyPress keeps Enter from reaching the text box.
            e.SuppressKeyPress = True
            ' Raised before focus moves, so handlers still see the box that was being edited.
            RaiseEvent Frmプリント範囲_TxtIn(CInt(Me.ActiveControl.Tag))
            Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
        End If
    End Sub

    Private Sub Frmプリント範囲_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.ShiftKey Then
            ' Releasing Shift switches the captions back to keys 1–12.
            CntFP.mcntFPblnShift = False
            CntFP.cntsubFP_Disp(1)
        End If
    End Sub

    Private Sub CntFP_FP_Click(ByVal intNo As Integer) Handles CntFP.FP_Click
        subFkey(intNo)
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：ファンクションキーの使用可否をフッターへ
    '----------------------------------------------------------------------------
    Public Sub subFkey_Function()
        ' Copies availability for keys 1–24 and redraws. Call it after changing Fkey.
        For intI As Integer = 1 To 24
            CntFP.mcntFPintF_FUNC(intI) = Fkey(intI)
        Next
        CntFP.cntsubFP_Disp(1)
    End Sub

    Private Sub subFkey(ByVal intNo As Integer)
        ' Applies to both keyboard and mouse, since both paths end here.
        If Not Fkey(intNo) Then Exit Sub
        Select Case intNo
            Case 13
                sub担当者_Input()
            Case 3
                ' Set before the reset so the Leave events caused by resetting and refocusing skip
                ' validation.
                mblnChk_Cancel = True
                subDefault_Set()
                RaiseEvent Frmプリント範囲_Out(3)
                subFirst_Focus()
            Case 5, 6, 7, 8
                ' Keys 5–8 run only when every visible item passes. On failure, focus is already
                ' on the first bad box and the error message is kept.
                mblnERR_On = Not FncAll_Check()
                If Not mblnERR_On Then RaiseEvent Frmプリント範囲_Out(intNo)
            Case Else
                ' Other enabled keys are passed to the owner without checks.
                RaiseEvent Frmプリント範囲_Out(intNo)
        End Select
    End Sub

    ' 担当者番号の変更（0～99999）
    Private Sub sub担当者_Input()
        ' The current number is offered zero-padded to 5 digits. Cancel returns "", which Trim
        ' keeps empty.
        Dim strData As String = InputBox("担当者番号を入力してください。（0～99999）", Me.Text, Format(glngIni担当者, "00000")).Trim
        CntFP.mcntFPblnShift = False        '入力ボックスが閉じたら Shift なしのキーを表示（Shift の KeyUp は入力ボックスが受けた）
        CntFP.cntsubFP_Disp(1)
        ' Empty input, or Cancel, leaves the staff number unchanged.
        If strData = "" Then Exit Sub
        If FncNum_Check(strData, 0, 99999) Then
            glngIni担当者 = CLng(strData)
            ' Header slot 8 shows the new number after the repaint requested below.
            CntHP.mcntHP_NAME(8) = Format(glngIni担当者, "00000")
            CntHP.mcntHP_Disp()
        Else
            CntFP.mcntFPstrMsg = "担当者番号は 0～99999 で入力してください。"
            CntFP.cntsubFP_Disp(5)
        End If
    End Sub

End Class
