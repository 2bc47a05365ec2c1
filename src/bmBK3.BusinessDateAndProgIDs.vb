' Business-day housekeeping for the back office, in five jobs. It totals an item's sales against
' its production for one date. It moves the stored operating date forward when nothing blocks
' that. It purges records older than a retention window. It drives an external invoice-number
' program through a file in a configured folder. It translates program IDs between two naming
' schemes. The Boolean functions start out False and become True only on their last step, so an
' early exit or a jump to the ErrorProc handler reports failure. Except in ClearOrderByDays, SQL
' is built in the shared bmADODB.vSQL field and run by FitsDB.goFC.Execute, which puts the
' affected-row count in bmADODB.vRecAffected.
Option Strict Off
Option Explicit On

Imports System.Math
Imports ADODB
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1Command
Partial Module bmBK3
	
    ''' <summary>
    ''' Fills two pairs of outputs for one date and item: order totals from OrderI and production
    ''' totals from ProdRPT. When psOP is "Y", the price is part of the production item name. For
    ''' item "Tea" at price 30, ProdRPT is searched for "Tea(30)", while OrderI is searched for
    ''' "Tea" with Price = 30.
    ''' </summary>
    Private Function CalcItem(ByVal psOPDate As String, ByVal psItemName As String, ByVal psOP As String, ByVal pdPrice As Decimal, ByRef pdQty As Decimal, ByRef pdProdQty As Decimal, ByRef pdAmt As Decimal, ByRef pdProdAmt As Decimal) As Boolean
        Dim rsReq As FitsRS
        Dim sItemName As String

        On Error GoTo ErrorHand
        CalcItem = False

        ' sItemName is used only in the ProdRPT lookup below; the OrderI query keeps the plain
        ' psItemName.
        If psOP = "Y" Then
            sItemName = psItemName & "(" & pdPrice & ")"
        Else
            sItemName = psItemName
        End If

        ' An aggregate without GROUP BY yields exactly one row, so the fields below are read
        ' without an EOF check.
        bmADODB.vSQL = "Select Sum(Qty) as SumQty, Sum(Amt) as SumAmt"
        bmADODB.vSQL = bmADODB.vSQL & " From OrderI "
        bmADODB.vSQL = bmADODB.vSQL & " Where OPDate = " & FitsDB.goFC.QuotDate(psOPDate)
        bmADODB.vSQL = bmADODB.vSQL & "   And ItemName = " & bmBase.QuotStr(psItemName, False)

        ' not ( Qty > 0 and Amt = 0 )
        bmADODB.vSQL = bmADODB.vSQL & "   And not ( Qty > 0 and Amt = 0 ) "


        If psOP = "Y" Then
            bmADODB.vSQL = bmADODB.vSQL & "  And Price = " & pdPrice
        End If

        rsReq = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        pdQty = ValFS(rsReq("SumQty"))
        pdAmt = ValFS(rsReq("SumAmt"))

        ' Prod 
        bmADODB.vSQL = "Select (SaleQty * Price ) as SumAmt, SaleQty as SumQty  "
        bmADODB.vSQL = bmADODB.vSQL & " From ProdRPT "
        bmADODB.vSQL = bmADODB.vSQL & " Where ProdDate = " & FitsDB.goFC.QuotDate(psOPDate)
        bmADODB.vSQL = bmADODB.vSQL & "   And ItemName = " & bmBase.QuotStr(sItemName, False)


        rsReq = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        ' With no production row for that name and date, both production outputs are zero rather
        ' than an error.
        If rsReq.EOF Then
            pdProdQty = 0
            pdProdAmt = 0
        Else
            pdProdQty = ValFS(rsReq("SumQty"))
            pdProdAmt = ValFS(rsReq("SumAmt"))
        End If

        CalcItem = True
        Exit Function
