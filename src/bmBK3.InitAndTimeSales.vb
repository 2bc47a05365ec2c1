' Loads the BK3 point-of-sale settings into module-level globals and computes sales totals for a
' time window. initBK3 reads shared parameters through goFC.GetParamValue, upper-cases most text
' flags, fills in defaults and writes some values back through goFC.SetParamValue or SaveSetting
' so later runs see them. CalcTimeSales queries the OCHECK header table and the ORDERI item table
' with one shared filter on business date and bill time. It combines the sums into a net sales
' figure that callers receive through ByRef arguments.
Option Strict Off
Option Explicit On


Partial Module bmBK3

    '///////////////////////////////////////////////////////////
#Region "系统参数常数"

    '發票機參數

    Public gvProdAPP As Object             '不同的分店進入不同的製作 2009.9.4
    ''' <summary>
    ''' Declared as Object so GetParamValue can fill it directly. After initBK3 it holds either an
    ''' upper-cased setting or an empty string.
    ''' </summary>
    Public gvCheckTblTime As Object        '是否於結帳時檢查每一桌是否已達100分鐘=2013.10.7
    Public gvInputCardNo As Object         '結帳時如有輸入卡號則D欄位放置顧客編號之功能
    Public gvCustCheckType As Object       '顧客歸櫃型態: TableNo 存在TableNo, 備註存在CurDesc
    Public gvInvNoPrintS2 As Object        '否不列印發票字串
    Public gvPrintCheckSort As Object      '有自己定順序的帳單, 順便打品項 20191018
