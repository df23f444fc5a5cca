Imports Npgsql

'----------------------------------------------------------------------------
' The rules the screen's jobs rest on: the date class and the customer's closing-day slots.
'----------------------------------------------------------------------------
Public Class RuleTests

    <Fact>
    Public Sub DateClass_TurnsDatesIntoMonthsAndBack_ByTheClosingDay()
        Dim obj As New cls日付管理 With {.mint締日 = 20, .mintStartDate = 20261120, .mintEndDate = 20261121}
        obj.Fnc日付範囲取得()
        Assert.Equal({202611, 202612}, {obj.mintStart年月度, obj.mintEnd年月度})
        obj.Fnc年月範囲取得()
        Assert.Equal({20261021, 20261220}, {obj.mintStart月日付, obj.mintEnd月日付})

        obj = New cls日付管理 With {.mint締日 = 99, .mintStartDate = 20260131, .mintEndDate = 20260201}
        obj.Fnc日付範囲取得()
        Assert.Equal({202601, 202602}, {obj.mintStart年月度, obj.mintEnd年月度})
        obj.Fnc年月範囲取得()
        Assert.Equal({20260101, 20260228}, {obj.mintStart月日付, obj.mintEnd月日付})
    End Sub

    <Fact>
    Public Sub ClosingDayCheck_GivesTheSlotOfTheKey_Or0()
        Using cnn As New NpgsqlConnection(Connection)
            cnn.Open()
            Dim obj As New clsKmf With {.mcnnMate = cnn}
            For Each udt In {New With {.Cd = 1003L, .Key = 10, .Slot = 1}, New With {.Cd = 1003L, .Key = 25, .Slot = 2},
                             New With {.Cd = 1003L, .Key = 20, .Slot = 0}, New With {.Cd = 1001L, .Key = 99, .Slot = 1},
                             New With {.Cd = 9999L, .Key = 20, .Slot = 0}}
                obj.sub顧客_Clear_All()
                obj.mudtKMF(0).mintKAISYA = 1
                obj.mudtKMF(0).mlngCD = udt.Cd
                Assert.Equal(udt.Slot, obj.Fnc締日のチェック(udt.Key))
            Next
        End Using
    End Sub

End Class
