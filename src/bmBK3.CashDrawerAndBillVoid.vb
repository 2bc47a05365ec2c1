' Opens a cash drawer, looks up payment and price captions, and voids a bill. OPENCASHDRAWER picks
' a path from the drawer type. "WINDRV" hands the port name to OPENCASHDRAWER_WINDRV, which prints
' through the EscP_ routines. Any other type opens a serial port with PortOpen, sends a command
' string chosen by type, and closes it with PortClose. getMainPayType and getPriceCap read
' captions from XXCODE and MENUTYPE. CheckVoid copies each amount of a bill into Remark text that
' starts with the void marker, then zeroes the amounts in OCHECK, ORDERH, ORDERI and VCARDLOG.
' Every routine builds SQL in the shared vSQL, runs it through goFC, and sends errors to ErrorProc
' before leaving through its ErrPart label.
Option Strict Off
Option Explicit On
Partial Module bmBK3
    '--------------------------------------------------------------
    '說明:
    '       開啟錢櫃
    '------------------------------------------
    '-- 呼叫 --
    '   Call OPENCASHDRAWER(pvCashDrawerType, pvCashDrawerPort)
    '-- 傳入 --
    '  String  : pvCashDrawerType-錢櫃種類
    '            String  : pvCashDrawerPort-錢櫃連接埠
    '-- 傳回 --
    '   None
    '--------------------------------------------------------------
    Public Sub OPENCASHDRAWER(ByVal pvCashDrawerType As Object, ByVal pvCashDrawerPort As Object)
        ' ErrHandler logs through ErrorProc and resumes at the next statement, so a failing
        ' PortPut still lets the sub reach PortClose.
        On Error GoTo ErrHandler
        Dim psCashDrawerCMD As Object
        Dim pvPortNo As IntPtr
        Dim vErrMsg As String
        Dim vRC As Boolean

        ' The exact string "WINDRV" selects the printer-driver path, and every other value is
        ' treated as a serial drawer type.
        If pvCashDrawerType = "WINDRV" Then
            OPENCASHDRAWER_WINDRV(pvCashDrawerPort)
        Else
            ' A failed open skips every command and goes straight to the close step.
            If PortOpen(pvCashDrawerPort, pvPortNo, 9600, 0, 1000) = False Then GoTo ErrPart
            ' STAR and CDPORT each send one control character. Any other type, including an empty
            ' one, gets the same multi-character sequence that the WINDRV path sends.
            Select Case pvCashDrawerType
                Case "STAR"
                    psCashDrawerCMD = Chr(7) '開錢櫃指令
                    PortPut(pvPortNo, psCashDrawerCMD)
                Case "CDPORT"
                    psCashDrawerCMD = Chr(23) '開錢櫃指令
                    PortPut(pvPortNo, psCashDrawerCMD)
                Case Else
                    psCashDrawerCMD = Chr(&H1B) + "p02" + Chr(250)   '開錢櫃指令
                    PortPut(pvPortNo, psCashDrawerCMD)
            End Select
        End If
ErrPart:
        ' The close runs under Resume Next, so an error from PortClose is ignored.
        On Error Resume Next
        vRC = PortClose(pvPortNo)
        '-----
        Exit Sub
ErrHandler:
        vErrMsg = ErrorProc("OpenCashDrawer")
        Resume Next
    End Sub
    ''' <summary>
    ''' Opens the printer named by pvPrinter, sends the drawer sequence as text, and closes it
    ''' again. A failed open is written to the log with the printer name, and no command is sent.
    ''' </summary>
    Public Sub OPENCASHDRAWER_WINDRV(ByVal pvPrinter As Object)
        On Error GoTo ErrHandler
        Dim psCashDrawerCMD As String
        Dim pvPortNo As IntPtr
        Dim vErrMsg As String
        Dim pvMsg As String
        psCashDrawerCMD = ""
        pvMsg = ""

        If EscP_Open(pvPrinter, pvPortNo) = False Then
            pvMsg = _T("出單機連線錯誤") & ":" & pvPrinter
            WriteLog(pvMsg)
        Else
            psCashDrawerCMD = Chr(&H1B) + "p02" + Chr(250)   '開錢櫃指令
            Call EscP_Text(pvPortNo, psCashDrawerCMD)
            Call EscP_Close(pvPortNo)
        End If
