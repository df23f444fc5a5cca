Imports System.Reflection
Imports System.Threading
Imports Npgsql

' The tests share the database, the printer and the program's INI folder
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'----------------------------------------------------------------------------
' Runs a test inside the program as its Main starts it. The test host's own path is not the
' program's folder, where it looks for INI\, so each such test starts this assembly again as a
' child process from the output folder (mono MT0904A.Tests.exe, the test's Class.Method in
' MT0904A_TEST, the command line left to the program), which runs the test's body against the
' live forms and fails with the body's exception.
'----------------------------------------------------------------------------
Public Module TestApp

    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public Const Connection As String = "Host=localhost;Port=5432;Database=mt0904a;Username=mt0904a;Password=mt0904a"
    Private mblnChild As Boolean
    Private mthdProgram As Thread

    ' Ends without running finalizers: under Mono, finalizing the forms' offscreen buffers at exit
    ' can crash the process after the test has passed
    <Runtime.InteropServices.DllImport("libc")>
    Private Sub _exit(ByVal intCode As Integer)
    End Sub

    Public Sub Main()
        Dim intCode As Integer = RunChild(Environment.GetEnvironmentVariable("MT0904A_TEST"))
        Console.Out.Flush()
        _exit(intCode)
    End Sub

    Private Function RunChild(ByVal strTest As String) As Integer
        mblnChild = True
        Dim strName() As String = strTest.Split("."c)
        Dim typ As Type = GetType(TestApp).Assembly.GetType("MT0904A.Tests." & strName(0))
        Try
            typ.GetMethod(strName(1)).Invoke(Activator.CreateInstance(typ), Nothing)
            Return 0
        Catch ex As TargetInvocationException
            Console.WriteLine(ex.InnerException.ToString())
            Return 1
        End Try
    End Function

    ' In the test host: runs the calling test in a child, with the program's arguments, and returns False. In the child: True.
    Public Function InProgram(Optional ByVal strArgs As String = "") As Boolean
        If mblnChild Then Return True
        Dim mth As MethodBase = New StackFrame(1).GetMethod()
        Dim psi As New ProcessStartInfo("mono", "--debug """ & Path.Combine(Folder, "MT0904A.Tests.exe") & """ " & strArgs) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = Folder}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MT0904A_TEST") = mth.DeclaringType.Name & "." & mth.Name
        Using prc As Process = Process.Start(psi)
            Dim tskErr = prc.StandardError.ReadToEndAsync()
            Dim strOut As String = prc.StandardOutput.ReadToEnd() & tskErr.Result
            If Not prc.WaitForExit(180000) Then prc.Kill()
            Assert.True(prc.ExitCode = 0, strOut)
        End Using
        Return False
    End Function

    '----------------------------------------------------------------------------
    ' The program's files and data as a fresh checkout has them, then Main on its own thread
    '----------------------------------------------------------------------------
    Public Sub Start(Optional ByVal strScreen As String = Nothing, Optional ByVal blnFresh As Boolean = True)
        If blnFresh Then
            File.Copy(Path.Combine(Folder, "..", "..", "..", "..", "src", "INI", "初期設定.xml"), IniFile, True)
            File.Delete(ScreenFile)
            If strScreen IsNot Nothing Then File.WriteAllText(ScreenFile, strScreen, Text.Encoding.GetEncoding("Shift_JIS"))
        End If
        If gFrmプリント範囲 Is Nothing Then
            ' a second start in the same process: the globals as the module first made them
            mcnnMate = New NpgsqlConnection
            gobjCommDB = New clsCommDB : gobjTenpo = New clsTenpo : gobjBumon = New clsBumon
            gobjSyohn = New clsSyohn : gobjSname = New clsSname : gobjKmf = New clsKmf : gobjSystm = New clsSystm
            gFrmプリント範囲 = New Frmプリント範囲 : gFrm買掛売掛明細 = New Frm買掛売掛明細 : gFrmMs_Get = New FrmMs_Get
            gdtbMain = New DataTable
        End If
        mthdProgram = New Thread(AddressOf mFrmMT0904A.Main)
        mthdProgram.SetApartmentState(ApartmentState.STA)
        mthdProgram.Start()
        WaitFor(Function() gFrmプリント範囲 IsNot Nothing AndAlso gFrmプリント範囲.IsHandleCreated AndAlso
                           Ui(Function() gFrmプリント範囲.Visible AndAlso gFrmプリント範囲.ActiveControl IsNot Nothing))
    End Sub

    Public ReadOnly Property IniFile As String = Path.Combine(Folder, "INI", "初期設定.xml")
    Public ReadOnly Property ScreenFile As String = Path.Combine(Folder, "INI", "MT0904A_売掛元帳.xml")

    ' Waits for the program to end by itself
    Public Function Ended() As Boolean
        Return mthdProgram.Join(30000)
    End Function

    Public Sub WaitFor(ByVal fnc As Func(Of Boolean), Optional ByVal intSeconds As Integer = 30)
        Dim dtmEnd As Date = Now.AddSeconds(intSeconds)
        Do Until fnc()
            If Now > dtmEnd Then Throw New TimeoutException("the program did not get there in time")
            Thread.Sleep(100)
        Loop
    End Sub

    Public Function Ui(Of T)(ByVal fnc As Func(Of T)) As T
        Return CType(gFrmプリント範囲.Invoke(fnc), T)
    End Function

    Public Sub Ui(ByVal act As Action)
        gFrmプリント範囲.Invoke(act)
    End Sub

    ' Clicks the footer's button of key n (13～24 with Shift held) and returns at once; Shift's
    ' key-up is left out, as it goes to the dialog that the key opens
    Public Sub Press(ByVal intKey As Integer)
        gFrmプリント範囲.BeginInvoke(New Action(
            Sub()
                gFrmプリント範囲.CntFP.mcntFPblnShift = intKey > 12
                gFrmプリント範囲.CntFP.cntsubFP_Disp(1)
            End Sub))
        Click((intKey - 1) Mod 12 + 1)
    End Sub

    ' Clicks footer button n as the mouse does, with Shift as the footer shows it, and returns at once
    Public Sub Click(ByVal intButton As Integer)
        gFrmプリント範囲.BeginInvoke(New Action(
            Sub() gFrmプリント範囲.CntFP.Controls.OfType(Of Button)().First(Function(b) CInt(b.Tag) = intButton).PerformClick()))
    End Sub

    ' After a dialog of a Shift key: a click on footer button 5 must open the preview (表示), not 設定
    Public Sub AssertButton5Shows()
        Click(5)
        Dim frm As Form = WaitDialog(Function(f) TypeOf f Is mFrmRptPrint OrElse TypeOf f Is FrmMT0904A_設定)
        Assert.IsType(Of mFrmRptPrint)(frm)
        Ui(Sub() Controls(frm).OfType(Of Button).First().PerformClick())
        WaitFor(Function() Ui(Function() Not frm.Visible AndAlso gFrmプリント範囲.Visible))
    End Sub

    ' A key pressed on the screen, as its KeyDown gets it (the screen previews every key); returns
    ' when the key is done or waits in a dialog
    Public Sub Key(ByVal keyData As Keys)
        gFrmプリント範囲.BeginInvoke(New Action(Sub() GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(gFrmプリント範囲, {New KeyEventArgs(keyData)})))
        Ui(Sub() Return)
    End Sub

    ' Presses the key and waits until the screen takes input again
    Public Sub PressAndWait(ByVal intKey As Integer)
        Press(intKey)
        Thread.Sleep(300)
        WaitFor(Function() Ui(Function() OpenForm(Of Form)(Function(f) f IsNot gFrmプリント範囲 AndAlso f.Visible AndAlso f.Modal) Is Nothing), 60)
    End Sub

    Public Function OpenForm(Of T As Form)(ByVal fnc As Func(Of T, Boolean)) As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(fnc)
    End Function

    ' Waits for a dialog shown over the screen
    Public Function WaitDialog(ByVal fnc As Func(Of Form, Boolean)) As Form
        Dim frm As Form = Nothing
        WaitFor(Function()
                    frm = Ui(Function() OpenForm(Of Form)(Function(f) f.Visible AndAlso fnc(f)))
                    Return frm IsNot Nothing
                End Function, 60)
        Return frm
    End Function

    Public Function Controls(ByVal ctl As Control) As IEnumerable(Of Control)
        Return ctl.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ' Answers the save dialog with a file name, or cancels it with Nothing
    Public Sub AnswerSave(ByVal strFile As String)
        Dim frm As Form = WaitDialog(Function(f) f.GetType().Name = "DialogForm")
        Ui(Sub()
               If strFile Is Nothing Then
                   frm.DialogResult = DialogResult.Cancel
                   frm.Close()
                   Return
               End If
               Controls(frm).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = strFile
               Controls(frm).OfType(Of Button)().First(Function(b) b.Text.Contains("Save") OrElse b.Text.Contains("保存")).PerformClick()
           End Sub)
    End Sub

    ' Closes the message box and returns its text
    Public Function AnswerMsgBox() As String
        Dim frm As Form = WaitDialog(Function(f) f.GetType().Name = "MessageBoxForm")
        Return Ui(Function()
                      Dim str As String = CStr(frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm))
                      CloseAndDispose(frm)
                      Return str
                  End Function)
    End Function

    ' Mono's message and input boxes are left to the finalizer, whose Dispose may crash the process
    Public Sub CloseAndDispose(ByVal frm As Form)
        frm.Close()
        gFrmプリント範囲.BeginInvoke(New Action(AddressOf frm.Dispose))
    End Sub

    Public Function FooterMessage() As String
        Return Ui(Function() Controls(gFrmプリント範囲.CntFP).OfType(Of Label)().First().Text)
    End Function

    Public Sub Sql(ByVal strSQL As String)
        Using cnn As New NpgsqlConnection(Connection)
            cnn.Open()
            Using cmd As New NpgsqlCommand(strSQL, cnn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
