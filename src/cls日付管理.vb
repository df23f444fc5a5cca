'----------------------------------------------------------------------------
' 機能：日付管理（会社の締日による年月度と日付範囲の変換）
'　　　　締日 99 は暦月（月末締め）
'----------------------------------------------------------------------------
Public Class cls日付管理

    Public mint期首 As Integer
    Public mint締日 As Integer
    Public mint週開始 As Integer
    Public mintStartDate As Integer     'yyyymmdd
    Public mintEndDate As Integer
    Public mintStart年月度 As Integer   'yyyymm
    Public mintEnd年月度 As Integer
    ''' <summary>
    ''' Filled by Fnc年月範囲取得 from mintStart年月度 and mintEnd年月度.
    ''' </summary>
    Public mintStart月日付 As Integer   'yyyymmdd
    Public mintEnd月日付 As Integer

    '----------------------------------------------------------------------------
    ' 機能：開始・終了日付から年月度を求める
    '----------------------------------------------------------------------------
    Public Function Fnc日付範囲取得() As Boolean
        ' E.g. with 締日 20, a date on day 25 of the 12th month becomes the 1st month of the next
        ' year, while day 20 stays in its own month.
        mintStart年月度 = Fnc年月度(mintStartDate)
        mintEnd年月度 = Fnc年月度(mintEndDate)
        Return True
    End Function

    '----------------------------------------------------------------------------
    ' 機能：開始・終了年月度から、開始年月度の初日と終了年月度の末日を求める
    '----------------------------------------------------------------------------
    Public Function Fnc年月範囲取得() As Boolean
        Dim dtmStart As Date = DateSerial(mintStart年月度 \ 100, mintStart年月度 Mod 100, 1)
        Dim dtmEnd As Date = DateSerial(mintEnd年月度 \ 100, mintEnd年月度 Mod 100, 1)

        ' Day 99 means calendar months: from the 1st of the start month to the last day of the end
        ' month.
        If mint締日 = 99 Then
            mintStart月日付 = Fnc日付(dtmStart)
            mintEnd月日付 = Fnc日付(dtmEnd.AddMonths(1).AddDays(-1))
        Else
            ' With 締日 20, period month M runs from day 21 of month M-1 to day 20 of M; with 締日 31
            ' in a 30-day month, Fnc締日付 clips to day 30, so the next period starts on the 1st.
            mintStart月日付 = Fnc日付(Fnc締日付(dtmStart.AddMonths(-1)).AddDays(1))
            mintEnd月日付 = Fnc日付(Fnc締日付(dtmEnd))
        End If
        Return True
    End Function

    ' その月の締日（締日が月の日数を超える月は末日）
    Private Function Fnc締日付(ByVal dtm As Date) As Date
        Return DateSerial(dtm.Year, dtm.Month, Math.Min(mint締日, Date.DaysInMonth(dtm.Year, dtm.Month)))
    End Function

    ' 締日を過ぎた日は翌月度
    Private Function Fnc年月度(ByVal intDate As Integer) As Integer
        Dim intYM As Integer = intDate \ 100
        If mint締日 <> 99 AndAlso intDate Mod 100 > mint締日 Then
            Dim dtm As Date = DateSerial(intYM \ 100, intYM Mod 100, 1).AddMonths(1)
            intYM = dtm.Year * 100 + dtm.Month
        End If
        Return intYM
    End Function

    Private Function Fnc日付(ByVal dtm As Date) As Integer
        Return dtm.Year * 10000 + dtm.Month * 100 + dtm.Day
    End Function

End Class
