'----------------------------------------------------------------------------
' 機能：フッター（メッセージ・進捗バー・ファンクションキー）
'　　　　キー番号 1～12 は F1～F12、13～24 は Shift+F1～F12
'----------------------------------------------------------------------------
Public Class CntFP
    Inherits UserControl

    ''' <summary>
    ''' Availability per key number. Only indexes 1–24 are read by the buttons; a key that is False
    ''' gets a blank, disabled button on the next cntsubFP_Disp(1).
    ''' </summary>
    Public mcntFPintF_FUNC(24) As Boolean
    ''' <summary>
    ''' mcntFPstrL_NAME and mcntFPstrB_NAME become the first and second lines of the button text,
    ''' joined by vbCrLf.
    ''' </summary>
    Public mcntFPstrL_NAME(24) As String
    Public mcntFPstrB_NAME(24) As String
    Public mcntFPcolBColor(24) As Color
    Public mcntFPcolFColor(24) As Color
    Public mcntFPstrMsg As String = ""
    ''' <summary>
    ''' Read only by cntsubFP_Disp(6), which clamps both values before handing them to the
    ''' ProgressBar.
    ''' </summary>
    Public mcntFPintPbar(1) As Integer      '0:最大値 1:現在値
    ''' <summary>
    ''' Read by FncKey_No on every redraw and click. After changing it, call cntsubFP_Disp(1) so the
    ''' captions follow.
    ''' </summary>
    Public mcntFPblnShift As Boolean        'Shift 押下中は 13～24 を表示

    Public Event FP_Click(ByVal intNo As Integer)

    Private mlblMsg As New Label
    Private mpgbBar As New ProgressBar
    ''' <summary>
    ''' Index 0 is unused. Button n shows key n, or key n+12 while Shift is held, so twelve buttons
    ''' cover all 24 key numbers.
    ''' </summary>
    Private mbtnKey(12) As Button

    Public Sub New()
        Me.Dock = DockStyle.Bottom
        Me.TabStop = False
        Me.Height = 84
        mlblMsg.SetBounds(4, 2, 700, 20)
        mpgbBar.SetBounds(710, 2, 300, 18)
        Me.Controls.Add(mlblMsg)
        Me.Controls.Add(mpgbBar)
        For intI As Integer = 1 To 12
            ' Tag holds the button position (1–12), not the key number; the click handler maps it
            ' through FncKey_No. CausesValidation False keeps a click from triggering validation
            ' of the focused control.
            mbtnKey(intI) = New Button With {.Tag = intI, .TabStop = False, .CausesValidation = False}
            ' The pitch is 84 px with 82 px buttons; for example, button 12 starts at x = 4 + 11 ×
            ' 84 = 928.
            mbtnKey(intI).SetBounds(4 + (intI - 1) * 84, 26, 82, 52)
            AddHandler mbtnKey(intI).Click, AddressOf subKey_Click
            Me.Controls.Add(mbtnKey(intI))
        Next
        ' No redraw here. The buttons show the arrays only after the owner calls cntsubFP_Disp(1).
        mcntFP_Init()
    End Sub

    Public Sub mcntFP_Init()
        For intI As Integer = 0 To 24
            mcntFPintF_FUNC(intI) = False
            mcntFPstrL_NAME(intI) = ""
            mcntFPstrB_NAME(intI) = ""
            mcntFPcolBColor(intI) = SystemColors.Control
            mcntFPcolFColor(intI) = Color.Black
        Next
        ' mcntFPintPbar and mcntFPblnShift are not reset by this routine.
        mcntFPstrMsg = ""
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：表示　1:キー 5:メッセージ 6:進捗バー
    '----------------------------------------------------------------------------
    Public Sub cntsubFP_Disp(ByVal intNo As Integer)
        ' Any other number only forces the Update below.
        Select Case intNo
            Case 1
                For intI As Integer = 1 To 12
                    ' For example, with Shift held, button 3 reads the settings of key 15.
                    Dim intK As Integer = FncKey_No(intI)
                    With mbtnKey(intI)
                        If mcntFPintF_FUNC(intK) Then
                            .Text = mcntFPstrL_NAME(intK) & vbCrLf & mcntFPstrB_NAME(intK)
                            .BackColor = mcntFPcolBColor(intK)
                            .ForeColor = mcntFPcolFColor(intK)
                        Else
                            ' ForeColor is left unchanged for a disabled key; only the text and
                            ' back colour are reset.
                            .Text = ""
                            .BackColor = SystemColors.Control
                        End If
                        .Enabled = mcntFPintF_FUNC(intK)
                    End With
                Next
            Case 5
                mlblMsg.Text = mcntFPstrMsg
            Case 6
                ' Maximum is set before Value so that Value is clamped against the new range. For
                ' example, a maximum of 0 becomes 1; a current value of 5 with maximum 3 becomes
                ' 3, and -2 becomes 0.
                mpgbBar.Maximum = Math.Max(1, mcntFPintPbar(0))
                mpgbBar.Value = Math.Max(0, Math.Min(mcntFPintPbar(1), mpgbBar.Maximum))
        End Select
        ' Update repaints at once, so the message or bar shows even while the caller keeps the UI
        ' thread busy.
        Me.Update()
    End Sub

    ' ボタン位置(1～12)のキー番号
    Private Function FncKey_No(ByVal intI As Integer) As Integer
        Return If(mcntFPblnShift, intI + 12, intI)
    End Function

    Private Sub subKey_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The raised number depends on the Shift state at the moment of the click.
        RaiseEvent FP_Click(FncKey_No(CInt(CType(sender, Button).Tag)))
    End Sub

End Class