ErrPart:
        On Error Resume Next
        '-----
        Exit Sub
ErrHandler:
        ' Any error is logged, and the sub then exits through ErrPart without retrying.
        vErrMsg = ErrorProc("bmBK3_OPENCASHDRAWER_WINDRV")
        GoTo ErrPart
        Resume Next
    End Sub
    '--Function
    Public Function getMainPayType(ByRef psPay1Cap As String, ByRef psPay2Cap As String, ByRef psPay3Cap As String, ByRef psPay4Cap As String) As Object
        On Error GoTo ErrHandler
        Dim vErrMsg As String
        Dim rsXXCODE As FitsRS
        Dim pvCode As Object
        getMainPayType = False
        psPay1Cap = ""
        psPay2Cap = ""
        psPay3Cap = ""
        psPay4Cap = ""
        '--Get 付款別說明 --
        vSQL = "SELECT Code, Dscp"
        vSQL = vSQL + " From XXCODE"

        ' On Postgres the column is upper-cased and compared with 'PAYTYPE'. Other databases
        ' compare CodeType with the mixed-case literal as written.
        If goFC.Dscp = DBType.Postgres Then
            vSQL = vSQL + " WHERE upper(CodeType) = 'PAYTYPE' "
        Else
            vSQL = vSQL + " WHERE CodeType = 'PayType' "
        End If

        vSQL = vSQL + "   AND Code in ('1', '2', '3', '4')"
        vSQL = vSQL + " ORDER BY Code"
        rsXXCODE = goFC.Execute(vSQL)
        Do While rsXXCODE.EOF = False
            pvCode = rsXXCODE("Code")
            ' Each row goes to its own caption by Code, so row order does not matter. If a code
            ' appears twice, the later row's Dscp wins.
            Select Case pvCode
                Case "1"
                    psPay1Cap = rsXXCODE("Dscp") & ""
                Case "2"
                    psPay2Cap = rsXXCODE("Dscp") & ""
                Case "3"
                    psPay3Cap = rsXXCODE("Dscp") & ""
                Case "4"
                    psPay4Cap = rsXXCODE("Dscp") & ""
            End Select
            rsXXCODE.MoveNext()
        Loop
        getMainPayType = True
ErrPart:
        On Error Resume Next
        Exit Function
ErrHandler:
        vErrMsg = ErrorProc("bmBK3_getMainPayType")
        GoTo ErrPart
        Resume Next
    End Function
    '----------------------
    '說明:
    '    依價別取得價別說明
    '--
    '-- 傳入 --
    '   Object : pvTypeNo    //台類
    '   Object : pvPriceType //價別
    '-- 傳回 --
    '  String  //價別說明
    Public Function getPriceCap(ByVal pvTypeNo As Object, ByVal pvPriceType As Object) As String

        On Error GoTo ErrHandler
        Dim rsMENUTYPE As FitsRS
        Dim pvCap As String
        Dim vErrMsg As String
        getPriceCap = ""

        vSQL = "Select * FROM MENUTYPE"
        ' Val turns the type number into a number before it goes into the SQL. For example "12abc"
        ' becomes 12, and text that is not numeric becomes 0.
        vSQL = vSQL & " WHERE TypeNo = " & Val(pvTypeNo)
        rsMENUTYPE = goFC.Execute(vSQL)
        If rsMENUTYPE.EOF = True Then Exit Function

        pvCap = ""
        Select Case pvPriceType
            Case "1"
                pvCap = rsMENUTYPE("Price1Cap") & ""
            Case "2"
                pvCap = rsMENUTYPE("Price2Cap") & ""
            Case "3"
                pvCap = rsMENUTYPE("Price3Cap") & ""
        End Select
        getPriceCap = pvCap
