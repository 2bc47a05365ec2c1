' Helpers for electronic invoice batches and nearby point-of-sale bookkeeping: they map a date to
' a two-month invoice term, move a next-batch file into the registry and the batch files, check a
' backup folder against local settings, and look up duplicate invoice numbers. Batch state is kept
' both in text files (InvNoBE.txt, InvLast.txt, InvData.txt) and in registry values under BK3/IP.
' SetInvNoBE writes both, and CheckInvBackupData reads both and compares them, so the two must
' stay in step. The other functions create the InvE table on first use, round amounts by the
' configured format, export an order to CSV with a backup copy, and draw a table sequence number
' that skips numbers held by open orders.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports ADODB


Partial Module bmBK3
    ''' <summary>
    ''' Gives the calendar year and the two-month term holding the date. For example, a date in
    ''' month 5 gives psTerm "05-06" and psYear as its four-digit year. Returns True unless an error
    ''' was routed to ErrorProc.
    ''' </summary>
    Function getInvYearTerm(ByVal pdInvDate As Date, _
                            ByRef psYear As String, _
                            ByRef psTerm As String) As Boolean
        On Error GoTo ErrHand
        Dim vDate As Date
        ' Stays False when the error handler is reached, so callers can tell that psYear and
        ' psTerm may not be set.
        Dim vCind As Boolean = False
        vDate = pdInvDate
        psYear = VB.Year(vDate)

        ' Each month from 1 to 12 falls in exactly one case, pairing an odd month with the even
        ' month after it. CheckInvBackupData builds the term string the same way.
        Select Case VB.Month(vDate)
            Case 1, 2
                psTerm = "01-02"
            Case 3, 4
                psTerm = "03-04"
            Case 5, 6
                psTerm = "05-06"
            Case 7, 8
                psTerm = "07-08"
            Case 9, 10
                psTerm = "09-10"
            Case 11, 12
                psTerm = "11-12"
        End Select
        vCind = True
goExit:
        On Error Resume Next
        Return vCind
        Exit Function
ErrHand:
        ErrorProc("getInvYearTerm")
        Resume goExit
        Resume Next
        Return vCind
    End Function
    ''' <summary>
    ''' Switches to the next invoice batch. It reads the first line of InvNoBENext.txt as min
    ''' number, max number, apply number, year and term, then stores them in the registry. It
    ''' renames the file to InvNoBE.txt and rewrites InvLast.txt. Returns False without changing
    ''' anything when the file is missing, empty or has fewer than five fields.
    ''' </summary>
    Function SetInvNoBE(ByVal psInvE_Dir As String, ByVal psLastInvNo As String) As Boolean
        On Error GoTo ErrHand
        Dim vCString As String
        Dim vArray() As String
        Dim vMinInvNo As String
        Dim vMaxInvNo As String
        Dim vInvYear As String
        Dim vInvMonth As String
        Dim vApplyNumber As String
        Dim vCInd As Boolean
        Dim vFileName As String
        Dim vMsg As String
        Dim vFile1 As String
        Dim vFile2 As String
        vCInd = False
        vFileName = psInvE_Dir & "\InvNoBENext.txt"
        ' Leaves before any assignment, so the function returns its default False.
        If Not FileExists(vFileName) Then
            Exit Function
        End If

        Dim srInvNoBE As StreamReader = New StreamReader(vFileName, System.Text.Encoding.Default)
        Dim vInvCode As String
        Dim vYear As String
        ' The reader is closed on this path and on the next line, before the rename further down,
        ' which needs the file free.
        If srInvNoBE.EndOfStream() Then srInvNoBE.Close() : GoTo overhere
        vInvCode = srInvNoBE.ReadLine
        srInvNoBE.Close()
        If vInvCode = "" Then GoTo overhere

        vArray = Split(vInvCode, ",")


        ' Fewer than five fields would make vArray(4) fail; fields past the fifth are ignored.
        If vArray.Length < 5 Then GoTo overhere

        vMinInvNo = vArray(0)
        vMaxInvNo = vArray(1)
        vApplyNumber = vArray(2)
        vInvYear = vArray(3)
        vInvMonth = vArray(4)
        ' The whole line is saved as well as its separate fields.
        SaveSetting("BK3", "IP", "InvNoBE_Next", vInvCode)
        SaveSetting("BK3", "IP", "MinInvNo", vMinInvNo)
        SaveSetting("BK3", "IP", "MaxInvNo", vMaxInvNo)
        ' NextInvNo restarts at the batch minimum. The first field written to InvLast.txt below is
        ' also the minimum, so CheckInvBackupData finds them equal right after a switch.
        SaveSetting("BK3", "IP", "NextInvNo", vMinInvNo)
        SaveSetting("BK3", "IP", "InvYear", vInvYear)
        SaveSetting("BK3", "IP", "InvMonth", vInvMonth)
        SaveSetting("BK3", "IP", "ApplyNumber", vApplyNumber)
        vFile1 = psInvE_Dir & "\InvNoBE.txt"
        ' The old file is removed first because RenameFile fails when the target name already
        ' exists.
        If FileExists(vFile1) Then
            File.Delete(vFile1)
        End If
        ' RenameFile takes only the new name, so the file stays in psInvE_Dir. After this,
        ' InvNoBENext.txt is gone, and a second call returns False until a new one is supplied.
        My.Computer.FileSystem.RenameFile(vFileName, "InvNoBE.txt")
        vFile2 = psInvE_Dir & "\InvLast.txt"
        If FileExists(vFile2) Then
            File.Delete(vFile2)
        End If
        ' Layout is new minimum, then the last number passed in by the caller, then new maximum.
        ' CheckInvBackupData compares only the first field.
        vCString = vMinInvNo & "," & psLastInvNo & "," & vMaxInvNo
        WriteText(vCString, vFile2, Nothing)
        vMsg = _T("發票換批成功:" & vCString, "")
        WriteLog(vMsg)
        Call WriteAPLog(App.EXEName, "SetInvNoBE", vMsg, Nothing)
        ' Set only after the registry, both files and the logs have been written.
        vCInd = True

' Early exits for an empty file, an empty line or too few fields land here with vCInd still False.
overhere:

goExit:
        On Error Resume Next
        Return vCInd
        Exit Function
ErrHand:
        ErrorProc("SetInvNoBE")
        Resume goExit
        Resume Next
        Return vCInd

    End Function
    ''' <summary>
    ''' Checks a backup folder against this machine before it is used. InvData.txt must carry the
    ''' registry BNO and gPOSID. InvNoBE.txt must carry the registry min and max and the business
    ''' date's term. InvLast.txt must start with the registry NextInvNo. Each mismatch shows a
    ''' message and returns False.
    ''' </summary>
    Function CheckInvBackupData(ByVal pvPath) As Boolean
        On Error GoTo ErrHand
        Dim vCind As Boolean = False
        Dim vFileName As String
        Dim vMsg As String
        Dim vCString As String
        Dim vArray() As String
        Dim vInstID As String
        Dim vSetting As String
        Dim vApplyNumber As String
        Dim vPOSID As String
        Dim vMinInvNo, vMaxInvNo As String
        Dim vFsr As System.IO.StreamReader
        Dim vBatchTerm As String
        Dim vDupInvDate As String
        Dim vFullName As String
        vFileName = "InvData.txt"
        vFullName = pvPath & "\" & vFileName
        If Not FileExists(vFullName) Then
            vMsg = _T("在備份路徑找不到發票基本設定檔", "") & vFullName
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vCString = ""
        vFsr = New System.IO.StreamReader(vFullName, System.Text.Encoding.Default)
        vCString = vFsr.ReadLine
        vFsr.Close()
        ' ReadLine gives Nothing for an empty file, and Trim turns that into "", so the empty
        ' check below also covers a zero-length file.
        vCString = Trim(vCString)
        If vCString = "" Then
            vMsg = _T("發票基本設定檔內無設定資料", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        ' Field 0 is compared with the registry BNO value and field 1 with gPOSID.
        vArray = Split(vCString, ",")
        vInstID = vArray(0)
        vPOSID = vArray(1)
        vSetting = GetSetting("BK3", "IP", "BNO", "")
        If vSetting <> vInstID Then
            vMsg = _T("本機設定與備份資料不符:商家統編", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        If gPOSID <> vPOSID Then
            vMsg = _T("本機設定與備份資料不符:收銀機編號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        'Check The InvNoBE.txt
        pvPath = AddBackslash(pvPath, "\")
        vFileName = "InvNoBE.txt"
        vFullName = pvPath & vFileName
        If Not FileExists(vFullName) Then
            vMsg = _T("在備份路徑找不到本批發票設定資料,請重新取號", "") & vFullName
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vFsr = New System.IO.StreamReader(vFullName, System.Text.Encoding.Default)
        vCString = vFsr.ReadLine
        vFsr.Close()
        vCString = Trim(vCString)
        If vCString = "" Then
            vMsg = _T("本批發票設定資料檔無資料,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        ' Same layout as SetInvNoBE saves: field 3, the year, is not checked. Field 4 must be in
        ' "MM-MM" form to match the term built below.
        vArray = Split(vCString, ",")
        vMinInvNo = vArray(0)
        vMaxInvNo = vArray(1)
        vApplyNumber = vArray(2)
        vBatchTerm = vArray(4)

        vSetting = GetSetting("BK3", "IP", "MinInvNo", "")
        If vSetting <> vMinInvNo Then
            vMsg = _T("發票起號:本機設定與備份資料不符,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        vSetting = GetSetting("BK3", "IP", "MaxInvNo", "")
        If vSetting <> vMaxInvNo Then
            vMsg = _T("發票迄號:本機設定與備份資料不符,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        Dim vCheckTerm, vMin, vMax As String
        vCheckTerm = ""
        Dim vTerm
        ' The month of the business date gOPDate picks the term, for example month 7 or 8 gives
        ' "07-08".
        vTerm = VB.Month(CDate(gOPDate))
        Select Case vTerm
            Case 1, 3, 5, 7, 9, 11
                vCheckTerm = bmBase.FormatFS(vTerm, "00") & "-" & _
                             bmBase.FormatFS(vTerm + 1, "00")
            Case 2, 4, 6, 8, 10, 12
                vCheckTerm = bmBase.FormatFS(vTerm - 1, "00") & "-" & bmBase.FormatFS(vTerm, "00")

        End Select
        If vCheckTerm <> vBatchTerm Then
            ' Only this mismatch path stores "InvNextTerm" under the POS key before refusing.
            SaveSetting("BK3", "IP", "POS", "InvNextTerm")
            vMsg = _T("發票期別檢查不符, 請檢查電子發票設定或系統營業日, 重新進入收銀作業", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vFileName = "InvLast.txt"
        vFullName = pvPath & vFileName
        If Not FileExists(vFullName) Then
            vMsg = _T("在備份路徑找不到下一張發票號碼,請重新取號", "") & vFullName
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        vFsr = New System.IO.StreamReader(vFullName, System.Text.Encoding.Default)
        vCString = vFsr.ReadLine
        vFsr.Close()
        vCString = Trim(vCString)
        If vCString = "" Then
            vMsg = _T("下一張發票號碼無效,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If

        ' Only the first field is checked. Both sides are trimmed and upper-cased, so spaces and
        ' letter case do not cause a mismatch.
        vArray = Split(vCString, ",")
        Dim vParamInvNo As String
        Dim vBackInvNo As String
        vParamInvNo = UCase(Trim(GetSetting("BK3", "IP", "NextInvNo", "")))
        vBackInvNo = UCase(Trim(vArray(0)))
        If vParamInvNo <> vBackInvNo Then
            vMsg = _T("下一張發票號碼與本機設定不符,請重新取號", "")
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        ' Reached only after every file and registry check has passed.
        vCind = True
goExit:
        On Error Resume Next
        Return vCind
        Exit Function
ErrHand:
        ErrorProc("bmBK3_CheckInvBackupData")
        Resume goExit
        Resume Next
        Return vCind
    End Function
    ''' <summary>
    ''' Returns True when the Invoice table already holds a row with this number, and puts that
    ''' row's InvDate in pvDupInvDate. Appending "" turns a null date into empty text. With no row
    ''' or an error, the result is False and pvDupInvDate is left unchanged.
    ''' </summary>
    Function CheckNextNoDup(ByVal pvNextInvNo As String, _
                            ByRef pvDupInvDate As String)
        On Error GoTo ErrHand
        Dim vCind = False
        vSQL = "Select * From Invoice"
        vSQL = vSQL & " Where InvNo = " & QuotStr(pvNextInvNo, False)
        Dim vRs As FitsRS
        vRs = goFC.Execute(vSQL, 0)
        If Not vRs.EOF Then
            pvDupInvDate = vRs.Item("InvDate") & ""
            vCind = True
        End If

