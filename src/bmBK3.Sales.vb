' Computes sales totals for a business day from the OCHECK check table and the ORDERI item table.
' Each function builds SQL text, runs it through goFC.Execute and reads one aggregate row per
' query, returning its figures through ByRef parameters. Payment-type totals, day or shift net
' sales with a per-customer average, and per-terminal net sales are derived separately, and every
' query counts only checks with a non-empty BillTime. A function returns True only after all its
' steps succeed; on any runtime error it passes its own name to ErrorProc and returns False.
Partial Module bmBK3
    ''' <summary>
    ''' pdPayTypeAmt is written only on success, so after a False return it still holds whatever the
    ''' caller passed in. An empty psShiftID drops the shift filter and totals the whole day.
    ''' </summary>
    Public Function CalcPayTypeAmt(ByVal psOPDate As String, ByVal psShiftID As String, ByVal psPayType As String, ByRef pdPayTypeAmt As Decimal) As Boolean
        On Error GoTo ErrorHandler
        CalcPayTypeAmt = False
        Dim rs As FitsRS
        Dim vSQL As String = ""
        Dim vPayAmt As Decimal

        ' Codes "" through "4" each have their own sum column on OCHECK, so one query fetches all
        ' five sums and the inner Select picks one column. For example, psPayType "2" returns
        ' Sum(PayAmt2), and "" returns Sum(CashAmt).
        Select Case psPayType
            Case "", "1", "2", "3", "4"
                vSQL = "SELECT Sum(CashAmt) as CashAmt "
                vSQL = vSQL & " , Sum(PayAmt1) as PayAmt1 "
                vSQL = vSQL & " , Sum(PayAmt2) as PayAmt2 "
                vSQL = vSQL & " , Sum(PayAmt3) as PayAmt3 "
                vSQL = vSQL & " , Sum(PayAmt4) as PayAmt4 "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(psOPDate)
                If psShiftID <> "" Then
                    vSQL = vSQL & " And ShiftID = " & QuotStr(psShiftID, False)
                End If
                vSQL = vSQL & "   AND BillTime <> '' "
                rs = goFC.Execute(vSQL)
                Select Case psPayType
                    Case "" : vPayAmt = ValFS(rs("CashAmt"))
                    Case "1" : vPayAmt = ValFS(rs("PayAmt1"))
                    Case "2" : vPayAmt = ValFS(rs("PayAmt2"))
                    Case "3" : vPayAmt = ValFS(rs("PayAmt3"))
                    Case "4" : vPayAmt = ValFS(rs("PayAmt4"))
                End Select

            ' Any other code is matched against the PayType column, and the non-cash part of each
            ' matching check is summed; a check with CheckAmt 500 and CashAmt 200 contributes 300.
            Case Else
                vSQL = "SELECT Sum(CheckAmt - CashAmt) as PayAmt "
                vSQL = vSQL & " From OCHECK"
                vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(psOPDate)
                If psShiftID <> "" Then
                    vSQL = vSQL & " And ShiftID = " & QuotStr(psShiftID, False)
                End If
                vSQL = vSQL & "   AND BillTime <> '' "
                vSQL = vSQL & "   and PayType = " & QuotStr(psPayType, False)
                rs = goFC.Execute(vSQL)
                vPayAmt = ValFS(rs("PayAmt"))
        End Select
        pdPayTypeAmt = vPayAmt
        CalcPayTypeAmt = True
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CalcPayTypeAmt")
        GoTo ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Every output is zeroed first, so when the day has no billed, undeleted checks the caller
    ''' gets zeros along with the False result. The optional pdDiscount and pdDOAmt let callers skip
    ''' those two figures.
    ''' </summary>
    Public Function CalcDailySales(ByVal pvOPDate,
                                   ByVal pvShiftID,
                                   ByRef pvCheckAmt,
                                   ByRef pvCashOut,
                                   ByRef pvPrePayAmt,
                                   ByRef pvNIamt,
                                   ByRef pvDeductAmt,
                                   ByRef pvSalesAmt,
                                   ByRef pvCustTotal,
                                   ByRef pvCustAvgAmt,
                                   ByRef pvTaxAmt,
                                   Optional ByRef pdDiscount = 0,
                                   Optional ByRef pdDOAmt = 0) As Boolean
        On Error GoTo ErrorHandler
        CalcDailySales = False
        Dim rs As FitsRS
        Dim vMsg As String = ""

        Dim vOPDate = pvOPDate
        Dim vShiftID As String = pvShiftID
        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvTaxAmt = 0
        pvSalesAmt = 0
        pvCustTotal = 0
        pvCustAvgAmt = 0
        pdDiscount = 0
        pdDOAmt = 0

        '營業金額、自動折扣、折讓單刪除、營業稅額、來客數
        vSQL = ""
        vSQL = vSQL & "SELECT OPDate"                                       '營業日期
        vSQL = vSQL & "   , Sum(OrderAmt) as OrderAmt"                      '消費金額 
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"                     '服務費 
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"                   '折扣 
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"                    '自動折扣 
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"                             '營業稅額
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"                      '應付金額
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal "                   '來客數
        vSQL = vSQL & "   , Count(CheckNo) as CountCheck "                  '帳單筆數
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " Where OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND BillTime <> '' "
        ' Only this first query excludes checks whose DelMark is 'X'. The item queries below
        ' filter on the check's date, shift and BillTime only.
        vSQL = vSQL & "   AND DelMark <> 'X' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND ShiftID = " & QuotStr(vShiftID, False)
        End If
        ' Grouping by OPDate means that when no checks match there is no row at all, and the EOF
        ' test below turns that into a False return.
        vSQL = vSQL & " GROUP By OPDate"
        rs = goFC.Execute(vSQL)

        If rs.EOF Then
            vMsg = "沒有當日交易資料"
            GoTo ExitProc
        End If
        ' Appending "" turns a null sum into a string before ValFS converts it.
        Dim vOrderAmt As Decimal = ValFS(rs("OrderAmt") & "")
        Dim vServiceAmt As Decimal = ValFS(rs("ServiceAmt") & "")
        Dim vDiscountAmt As Decimal = ValFS(rs("DiscountAmt") & "")
        Dim vTaxAmt = ValFS(rs("TaxAmt") & "")
        Dim vCustTotal As Integer = ValFS(rs("CustTotal") & "")
        Dim vCountCheck As Integer = ValFS(rs("CountCheck") & "")
        Dim vCheckAmt As Decimal = ValFS(rs("CheckAmt") & "")
        Dim vDeductAmt As Decimal = ValFS(rs("DeductAmt") & "")
        Dim vNIamt As Decimal
        pvDeductAmt = vDeductAmt
        pvCheckAmt = vCheckAmt
        '來客數
        If vCustTotal <= 0 Then
            vCustTotal = vCountCheck
        End If
        pvCustTotal = vCustTotal
        pvTaxAmt = vTaxAmt

        pdDiscount = vDiscountAmt

        '刪單、沖單金額
        Dim vDOAmt As Decimal = 0
        '刪單、沖單金額顯示為負數
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        ' Because the WHERE clause tests columns of c, item rows whose RefCheckNo matches no check
        ' are dropped despite the LEFT JOIN.
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If

        ' Negative-priced lines that carry a RefKPType, other than expense lines whose names start
        ' with 支出, make up the deleted/reversed amount. Multiplying by -1 flips the sign of the
        ' sum, so -150 becomes 150.
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND i.RefKPType <> ''  "
        vSQL = vSQL & "   AND Not ( i.ItemName like '支出%' ) "

        rs = goFC.Execute(vSQL)
        If Not rs.EOF Then
            vDOAmt = ValFS(rs("SumAmt") & "") * -1
        End If
        pdDOAmt = vDOAmt

        '支出金額
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND i.Price < 0 "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If
        ' Expense lines are told apart only by the 支出 prefix on ItemName. The deleted/reversed and
        ' prepay queries exclude that prefix, so no negative line is counted in two of them.
        vSQL = vSQL & "  AND i.ItemName Like '支出%' "
        rs = goFC.Execute(vSQL)
        Dim vCashOut As Object = 0
        If Not rs.EOF Then
            vCashOut = ValFS(rs("SumAmt") & "") * -1
        End If
        pvCashOut = vCashOut

        '預繳金額
        Dim vPrePayAmt As Decimal = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If

        vSQL = vSQL & "   AND i.Price < 0 "
        ' Prepayments are negative lines with no RefKPType, the complement of the deleted/reversed
        ' query above.
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND Not ( i.ItemName like '支出%' ) "

        rs = goFC.Execute(vSQL)
        If Not rs.EOF Then
            vPrePayAmt = ValFS(rs("SumAmt") & "") * -1
        End If
        pvPrePayAmt = vPrePayAmt

        'NI金額
        vNIamt = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(vOPDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        If vShiftID <> "" Then
            vSQL = vSQL & "   AND c.ShiftID = " & QuotStr(vShiftID, False)
        End If

        ' NI lines are positive-priced and marked either by RefKPType or by ItemType. A line
        ' matching both is still summed once.
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND (i.RefKPType = 'NI' or i.ItemType = 'NI' )"

        rs = goFC.Execute(vSQL)
        If Not rs.EOF Then
            vNIamt = ValFS(rs("SumAmt") & "")
        End If
        pvNIamt = vNIamt

        '營業淨額
        pvSalesAmt = vCheckAmt - vNIamt - vTaxAmt + vCashOut + vPrePayAmt + vDeductAmt

        '平均消費
        If pvCustTotal > 0 Then
            ' Math.Round with one argument rounds to a whole number and sends exact halves to the
            ' even neighbour. So 1052 / 10 = 105.2 gives 105, and 102.5 gives 102.
            pvCustAvgAmt = Math.Round(pvSalesAmt / pvCustTotal)
        Else
            pvCustAvgAmt = 0
        End If

        CalcDailySales = True
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CalcDailySales")
        GoTo ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Produces the same net-sales figure as CalcDailySales, but for one POS terminal across the
    ''' whole day, with no shift split, no customer average and no deleted/reversed amount. pvTaxAmt
    ''' and pvCustTotal are not reset here, so they keep the caller's values unless the first query
    ''' returns a row.
    ''' </summary>
    Public Function CalcPOSSales(ByVal pvOPDate,
                                 ByVal pvPOSID,
                                 ByRef pvCheckAmt,
                                 ByRef pvTaxAmt,
                                 ByRef pvNIamt,
                                 ByRef pvCashOut,
                                 ByRef pvPrePayAmt,
                                 ByRef pvDeductAmt,
                                 ByRef pvSalesAmt,
                                 ByRef pvCustTotal) As Boolean
        On Error GoTo ErrorHandler
        CalcPOSSales = False
        Dim rs As FitsRS
        Dim vMsg As String
        pvCheckAmt = 0
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0
        pvDeductAmt = 0
        pvSalesAmt = 0
        ' vCondition is shared by all four queries and uses the alias c, which is why the first
        ' query names OCHECK as c.
        Dim vCondition = " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
        vCondition = vCondition & " AND c.BillTIme <> ''  "
        vCondition = vCondition & " AND c.POSID =  " & QuotStr(pvPOSID, False)

        '營業金額、自動折扣、折讓、刪單與沖單
        vSQL = ""
        vSQL = vSQL & "SELECT Sum(OrderAmt) as OrderAmt"   '消費金額 
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt" '折扣 
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt" '自動折扣 
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"  '應付金額
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal" '來客數
        vSQL = vSQL & " From OCHECK c"
        vSQL = vSQL & vCondition
        rs = goFC.Execute(vSQL)

        If rs.EOF Then
            vMsg = "沒有當日交易資料"
            GoTo ExitProc
        End If

        ' Declaring these as Object makes the arithmetic below late-bound, so it is resolved at
        ' run time from the values ValFS returns.
        Dim vCheckAmt As Object = ValFS(rs("CheckAmt") & "")
        Dim vCustTotal As Object = ValFS(rs("CustTotal") & "")
        Dim vDeductAmt As Object = ValFS(rs("DeductAmt") & "")
        Dim vTaxAmt As Object = ValFS(rs("TaxAmt") & "")

        pvCheckAmt = vCheckAmt
        pvDeductAmt = vDeductAmt
        pvTaxAmt = vTaxAmt
        pvCustTotal = vCustTotal

        '支出金額
        vSQL = "SELECT Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vCondition
        ' Unlike CalcDailySales, this expense query does not require a negative Price, so every
        ' line whose name starts with 支出 counts.
        vSQL = vSQL & "  AND i.ItemName like '支出%' "
        rs = goFC.Execute(vSQL)
        Dim vCashOut As Object = 0
        If Not rs.EOF Then
            vCashOut = ValFS(rs("SumAmt") & "") * -1
        End If
        pvCashOut = vCashOut

        '預繳金額
        Dim vPrePayAmt As Object = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vCondition
        vSQL = vSQL & "   AND i.Price < 0 "
        vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
        vSQL = vSQL & "   AND not ( i.ItemName like  '支出%' ) "
        rs = goFC.Execute(vSQL)
        If Not rs.EOF Then
            vPrePayAmt = ValFS(rs("SumAmt") & "") * -1
        End If
        pvPrePayAmt = vPrePayAmt

        'NI金額
        Dim vNIamt As Object = 0
        vSQL = "SELECT Sum(i.Amt) as SumAmt"
        vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
        vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
        vSQL = vSQL & vCondition
        vSQL = vSQL & "   AND i.Price > 0 "
        vSQL = vSQL & "   AND (i.RefKPType = 'NI' or i.ItemType = 'NI' )"
        rs = goFC.Execute(vSQL)
        If Not rs.EOF Then
            vNIamt = ValFS(rs("SumAmt") & "")
        End If
        pvNIamt = vNIamt

        '營業淨額
        pvSalesAmt = vCheckAmt - vTaxAmt - vNIamt + vCashOut + vPrePayAmt + vDeductAmt
        CalcPOSSales = True
ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CalcPOSSales")
        GoTo ExitProc
        Resume Next
    End Function

End Module