#End Region

    ''' <summary>
    ''' Runs once to fill the globals. Any runtime error jumps to ErrorProc and leaves the sub, so
    ''' parameters after the failing step keep whatever values they had.
    ''' </summary>
    Public Sub initBK3()
        On Error GoTo ErrorHandler

        Dim lvRS As FitsRS
        Dim lvMsg As String
        Dim lvSQL As String

        '初始化BK 系統參數

        Dim lvValue As String = ""
        ' When a parameter is missing, the empty Then branch leaves the global untouched rather
        ' than resetting it, unlike the blocks that assign an empty string.
        If Not goFC.GetParamValue("VIPPointRate", lvValue) Then
        Else
            gdVIPPointRate = ValFS(lvValue)
        End If

        '從BK3中移入--
        If (Not goFC.GetParamValue("AP7CID", gsAP7CID)) Then
            gsAP7CID = ""
        End If

        If (Not goFC.GetParamValue("AP7Host", gsAP7Host)) Then
            gsAP7Host = "203.0.113.10"
        End If

        ' The upload directory is only derived when it is not configured. For a CID of "AB123" it
        ' becomes "/AB/AB123", and an empty CID gives an empty directory.
        If (Not goFC.GetParamValue("AP7UpDir", gsAP7UpDir)) Then
            If (gsAP7CID = "") Then
                gsAP7UpDir = ""
            Else
                gsAP7UpDir = "/" & LeftFS(gsAP7CID, 2) & "/" & gsAP7CID
            End If
        End If

        If (Not goFC.GetParamValue("AP7Port", gsAP7Port)) Then
            gsAP7Port = "3456"
        End If
        If (Not goFC.GetParamValue("AP7SMTPPort", gsAP7SMTPPort)) Then
            gsAP7SMTPPort = "2525"
        End If

        '店別參數
        If (Not goFC.GetParamValue("TableService", gsTableService)) Then
        Else
            gsTableService = UCase(gsTableService)
        End If

        If (Not goFC.GetParamValue("CheckTblTime", gvCheckTblTime)) Then
            gvCheckTblTime = ""
        Else
            gvCheckTblTime = UCase(gvCheckTblTime)
        End If

        ' The business date is stored as text. A missing value becomes an empty string so that the
        ' IsDate check below treats it as invalid.
        If (Not goFC.GetParamValue("OPDate", gOPDate)) Then
            gOPDate = ""
        End If

        If (IsDate(gOPDate)) Then
            gOPDate = FormatFS(gOPDate, gCalendar)
        Else
            ' An invalid or missing business date is replaced with the current date and saved
            ' back, so the next start reads a valid value. The operator is told of the reset.
            gOPDate = FormatFS(Now, gCalendar)
            lvMsg = _T("營業日重設為: ", "") & gOPDate
            Call goFC.SetParamValue("OPDate", gOPDate)
            Call frmMsg.ShowMsg(lvMsg, "", False)
        End If

        ' Characters 1-4, 6-7 and 9-10 are taken. This assumes gCalendar yields a four-digit year,
        ' separator, two-digit month, separator, two-digit day, and produces an eight-digit date
        ' key without separators.
        gvNoByDate = Mid(gOPDate, 1, 4) & Mid(gOPDate, 6, 2) & Mid(gOPDate, 9, 2)

        '2009.10.6
        ''''單一收銀條號碼
        If (Not goFC.GetParamValue("SingleSEQ", gsSingleSEQ)) Then
        Else
            gsSingleSEQ = UCase(gsSingleSEQ)
        End If

        ''''有自己定順序的帳單List=20191018
        If (Not goFC.GetParamValue("PrintCheckSort", gvPrintCheckSort)) Then
            gvPrintCheckSort = ""
        Else
            gvPrintCheckSort = UCase(gvPrintCheckSort)
        End If
        If (Not goFC.GetParamValue("InvNoPrintS2", gvInvNoPrintS2)) Then
            gvInvNoPrintS2 = ""     '預設不列印
        Else
            gvInvNoPrintS2 = UCase(gvInvNoPrintS2)
        End If
        ''''出單機字型大小, 如不指定者設定=14
        If (Not goFC.GetParamValue("KPFontSize", lvValue)) Then
            gvKPFontSize = 14
        Else
            gvKPFontSize = CInt(ValFS(lvValue))
        End If
        ' Catches both a missing value and bad input. A setting of 40, or text that ValFS turns
        ' into 0, ends up as 14.
        If gvKPFontSize < 5 Or gvKPFontSize > 30 Then
            '避免不好的數字
            gvKPFontSize = 14
        End If
        ''''''2009.09.19 結帳時如有輸入卡號則D欄位放置顧客編號之功能
        If (Not goFC.GetParamValue("InputCardNo", gvInputCardNo)) Then
            gvInputCardNo = ""
        Else
            gvInputCardNo = UCase(gvInputCardNo)
        End If

        ''''2012.08.12 不同的分店進入不同的製作
        If (Not goFC.GetParamValue("CustCheckType", gvCustCheckType)) Then
            gvCustCheckType = ""
        Else
            gvCustCheckType = UCase(gvCustCheckType)
        End If
        If (Not goFC.GetParamValue("CustApp", gvCustApp)) Then
        Else
            gvCustApp = UCase(gvCustApp)
        End If

        ''''2009.09.04 不同的分店進入不同的製作
        If (Not goFC.GetParamValue("ProdApp", gvProdAPP)) Then
        Else
            gvProdAPP = UCase(gvProdAPP)

        End If


        If (Not goFC.GetParamValue("StoreID", gStoreID)) Then
            gStoreID = ""   '沒有設定資料庫的店別
        End If

        If (Not goFC.GetParamValue("LoginCheck", gsLoginCheck)) Then
            gsLoginCheck = ""
        Else
            gsLoginCheck = UCase(gsLoginCheck)
        End If

        If (Not goFC.GetParamValue("CasherNeedCard", gsCasherNeedCard)) Then
            gsCasherNeedCard = ""
        Else
            gsCasherNeedCard = UCase(gsCasherNeedCard)
        End If

        If (Not goFC.GetParamValue("ServiceNoCheck", gsServiceNoCheck)) Then
            gsServiceNoCheck = ""   '登入不卡員工編號
        Else
            gsServiceNoCheck = UCase(gsServiceNoCheck)
        End If

        If (Not goFC.GetParamValue("ServiceNoReturn", gsServiceNoReturn)) Then
            gsServiceNoReturn = ""  '登入回傳員工編號
        Else
            gsServiceNoReturn = UCase(gsServiceNoReturn)
        End If

        ' Passwords are kept exactly as configured, without upper-casing.
        If (Not goFC.GetParamValue("ReturnPassword", gvReturnPassword)) Then
            gvReturnPassword = ""
        End If

        If (Not goFC.GetParamValue("CashDrawerPassword", gvCashDrawerPassword)) Then
            gvCashDrawerPassword = "" '金庫鎖密碼
        End If

        If (Not goFC.GetParamValue("CalcCashDrawerAmt", gvCalcCashDrawerAmt)) Then
            gvCalcCashDrawerAmt = ""
        Else
            gvCalcCashDrawerAmt = UCase(gvCalcCashDrawerAmt)
        End If

        If (Not goFC.GetParamValue("CalAmtMode", gvCalAmtMode)) Then
            gvCalAmtMode = "1" '換外幣時之運算目標
        End If
        '2.20.09 來客數參數
        If (Not goFC.GetParamValue("InputCustCount", gsInputCustCount)) Then
            gsInputCustCount = ""
        Else
            ' Normalises the guest-count setting: "N" and "1" become empty, "Y" becomes "2", and
            ' any other value is kept as read.
            If (gsInputCustCount = "N") Then
                gsInputCustCount = ""
            End If
            If (gsInputCustCount = "1") Then
                gsInputCustCount = ""
            End If
            If (gsInputCustCount = "Y") Then
                gsInputCustCount = "2"
            End If
        End If

        ' The POS ID is looked up first under BK3, then under AP7, and defaults to "WS01".
        ' Whichever value wins is written to both keys, so the two stay in step.
        gPOSID = GetSetting("BK3", "SYS", "POSID", "")
        If (gPOSID = "") Then
            gPOSID = GetSetting("AP7", "SYS", "POSID", "")
            If (gPOSID = "") Then
                gPOSID = "WS01"
                SaveSetting("AP7", "SYS", "POSID", gPOSID)
                SaveSetting("BK3", "SYS", "POSID", gPOSID)
            Else
                SaveSetting("BK3", "SYS", "POSID", gPOSID)
            End If
        Else
            SaveSetting("AP7", "SYS", "POSID", gPOSID) '雖然用在BK3, 但參數照舊欄位BK3與AP7共用
        End If

        gvCDType = Trim(GetSetting("AP7", "CD", "CDtype", ""))
        gvCDPort = Trim(GetSetting("AP7", "CD", "CDport", ""))

        ' SCREEN and SCREENFS types force the port to the same word, so they need no port setting.
        If (gvCDType = "SCREEN") Then
            gvCDPort = "SCREEN"
        End If

        If (gvCDType = "SCREENFS") Then
            gvCDPort = "SCREENFS"
        End If

        ' Type and port are cleared together, so the display is treated as configured only when
        ' both are present.
        If (gvCDPort = "") Then
            gvCDType = ""
        End If
        If (gvCDType = "") Then
            gvCDPort = ""
        End If

        '是否有發票機
        '處理透過 CTS 發普發票-----
        gvInvE = UCase(GetSetting("BK3", "SYS", "InvE", ""))
        If (Not goFC.GetParamValue("UseInvE", gvUseInvE)) Then
            gvUseInvE = ""
        Else
            gvUseInvE = UCase(gvUseInvE)
        End If

        ' A machine-level InvE setting forces the shared UseInvE parameter to "Y" and saves it
        ' back.
        If (Not (gvInvE = "")) Then
            '有設定InvE的機器, 一定是使用發票機
            If (Not (gvUseInvE = "Y")) Then
                Call goFC.SetParamValue("UseInvE", "Y")
                gvUseInvE = "Y"
            End If
        End If

        ''''
        If (Not goFC.GetParamValue("InvE_D", gvInvE_D)) Then
        Else
            gvInvE_D = UCase(gvInvE_D)
        End If

        '是否轉utf8
        If (Not goFC.GetParamValue("ConvUTF8", gvConvUTF8)) Then
            gvConvUTF8 = "N"
        Else
            gvConvUTF8 = UCase(gvConvUTF8)
        End If

        '是否有設定Key Batch用
        If (Not goFC.GetParamValue("BatchKey", gsBatchKey)) Then
            gsBatchKey = ""
        End If

        'IC卡 2021.09.07
        If (Not goFC.GetParamValue("ICType", gvICType)) Then
            gvICType = ""
        Else
            gvICType = UCase(gvICType)
        End If

        If (Not goFC.GetParamValue("UseBKPOS01", gsUseBKPOS01)) Then
            gsUseBKPOS01 = ""
        Else
            gsUseBKPOS01 = UCase(gsUseBKPOS01)
        End If

        If (GetSetting("AP7", "AP03", "StartPOS", "") = "Y") Then
            gsStartPOS = "Y"
        End If

        ' Looks up the payment-type code whose description matches the translated card name. Only
        ' the first row is read, and if nothing matches, gvUCardPayType keeps its previous value.
        lvSQL = "Select * From xxCode Where CodeType = 'PayType' "
        lvSQL = lvSQL & " And Dscp = " & QuotStr(_T("悠遊卡", ""), False)
        lvRS = goFC.Execute(lvSQL, 0)
        If (Not lvRS.EOF) Then
            gvUCardPayType = lvRS("Code") & ""
        End If

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call ErrorProc("initBK")
        GoTo ExitSub
        ' Never reached, because the GoTo above always jumps away first.
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns True only when the summary query returns a row. Every amount is passed back through
    ''' the ByRef arguments.
    ''' </summary>
    Public Function CalcTimeSales(pvOPDate, pvTimeB, pvTimeE _
           , ByRef pvCheckAmt, ByRef pvTaxAmt, ByRef pvNIamt, ByRef pvCashOut, ByRef pvPrePayAmt _
           , ByRef pvDeductAmt _
           , ByRef pvSalesAmt, ByRef pvCustTotal, ByRef pvCheckCount) As Boolean
        '----計算特定時間內營業額
        '--- avPrePayAmt: 扣除訂金額
        '--- avDeductAmt: 扣除現金折讓

        On Error GoTo ErrorHandler

        ' The result stays False if an error sends control to ErrorHandler before the final
        ' assignment.
        CalcTimeSales = False

        Dim lvRS As FitsRS
        Dim lvMsg As String = ""

        Dim lvCountCheck, lvCheckAmt, lvCustTotal, lvDeductAMT, lvTaxAmt As Object
        Dim lvCashOutAmt, lvPrePayAmt, lvNIAmt As Object
        Dim lvCrit As Object

        '////////////////////////////////////////////////////////
        '//清空記數
        pvCheckAmt = 0
        ' These totals are zeroed so that a failed query leaves no stale values behind. pvTaxAmt,
        ' pvCustTotal and pvCheckCount are only set on success.
        pvDeductAmt = 0
        pvCashOut = 0
        pvPrePayAmt = 0
        pvNIamt = 0

        pvDeductAmt = 0
        pvSalesAmt = 0

        ' A start time later than the end time means the window crosses midnight. For 22:00 to
        ' 02:00, bills at or after 22:00 or at or before 02:00 on the same OPDate are selected.
        ' Bills with DelMark 'X' are left out in both cases.
        If (pvTimeB > pvTimeE) Then
            '//當跨日時OPDate以前天的日子來看待
            lvCrit = " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
            lvCrit = lvCrit & " AND  c.DelMark <> 'X'  "
            lvCrit = lvCrit & " AND ( c.BillTIme >= " & QuotStr(pvTimeB, False)
            lvCrit = lvCrit & "  OR c.BillTime <= " & QuotStr(pvTimeE, False) & ")"
        Else
            lvCrit = " Where c.OPDate = " & goFC.QuotDate(pvOPDate)
            lvCrit = lvCrit & " AND c.DelMark <> 'X' "
            lvCrit = lvCrit & " AND c.BillTIme >= " & QuotStr(pvTimeB, False)
            lvCrit = lvCrit & " AND c.BillTime <= " & QuotStr(pvTimeE, False)
        End If

        ' The same lvCrit is reused by all four queries, so item sums cover exactly the checks
        ' counted here.
        vSQL = ""
        vSQL = vSQL & "SELECT Sum(OrderAmt) as OrderAmt"
        vSQL = vSQL & "   , Sum(Service) as ServiceAmt"
        vSQL = vSQL & "   , Sum(Discount) as DiscountAmt"
        vSQL = vSQL & "   , Sum(Tax) as TaxAmt"
        vSQL = vSQL & "   , Sum(DeductAmt) as DeductAmt"
        vSQL = vSQL & "   , Sum(CheckAmt) as CheckAmt"
        vSQL = vSQL & "   , Sum(CustTotal) as CustTotal"
        vSQL = vSQL & "   , Count(CheckNo) as CountCheck "
        vSQL = vSQL & " From OCHECK c"
        vSQL = vSQL & lvCrit

        lvRS = goFC.Execute(vSQL, 0)
        If (lvRS.EOF) Then
            lvMsg = "沒有當日交易資料"
        Else
            lvCheckAmt = ValFS(lvRS("CheckAmt") & "")
            lvCustTotal = ValFS(lvRS("CustTotal") & "")
            lvDeductAMT = ValFS(lvRS("DeductAmt") & "")
            lvTaxAmt = ValFS(lvRS("TaxAmt") & "") '//2013.10.28
            pvDeductAmt = lvDeductAMT
            lvCountCheck = ValFS(lvRS("CountCheck") & "")
            pvTaxAmt = lvTaxAmt

            pvCheckAmt = lvCheckAmt

            ' A zero guest total falls back to the number of checks. For example, 12 checks with
            ' no guest counts report 12 guests.
            If (lvCustTotal = 0) Then
                pvCustTotal = lvCountCheck
            Else
                pvCustTotal = lvCustTotal
            End If

            pvCheckCount = lvCountCheck

            '//2.計算支出
            vSQL = "SELECT Sum(i.Amt) as SumAmt "
            ' Because lvCrit filters on columns of c, only items linked to a matching check are
            ' summed, even though the join is a LEFT JOIN.
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
            vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
            vSQL = vSQL & lvCrit
            vSQL = vSQL & "  AND i.ItemName Like '支出%' "
            lvRS = goFC.Execute(vSQL, 0)

            lvCashOutAmt = 0
            If (Not lvRS.EOF) Then
                ' Expense lines are stored as negative amounts. Negating the sum makes pvCashOut
                ' positive, so a sum of -30 gives 30.
                lvCashOutAmt = ValFS(lvRS("SumAmt") & "") * -1
            End If
            pvCashOut = lvCashOutAmt

            '//2.1計算普通(訂金)
            lvPrePayAmt = 0
            vSQL = "SELECT Sum(i.Amt) as SumAmt"
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
            vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
            vSQL = vSQL & lvCrit
            ' Counts negative-price items with no RefKPType as deposits, excluding expense lines
            ' so they are not counted twice.
            vSQL = vSQL & "   AND i.Price < 0 "
            vSQL = vSQL & "   AND (i.RefKPType is NULL or i.RefKPType = '' ) "
            vSQL = vSQL & "   AND Not ( i.ItemName Like '支出%' ) "
            lvRS = goFC.Execute(vSQL, 0)

            If (Not lvRS.EOF) Then
                lvPrePayAmt = ValFS(lvRS("SumAmt") & "") * -1
            End If
            pvPrePayAmt = lvPrePayAmt

            '//2.2計算NI, 先扣NI消費
            lvNIAmt = 0
            vSQL = "SELECT Sum(i.Amt) as SumAmt"
            vSQL = vSQL & "  FROM ORDERI i LEFT JOIN OCHECK c "
            vSQL = vSQL & "    ON i.RefCheckNo = c.CheckNo "
            vSQL = vSQL & lvCrit
            vSQL = vSQL & "   AND i.Price > 0 "
            ' Sums positive-price items marked NI either by RefKPType or by ItemType. This amount
            ' is removed from sales.
            vSQL = vSQL & "   AND ( i.RefKPType = 'NI' or i.ItemType = 'NI' ) "
            lvRS = goFC.Execute(vSQL, 0)

            If (Not lvRS.EOF) Then
                lvNIAmt = ValFS(lvRS("SumAmt") & "")
            End If
            pvNIamt = lvNIAmt

            ' Net sales remove NI items and tax, then add back expenses, deposits and deductions.
            ' For example, 1000 - 100 - 50 + 30 + 200 + 20 = 1100.
            pvSalesAmt = lvCheckAmt - lvNIAmt - lvTaxAmt + lvCashOutAmt + lvPrePayAmt + lvDeductAMT

            CalcTimeSales = True

        End If

ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        Call ErrorProc("CalcTimeSales")
        GoTo ExitProc
        Resume Next

    End Function

End Module