' If an error hits after the first query, the order outputs may already be set while the function
' still returns False.
ErrorHand:
        ErrorProc("CalcItem")
    End Function

    ' ==============================
    ' Function: 自動更新電腦日
    ' Return: Boolean
    Public Function AutoUpdOPDate(ByVal pvOPDate As String, ByVal pvSysDate As String, ByRef pvErrMsg As String) As Boolean
        ' Runs a chain of guards, and each one that fails sets pvErrMsg and returns False. Only
        ' when all of them pass is the OPDATE parameter overwritten with pvSysDate.
        Dim rsReq As FitsRS
        Dim vMsg As String
        Dim vParam As String
        Dim vNoUpdOPDate As String

        On Error GoTo ErrorHand
        AutoUpdOPDate = False
        vMsg = ""

        vNoUpdOPDate = ""
        'R-49623
        If GetParamValue("NoUpdOPDate", vNoUpdOPDate, Nothing) = False Then
            vNoUpdOPDate = ""
        Else
            vNoUpdOPDate = UCase(vNoUpdOPDate)
        End If
        ' This exit returns False with a message, so callers treat it like any other refusal.
        If vNoUpdOPDate = "Y" Then
            pvErrMsg = _T("參數NoUpdOPDate設Y, 不調整營業日:", "") & pvOPDate
            Exit Function
        End If

        ' Any order header with no OPDate yet means unsettled data, and that blocks the change.
        bmADODB.vSQL = "SELECT OrderPID FROM ORDERH"
        bmADODB.vSQL = bmADODB.vSQL & " WHERE OPDate is NULL "
        rsReq = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        If rsReq.EOF = False Then
            pvErrMsg = _T("營業日有問題, 還有資料未結算, 無法自動更新營業日期", "")
            Exit Function
        End If

        ' 1.檢查營業日有資料--> 不成立

        bmADODB.vSQL = "SELECT OrderPID FROM ORDERH"
        ' The operating date can only be moved while no orders carry the current date.
        bmADODB.vSQL = bmADODB.vSQL & " WHERE OPDate = " & FitsDB.goFC.QuotDate(pvOPDate)
        rsReq = FitsDB.goFC.Execute(bmADODB.vSQL, 0)
        ' Rec15447 update Question 
        If rsReq.EOF = False Then
            vMsg = _T("電腦日期為:", "") & pvSysDate
            vMsg = vMsg & vbCrLf & _T("系統營業日:", "") & pvOPDate
            vMsg = vMsg & vbCrLf & _T("營業日期有資料, 無法自動更新營業日期", "")
            pvErrMsg = vMsg
            Exit Function
        End If

        ' 2.update SysDate 

        bmADODB.vSQL = "UPDATE xxPARAM "
        ' The new date is stored as the text passed in, with the current user in Remark.
        bmADODB.vSQL = bmADODB.vSQL & " SET ParamValue = " & bmBase.QuotStr(pvSysDate, False)
        bmADODB.vSQL = bmADODB.vSQL & " , Remark = " & bmBase.QuotStr(gUserID, False)
        bmADODB.vSQL = bmADODB.vSQL & " , UpdDate = " & bmBase.gGetDate

        bmADODB.vSQL = bmADODB.vSQL & " WHERE ParamID = 'OPDATE' "

        FitsDB.goFC.Execute(bmADODB.vSQL, bmADODB.vRecAffected)
        ' The UPDATE cannot insert a row. If no OPDATE row exists, zero rows change and this
        ' reports failure.
        If bmADODB.vRecAffected < 1 Then
            pvErrMsg = _T("寫入系統參數失敗, 無法自動更新營業日期", "")
            Exit Function
        End If

        AutoUpdOPDate = True
        Exit Function