goExit:
        On Error Resume Next
        Return vCind
        Exit Function
ErrHand:
        ErrorProc("CheckNextNoDup")
        Resume goExit
        Resume Next
        Return vCind
    End Function
    ''' <summary>
    ''' Makes sure the InvE table exists. It first probes with a query whose WHERE 1 &lt;&gt; 1
    ''' returns no rows, so a clean run means the table exists and True comes back at once.
    ''' Otherwise it creates the table in a Postgres or SQL Server layout chosen by goFC.Dscp, then
    ''' adds six indexes.
    ''' </summary>
    Function Create_InvE() As Boolean
        ' Errors do not jump anywhere; each statement that matters is judged by Err.Number right
        ' after it runs.
        On Error Resume Next
        Create_InvE = False
        Dim vRs As FitsRS
        Dim vSQL As String = ""
        Dim pvTextMsg As String = ""

        vSQL = "Select * from InvE "
        vSQL += " where 1 <> 1 "
        ' Cleared so that an earlier error is not taken as a failure of the probe.
        Err.Number = 0
        vRs = goFC.Execute(vSQL, 0)
        If Err.Number = 0 Then
            Create_InvE = True
            GoTo goOut
        End If

        ' Postgres gets a serial key. The other branch uses an IDENTITY column with a named
        ' primary key constraint, and its StoreID is narrower.
        If goFC.Dscp = DBType.Postgres Then
            vSQL = "CREATE TABLE InvE ("
            vSQL += " RNo serial PRIMARY KEY  ,"
            vSQL += " OPDate date NULL   ,"
            vSQL += " InvNo varchar (10) NULL  ,"
            vSQL += " ListNo integer NULL ,"
            vSQL += " LineType varchar (15) NULL  ,"
            vSQL += " LineText varchar (125)  NULL ,"
            vSQL += " Remark varchar (40)  NULL ,"
            vSQL += " POSID varchar (20)  NULL ,"
            vSQL += " StoreID varchar (20)  NULL ,"
            vSQL += " FileDate timestamp NULL )"
        Else
            vSQL = "CREATE TABLE dbo.InvE ("
            vSQL += " RNo int IDENTITY (1, 1) NOT NULL ,"
            vSQL += " OPDate datetime NULL  ,"
            vSQL += " InvNo nvarchar (10)  NULL ,"
            vSQL += " ListNo int NULL ,"
            vSQL += " LineType nvarchar (15)  NULL ,"
            vSQL += " LineText nvarchar (125)  NULL ,"
            vSQL += " POSID nvarchar (20)  NULL ,"
            vSQL += " Remark nvarchar (40)  NULL ,"
            vSQL += " StoreID nvarchar (12)  NULL ,"
            vSQL += " FileDate datetime NULL ,"
            vSQL += " CONSTRAINT [PKey_InvE] PRIMARY KEY ([RNo]))"
        End If


        Err.Number = 0
        goFC.Execute(vSQL, 0)
        ' When creation fails, the failure is logged and False is returned without building
        ' indexes.
        If Err.Number <> 0 Then
            pvTextMsg = _T("無法建立InvE,電子發票開立作業有問題", "")
            Call WriteAPLog("InvE", _T("建立Table", ""), pvTextMsg, Nothing)
            GoTo goOut
        End If

        ' Errors from the index statements are not checked, so the function reaches True even if
        ' some index already exists or fails.
        vSQL = " CREATE INDEX idx_InvE_01 ON InvE (InvNo) "
        goFC.Execute(vSQL, 0)
        vSQL = " CREATE INDEX idx_InvE_02 ON InvE (InvNo , ListNo) "
        goFC.Execute(vSQL, 0)
        vSQL = " CREATE INDEX idx_InvE_03 ON InvE (InvNo , LineType) "
        goFC.Execute(vSQL, 0)
        vSQL = " CREATE INDEX idx_InvE_04 ON InvE (OPDate) "
        goFC.Execute(vSQL, 0)
        vSQL = " CREATE INDEX idx_InvE_05 ON InvE (OPDate,StoreID) "
        goFC.Execute(vSQL, 0)
        vSQL = " CREATE INDEX idx_InvE_06 ON InvE (LineType) "
        goFC.Execute(vSQL, 0)

        Create_InvE = True
