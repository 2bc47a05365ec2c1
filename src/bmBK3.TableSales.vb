' Builds per-table-type sales totals for one operating date, looks up a menu type's name, and
' exports one purchase order to a text file. CalcTblSales builds a single WHERE clause and reuses
' it across five queries that join checks, order headers or order items to TblInfo, then hands
' results back through ByRef parameters. GenPOFile writes a marker line through bmBase.WriteText
' before each block that bmADODB.SaveRST2CSV writes to the same path. Every function routes errors
' to bmBase.ErrorProc and then returns its default result, False or an empty string.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Module bmBK3

    ''' <summary>
    ''' Returns True only when every query completes. pvCustTotal, pvSeqCount and pvService are not
    ''' reset at the start, so when no checks match, those three keep the caller's values while the
    ''' other outputs are zeroed.
    ''' </summary>
    Function CalcTblSales(pvOPDate, pvShiftID, pvTblType, ByRef pvCheckAmt, _
                           ByRef pvTaxAmt, ByRef pvNIamt, ByRef pvCashOut, ByRef pvPrePayAmt, _
                           ByRef pvDeductAmt, ByRef pvSalesAmt, ByRef pvCustTotal, ByRef pvSeqCount, ByRef pvService, _
                           pvPOSID) As Boolean

        On Error GoTo ErrorHandler
        Dim vOPDate, vCashOut, vPrePayAmt
        Dim vSQLWhr As String
        Dim vNIAmt, vTblType, vDeductAmt
        Dim vRs As FitsRS, vMsg As String
        Dim vTaxAmt, vCheckAmt, vCustCount, vSeqCount, vService

        CalcTblSales = False

        vOPDate = pvOPDate
        vTblType = pvTblType

        pvCheckAmt = 0 : pvTaxAmt = 0 : pvCashOut = 0 : pvPrePayAmt = 0
        pvNIamt = 0 : pvDeductAmt = 0 : pvSalesAmt = 0

        vSQLWhr = ""
        ' For the current operating date (gOPDate), checks with a NULL OPDate are counted as well.
        ' The parentheses keep the later AND conditions applied to both branches of the OR.
        If vOPDate = gOPDate Then
            vSQLWhr = vSQLWhr & " Where (c.OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
            vSQLWhr = vSQLWhr & "        OR c.OPDate is NULL ) "
        Else
            vSQLWhr = vSQLWhr & " Where c.OPDate = " & FitsDB.goFC.QuotDate(vOPDate)
        End If
        ' Only checks with a non-empty BillTime are counted.
        vSQLWhr = vSQLWhr & " AND c.BillTIme <> ''  "

        ' An empty shift ID skips this filter and counts every shift. POSID works the same way
        ' below.
        If pvShiftID <> "" Then
            vSQLWhr = vSQLWhr & " AND c.ShiftID = " & bmBase.QuotStr(pvShiftID, False)
        End If

        ' Because this compares ti.TblType, rows with no matching TblInfo row fail the test, so
        ' the LEFT JOIN acts like an inner join.
        vSQLWhr = vSQLWhr & " AND ti.TblType =  " & bmBase.QuotStr(vTblType, False)

        If pvPOSID <> "" Then
            vSQLWhr = vSQLWhr & " AND c.POSID = " & bmBase.QuotStr(pvPOSID, False)
        End If

        '-- 計算總收入
        vSQL = ""
        ' A check can join several Orderh rows. DISTINCT c.* collapses those duplicate check rows
        ' so each check's amounts are added only once in the loop below.
        vSQL = vSQL & "SELECT distinct c.* "
        vSQL = vSQL & " From ( Orderh h inner Join Ocheck c on h.CheckNo = c.CheckNo )"
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON h.TblName = ti.TblName "
        vSQL = vSQL & vSQLWhr

        vRs = FitsDB.goFC.Execute(vSQL, 0)

        ' With no matching checks, the function returns False before any total is assigned.
        If vRs.EOF Then
            vMsg = "沒有當日交易資料"
            Exit Function
        End If
        vCheckAmt = 0 : vCustCount = 0 : vDeductAmt = 0 : vTaxAmt = 0
        vService = 0
        Do While Not vRs.EOF
            vCheckAmt = vCheckAmt + bmBase.ValFS(vRs("CheckAmt") & "")
            vCustCount = vCustCount + bmBase.ValFS(vRs("CustTotal") & "")
            vDeductAmt = vDeductAmt + bmBase.ValFS(vRs("DeductAmt") & "")
            vTaxAmt = vTaxAmt + bmBase.ValFS(vRs("Tax") & "")
            vService = vService + bmBase.ValFS(vRs("Service") & "")
            vRs.MoveNext()
        Loop
        pvCheckAmt = vCheckAmt : pvDeductAmt = vDeductAmt : pvTaxAmt = vTaxAmt : pvCustTotal = vCustCount


        ' 計算總支出跟支出
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        ' Cash-out items are recognised only by an ItemName that starts with the prefix. The sum
        ' is negated, so a SumAmt of -300 gives pvCashOut 300.
        vSQL = vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON i.TblName = ti.TblName "
        vSQL = vSQL & vSQLWhr
        vSQL = vSQL & "  AND i.ItemName like '支出%' "

        vRs = FitsDB.goFC.Execute(vSQL, 0)

        vCashOut = 0
        If Not vRs.EOF Then
            vCashOut = bmBase.ValFS(vRs("SumAmt") & "") * -1
        End If
        pvCashOut = vCashOut

        '-- 計算預收及使用額, 預收並不含在NI 中
        vPrePayAmt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON i.TblName = ti.TblName "
        vSQL = vSQL & vSQLWhr
        ' Prepayment usage is the negative-price items that have no RefKPType and are not
        ' cash-outs, negated like the cash-out sum.
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND not ( i.ItemName like '支出%' ) "

        vRs = FitsDB.goFC.Execute(vSQL, 0)

        If Not vRs.EOF Then
            vPrePayAmt = bmBase.ValFS(vRs("SumAmt") & "") * -1
        End If
        pvPrePayAmt = vPrePayAmt

        '-- NI及使用額
        vNIAmt = 0
        ' Non-income items are positive-price items with RefKPType or ItemType 'NI'.
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM (ORDERI i inner JOIN OCHECK c ON i.RefCheckNo = c.CheckNo ) "
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON i.TblName = ti.TblName "
        vSQL = vSQL & vSQLWhr
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND (i.RefKPType = 'NI' or i.ItemType = 'NI' )"

        vRs = FitsDB.goFC.Execute(vSQL, 0)

        If Not vRs.EOF Then
            vNIAmt = bmBase.ValFS(vRs("SumAmt") & "")
        End If
        pvNIamt = vNIAmt

        ' Net sales removes tax and non-income items and adds back cash-out, prepayment and
        ' deductions. For example, CheckAmt 1000, Tax 50, NI 100, CashOut 30, PrePay 20 and Deduct
        ' 10 give 1000 - 50 - 100 + 30 + 20 + 10 = 910.
        pvSalesAmt = vCheckAmt - vTaxAmt - vNIAmt + vCashOut + vPrePayAmt + vDeductAmt

        '計算來店人數與訂位數
        vSeqCount = 0
        vSQL = ""
        ' This counts Orderh rows under the same filter without DISTINCT, so a check with several
        ' order headers counts once per header.
        vSQL = vSQL & "SELECT count(h.orderpid) as CountH "
        vSQL = vSQL & " From ( Orderh h inner Join Ocheck c on h.CheckNo = c.CheckNo )"
        vSQL = vSQL & "       Left Join TblInfo ti "
        vSQL = vSQL & "   ON h.TblName = ti.TblName "
        vSQL = vSQL & vSQLWhr

        vRs = FitsDB.goFC.Execute(vSQL, 0)
        If Not vRs.EOF Then
            vSeqCount = bmBase.ValFS(vRs("CountH") & "")
        End If
        pvSeqCount = vSeqCount
        pvService = vService

        CalcTblSales = True

ExitHandler:
        On Error Resume Next
        Exit Function
' On any error the result stays False and the ByRef outputs hold whatever was set before the
' failure.
ErrorHandler:
        Call bmBase.ErrorProc("CalcTblSales")
        GoTo ExitHandler
        Resume Next

    End Function

    ''' <summary>
    ''' Returns the TypeName for a numeric TypeNo, or "" when no row matches or the query fails.
    ''' </summary>
    Function getTypeName(pvTypeNo) As String
        On Error GoTo ErrorHandler
        Dim vSQL
        Dim vRs As FitsRS

        getTypeName = ""

        vSQL = " Select TypeName From MenuType "
        ' TypeNo is passed through ValFS and inlined as a number, not quoted as a string.
        vSQL = vSQL & " Where  TypeNo = " & bmBase.ValFS(pvTypeNo & "")

        vRs = FitsDB.goFC.Execute(vSQL, 0)

        If Not vRs.EOF Then
            getTypeName = vRs("TypeName") & ""
        End If

ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        Call bmBase.ErrorProc("bmBK3_getTypeName")
        GoTo ExitHandler
        Resume Next
    End Function


    ''' <summary>
    ''' Returns False if the directory is missing or the order header is not found. Otherwise it
    ''' returns True even when the order has no item rows.
    ''' </summary>
    Function GenPOFile(pvPath, pvOrderNo) As Boolean
        On Error GoTo ErrorHandler
        Dim vPath, vFileName, vFullPath, vTblName As Object
        Dim vRs As FitsRS

        GenPOFile = False

        If bmBase.DirExists(pvPath) = False Then Exit Function
        vPath = pvPath

        ' For order "A001" and store ID "S1", the file name is "POA001_S1.txt".
        vFileName = "PO" & pvOrderNo & "_" & gStoreID & ".txt"
        vFullPath = bmBase.AddBackslash(vPath, "\") & vFileName
        ' Any existing file for this order is deleted first, so the marker and CSV blocks are
        ' written to a fresh file.
        If bmBase.FileExists(vFullPath) Then Kill(vFullPath)

        vTblName = "TABLECSV_PO_H"

        vSQL = "Select SourceID , OrderType , OrderNo , OrderDate , AreaCode , "
        vSQL = vSQL & "CustName , VIPNo , Addr , TEL1 , TEL2 , UBNo , INVCustName , INVType , "
        vSQL = vSQL & "PayType  , ShipDate , ShipTime  , ShipCustName , ShipAddr , ShipTerm ,  ShipTEL1 ,"
        vSQL = vSQL & "ShipTEL2 , Discount , MiscAmt , PayedAmt , Amt  ,INVMark , ClearMark , Status , Remark ,"
        vSQL = vSQL & "POSID , UserID , UpdUserID ,StoreID , FileDate , UpdDate  From PO_H"
        vSQL = vSQL & " WHERE OrderNo = " & bmBase.QuotStr(pvOrderNo, False)

        vRs = FitsDB.goFC.Execute(vSQL, 0)
        If vRs.EOF = False Then
            Call bmBase.WriteText(vTblName, vFullPath, Nothing)
            Call bmADODB.SaveRST2CSV(vRs, vFullPath, True)
        Else
            ' When the order header is not found, only the TABLECSV_DELETE marker is written and
            ' the function exits with False.
            vTblName = "TABLECSV_DELETE"
            Call bmBase.WriteText(vTblName, vFullPath, Nothing)
            Exit Function
        End If

        vTblName = "TABLECSV_PO_I"

        vSQL = "Select SourceID , OrderType , OrderNo ,"
        vSQL = vSQL & "OrderDate , AreaCode , ShipDate , ShipTime , "
        vSQL = vSQL & "PayType , ListNo , TypeNo , TypeName , ItemName ,"
        vSQL = vSQL & "Price , PriceType , PriceCap , Qty , Amt , KPType ,"
        vSQL = vSQL & "ItemType , ItemCode , DelMark , Remark , POSID ,"
        vSQL = vSQL & "UserID , UpdUserID , StoreID , FileDate , UpdDate  From PO_I"
        vSQL = vSQL & " Where OrderNo = " & bmBase.QuotStr(pvOrderNo, False)
        ' Sorting by Rno keeps the item rows in their stored sequence in the output.
        vSQL = vSQL & " Order by Rno  "


        vRs = FitsDB.goFC.Execute(vSQL, 0)

        ' The TABLECSV_PO_I marker is written only when item rows exist, so an order with no items
        ' produces just the header block.
        If vRs.EOF = False Then
            Call bmBase.WriteText(vTblName, vFullPath, Nothing)
            Call bmADODB.SaveRST2CSV(vRs, vFullPath, True)
        End If

        GenPOFile = True

ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        Call bmBase.ErrorProc("bmBK3_GenPOFile")
        GoTo ExitHandler
        Resume Next
    End Function

End Module
