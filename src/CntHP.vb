'----------------------------------------------------------------------------
' 機能：ヘッダー（プログラム名・名称・バージョン・店舗・端末・担当者・プリンター）
'----------------------------------------------------------------------------
Public Class CntHP
    Inherits UserControl

    ''' <summary>
    ''' Slot 0 is the large title. Slots 1–2 form the second line on the left, slots 3–8 the upper
    ''' right line and 9–11 the lower right line. Frmプリント範囲 writes the staff number into slot 8.
    ''' </summary>
    Public mcntHP_NAME(11) As String

    Public Sub New()
        Me.Dock = DockStyle.Top
        Me.TabStop = False                  '最初の項目へフォーカスを渡す
        Me.Height = 56
        Me.BackColor = Color.Navy
        Me.ForeColor = Color.White
        mcntHP_Init()
    End Sub

    Public Sub mcntHP_Init()
        For intI As Integer = 0 To mcntHP_NAME.Length - 1
            mcntHP_NAME(intI) = ""
        Next
    End Sub

    Public Sub mcntHP_Disp()
        ' Invalidate only schedules a repaint. OnPaint draws from mcntHP_NAME, so fill the slots
        ' first and then call this.
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Using fntBig As New Font(Me.Font.FontFamily, 16, FontStyle.Bold), brs As New SolidBrush(Me.ForeColor)
            e.Graphics.DrawString(mcntHP_NAME(0), fntBig, brs, 8, 4)
            e.Graphics.DrawString(mcntHP_NAME(1) & "  " & mcntHP_NAME(2), Me.Font, brs, 10, 34)
            ' The right-hand text starts 360 px from the current Width, read at each paint.
            e.Graphics.DrawString(mcntHP_NAME(3) & mcntHP_NAME(4) & "  " & mcntHP_NAME(5) & mcntHP_NAME(6) & "  " &
                                  mcntHP_NAME(7) & mcntHP_NAME(8), Me.Font, brs, Me.Width - 360, 8)
            e.Graphics.DrawString(mcntHP_NAME(9) & mcntHP_NAME(10) & "  " & mcntHP_NAME(11), Me.Font, brs, Me.Width - 360, 34)
        End Using
    End Sub

End Class
