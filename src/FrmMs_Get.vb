Imports Npgsql

'----------------------------------------------------------------------------
' 機能：マスタ検索画面（本プログラムでは接続の受け渡しのみ使用）
'----------------------------------------------------------------------------
Public Class FrmMs_Get
    Inherits Form

    ''' <summary>
    ''' Only holds a connection handed over by callers; this class runs no query with it.
    ''' </summary>
    Public mcnnMate As NpgsqlConnection

End Class