ErrorHand:
        ErrorProc("bmBK3_AutoUpdOPDate")
    End Function

    ' Function: 清除結算後資料Procedure
    Public Sub ClearOrderByDays(ByVal piKeeyDays As Integer)
        ' The cutoff is today minus piKeeyDays, and each table is filtered on its own date column
        ' with a strict "<". With 30, a row dated 31 days ago is deleted and one dated exactly 30
        ' days ago is kept; with 0, everything before today goes. The deletes run one by one with
        ' no transaction here, so an error part way leaves the earlier tables already purged.
        Dim dDate As Date
        Dim sMsg As String
        Dim vSQL As String
        Dim sEndDate As String

        On Error GoTo ErrorHand

        ' Get End Date
        dDate = DateAdd("d", piKeeyDays * -1, Today)
        ' The cutoff is formatted with gCalendar first, and that string is then quoted as a date
        ' for every DELETE.
        sEndDate = FormatFS(dDate, gCalendar)
        vSQL = "Delete FROM ORDERH"
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("點單記錄檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)
        'Detail
        vSQL = "Delete FROM ORDERI"
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("點單明細檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)
        'Check
        vSQL = "Delete FROM OCHECK"
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("帳單檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)
        ' The INVOICE and InvE row counts are not written by WriteLog.
        vSQL = "Delete FROM INVOICE  "
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)

        ' InvE is purged only if the table exists, and it is filtered on FileDate.
        If FitsDB.goFC.TableExists("InvE") Then
            vSQL = "DELETE FROM INVE "
            vSQL = vSQL & " WHERE FileDate  < " & FitsDB.goFC.QuotDate(sEndDate)
            FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        End If

        ' 會計
        vSQL = "Delete FROM M_CHECK"
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("月結檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        vSQL = "Delete FROM M_SLIP"
        vSQL = vSQL & " WHERE SlipDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("收支檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        vSQL = "Delete FROM MATRPT "
        vSQL = vSQL & " WHERE SCDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("MATRPT檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        vSQL = "Delete FROM MATORDER "
        vSQL = vSQL & " WHERE OrderDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("MATORDER檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)


        vSQL = "Delete FROM MATIO "
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("MATIO檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        ' 製作統計資料處理
        vSQL = "Delete FROM PRODRPT "
        vSQL = vSQL & " WHERE ProdDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("PRODRPT檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        vSQL = "Delete FROM PRODH "
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("PRODH檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        vSQL = "Delete FROM PRODI "
        vSQL = vSQL & " WHERE OPDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("PRODI檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        ' R11722
        vSQL = "Delete FROM PO_H "
        vSQL = vSQL & " WHERE ShipDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("PO_H檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)
        vSQL = "Delete FROM PO_I "
        vSQL = vSQL & " WHERE ShipDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("PO_I檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)

        ' 清除作業日誌檔檔案 
        vSQL = "DELETE FROM xxAPLog"
        vSQL = vSQL & " WHERE FileDate < " & FitsDB.goFC.QuotDate(sEndDate)
        FitsDB.goFC.Execute(vSQL, bmADODB.vRecAffected)
        sMsg = _T("作業記錄檔清除資料筆數:", "") & bmADODB.vRecAffected
        WriteLog(sMsg)


        ' The per-table counts go to WriteLog, while this summary goes to WriteAPLog under the
        ' executable's name.
        sMsg = _T("作業完成, 清除資料日期:", "") & sEndDate
        WriteAPLog(App.EXEName, "清檔作業", sMsg, Nothing)

        Exit Sub
ErrorHand:
        ErrorProc("ClearOrderByDays")
    End Sub

    ' 更新發票號碼檔
    Public Function ChangeNextInvNo() As Boolean
        ' Sets the invoice range from the last number and folder kept in application settings. It
        ' then runs "InvPost GetNext year,term" for the term of gOPDate. Success depends only on
        ' InvNoBENext.txt existing in that folder after the wait.
        Dim sDir As String
        Dim sPrg As String
        Dim sNext As String
        Dim sYear As String
        Dim sTerm As String
        Dim sLastInvNo As String

        On Error GoTo ErrorHand
        ChangeNextInvNo = False

        sLastInvNo = GetSetting("BK3", "IP", "LastInvNo")
        ' GetSetting returns "" for a missing key, which would make the file path below
        ' "\InvNoBENext.txt".
        sDir = GetSetting("BK3", "IP", "InvE_Dir")
        If Not SetInvNoBE(sDir, sLastInvNo) Then
            Exit Function
        End If

        sYear = ""
        sTerm = ""
        If Not getInvYearTerm(gOPDate, sYear, sTerm) Then
            Exit Function
        End If

        sNext = sDir & "\InvNoBENext.txt"
        sPrg = "InvPost GetNext " & sYear & "," & sTerm
        ' This call blocks, with 15 passed as the limit to ShellAndWait, so the file check below
        ' runs only after the wait.
        ShellAndWait(sPrg, vbHide, 15)
        ' A file left from an earlier run also satisfies this check.
        If Not FileExists(sNext) Then
            My.Forms.frmMsg.ShowMsg(_T("取下一批號碼錯誤, 檔案找不到:" & sNext, ""), "", False)
            Exit Function
        End If

        ChangeNextInvNo = True
        Exit Function
ErrorHand:
        ErrorProc("ChangeNextInvNo")
    End Function

    ''' <summary>
    ''' Returns True only when InvNoBENext.txt is already in the configured folder. Otherwise it
    ''' starts InvPost GetNext without waiting and returns False, so a later call can find the file.
    ''' It also returns False if the year and term cannot be worked out from gOPDate.
    ''' </summary>
    Public Function CheckInvNOBENext() As Boolean
        Dim sDir As String
        Dim sNext As String
        Dim sPrg As String

        Dim sYear As String
        Dim sTerm As String

        On Error GoTo ErrorHand
        CheckInvNOBENext = False

        sDir = GetSetting("BK3", "IP", "InvE_Dir")
        sYear = ""
        sTerm = ""
        If Not getInvYearTerm(gOPDate, sYear, sTerm) Then
            Exit Function
        End If

        sNext = sDir & "\InvNoBENext.txt"
        If FileExists(sNext) Then
            CheckInvNOBENext = True
        Else
            sPrg = "InvPost GetNext " & sYear & "," & sTerm
            StartProg(sPrg, "", vbHide)
        End If

        Exit Function
ErrorHand:
        ErrorProc("CheckInvNOBENext")
    End Function
	
    ' R22395 check AuthKey
    Public Function ChkAuthKey() As Boolean
        On Error GoTo ErrorHand
        ChkAuthKey = False
        ChkAuthKey = True
        Exit Function
ErrorHand:
        ErrorProc("ChkAuthKey")
    End Function

    ''' <summary>
    ''' Maps a BK-style program ID to the AP scheme. For example, "VIP101" becomes "APV101",
    ''' "BHQ0601" becomes "AP601", "ID0101" becomes "APS01", "BK0101" becomes "AP101" and "BKPO"
    ''' becomes "AP402". Replace acts on every occurrence, not just the prefix, and an ID such as
    ''' "BHQ1xx" or "ID02xx" passes through unchanged. On error the result is "", since it is set
    ''' before the handler is armed.
    ''' </summary>
    Public Function getAP7ProgID(ByVal psProgID As String) As String
        Dim sProgID As String

        getAP7ProgID = ""
        On Error GoTo ErrorHand

        Select Case LeftFS(psProgID, 3)
            Case "VIP"
                sProgID = Replace(psProgID, "VIP", "APV")
            Case "BHQ"
                sProgID = Replace(psProgID, "BHQ0", "AP")
            Case "ID0"
                sProgID = Replace(psProgID, "ID01", "APS")
            Case Else
                Select Case psProgID
                    Case "BKPO"
                        sProgID = "AP402"
                    Case "BKSendBHQ"
                        sProgID = "APSendHQ"
                    ' These IDs stay as they are, although getBKProgID maps "AP216" to "BK0216". A
                    ' round trip therefore does not hold for every ID.
                    Case "BK0216", "BK0003", "BK0214"
                        sProgID = psProgID
                    Case "BKSQLbackup"
                        sProgID = psProgID
                    Case Else
                        If LeftFS(psProgID, 3) = "BK0" Then
                            sProgID = Replace(psProgID, "BK0", "AP")
                        Else
                            sProgID = psProgID
                        End If
                End Select
        End Select

        getAP7ProgID = sProgID
        Exit Function
ErrorHand:
        ErrorProc("getAP7ProgID")
    End Function

    ''' <summary>
    ''' Reverse lookup from the AP scheme to BK IDs. The input is matched case-insensitively, but
    ''' only the listed IDs are translated. For example, "ap101" gives "BK0101", while "AP107" is
    ''' returned as given even though getAP7ProgID("BK0107") gives "AP107".
    ''' </summary>
    Public Function getBKProgID(ByVal psProgID As String) As String
        On Error GoTo ErrorHand
        getBKProgID = ""

        Select Case UCase(psProgID)
            Case "AP101"
                getBKProgID = "BK0101"
            Case "AP102"
                getBKProgID = "BK0102"
            Case "AP103"
                getBKProgID = "BK0103"
            Case "AP104"
                getBKProgID = "BK0104"
            Case "AP105"
                getBKProgID = "BK0105"
            Case "AP201"
                getBKProgID = "BK0201"
            Case "AP208"
                getBKProgID = "BK0208"
            Case "AP209"
                getBKProgID = "BK0209"
            Case "AP220"
                getBKProgID = "BK0220"
            Case "APSENDHQ"
                getBKProgID = "BKSendBHQ"

            Case "AP213"
                getBKProgID = "BK0213"
            Case "AP301"
                getBKProgID = "BK0301"
            Case "AP302"
                getBKProgID = "BK0302"
            Case "AP303"
                getBKProgID = "BK0303"
            Case "AP306"
                getBKProgID = "BK0306"
            Case "AP309"
                getBKProgID = "BK0309"
            Case "AP401"
                getBKProgID = "BK0401"
            Case "AP402"
                getBKProgID = "BKPO"
            Case "AP403"
                getBKProgID = "BK0403"
            Case "APS01"
                getBKProgID = "ID0101"
            Case "APS03"
                getBKProgID = "ID0103"
            Case "APS04"
                getBKProgID = "ID0104"
            Case "AP011"
                getBKProgID = "BK0011"
            Case "AP012"
                getBKProgID = "BK0012"

            Case "AP215"
                getBKProgID = "BK0215"
            Case "AP216"
                getBKProgID = "BK0216"
            Case "AP217"
                getBKProgID = "BK0217"

            Case "AP110"
                getBKProgID = "BK0110"
            Case "AP111"
                getBKProgID = "BK0111"
            Case "AP002"
                getBKProgID = "BK0002"
            Case "APV101"
                'R34234 SP清單 APV->BKV
                getBKProgID = "VIP101"
            Case "APV201"
                getBKProgID = "VIP201"

            Case "AP601"
                getBKProgID = "BHQ0601"
            Case "AP611"
                getBKProgID = "BHQ0611"

            ' Unmatched IDs are returned with their original casing, not the upper-cased form used
            ' for matching.
            Case Else
                getBKProgID = psProgID
        End Select
        Exit Function
' Errors here go to ErrorSave instead of ErrorProc, and the result stays "".
ErrorHand:
        ErrorSave("getBKProgID", "")
    End Function

End Module
