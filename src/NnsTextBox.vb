Namespace NnsTextBox

    '----------------------------------------------------------------------------
    ' 機能：入力用テキストボックス
    '----------------------------------------------------------------------------
    Public Class NnsTextBox
        Inherits TextBox
    End Class

End Namespace
