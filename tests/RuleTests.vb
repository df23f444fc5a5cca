'----------------------------------------------------------------------------
' The rules the screen's jobs rest on: the date class.
'----------------------------------------------------------------------------
Public Class RuleTests

    ''' <summary>
    ''' Fnc日付範囲取得 puts each date into a business month by the closing day, and Fnc年月範囲取得 turns
    ''' months back into dates; with 締日 20, 11/20 falls in 202611 and 11/21 in 202612, giving back
    ''' 10/21 to 12/20.
    ''' </summary>
    <Fact>
    Public Sub DateClass_TurnsDatesIntoMonthsAndBack_ByTheClosingDay()
        Dim obj As New cls日付管理 With {.mint締日 = 20, .mintStartDate = 20261120, .mintEndDate = 20261121}
        obj.Fnc日付範囲取得()
        Assert.Equal({202611, 202612}, {obj.mintStart年月度, obj.mintEnd年月度})
        obj.Fnc年月範囲取得()
        Assert.Equal({20261021, 20261220}, {obj.mintStart月日付, obj.mintEnd月日付})

        ' 締日 99 closes at month end: 01/31 is in 202601 and 02/01 in 202602, giving back 01/01 to
        ' 02/28.
        obj = New cls日付管理 With {.mint締日 = 99, .mintStartDate = 20260131, .mintEndDate = 20260201}
        obj.Fnc日付範囲取得()
        Assert.Equal({202601, 202602}, {obj.mintStart年月度, obj.mintEnd年月度})
        obj.Fnc年月範囲取得()
        Assert.Equal({20260101, 20260228}, {obj.mintStart月日付, obj.mintEnd月日付})

        ' a closing day past the month's length closes on its last day
        obj = New cls日付管理 With {.mint締日 = 30, .mintStart年月度 = 202702, .mintEnd年月度 = 202702}
        obj.Fnc年月範囲取得()
        Assert.Equal({20270131, 20270228}, {obj.mintStart月日付, obj.mintEnd月日付})
        ' March starts the day after February's close on 02/28 and ends on the 30th.
        obj.mintStart年月度 = 202703
        obj.mintEnd年月度 = 202703
        obj.Fnc年月範囲取得()
        Assert.Equal({20270301, 20270330}, {obj.mintStart月日付, obj.mintEnd月日付})
    End Sub

End Class
