Imports Npgsql

'----------------------------------------------------------------------------
' 機能：マスタクラス共通部（接続と１行検索）
'----------------------------------------------------------------------------
Public Class clsMaster

    ''' <summary>
    ''' Every query of the derived classes runs on this connection, so it must refer to a usable
    ''' connection before any lookup method is called.
    ''' </summary>
    Public mcnnMate As NpgsqlConnection
    Public mobjcommDB As clsCommDB

    ' SQL を引数（名前, 値, …）で実行し、先頭行を返す。無い時は Nothing
    Protected Function FncRow_Get(ByVal strSQL As String, ByVal ParamArray objPara() As Object) As DataRow
        ' The whole result is fetched by FncTable_Get and only the first row is kept, so queries
        ' passed here should identify a single row.
        Dim dtb As DataTable = FncTable_Get(strSQL, objPara)
        If dtb.Rows.Count = 0 Then Return Nothing
        Return dtb.Rows(0)
    End Function

    Protected Function FncTable_Get(ByVal strSQL As String, ByVal ParamArray objPara() As Object) As DataTable
        Dim dtb As New DataTable
        Using cmd As New NpgsqlCommand(strSQL, mcnnMate)
            ' Stepping to Length - 2 pairs each name with the next element; an empty list adds
            ' nothing and a trailing name without a value is skipped.
            For intI As Integer = 0 To objPara.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(objPara(intI)), objPara(intI + 1))
            Next
            Using adp As New NpgsqlDataAdapter(cmd)
                ' Fill runs the query and builds the table's columns from the result, so callers
                ' read columns by the names used in the SELECT; query errors propagate to the
                ' caller.
                adp.Fill(dtb)
            End Using
        End Using
        Return dtb
    End Function

End Class

'----------------------------------------------------------------------------
' 機能：店舗マスタ(TENPO)
'----------------------------------------------------------------------------
Public Class clsTenpo
    Inherits clsMaster

    Public mintKAISYA As Integer
    Public mintCd As Integer
    Public mstrTenpo_Name As String = ""

    Public Function fncTenpo_Check() As Boolean
        ' The key comes from mintKAISYA and mintCd, which the caller sets before this call.
        Dim row As DataRow = FncRow_Get("SELECT NAME FROM TENPO WHERE KAISYA = @K AND TENPO = @C", "K", mintKAISYA, "C", mintCd)
        ' The name is overwritten on a miss as well, so a name from an earlier lookup is never
        ' left behind.
        mstrTenpo_Name = If(row Is Nothing, "", CStr(row("NAME")))
        Return row IsNot Nothing
    End Function

    ' 範囲内の店舗（TENPO, NAME）を dtb へ追加
    Public Sub Fnc店舗をDataTableへ(ByVal dtb As DataTable, ByVal intFrom As Integer, ByVal intTo As Integer)
        ' Appends to the caller's table: MissingSchemaAction.Add creates TENPO and NAME columns
        ' when dtb lacks them, and without a primary key the rows are added, not matched, so
        ' overlapping ranges give duplicate rows.
        Dim dtbTenpo As DataTable = FncTable_Get("SELECT TENPO, NAME FROM TENPO WHERE KAISYA = @K AND TENPO BETWEEN @F AND @T ORDER BY TENPO",
                                                 "K", mintKAISYA, "F", intFrom, "T", intTo)
        dtb.Merge(dtbTenpo, False, MissingSchemaAction.Add)
    End Sub

End Class

'----------------------------------------------------------------------------
' 機能：部門マスタ(BUMON)
'----------------------------------------------------------------------------
Public Class clsBumon
    Inherits clsMaster

    Public mintKaisya As Integer
    Public mintCd As Integer
    Public mstrBumon_Name As String = ""

    Public Function fncBumon_Check() As Boolean
        ' Same pattern as the store lookup: key from mintKaisya and mintCd, name cleared on a
        ' miss.
        Dim row As DataRow = FncRow_Get("SELECT NAME FROM BUMON WHERE KAISYA = @K AND BUMON = @C", "K", mintKaisya, "C", mintCd)
        mstrBumon_Name = If(row Is Nothing, "", CStr(row("NAME")))
        Return row IsNot Nothing
    End Function

