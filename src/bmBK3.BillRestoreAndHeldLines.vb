' Restores a voided check from backup values kept in the Remark columns, and stages a check's
' order lines in a per-terminal text file that is later loaded into a grid. CheckUnVoid reads the
' void-marker-prefixed, pipe-separated backups in OCHECK, ORDERH, ORDERI and VCardLog and writes
' those values back. TxnTmpFileSave writes one tab-separated line per ORDERI row of a check to
' TxnTmp_<gPOSID>.txt under App.Path. TxnTmpFileLoad adds each line of that file to the grid and
' then deletes the file, so one load consumes one save.
Option Strict Off
Option Explicit On

Imports C1.Win.C1FlexGrid.Classic

Partial Module bmBK3

    ''' <summary>
    ''' Returns False when the check is missing, when its Remark lacks the marker or has fewer than
    ''' 13 fields, or when an error reaches ErrHandle. A bad backup in a detail table only shows a
    ''' message and skips that row, so the result can be True while some rows stay unrestored.
    ''' </summary>
    Public Function CheckUnVoid(ByVal pvCheckNo As String)
        On Error GoTo ErrHandle
        Dim vCheckNo As String
        Dim vRec As Integer
        Dim mRS As FitsRS
        Dim mRS2 As FitsRS
        Dim vTxnAmt As Object
        Dim vQty As Object
        Dim vAmt As Object
        Dim vStatus As Object
        Dim vTxnPoint As Object
        Dim vQty2 As Object
        Dim vStatus2 As Object
        Dim vRNo As Object
        Dim vRNo2 As Object
        Dim vOrderPID As String
        Dim vSplitData As Object
        Dim vStoreID As String
        Dim vOrderAmt As String
        Dim vService As String
        Dim vDiscount As String
        Dim vTax As String
        Dim vCheckAmt As String
        Dim vCustTotal As String
        Dim vCashAmt As String
        Dim vPayAmt1 As String
        Dim vPayAmt2 As String
        Dim vPayAmt3 As String
        Dim vPayAmt4 As String
        Dim vDeductAmt As String
        Dim vMiscAmt As String
        Dim vRemark As String

        ' Set first so that every early Exit Function and the error path return False.
        CheckUnVoid = False

        vCheckNo = pvCheckNo
        vSQL = "Select * From OCHECK "
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo, False)
        mRS = goFC.Execute(vSQL, vRec)
        If mRS.EOF Then
            vMsg = _T("查詢交易帳單檔(OCHECK)錯誤.無法復原", "") & ":" & vbCrLf & vCheckNo
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        vStoreID = mRS.Item("StoreID") & ""
        vRemark = mRS.Item("Remark") & ""

        ' Both the _T result and the literal marker are accepted, so the check passes whether or
        ' not _T translates it.
        If Left(vRemark, 2) <> _T("作廢", "") And Left(vRemark, 2) <> "作廢" Then
            vMsg = _T("備份欄位格式錯誤", "")
            frmMsg.ShowMsg(vMsg, "", False)
            WriteLog(vMsg)
            Exit Function
        End If

        ' Drops exactly two characters, the marker, with no separator after it. The detail tables
        ' below skip one extra character.
        vRemark = Mid(vRemark, 3)
        vSplitData = Split(vRemark, "|")
        ' UBound below 12 means fewer than 13 fields. For example, a remark with 11 pipes gives
        ' UBound 11 and is rejected. Fields past index 12 are ignored.
        If UBound(vSplitData) < 12 Then
            vMsg = _T("備份欄位數錯誤.無法復原", "") & vbCrLf & vRemark
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        'OrderAmt|Service|Discount|Tax|CheckAmt|CustTotal|CashAmt|PayAmt1|PayAmt2|PayAmt3|PayAmt4|DeductAmt|MiscAmt
        vOrderAmt = ValFS(vSplitData(0))
        ' Each field goes through ValFS and is later joined into the SQL unquoted, as a numeric
        ' literal.
        vService = ValFS(vSplitData(1))
        vDiscount = ValFS(vSplitData(2))
        vTax = ValFS(vSplitData(3))
        vCheckAmt = ValFS(vSplitData(4))
        vCustTotal = ValFS(vSplitData(5))
        vCashAmt = ValFS(vSplitData(6))
        vPayAmt1 = ValFS(vSplitData(7))
        vPayAmt2 = ValFS(vSplitData(8))
        vPayAmt3 = ValFS(vSplitData(9))
        vPayAmt4 = ValFS(vSplitData(10))
        vDeductAmt = ValFS(vSplitData(11))
        vMiscAmt = ValFS(vSplitData(12))

        ' Clears DelMark and writes back the 13 amounts. Remark receives the value read from the
        ' StoreID column, and StoreID is overwritten with this terminal's gStoreID. The update is
        ' keyed only on CheckNo.
        vSQL = "UPDATE OCHECK SET DelMark = '' "
        vSQL = vSQL & " , OrderAmt = " & vOrderAmt
        vSQL = vSQL & " , Service = " & vService
        vSQL = vSQL & " , Discount = " & vDiscount
        vSQL = vSQL & " , Tax = " & vTax
        vSQL = vSQL & " , CheckAmt = " & vCheckAmt
        vSQL = vSQL & " , CustTotal = " & vCustTotal
        vSQL = vSQL & " , CashAmt = " & vCashAmt
        vSQL = vSQL & " , PayAmt1 = " & vPayAmt1
        vSQL = vSQL & " , PayAmt2 = " & vPayAmt2
        vSQL = vSQL & " , PayAmt3 = " & vPayAmt3
        vSQL = vSQL & " , PayAmt4 = " & vPayAmt4
        vSQL = vSQL & " , DeductAmt = " & vDeductAmt
        vSQL = vSQL & " , MiscAmt = " & vMiscAmt
        vSQL = vSQL & " , Remark = " & QuotStr(vStoreID, False)
        vSQL = vSQL & " , StoreID = " & QuotStr(gStoreID, False)
        vSQL = vSQL & " , UserID = " & QuotStr(gUserID, False)
        vSQL = vSQL & " , UpdDate = " & gGetDate
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo, False)
        goFC.Execute(vSQL, vRec)
        WriteAPLog(App.EXEName, _T("帳單復原", ""), _T("單號", "") & ":" & vCheckNo, Nothing)

        ' Each ORDERH row of the check must hold, in Remark, the marker plus one character, then
        ' OrderAmt|CustTotal|old remark.
        vSQL = "Select * From ORDERH "
        vSQL = vSQL & " WHERE CheckNo = " & QuotStr(vCheckNo, False)
        mRS = goFC.Execute(vSQL, vRec)
        Do Until mRS.EOF
            vRemark = mRS.Item("Remark") & ""
            vRNo = ValFS(mRS.Item("RNo") & "")
            vOrderPID = mRS.Item("OrderPID") & ""
            vSplitData = Split(vRemark, "|")
            ' Fewer than 3 fields skips the row. The jump lands on the label before MoveNext so
            ' that the loop still advances.
            If UBound(vSplitData) < 2 Then
                vMsg = _T("備份欄位錯誤.無法復原", "") & vbCrLf & vRemark
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo Next_ORDERH
            End If
            'OrderAmt|CustTotal|Remark
            vOrderAmt = ValFS(Mid(vSplitData(0), Len(_T("作廢", "")) + 2))
            ' Mid starts at Len(marker)+2. With a two-character marker that is position 4, so
            ' marker+one separator+"250|300|x" yields 250, 300 and "x".
            vCustTotal = ValFS(vSplitData(1))
            vStoreID = vSplitData(2)

            ' Keyed by RNo, so only this row changes. UserID is updated here, while StoreID and
            ' DelMark are left as they are.
            vSQL = "UPDATE ORDERH SET OrderAmt = " & vOrderAmt
            vSQL = vSQL & " , CustTotal = " & vCustTotal
            vSQL = vSQL & " , Remark = " & QuotStr(vStoreID, False)
            vSQL = vSQL & " , UserID = " & QuotStr(gUserID, False)
            vSQL = vSQL & " WHERE RNo = " & vRNo
            goFC.Execute(vSQL, vRec)
            WriteAPLog(App.EXEName, _T("點單復原", ""), _T("單號", "") & ":" & vOrderPID, Nothing)
Next_ORDERH:
            mRS.MoveNext()
        Loop

        ' ORDERI rows are linked by RefCheckNo, and their backup layout is marker+one character,
        ' then Quantity|Amt|old remark.
        vSQL = "Select * From ORDERI "
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(vCheckNo, False)
        mRS = goFC.Execute(vSQL, vRec)
        Do Until mRS.EOF
            vRemark = mRS.Item("Remark") & ""
            vRNo = ValFS(mRS.Item("RNo") & "")
            vSplitData = Split(vRemark, "|")
            If UBound(vSplitData) < 2 Then
                vMsg = _T("備份欄位錯誤.無法復原", "") & vbCrLf & vRemark
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo Next_ORDERI
            End If
            'Quantity|Amt|Remark
            vQty = ValFS(Mid(vSplitData(0), Len(_T("作廢", "")) + 2))
            vAmt = ValFS(vSplitData(1))
            vStoreID = vSplitData(2)

            ' Only Amt, Qty and Remark are restored, and UserID is not touched.
            vSQL = "UPDATE ORDERI SET  Amt = " & vAmt
            vSQL = vSQL & " , Qty = " & vQty
            vSQL = vSQL & " , Remark = " & QuotStr(vStoreID, False)
            vSQL = vSQL & " WHERE RNo = " & vRNo
            goFC.Execute(vSQL, vRec)
Next_ORDERI:
            mRS.MoveNext()
        Loop

        ' VCardLog rows follow the same pattern, with TxnAmt|TxnPoint|old remark.
        vSQL = "Select * From VCardLog "
        vSQL = vSQL & " WHERE RefCheckNo = " & QuotStr(vCheckNo, False)
        mRS = goFC.Execute(vSQL, vRec)
        Do Until mRS.EOF
            vRemark = mRS.Item("Remark") & ""
            vRNo = ValFS(mRS.Item("RNo") & "")
            vSplitData = Split(vRemark, "|")
            If UBound(vSplitData) < 2 Then
                vMsg = _T("備份欄位錯誤.無法復原", "") & vbCrLf & vRemark
                frmMsg.ShowMsg(vMsg, "", False)
                GoTo Next_VCardLog
            End If
            'TxnAmt|TxnPoint|Remark
            vTxnAmt = ValFS(Mid(vSplitData(0), Len(_T("作廢", "")) + 2))
            vTxnPoint = ValFS(vSplitData(1))
            vStoreID = vSplitData(2)

            vSQL = "UPDATE VCardLog SET  TxnAmt = " & vTxnAmt
            vSQL = vSQL & " , TxnPoint = " & vTxnPoint
            vSQL = vSQL & " , Remark = " & QuotStr(vStoreID, False)
            vSQL = vSQL & " WHERE RNo = " & vRNo
            goFC.Execute(vSQL, vRec)
Next_VCardLog:
            mRS.MoveNext()
        Loop
        ' One log entry covers the whole VCardLog pass, and it is written even when no rows
        ' matched.
        WriteAPLog(App.EXEName, "VCardLog" & _T("資料復原", ""), _T("單號", "") & ":" & vCheckNo, Nothing)

        CheckUnVoid = True
        GoTo ExitRtn
ErrHandle:
        Call ErrorProc("fdBK3_CheckUnVoid")
ExitRtn:
        On Error Resume Next
    End Function

    ''' <summary>
    ''' Returns True also when no file exists, so callers can treat a missing file as nothing to
    ''' restore.
    ''' </summary>
    Public Function TxnTmpFileLoad(ByRef pFG As C1FlexGridClassic) As Boolean
        On Error GoTo ErrHandle
        Dim mReadTxt As System.IO.StreamReader
        Dim pvLine As String
        Dim vCheckFile As String

        TxnTmpFileLoad = False

        ' Same path that TxnTmpFileSave builds. The gPOSID suffix gives each terminal its own file
        ' under App.Path.
        vCheckFile = App.Path & "\TxnTmp_" & gPOSID & ".txt"

        '### 檔案存在時，讀出寫入表單 ###
        If FileExists(vCheckFile) = False Then
            ' Exit Function here bypasses ExitRtn, so nothing is closed or deleted.
            TxnTmpFileLoad = True
            Exit Function
        End If
        mReadTxt = New System.IO.StreamReader(vCheckFile, System.Text.Encoding.Default)
        Do While mReadTxt.EndOfStream <> True
            pvLine = mReadTxt.ReadLine
            ' Each line becomes one new grid row. The tab-separated fields written by
            ' TxnTmpFileSave map to consecutive cells.
            pFG.AddItem(pvLine)
        Loop
        TxnTmpFileLoad = True

        GoTo ExitRtn
ErrHandle:
        Call ErrorProc("bmBK3_TxnTmpFileLoad")
' Reached after a full read and after an error. It closes the reader and deletes the file so the
' same lines are not loaded twice. Resume Next keeps Close from raising when the reader was never
' created.
ExitRtn:
        On Error Resume Next
        mReadTxt.Close()
        System.IO.File.Delete(vCheckFile)
    End Function

    ''' <summary>
    ''' Returns False without touching the temp file when the check has no ORDERI rows on that date.
    ''' Otherwise it returns True once every row has been written.
    ''' </summary>
    Public Function TxnTmpFileSave(ByVal pvOPDate As String, ByVal pvCheckNo As String)
        On Error GoTo ErrHandle

        Dim mRS As FitsRS
        Dim mRS2 As FitsRS
        Dim vRec As Integer

        Dim vIndex As Integer
        Dim vBuf As Object
        Dim vTmpFile As Object
        Dim vTypeNo As Object
        Dim vItemName As Object
        Dim vRemark As String
        Dim vCtrlFlag As String
        Dim vAvailQty As String

        TxnTmpFileSave = False

        vSQL = "Select * FROM ORDERI "
        ' Rows must match both the operating date and the check number. ORDER BY RNo fixes the
        ' line order, so the running index follows RNo.
        vSQL = vSQL & "  WHERE OrderDate  = " & goFC.QuotDate(pvOPDate) & " "
        vSQL = vSQL & "   AND RefCheckNo = " & QuotStr(pvCheckNo, False)
        vSQL = vSQL & " ORDER BY RNo "
        mRS = goFC.Execute(vSQL, vRec)
        If mRS.EOF Then
            Exit Function
        End If

        vIndex = 0
        vTmpFile = App.Path & "\TxnTmp_" & gPOSID & ".txt"
        ' Removes a previous check's contents before the per-row WriteText calls. DoEvents lets
        ' pending UI messages run first.
        System.IO.File.Delete(vTmpFile)
        Call DoEvents()

        Do Until mRS.EOF
            vIndex = vIndex + 1
            vItemName = mRS.Item("ItemName") & ""
            vTypeNo = mRS.Item("TypeNo") & ""
            ' TypeNo is joined without quotes, so it is compared as a number, while ItemName is
            ' quoted.
            vSQL = "Select * From MenuItem Where TypeNo = " & vTypeNo
            vSQL = vSQL & " And ItemName = " & QuotStr(vItemName, False)
            mRS2 = goFC.Execute(vSQL, vRec)
            ' A line with no matching menu item is still written, with its menu Remark, CtrlFlag
            ' and AvailQty left blank.
            If mRS2.EOF Then
                vRemark = ""
                vCtrlFlag = ""
                vAvailQty = ""
            Else
                vRemark = mRS2.Item("Remark") & ""
                vCtrlFlag = mRS2.Item("CtrlFlag") & ""
                vAvailQty = mRS2.Item("AvailQty") & ""
            End If

            ' Builds 16 tab-separated fields: index from 1, ItemName, PriceCap, Qty, Amt, Price,
            ' PriceType, ItemType, TypeNo, RefKPType, the line's Remark, an empty field, the menu
            ' Remark, AvailQty, ItemCode and CtrlFlag. There is no trailing tab.
            vBuf = vIndex & vbTab
            vBuf = vBuf & mRS.Item("ItemName") & vbTab
            vBuf = vBuf & mRS.Item("PriceCap") & vbTab
            vBuf = vBuf & ValFS(mRS.Item("Qty")) & vbTab
            vBuf = vBuf & mRS.Item("Amt") & vbTab
            vBuf = vBuf & mRS.Item("Price") & vbTab
            vBuf = vBuf & mRS.Item("PriceType") & vbTab
            vBuf = vBuf & mRS.Item("ItemType") & vbTab
            vBuf = vBuf & mRS.Item("TypeNo") & vbTab
            vBuf = vBuf & mRS.Item("RefKPType") & vbTab
            vBuf = vBuf & mRS.Item("Remark") & vbTab
            vBuf = vBuf & "" & vbTab
            vBuf = vBuf & vRemark & vbTab
            vBuf = vBuf & vAvailQty & vbTab
            vBuf = vBuf & mRS.Item("ItemCode") & vbTab
            vBuf = vBuf & vCtrlFlag
            Call WriteText(vBuf, vTmpFile, Nothing)
            mRS.MoveNext()
        Loop
        TxnTmpFileSave = True

        GoTo ExitRtn
' On an error, lines already written stay in the file, and the function returns False.
ErrHandle:
        Call ErrorProc("bmBK3_TxnTmpFileSave")
ExitRtn:
        On Error Resume Next
    End Function

End Module