ErrPart:
        On Error Resume Next
        Exit Function
ErrHandler:
        vErrMsg = ErrorProc("getPriceCap")
        GoTo ErrPart
        Resume Next
    End Function

    '----------------------
    '說明:
    '    帳單作廢
    '-------------------------------------------------------------
    '輸入:
    '     1.CheckNo - 憑單號碼,
    '输出:
    '     rc - 成功傳回 True
    '-------------------------------------------------------------
    '<EhHeader>
    Public Function CheckVoid(ByVal psCheckNo As String) As Boolean
        On Error GoTo CheckVoid_Err
        '</EhHeader>
        Dim nRecAffected As Integer
        Dim rsOCHECK As FitsRS
        Dim CheckNo As String
        Dim BackupData As String
        Dim vOrderAmt As Object
        Dim vOrderPID As Object
        Dim rsORDERH As FitsRS
        Dim vRNo As Object
        Dim OldRemark As String
        Dim vErrMsg As String

        OldRemark = ""
        CheckVoid = False
        CheckNo = psCheckNo
        ' The backup text begins with the void marker, so the prefix test below can recognise a
        ' bill that was voided before.
        BackupData = _T("作廢") '備份文字

        '1.Get OCHECK
        vSQL = "Select * From OCHECK "
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(CheckNo)
        rsOCHECK = goFC.Execute(vSQL)
        ' If there is no OCHECK row, BackupData stays as just the marker and OldRemark stays
        ' empty. The updates still run, and the header update then reports zero rows, which is
        ' logged.
        If rsOCHECK.EOF = False Then
            '-- 將 in-bill 備份欄位--
            BackupData = BackupData & rsOCHECK("OrderAmt") & "|" '--2 進單金額
            ' A zero or blank amount adds only the "|" separator, so each field keeps its
            ' position. For example, OrderAmt 500, Service 0 and Discount 20 produce
            ' marker+"500||20|".
            If Val(rsOCHECK("Service") & "") = 0 Then
                BackupData = BackupData & "|" '--1 服務費
            Else
                BackupData = BackupData & rsOCHECK("Service") & "|" '--1 服務費
            End If
            If Val(rsOCHECK("Discount") & "") = 0 Then
                BackupData = BackupData & "|" '--2 折扣
            Else
                BackupData = BackupData & rsOCHECK("Discount") & "|" '--2 折扣
            End If
            If Val(rsOCHECK("Tax") & "") = 0 Then
                BackupData = BackupData & "|" '--3 營業稅
            Else
                BackupData = BackupData & rsOCHECK("Tax") & "|" '--3 營業稅
            End If
            BackupData = BackupData & rsOCHECK("CheckAmt") & "|" '--28
            '--29
            If Val(rsOCHECK("CustTotal") & "") = 0 Then
                BackupData = BackupData & "|"
            Else
                BackupData = BackupData & rsOCHECK("CustTotal") & "|"
            End If
            '--30
            If Val(rsOCHECK("CashAmt") & "") = 0 Then
                BackupData = BackupData & "|"
            Else
                BackupData = BackupData & rsOCHECK("CashAmt") & "|"
            End If
            '--31
            If Val(rsOCHECK("PayAmt1") & "") = 0 Then
                BackupData = BackupData & "|"
            Else
                BackupData = BackupData & rsOCHECK("PayAmt1") & "|"
            End If
            '--32
            If Val(rsOCHECK("PayAmt2") & "") = 0 Then
                BackupData = BackupData & "|"
            Else
                BackupData = BackupData & rsOCHECK("PayAmt2") & "|"
            End If
            '--33
            If Val(rsOCHECK("PayAmt3") & "") = 0 Then
                BackupData = BackupData & "|"
            Else
                BackupData = BackupData & rsOCHECK("PayAmt3") & "|"
            End If
            '--34
            If Val(rsOCHECK("PayAmt4") & "") = 0 Then
                BackupData = BackupData & "|"
            Else
                BackupData = BackupData & rsOCHECK("PayAmt4") & "|"
            End If
            '--35
            If Val(rsOCHECK("DeductAmt") & "") = 0 Then
                BackupData = BackupData & "|"
            Else
                BackupData = BackupData & rsOCHECK("DeductAmt") & "|"
            End If
            '--36 - Misc Income 事項2由POS_CheckPatch2 處理
            BackupData = BackupData & rsOCHECK("MiscAmt")
            '--
            OldRemark = rsOCHECK("Remark") & ""
            ' Because a void writes the marker at the start of Remark, finding it here means the
            ' bill was already voided. The message is logged and the function leaves through
            ' ErrPart, changing nothing and returning False.
            If Left(OldRemark, Len(_T("作廢"))) = _T("作廢") Then
                vMsg = _T("本筆帳單已作廢, 不需重覆作業")
                '--
                Call WriteAPLog(App.EXEName, _T("帳單作廢"), CheckNo & bmBase.vMsg)
                GoTo ErrPart
            End If
            '--
        End If
        '--
        If Len(BackupData) > 40 Then
            vMsg = _T("備份欄位過長!!")
            BackupData = Left(BackupData, 40)
            Call WriteAPLog(App.EXEName, _T("帳單作廢"),
                            _T("備份欄位過長") & "(" & BackupData & "), " & _T("已縮小為40碼") & CheckNo)
        End If
        ' The old Remark is cut to 12 characters because the update below stores it in StoreID.
        ' Remark itself is then overwritten with the amount backup.
        If Len(OldRemark) > 12 Then
            Call WriteAPLog(App.EXEName, _T("帳單作廢"),
                            _T("備份欄位過長") & "(" & OldRemark & "), " & _T("已縮小為12碼") & CheckNo)
            OldRemark = Left(OldRemark, 12)
        End If
        '--2.Update OCHECK
        vSQL = "UPDATE OCHECK SET DelMark = 'X' "
        vSQL = vSQL & " , OrderAmt = 0, Service = 0, Discount = 0, Tax = 0  "
        vSQL = vSQL & " , CheckAmt = 0, CustTotal = 0 , CashAmt = 0"
        vSQL = vSQL & " , PayAmt1 = 0, PayAmt2 = 0, PayAmt3 = 0, PayAmt4 = 0 "
        vSQL = vSQL & " , DeductAmt = 0 , MiscAmt = 0 "
        vSQL = vSQL & " , StoreID = " & QuotStr(OldRemark)
        vSQL = vSQL & " , Remark = " & QuotStr(BackupData)
        vSQL = vSQL & " , UserID = " & QuotStr(gUserID)
        vSQL = vSQL & " , UpdDate = " & goFC.GetDateString
        '--
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(CheckNo)
        ' Execute fills nRecAffected. A value below 1 is treated as no bill row updated, which is
        ' logged without stopping.
        goFC.Execute(vSQL, nRecAffected)
        If nRecAffected < 1 Then
            vMsg = _T("修改帳單記錄錯誤") & ":" & CheckNo
            Call WriteAPLog(App.EXEName, _T("帳單作廢"), bmBase.vMsg)
        Else
            Call WriteAPLog(App.EXEName, _T("帳單作廢"), CheckNo)
        End If
        '-------------------
        BackupData = _T("作廢") & ":"
        '----------------------
        vSQL = "Select * From ORDERH "
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(CheckNo)
        rsORDERH = goFC.Execute(vSQL)
        Do While rsORDERH.EOF = False
            vRNo = Val(rsORDERH("RNo") & "")
            vOrderPID = rsORDERH("OrderPID") & ""
            vOrderAmt = rsORDERH("OrderAmt") & ""
            BackupData = _T("作廢") & ":" & rsORDERH("OrderAmt") & "|" &
                                             rsORDERH("CustTotal") & "|" &
                                             rsORDERH("Remark")
            '---
            If Len(BackupData) > 40 Then
                vMsg = _T("備份欄位過長") & "!!"
                BackupData = Left(BackupData, 40)
                Call WriteAPLog(App.EXEName, _T("點單作廢"), _T("備份欄位過長") & "(" & BackupData & "), " & _T("已縮小為40碼") & CheckNo)
            End If
            vSQL = "UPDATE ORDERH SET OrderAmt = 0, CustTotal = 0"
            vSQL = vSQL & " , CustCount01 = 0, CustCount02 = 0, CustCount03 = 0, CustCount04 = 0 "
            vSQL = vSQL & " , Remark = " & QuotStr(BackupData)
            vSQL = vSQL & " , UserID = " & QuotStr(gUserID)
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE RNo = " & vRNo
            goFC.Execute(vSQL)
            Call WriteAPLog(App.EXEName, _T("點單作廢"), _T("點單桌次") & ":" & vOrderPID)
            '-----
            rsORDERH.MoveNext()
        Loop
        '--
        On Error Resume Next
        '--
        vSQL = "UPDATE ORDERI SET Remark = '' "
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(CheckNo)
        vSQL = vSQL & "   And Len(remark) > 24 "
        goFC.Execute(vSQL)
        On Error GoTo CheckVoid_Err
        '--
        If goFC.Dscp = DBType.SQLite Or goFC.Dscp = DBType.Postgres Then
            vSQL = "UPDATE ORDERI SET Remark = " & QuotStr(_T("作廢") & ":") & " || Qty || '|' || amt || '|' || Remark "
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(CheckNo)
        Else
            vSQL = "UPDATE ORDERI SET Remark = " & QuotStr(_T("作廢") & ":") & " + CAST(Qty as Varchar) + '|' + CAST(amt as varchar) + '|' + Remark "
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(CheckNo)
        End If
        goFC.Execute(vSQL)

        vSQL = "UPDATE ORDERI SET  Amt = 0 , Qty = 0 "
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(CheckNo)
        goFC.Execute(vSQL)
        '--VIP卡備份 --
        '--VCardLog表 Vip 消費/儲值/贈值/折現 記錄
        '--    消費 = 扣回點數
        '--    贈值 = 扣回贈值 , 點數
        If goFC.Dscp = DBType.SQLite Or goFC.Dscp = DBType.Postgres Then
            vSQL = "UPDATE VCARDLOG SET Remark = '" & _T("作廢") & ":' || TxnAmt || '|' || TxnPoint || '|' || Remark "
        Else
            vSQL = "UPDATE VCARDLOG SET Remark = '" & _T("作廢") & ":' + CAST(TxnAmt as Varchar) + '|' + CAST(TxnPoint as varchar) + '|' + Remark "
        End If
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(CheckNo)
        goFC.Execute(vSQL)
        '--
        vSQL = "UPDATE VCARDLOG SET  TxnAmt = 0 , TxnPoint = 0 "
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(CheckNo)
        goFC.Execute(vSQL)
        Call WriteAPLog(App.EXEName, "VCardLog" & _T("作廢"), _T("帳單號碼") & ":" & CheckNo)
        ' Reached only when no trapped error occurred. Any error jumps to CheckVoid_Err, which
        ' logs through ErrorProc and returns False. Updates already run are not undone here.
        CheckVoid = True
ErrPart:
        On Error Resume Next
        Exit Function
CheckVoid_Err:
        '<EhFooter>
        vErrMsg = ErrorProc("fdBK3_CheckVoid")
        GoTo ErrPart
        Resume Next
        '</EhFooter>
    End Function
End Module