End Class

'----------------------------------------------------------------------------
' 機能：商品マスタ(SYOHN)　mintSyohnTenpoLock = 1 は店舗別商品
'----------------------------------------------------------------------------
Public Class clsSyohn
    Inherits clsMaster

    Public mintSyohnTenpoLock As Integer
    Public mintKaisya As Integer
    Public mintTenpo As Integer
    Public mlngCd As Long
    Public mstrSyohn_Name As String = ""

    Public Function fncSyohn_Check() As Boolean
        ' 店舗別でない時は共通商品（TENPO 0）を見る
        Dim intTenpo As Integer = If(mintSyohnTenpoLock = 1, mintTenpo, 0)
        Dim row As DataRow = FncRow_Get("SELECT NAME FROM SYOHN WHERE KAISYA = @K AND TENPO = @T AND JAN = @J",
                                        "K", mintKaisya, "T", intTenpo, "J", mlngCd)
        mstrSyohn_Name = If(row Is Nothing, "", CStr(row("NAME")))
        Return row IsNot Nothing
    End Function

End Class

'----------------------------------------------------------------------------
' 機能：その他名称マスタ(SNAME)
'----------------------------------------------------------------------------
Public Class clsSname
    Inherits clsMaster

    ''' <summary>
    ''' One-element buffer: the caller sets the three key fields of element 0 before fncその他名_get,
    ''' and the name and value are written back into the same element.
    ''' </summary>
    Public mudtSNAME(0) As SNAME_Data
    Public mintKaisya As Integer
    Public mintMain As Integer
    Public mlngSub As Long
    Public mstrSname_Name As String = ""

    Public Structure SNAME_Data
        Public mintKAISYA As Integer
        Public mintMAIN As Integer
        Public mlngSUB As Long
        Public mstrNAME As String
        Public mdecVALUE1 As Decimal
    End Structure

    ' mudtSNAME(0) のキーで１件読込
    Public Function fncその他名_get() As Boolean
        With mudtSNAME(0)
            ' With on an array element works on the element itself, so the assignments below
            ' change mudtSNAME(0) and not a copy.
            Dim row As DataRow = FncRow_Get("SELECT NAME, VALUE1 FROM SNAME WHERE KAISYA = @K AND MAIN = @M AND SUB = @S",
                                            "K", .mintKAISYA, "M", .mintMAIN, "S", .mlngSUB)
            ' On a miss, NAME and VALUE1 keep whatever they held before.
            If row Is Nothing Then Return False
            .mstrNAME = CStr(row("NAME"))
            ' A NULL VALUE1 makes CDec throw, and there is no Try here.
            .mdecVALUE1 = CDec(row("VALUE1"))
        End With
        Return True
    End Function

    ' mintKaisya/mintMain/mlngSub の名称（無い時は空文字）
    Public Function fncSname_Check() As Boolean
        ' Uses the separate scalar key fields, not the mudtSNAME buffer.
        Dim row As DataRow = FncRow_Get("SELECT NAME FROM SNAME WHERE KAISYA = @K AND MAIN = @M AND SUB = @S",
                                        "K", mintKaisya, "M", mintMain, "S", mlngSub)
        mstrSname_Name = If(row Is Nothing, "", CStr(row("NAME")))
        Return row IsNot Nothing
    End Function

End Class

'----------------------------------------------------------------------------
' 機能：会社マスタ(SYSTM)
'----------------------------------------------------------------------------
Public Class clsSystm
    Inherits clsMaster

    Public mudtSYSTM(0) As SYSTM_Data

    Public Structure SYSTM_Data
        Public mintKAISYA As Integer
        Public mintHAJIME As Integer    '期首月
        Public mintSIME As Integer      '締日（99:月末）
    End Structure

    Public Sub subシステム_Clear_All()
        ' Resets the key too, so mintKAISYA has to be set again after clearing and before
        ' fncシステム_get.
        mudtSYSTM(0) = New SYSTM_Data
    End Sub

    Public Function fncシステム_get() As Boolean
        With mudtSYSTM(0)
            ' The company key is read from the buffer; the query keeps only the first matching
            ' row.
            Dim row As DataRow = FncRow_Get("SELECT HAJIME, SIME FROM SYSTM WHERE KAISYA = @K", "K", .mintKAISYA)
            If row Is Nothing Then Return False
            .mintHAJIME = CInt(row("HAJIME"))
            .mintSIME = CInt(row("SIME"))
        End With
        Return True
    End Function