goOut:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("Create_InvE", "")
        Resume goOut
        Resume Next
    End Function
    ''' <summary>
    ''' Rounds an amount by the global amount format; whole amounts come back unchanged.
    ''' </summary>
    Public Function TrimAmtFS(ByVal pdAmt As Decimal) As Decimal
        On Error GoTo ErrHand
        If pdAmt = Int(pdAmt) Then
            TrimAmtFS = pdAmt
            Exit Function
        End If

        If gAmtFmt = "#,##0" Then
            ' Mode "2" rounds half up, so 12.5 gives 13 and 12.4 gives 12. Other modes truncate
            ' downward, so 12.9 gives 12 and -12.5 gives -13.
            If gvCalAmtMode = "2" Then
                TrimAmtFS = Int(pdAmt + 0.5)
            Else
                TrimAmtFS = Int(pdAmt)
            End If
        ElseIf gAmtFmt = "General Number" Then
            ' Math.Round on a Decimal uses banker's rounding to one place, so 12.25 gives 12.2 and
            ' 12.35 gives 12.4.
            TrimAmtFS = Math.Round(pdAmt, 1)
        Else
            ' For other formats, the formatted text is converted back to Decimal on return.
            TrimAmtFS = FormatFS(pdAmt, gAmtFmt)
        End If
goExit:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorSave("TrimAmtFS", "")

        Resume goExit
        Resume Next
    End Function
    ''' <summary>
    ''' Writes file PO&lt;order&gt;_&lt;store&gt;.txt to psPath. The file holds a class-name line
    ''' and the PO_H row as CSV, then another class-name line and the PO_I rows ordered by RNo. A
    ''' copy goes to a PO subfolder of the backup path. If the order header is missing, the file
    ''' holds only the TABLECSV_DELETE marker, and the function returns False with no backup copy.
    ''' </summary>
    Function GenPOFile(ByVal psPath As String, _
                       ByVal psOrderNo As String) As Boolean
        On Error GoTo ErrHand
        GenPOFile = False
        Dim vFileC As String
        Dim vClassName As Object
        Dim vRs As FitsRS
        Dim vCString As String
        Dim vBackupPath As String
        Dim vBackupFile As String

        vCString = "PO" + psOrderNo + "_" + gStoreID + ".txt"
        vFileC = AddBackslash(psPath, "\") & vCString
        ' Removed first so nothing from an earlier export stays in the new file.
        If FileExists(vFileC) Then File.Delete(vFileC)

        vBackupPath = ""
        vBackupFile = ""
        ' Falls back to a fixed folder when the BakPath parameter cannot be read.
        If Not GetParamValue("BakPath", vBackupPath, Nothing) Then
            vBackupPath = "C:\BK35_SD"
        End If
        If Not DirExists(vBackupPath) Then
            MkDir(vBackupPath)
        End If

        If vBackupPath <> "" Then
            vBackupPath = AddBackslash(vBackupPath, "\") & "PO"
            If Not DirExists(vBackupPath) Then MkDir(vBackupPath)
        End If
        vBackupFile = AddBackslash(vBackupPath, "\") & vCString

        vClassName = "TABLECSV_PO_H"
        vSQL = "Select SourceID , OrderType , OrderNo , OrderDate , AreaCode , "
        vSQL += "CustName , VIPNo , Addr , TEL1 , TEL2 , UBNo , INVCustName , INVType , "
        vSQL += "PayType  , ShipDate , ShipTime  , ShipCustName , ShipAddr , ShipTerm ,  ShipTEL1 ,"
        vSQL += "ShipTEL2 , Discount , MiscAmt , PayedAmt , Amt  ,INVMark , ClearMark , Status , Remark ,"
        vSQL += "POSID , UserID , UpdUserID ,StoreID , FileDate , UpdDate  From PO_H"
        vSQL = vSQL & " WHERE OrderNo = " & QuotStr(psOrderNo, False)
        vRs = goFC.Execute(vSQL, 0)
        If Not vRs.EOF Then
            ' Each class-name line comes before the CSV block it names, so a reader can tell which
            ' table the following rows belong to.
            WriteText(vClassName, vFileC, Nothing)
            vRs.WriteToCSV(vFileC, "", True)
        Else
            ' A header row that cannot be found is exported as a delete marker instead of order
            ' data.
            vClassName = "TABLECSV_DELETE"
            WriteText(vClassName, vFileC, Nothing)
            GoTo getOut
        End If

        vClassName = "TABLECSV_PO_I"
        vSQL = "Select RNo, SourceID , OrderType , OrderNo ,"
        vSQL += "OrderDate , AreaCode , ShipDate , ShipTime , "
        vSQL += "PayType , ListNo , TypeNo , TypeName , ItemName ,"
        vSQL += "Price , PriceType , PriceCap , Qty , Amt , KPType ,"
        vSQL += "ItemType , ItemCode , DelMark , Remark , POSID ,"
        vSQL += "UserID , UpdUserID , StoreID , FileDate , UpdDate  From PO_I"
        vSQL = vSQL & " Where OrderNo = " & QuotStr(psOrderNo, False)
        vSQL = vSQL + " Order by Rno  "

        vRs = goFC.Execute(vSQL, 0)
        If Not vRs.EOF Then
            WriteText(vClassName, vFileC, Nothing)
            vRs.WriteToCSV(vFileC, "", True)
        End If

        ' Any earlier backup of the same order is replaced by the new file.
        If vBackupPath <> "" Then
            If FileExists(vBackupFile) Then File.Delete(vBackupFile)
            File.Copy(vFileC, vBackupFile)
        End If


        vCString = vFileC & "轉檔完成[" & My.Computer.Name & "/" & gPOSID & "]"
        Call WriteAPLog(App.EXEName, "GenPOFile", vCString, Nothing)

        GenPOFile = True
getOut:
        On Error Resume Next
        Exit Function
ErrHand:
        ErrorProc("fmAP601_GenPOFile")
        Resume getOut
        Resume Next
    End Function
    ''' <summary>
    ''' Draws the next sequence number for a table from goFC.GetNextXXNo and returns it in piTblSeq.
    ''' Numbers already used as OrderPID "&lt;table name&gt;-&lt;number&gt;" by an open order
    ''' (OPDate null) are skipped.
    ''' </summary>
    Public Function GetTblSeq(ByVal psNoByDate As String, _
                               ByVal psAreaNo As String, _
                               ByVal psTblNo As String, _
                               ByVal psTblName As String, _
                               ByRef piTblSeq As Integer) As Boolean
        On Error GoTo ErrHand
        Dim vMsg, vCString, vCString2, vCString3 As String
        Dim vDate As Date
        Dim vHO As String
        Dim vExpiredNo As String
        vCString = ""
        vCString2 = ""
        vCString3 = ""
        GetTblSeq = False
        vExpiredNo = ""

        Dim vLine As Integer
        vLine = 0
        Dim vRs As FitsRS
        Dim vNoByDate As String
        Dim vDSN As String
        ' Names starting with this prefix share the fixed key "9999" and date "20000101".
        ' Otherwise, gsSingleSEQ "Y" makes all tables share the key "OH". Area 90 or above gives
        ' "<area>00", for example area 92 with table 5 gives "9200". Lower areas give two digits
        ' each, for example area 3 with table 7 gives "0307".
        If VB.Left(psTblName, 2) = _T("補帳", "") Then
            vHO = "9999"
            vNoByDate = "20000101"
        Else
            vNoByDate = psNoByDate
            If gsSingleSEQ = "Y" Then
                vHO = "OH"
            Else
                If Val(psAreaNo) >= 90 Then
                    vHO = FormatFS(psAreaNo, "00") & "00"
                Else
                    vHO = FormatFS(psAreaNo, "00") & FormatFS(psTblNo, "00")
                End If
            End If
        End If

        Dim vPID As String
' Each pass draws a fresh number. The loop ends only when a number is free or GetNextXXNo fails,
' which returns False with piTblSeq unchanged.
LoopHere:
        If goFC.GetNextXXNo(vHO, vNoByDate, vLine, vExpiredNo) = False Then
            vMsg = _T("取號錯誤", "") & ":" & vCString & psAreaNo & "/" & psTblNo & "/" & psTblName
            WriteLog(vMsg)
            GoTo getOut
        End If

        vPID = psTblName & "-" & vLine
        vCString2 = "Select * From OrderH Where OPDate is null"
        vCString2 = vCString2 & " And OrderPID  = " & QuotStr(vPID, False)
        vRs = goFC.Execute(vCString2, 0)
        ' A taken number is logged and skipped by asking for the next one.
        If Not vRs.EOF Then
            vMsg = _T("有重覆編號", "") & ":" & psAreaNo & "/" & psTblNo & "/" & psTblName & "/" & vLine
            WriteLog(vMsg)
            goto LoopHere
        End If
        piTblSeq = vLine
        GetTblSeq = True
getOut:
        On Error Resume Next
        Exit Function

ErrHand:
        ErrorProc("GetTblSeq")
        Resume getOut
        Resume Next
    End Function

End Module
