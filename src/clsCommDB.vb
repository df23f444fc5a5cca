Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports Npgsql

'----------------------------------------------------------------------------
' 機能：共通クラス（初期設定・データベース接続・日時・メッセージ・ファイル書出）
'----------------------------------------------------------------------------
Public Class clsCommDB

    ''' <summary>
    ''' Joined directly in front of "\INI\初期設定.xml" by pfc共通開始 and psb共通終了, so it must hold the
    ''' application folder without a trailing separator before either is called.
    ''' </summary>
    Public mstrPATH As String = ""
    ''' <summary>
    ''' Replaced and opened by pfcDBOpen; pfcGetSysdate and FncGET_MSG run their commands on it, so
    ''' they depend on pfcDBOpen having returned True.
    ''' </summary>
    Public mcnnMate As NpgsqlConnection
    ''' <summary>
    ''' Filled by pfc共通開始 and written back unchanged in layout by psb共通終了, so any field a caller
    ''' changes in between is saved on exit.
    ''' </summary>
    Public Xml初期設定 As New XmlIni
    ''' <summary>
    ''' Set by pfcGetSysdate as yyyymmdd digits taken from the database clock.
    ''' </summary>
    Public mintSYSDATE As Integer
    ''' <summary>
    ''' The hhmmss string becomes an integer, so early hours lose their leading zero, e.g. 09:30:05
    ''' is stored as 93005.
    ''' </summary>
    Public mintSYSDATE_Time As Integer
    ''' <summary>
    ''' Reset to an empty string at the start of every FncGET_MSG call, so it is empty after any
    ''' failed lookup.
    ''' </summary>
    Public mstrMsg_1 As String = ""

    ' ファイル選択ダイアログ（ＣＳＶ・ＰＤＦ共用）
    Public mstrCSV_Write_Title As String = ""
    ''' <summary>
    ''' Used as the dialog's start folder and replaced with the chosen file's folder once a file is
    ''' picked, so the next dialog opens where the last one ended.
    ''' </summary>
    Public mstrCSV_Write_Path As String = ""
    Public mstrCSV_Write_Name As String = ""
    Public mstrCSV_Write_Filter As String = ""
    ''' <summary>
    ''' Required ending of the chosen name, compared ignoring case; an empty value matches every
    ''' name because EndsWith("") is True.
    ''' </summary>
    Public mstrCSV_Write_Filter_Chk As String = ""
    ''' <summary>
    ''' Cleared before every dialog; pfcCSV_Write_Item and the PDF writer of the report form both
    ''' write to this path.
    ''' </summary>
    Public mstrCSV_Write_File_Name As String = ""
    Public mintCSV_Write_Status As Integer      '0:選択 1:オープン不可 2:拡張子違い 9:中止

    Private mstrXml初期設定_File As String = "\INI\初期設定.xml"
    Private Shift_JIS As Encoding = Encoding.GetEncoding("Shift_JIS")
    ''' <summary>
    ''' XmlSerializer maps each public field of XmlIni to an element of the same name, so renaming a
    ''' field changes the element it reads and writes.
    ''' </summary>
    Private serializer As New XmlSerializer(GetType(XmlIni))

    '初期設定XMLの内容
    Public Structure XmlIni
        Public Xml会社 As String
        Public Xml店舗 As String
        Public Xml名称 As String
        Public Xml端末 As String
        Public Xml端末名称 As String
        Public Xml担当者 As String
        Public Xml複数起動 As String
        Public Xmlオラクル As String
        Public XmlCSV_READ_PATH As String
        Public XmlCSV_READ_PATHLast As String
        Public XmlCSV_READ_Last As String
        Public XmlCSV_WRITE_PATH As String
        Public XmlCSV_WRITE_PATHLast As String
        Public XmlCSV_WRITE_Last As String
        Public XmlEXCEL_PATH As String
        Public XmlPDF_PATH As String
        Public XmlLOG_PATH As String
        Public XmlLOG As String
        Public Xml端末Level As String
        Public Xml担当Level As String
        Public XmlメンテMode As String
        Public Xml実行チェック As String
        Public XmlSuperPassWord As String
        Public XmlPrintNo As String
        Public Xml検索 As String
        Public Xml処理店舗 As String
        Public Xmlプリンター As String
        Public Xml週開始曜日 As String
        Public XmlTotalPage As String
    End Structure

    '----------------------------------------------------------------------------
    ' 機能：初期設定XMLの読込　（objOwner は呼出元、未使用）
    '----------------------------------------------------------------------------
    Public Function pfc共通開始(ByVal objOwner As Object) As Boolean
        ' Xml初期設定 is only assigned after deserialization succeeds, so on a missing file or
        ' malformed XML the previous values stay and False is returned.
        Try
            Using sr As New StreamReader(mstrPATH & mstrXml初期設定_File, Shift_JIS)
                Xml初期設定 = CType(serializer.Deserialize(sr), XmlIni)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------------
    ' 機能：初期設定XMLへ書込
    '----------------------------------------------------------------------------
    Public Sub psb共通終了()
        ' Append False truncates the file; there is no Try, so a write failure propagates to the
        ' caller.
        Using sw As New StreamWriter(mstrPATH & mstrXml初期設定_File, False, Shift_JIS)
            serializer.Serialize(sw, Xml初期設定)
        End Using
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：データベース接続（接続文字列は Xmlオラクル）
    '----------------------------------------------------------------------------
    Public Function pfcDBOpen() As Boolean
        Try
            ' The connection string is used exactly as stored in Xmlオラクル; a malformed string or a
            ' failed open both end in False.
            mcnnMate = New NpgsqlConnection(Xml初期設定.Xmlオラクル)
            mcnnMate.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------------
    ' 機能：データベースの日付(yyyymmdd)・時刻(hhmmss)取得
    '----------------------------------------------------------------------------
    Public Sub pfcGetSysdate()
        ' Date and time come from one statement and one now(), so they describe the same instant;
        ' there is no Try, so a missing connection or query error propagates.
        Using cmd As New NpgsqlCommand("SELECT to_char(now(),'YYYYMMDD'), to_char(now(),'HH24MISS')", mcnnMate)
            Using rdr As NpgsqlDataReader = cmd.ExecuteReader()
                rdr.Read()
                mintSYSDATE = CInt(rdr.GetString(0))
                mintSYSDATE_Time = CInt(rdr.GetString(1))
            End Using
        End Using
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：メッセージ取得（intNo_S～intNo_E の先頭を mstrMsg_1 へ）
    '----------------------------------------------------------------------------
    Public Function FncGET_MSG(ByVal intNo_S As Integer, ByVal intNo_E As Integer) As Boolean
        mstrMsg_1 = ""
        Try
            ' ExecuteScalar returns the first column of the first row, so with ORDER BY NO the
            ' lowest message number in the range wins, e.g. range 10–20 with rows 12 and 15 yields
            ' message 12.
            Using cmd As New NpgsqlCommand("SELECT MSG1 FROM MSG WHERE KAISYA = @KAISYA AND NO BETWEEN @S AND @E ORDER BY NO", mcnnMate)
                ' Val turns a non-numeric company setting into 0 rather than throwing.
                cmd.Parameters.AddWithValue("KAISYA", CInt(Val(Xml初期設定.Xml会社)))
                cmd.Parameters.AddWithValue("S", intNo_S)
                cmd.Parameters.AddWithValue("E", intNo_E)
                Dim obj As Object = cmd.ExecuteScalar()
                ' No row gives Nothing and returns False; a NULL MSG1 comes back as DBNull, CStr
                ' throws, and the Catch also returns False.
                If obj Is Nothing Then Return False
                mstrMsg_1 = CStr(obj)
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    '----------------------------------------------------------------------------
    ' 機能：書出しファイル選択ダイアログ
    '----------------------------------------------------------------------------
    Public Sub pfcCSV_Write_Main()
        Using dlg As New SaveFileDialog
            dlg.Title = mstrCSV_Write_Title
            dlg.InitialDirectory = mstrCSV_Write_Path
            dlg.FileName = mstrCSV_Write_Name
            dlg.Filter = mstrCSV_Write_Filter
            ' Picking an existing file is not confirmed here; the open test below decides whether
            ' it can be used.
            dlg.OverwritePrompt = False
            mstrCSV_Write_File_Name = ""
            If dlg.ShowDialog() <> DialogResult.OK Then
                mintCSV_Write_Status = 9
                Exit Sub
            End If
            mstrCSV_Write_File_Name = dlg.FileName
        End Using
        ' The folder is remembered even when the extension check below rejects the name.
        mstrCSV_Write_Path = Path.GetDirectoryName(mstrCSV_Write_File_Name)
        If Not mstrCSV_Write_File_Name.EndsWith(mstrCSV_Write_Filter_Chk, StringComparison.OrdinalIgnoreCase) Then
            mintCSV_Write_Status = 2
            Exit Sub
        End If
        Try
            ' An exclusive write open proves the file is writable; OpenOrCreate creates an empty
            ' file when none exists and leaves an existing file's content as it was.
            Using fs As New FileStream(mstrCSV_Write_File_Name, FileMode.OpenOrCreate, FileAccess.Write, FileShare.None)
            End Using
            mintCSV_Write_Status = 0
        Catch ex As Exception
            mintCSV_Write_Status = 1
        End Try
    End Sub

    '----------------------------------------------------------------------------
    ' 機能：選択ファイルへ１行書込（blnAppend False で新規）
    '----------------------------------------------------------------------------
    Public Function pfcCSV_Write_Item(ByVal strPGMID As String, ByVal blnAppend As Boolean, ByVal strLine As String) As Boolean
        Try
            ' False creates or truncates the file, True appends; the file is opened and closed on
            ' every call, so each line is on disk when the call returns.
            Using sw As New StreamWriter(mstrCSV_Write_File_Name, blnAppend, Shift_JIS)
                ' Guarantees one CRLF at the end; a line ending only in LF still gets a CRLF
                ' appended.
                If strLine.EndsWith(vbCrLf) Then sw.Write(strLine) Else sw.Write(strLine & vbCrLf)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
