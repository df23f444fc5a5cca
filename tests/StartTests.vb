Imports System.Threading

'----------------------------------------------------------------------------
' The start, the screen definition, the screen, the closing day, the store lock and the staff
' number, each through the program as Main starts it.
'----------------------------------------------------------------------------
Public Class StartTests

    ''' <summary>
    ''' The program gets one comma-separated argument; of its six values the first five are kept,
    ''' the empty third as an empty string, and entry 0 is skipped.
    ''' </summary>
    <Fact>
    Public Sub Start_ShowsTheScreenWithHeaderFooterAndSettings()
        If Not InProgram("2,1001,,4,5,6") Then Return
        Start()
        ' the first five comma-separated arguments are kept
        Assert.Equal({"2", "1001", "", "4", "5"}, gudtCommandData.Skip(1).Select(Function(c) c.mstrCommand).ToArray())
        Assert.Equal("MT0904A売掛元帳", Ui(Function() gFrmプリント範囲.Text))
        Dim strHead() As String = gFrmプリント範囲.CntHP.mcntHP_NAME
        ' Header slots 0 to 8 hold the title, company, version, store, terminal and staff labels
        ' with their values.
        Assert.Equal({"売掛元帳", "サンプル商事", "Ver 1.0.0.0", "店舗番号:", "1", "端末番号:", "1", "担当者:", "00001"}, strHead.Take(9).ToArray())
        ' Texts of the footer buttons that are enabled, with line breaks turned into spaces.
        Dim strKeys As String = Ui(Function() String.Join("|", Controls(gFrmプリント範囲.CntFP).OfType(Of Button).Where(Function(b) b.Enabled).Select(Function(b) b.Text.Replace(vbCrLf, " "))))
        Assert.Equal("F1 終了|F3 中止|F5 表示|F6 即印字|F7 ＰＤＦ|F8 ＣＳＶ", strKeys)
        Assert.Equal("担当者", gFrmプリント範囲.CntFP.mcntFPstrB_NAME(13))
        Assert.Equal("設定", gFrmプリント範囲.CntFP.mcntFPstrB_NAME(17))
        ' Keys 13 and 17 (Shift+F1 and Shift+F5) are enabled, though neither is among the buttons
        ' listed above.
        Assert.True(gFrmプリント範囲.Fkey(13) AndAlso gFrmプリント範囲.Fkey(17))
        ' The start date is today's date as an integer in yyyyMMdd form.
        Assert.Equal(CInt(Format(Now, "yyyyMMdd")), gintSTART_Date)
        Assert.Equal(4, gint期首)
        ' The closing day 99 and store flag 0 come from the settings the program reads at start.
        Assert.Equal(99, gint締日)
        Assert.Equal(0, gintParTenpoFlag)
        Assert.Equal("Host=localhost;Port=5432;Database=mt0904a;Username=mt0904a;Password=mt0904a", gstrIniオラクル)
    End Sub

    <Fact>
    Public Sub ScreenDefinition_MissingIsWrittenWithDefaults_EditedIsShown()
        If Not InProgram() Then Return
        Start()
        ' On the first start there is no screen definition, so one is written with default labels
        ' and positions.
        Dim strDefault As String = File.ReadAllText(ScreenFile, Text.Encoding.GetEncoding("Shift_JIS"))
        Assert.Contains("店舗コード*:", strDefault)
        Assert.True(Ui(Function() gFrmプリント範囲.txt得意先From.Visible))
        Press(1)
        Assert.True(Ended())

        ' In each item line the last two numbers are the x and y position; changing the 得意先 flag
        ' from 0001 to 0000 hides both its label and its box.
        Dim strEdited As String = strDefault.Replace("店舗コード*: ,0001,001,0220,0124", "店舗番号*:   ,0001,001,0300,0130").
                                             Replace("Use     ,得意先*:     ,0001", "Use     ,得意先*:     ,0000")
        Start(strEdited)
        Assert.Equal("店舗番号*:", Ui(Function() gFrmプリント範囲.lbl店舗.Text))
        Assert.Equal(New Point(300, 130), Ui(Function() gFrmプリント範囲.txt店舗From.Location))
        Assert.False(Ui(Function() gFrmプリント範囲.txt得意先From.Visible OrElse gFrmプリント範囲.lbl得意先.Visible))
    End Sub

    <Fact>
    Public Sub ScreenDefinition_Unreadable_ShowsMessage90AndEnds()
        If Not InProgram() Then Return
        ' An unclosed element makes the screen definition unreadable.
        File.WriteAllText(ScreenFile, "<XmlData><Xmlタイトル>")
        ' Main runs on its own thread so the test can find its message box and close it.
        Dim thd As New Thread(AddressOf mFrmMT0904A.Main)
        thd.Start()
        Dim frm As Form = Nothing
        WaitFor(Function()
                    frm = Application.OpenForms.OfType(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    Return frm IsNot Nothing
                End Function)
        ' The message text is read by reflection from the message form's non-public field
        ' msgbox_text.
        Assert.Equal("画面定義ファイルが読めません。ファイルを確認してください。",
                     frm.Invoke(Function() frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm)))
        frm.Invoke(Sub() frm.Close())
        ' Closing the message lets Main end; Join waits at most 30000 milliseconds.
        Assert.True(thd.Join(30000))
        ' Deleted so the next start writes the defaults again.
        File.Delete(ScreenFile)
    End Sub

    <Fact>
    Public Sub Screen_ItemsGroupsGuideChecksAndEnter()
        If Not InProgram() Then Return
        Start()
        With gFrmプリント範囲
            ' items with Flag 1, a To box only where ToTxtFlag is 1
            Assert.True(Ui(Function() .txt店舗To.Visible AndAlso .cbo店舗From.Visible AndAlso .cbo日付From.Visible AndAlso .txt得意先To.Visible))
            Assert.False(Ui(Function() Controls(gFrmプリント範囲).OfType(Of NnsTextBox.NnsTextBox).Any(Function(t) CInt(t.Tag) = 4 AndAlso t.Visible)))
            Assert.Equal("00-基準日付 ??-締日基準", Ui(Function() Controls(gFrmプリント範囲).OfType(Of Label).First(Function(l) l.Visible AndAlso l.Text.StartsWith("00-")).Text))
            ' The store list item starts with six characters before the name, dropped here.
            Assert.Equal("本店", Ui(Function() CStr(.cbo店舗From.Items(0))).Substring(6))
            ' the defaults that Shown sets
            Assert.Equal({False, True, False, True, True}, Ui(Function() New Boolean() {.chk1_1.Checked, .chk1_2.Checked, .chk2_1.Checked, .rbn1_1.Checked, .rbn2_1.Checked}))
            ' the first field takes the focus with its guide, Enter to the next field in Index order, the store name on leaving
            Assert.Same(.txt店舗From, Ui(Function() .ActiveControl))
            ' The guide names the field and its allowed range, 0 to 99999.
            Assert.Equal("店舗を設定してください。　０－９９９９９", FooterMessage())
            Ui(Sub() .txt店舗From.Text = "2")
            ' Enter moves to the To box, and leaving the From box fills in the name of store 2.
            Key(Keys.Enter)
            Assert.Same(.txt店舗To, Ui(Function() .ActiveControl))
            Assert.Equal("駅前店", Ui(Function() .lbl店舗NmFrom.Text))
            ' Two more presses pass over one field before reaching 日付From.
            Key(Keys.Enter)
            Key(Keys.Enter)
            Assert.Same(.txt日付From, Ui(Function() .ActiveControl))
        End With
    End Sub

    ' A value that is no number or date, or lies outside InitFrom..InitTo, is an error
    <Fact>
    Public Sub Screen_RangeAndDateChecks()
        If Not InProgram() Then Return
        Start()
        With gFrmプリント範囲
            Dim frm As Frmプリント範囲 = gFrmプリント範囲
            ' Over the range, not a number, month 13, February 30, and a negative code.
            For Each udt In {New With {.Box = frm.txt店舗To, .Text = "100000"}, New With {.Box = frm.txt店舗From, .Text = "1a"},
                             New With {.Box = frm.txt年月From, .Text = "2026/13"}, New With {.Box = frm.txt日付To, .Text = "2026/02/30"},
                             New With {.Box = frm.txt得意先From, .Text = "-1"}}
                Ui(Sub()
                       udt.Box.Focus()
                       udt.Box.Text = udt.Text
                       ' Moving focus to another field makes the edited box check its value.
                       .txtレポートFrom.Focus()
                   End Sub)
                Assert.True(Ui(Function() .mblnERR_On), udt.Text)
                Assert.StartsWith("入力エラー", FooterMessage())
                ' F3 clears the error before the next case.
                Key(Keys.F3)
            Next
            ' F5 refuses a bad field and moves there with its error, wherever the focus was
            Ui(Sub()
                   ' The store field is left empty while the focus is elsewhere.
                   .txt店舗From.Focus()
                   .txt店舗From.Text = ""
                   .txt得意先From.Focus()
               End Sub)
            Key(Keys.F5)
            Assert.Same(.txt店舗From, Ui(Function() .ActiveControl))
            Assert.Equal("入力エラー　店舗を設定してください。　０－９９９９９", FooterMessage())
            Key(Keys.F3)
            Ui(Sub()
                   .txt日付To.Focus()
                   ' Eight digits with no slashes are accepted and shown as a date.
                   .txt日付To.Text = "20261105"
                   .txtレポートFrom.Focus()
               End Sub)
            Assert.False(Ui(Function() .mblnERR_On))
            Assert.Equal("2026/11/05", Ui(Function() .txt日付To.Text))
        End With
    End Sub

    <Fact>
    Public Sub ClosingDay_RecomputesTheEndDate()
        If Not InProgram() Then Return
        Start()
        With gFrmプリント範囲
            ' With 2026/11: key 15 ends the period on the 15th; key 30 becomes 99 and ends on the
            ' 30th; key 0 shows the date From fields.
            For Each udt In {New With {.Key = "15", .Shown = False, .Key2 = "15", .EndDate = "2026/11/15"},
                             New With {.Key = "30", .Shown = False, .Key2 = "99", .EndDate = "2026/11/30"},
                             New With {.Key = "0", .Shown = True, .Key2 = "0", .EndDate = "2026/11/30"}}
                Ui(Sub()
                       .txt年月From.Focus()
                       .txt年月From.Text = "2026/11"
                       .txtレポートFrom.Focus()
                       .txtレポートFrom.Text = udt.Key
                       .txt得意先From.Focus()
                   End Sub)
                Assert.Equal({udt.Key2, udt.EndDate}, Ui(Function() New String() {.txtレポートFrom.Text, .txt日付To.Text}))
                Assert.Equal(udt.Shown, Ui(Function() .txt日付From.Visible AndAlso .cbo日付From.Visible))
            Next
        End With
    End Sub

    <Fact>
    Public Sub StoreLock_FixesTheOwnStore_AndF3PutsItBack()
        If Not InProgram() Then Return
        ' This SNAME row locks the screen to the own store; the Finally block sets it back to 0
        ' for the other tests.
        Sql("UPDATE SNAME SET VALUE1 = 1 WHERE KAISYA = 1 AND MAIN = 999 AND SUB = 234")
        Try
            Start()
            With gFrmプリント範囲
                Assert.Equal({"1", "1", "本店"}, Ui(Function() New String() {.txt店舗From.Text, .txt店舗To.Text, .lbl店舗NmFrom.Text}))
                Assert.False(Ui(Function() .txt店舗From.Enabled OrElse .txt店舗To.Visible))
                Ui(Sub()
                       .txt得意先From.Focus()
                       .txt得意先From.Text = "1003"
                       .chk2_1.Checked = True
                   End Sub)
                ' F3 restores the locked store, resets the customer to 0 and clears the detail
                ' switch.
                PressAndWait(3)
                Assert.Equal({"1", "1", "本店", "0"}, Ui(Function() New String() {.txt店舗From.Text, .txt店舗To.Text, .lbl店舗NmFrom.Text, .txt得意先From.Text}))
                Assert.False(Ui(Function() .chk2_1.Checked))
            End With
        Finally
            Sql("UPDATE SNAME SET VALUE1 = 0 WHERE KAISYA = 1 AND MAIN = 999 AND SUB = 234")
        End Try
    End Sub

    <Fact>
    Public Sub Staff_ShiftF1ChangesIt_F1SavesIt()
        If Not InProgram() Then Return
        Start()
        ' Key 13 (Shift+F1) opens the staff number dialog.
        Press(13)
        Dim frm As Form = WaitDialog(Function(f) Controls(f).OfType(Of Label).Any(Function(l) l.Text.StartsWith("担当者番号")))
        Ui(Sub()
               Controls(frm).OfType(Of TextBox).First().Text = "123"
               Controls(frm).OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
               CloseAndDispose(frm)
           End Sub)
        ' The entered 123 is padded to five digits in header slot 8.
        WaitFor(Function() gFrmプリント範囲.CntHP.mcntHP_NAME(8) = "00123")
        AssertButton5Shows()
        Press(1)
        Assert.True(Ended())
        ' F1 writes the new staff number to the ini file on ending.
        Assert.Contains("<Xml担当者>00123</Xml担当者>", File.ReadAllText(IniFile, Text.Encoding.GetEncoding("Shift_JIS")))
    End Sub

End Class