End Class

'----------------------------------------------------------------------------
' 機能：顧客マスタ(KMF)
'----------------------------------------------------------------------------
Public Class clsKmf
    Inherits clsMaster

    Public mintKaisya As Integer
    Public mudtKMF(0) As KMF_Data
    ''' <summary>
    ''' Five slots so SIME1 to SIME4 can use indexes 1 to 4 directly; slot 0 stays 0.
    ''' </summary>
    Public mintSime_date(4) As Integer      '締日1～4（1からを使用）

    Public Structure KMF_Data
        Public mintKAISYA As Integer
        Public mlngCD As Long
        Public mstrNAME As String
        Public mstrKANA As String
        Public mintCLASS As Integer
    End Structure

    Public Sub sub顧客_Clear_All()
        mudtKMF(0) = New KMF_Data
        Array.Clear(mintSime_date, 0, mintSime_date.Length)
    End Sub

    ' 得意先コード範囲・クラス範囲の顧客（TOKUI）を dtb へ
    Public Function Fnc顧客売掛範囲取得_CCD(ByRef dtb As DataTable, ByVal lngFrom As Long, ByVal lngTo As Long,
                                       ByVal intClassFrom As Integer, ByVal intClassTo As Integer) As Boolean
        Try
            ' dtb is ByRef and receives a new table on success; on an exception it keeps its old
            ' contents and False is returned.
            dtb = FncTable_Get("SELECT TOKUI FROM KMF WHERE KAISYA = @K AND TOKUI BETWEEN @F AND @T AND CLASS BETWEEN @CF AND @CT ORDER BY TOKUI",
                               "K", mintKaisya, "F", lngFrom, "T", lngTo, "CF", intClassFrom, "CT", intClassTo)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' mudtKMF(0) のキーで１件読込
    Public Function fncKmf_Get(ByVal intKaisya As Integer, ByVal lngCd As Long) As Boolean
        ' The query runs first; the buffer and closing days are cleared afterwards even on a miss,
        ' so no data from the previous customer survives.
        Dim row As DataRow = FncRow_Get("SELECT * FROM KMF WHERE KAISYA = @K AND TOKUI = @C", "K", intKaisya, "C", lngCd)
        sub顧客_Clear_All()
        ' The key is stored even when no row is found, which is what Fnc締日のチェック reloads from.
        mudtKMF(0).mintKAISYA = intKaisya
        mudtKMF(0).mlngCD = lngCd
        If row Is Nothing Then Return False
        mudtKMF(0).mstrNAME = CStr(row("NAME"))
        mudtKMF(0).mstrKANA = CStr(row("KANA"))
        mudtKMF(0).mintCLASS = CInt(row("CLASS"))
        For intI As Integer = 1 To 4
            ' Column names SIME1 to SIME4 are built by concatenation.
            mintSime_date(intI) = CInt(row("SIME" & intI))
        Next
        Return True
    End Function

    ' 顧客の締日1～4のうち intKey と同じ番号（無い時は 0）
    Public Function Fnc締日のチェック(ByVal intKey As Integer) As Integer
        ' Reloads the customer last requested; e.g. closing days 10, 20, 99, 0 with intKey 20
        ' returns 2, intKey 15 returns 0, and intKey 0 returns 4 because the empty slot matches.
        If Not fncKmf_Get(mudtKMF(0).mintKAISYA, mudtKMF(0).mlngCD) Then Return 0
        For intI As Integer = 1 To 4
            If mintSime_date(intI) = intKey Then Return intI
        Next
        Return 0
    End Function

End Class
