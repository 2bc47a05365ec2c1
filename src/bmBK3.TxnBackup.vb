' DailyTXNbackup exports one business day's data from a fixed series of tables into a single text
' file, passing one shared StreamWriter to SaveDDTable for every table that returned rows. Each
' section of the file has three parts: a name line, a comma-separated column-name line, and one
' line per row with values formatted as SQL-style literals. DBTableExists guards the tables that
' may be absent by running a query that matches no rows. vSQL is not local to these functions, so
' each query must be fully rebuilt after any DBTableExists call, as the code does. The writer is
' opened once and closed only in DailyTXNbackup's exit path.
Option Strict Off
Option Explicit On

Partial Module bmBK3

    ''' <summary>
    ''' Returns True only if execution reaches the end. Before the On Error Resume Next switch, any
    ''' error jumps to ErrorHandler, which leaves False and a partial file. After the switch, errors
    ''' are swallowed and the export continues to the end.
    ''' </summary>
    Public Function DailyTXNbackup(ByVal pvOPDate As String, ByVal pvTxnFile As String) As Boolean
        On Error GoTo ErrorHandler
        DailyTXNbackup = False
        Dim tRS As FitsRS
        Dim vActionID As String
        ' Opening with append set to False replaces any existing file at pvTxnFile. If the
        ' constructor fails, pSW stays Nothing; the Close in ExitHandler then runs under Resume
        ' Next, so no second error is raised.
        Dim pSW As New System.IO.StreamWriter(pvTxnFile, False, System.Text.Encoding.Default)
        Dim vTblName

        '開始逐一加入各DB相關
        '***
        vTblName = "TABLECSV_M_CHECK"
        ' StoreID and OPDate are added as constant literal columns, so every exported row carries
        ' the store and business day even though M_CHECK itself is only filtered by OPDate.
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate, False) & " as OPDate, "
        vSQL = vSQL & " UserID, CustTotal, "

        vSQL = vSQL & " OrderAmt, Service, Tax, Discount, "
        vSQL = vSQL & " CheckAmt, CashAmt, CardAmt, SignAmt, "
        vSQL = vSQL & " PPayAmt, OtherAmt, POSID, Remark,"
        vSQL = vSQL & " FileDate, UpdDate "
        vSQL = vSQL & " From M_CHECK"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        tRS = goFC.Execute(vSQL, 0)
        ' Empty results produce no section at all, because SaveDDTable writes the name line before
        ' it checks EOF; this guard is what keeps empty tables out of the file.
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_OCHECK"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate, False) & " as OPDate, "
        vSQL = vSQL & " CheckDate, ShiftID,"
        vSQL = vSQL & " ShiftName, CheckNo, BillTime, OrderAmt,"
        vSQL = vSQL & " Service, Discount, Tax, CheckAmt,"
        vSQL = vSQL & " CashAmt, PayType, PayAmt1, PayAmt2, PayAmt3, PayAmt4, "
        vSQL = vSQL & " CustNo, VIPNo, CustTotal, "
        vSQL = vSQL & " CustCount01, CustCount02, CustCount03, CustCount04, "
        vSQL = vSQL & " ServID, UserID, POSID, DeductAmt, "
        vSQL = vSQL & " DelMark , Remark, FileDate, UpdDate "
        vSQL = vSQL & " From OCHECK"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        ' OCHECK is ordered by CheckNo, while most later tables use RNo. M_CHECK and VCardLog have
        ' no ORDER BY, so their row order is whatever the database returns.
        vSQL = vSQL & " ORDER BY CheckNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_ORDERH"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate, False) & " as OPDate, "

        vSQL = vSQL & " OrderPID, OrderDate, AreaNo, TblNo,"
        vSQL = vSQL & " TblName, TblSeq, OrderAmt, CheckNo,"
        vSQL = vSQL & " BillTime, CustTotal,"
        vSQL = vSQL & " CustCount01, CustCount02, CustCount03, CustCount04,"
        vSQL = vSQL & " ServID, UserID, Remark, POSID, "
        vSQL = vSQL & " FileDate, UpdDate "
        vSQL = vSQL & " From ORDERH"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_ORDERI"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate, False) & " as OPDate, "
        vSQL = vSQL & " OrderDate, OrderPID, OrderTime,"
        vSQL = vSQL & " TblName, TblSeq, TypeNo,"
        vSQL = vSQL & " ListNo, ItemName, ItemType, Price,"
        vSQL = vSQL & " Qty, Amt, PriceType, PriceCap,"
        vSQL = vSQL & " KPort, POSID, DelMark, KPMark,"
        vSQL = vSQL & " Remark, RefCheckNo, OrderUserID, ItemCode, "
        vSQL = vSQL & " KSMark, ServType, RefKPType, "
        vSQL = vSQL & " FileDate, UpdDate"
        vSQL = vSQL & " From ORDERI"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_INVOICE"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & QuotStr(pvOPDate, False) & " as OPDate, "
        vSQL = vSQL & " CheckNo, InvMonth, InvDate, InvType, "
        vSQL = vSQL & " InvNo, BNo, SCharge, "
        vSQL = vSQL & " InvAmt, DelMark, UserID, POSID,"
        vSQL = vSQL & " Remark, CardType, FileDate, UpdDate"
        vSQL = vSQL & " From INVOICE"
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_MATRPT" '單頭
        ' From here through PRODI, OPDate is not added as a constant. Each table is filtered on
        ' its own date column instead (SCDate, OrderDate, SlipDate, PRODDate or OPDate).
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & " SCDate, SCFlag, MatName, "
        vSQL = vSQL & " BBDate, BBQty, InQty, SInQty, SOutQty, ScrapQty,"
        vSQL = vSQL & " SaleQty, SCQty, Remark, AdjustQty, SOQty, "
        vSQL = vSQL & " FileDate, UpdDate"
        vSQL = vSQL & " FROM MATRPT"
        vSQL = vSQL & " WHERE SCDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_MATORDER"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & " OrderDate, OrderNo, MatName, "
        vSQL = vSQL & " Qty, Remark, FileDate,"
        vSQL = vSQL & " UpdDate"
        vSQL = vSQL & " FROM MATORDER"
        vSQL = vSQL & " WHERE OrderDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        vTblName = "TABLECSV_M_SLIP"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & " SlipDate, SlipType, SlipNo, "
        vSQL = vSQL & " SlipItem, SlipCode, Amt, UserID, "
        vSQL = vSQL & " UPdUserID, Remark, FileDate, UpdDate "
        vSQL = vSQL & " From M_SLIP "
        vSQL = vSQL & " WHERE SlipDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo "
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_PRODRPT"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & " ProdDate, ItemName, BBQty, Qty, "
        vSQL = vSQL & " InQty, OutQty, TQty, ODQty, "
        vSQL = vSQL & " GQty, SaleQty, PCQty, PCAmt, Remark, AdjustQty,"
        vSQL = vSQL & " Price, SaleAmt, FileDate, UpdDate"
        vSQL = vSQL & " FROM PRODRPT "
        vSQL = vSQL & " WHERE PRODDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_MATIO"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & " OPDate, MatIONo, MatNo, "
        vSQL = vSQL & " MatType,MatUnit,MatPrice, MatName, InQty, SInQty, SOutQty, "
        vSQL = vSQL & " ScrapQty, Remark, FileDate, UpdDate "
        vSQL = vSQL & " FROM MATIO "
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        vTblName = "TABLECSV_PRODI"
        vSQL = "SELECT "
        vSQL = vSQL & QuotStr(gStoreID, False) & " as StoreID, "
        vSQL = vSQL & " OPDate, ProdID, ProdTime, "
        vSQL = vSQL & "   ListNo, ItemName, TypeNo, ItemCode,"
        vSQL = vSQL & "   ItemType, Price, Qty, Amt, "
        vSQL = vSQL & "   PriceType, PriceCap, Remark, POSID,"
        vSQL = vSQL & "   FileDate, UpdDate "
        vSQL = vSQL & " FROM PRODI "
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '* VCardLog
        vTblName = "TABLECSV_VCardLog"
        ' RNo is selected first here, and SaveDDTable drops a leading RNO column, so the exported
        ' VCardLog section starts at TxnDept. No StoreID column is added for this table.
        vSQL = "Select RNo , TxnDept , TxnType , CardNo , "
        vSQL = vSQL & "TxnDate , TxnAmt , TxnPoint , RefCheckNo , "
        vSQL = vSQL & "POSID , UserID , Remark , FileDate "
        vSQL = vSQL & "From VCardLog "
        vSQL = vSQL & " WHERE TxnDate = " & goFC.QuotDate(pvOPDate)
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If


        '* TK_H X
        On Error Resume Next

        ' From here on, errors no longer abort the export; the TK and UCardLog sections also
        ' require Err.Number = 0. Err is not cleared between sections, so once any statement
        ' fails, every later section that tests Err.Number is skipped. If Execute fails, tRS keeps
        ' the previous recordset.
        vTblName = "TABLECSV_TK_H_X"
        vSQL = "Select CSNO ,TKBatch, TKType, StoreID , "
        vSQL = vSQL & "TKDateS, TKValidDate, FileDate, UpdDate "
        vSQL = vSQL & "From TK_H "
        ' Only TK_H rows whose TKValidDate is the business day, whose StoreID is this store and
        ' whose Remark is 'X' go into this reduced-column section. A separate full section
        ' follows, keyed on TKDateS.
        vSQL = vSQL & " WHERE TKValidDate = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID, False)
        vSQL = vSQL & "   and Remark = 'X' "
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF And Err.Number = 0 Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '* TK_H
        vTblName = "TABLECSV_TK_H"
        vSQL = "Select CSNO ,TKBatch, TKType, TKDscp, TKNoB, TKNoE, TKDateS, StoreID , "
        vSQL = vSQL & "TKValidDate,TKCount, TKPrice, TKAmt, TKCust, "
        vSQL = vSQL & "TEL1 ,TEL2, Mobile, Zip, ADDR1,ADDR2 , Remark,"
        vSQL = vSQL & "FileDate, UpdDate "
        vSQL = vSQL & "From TK_H "
        vSQL = vSQL & " WHERE TKDateS = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID, False)
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF And Err.Number = 0 Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '* TK_I
        vTblName = "TABLECSV_TK_I"
        vSQL = "Select TKNo ,CSNO ,TKBatch, TKType,TKDateS, StoreID, "
        vSQL = vSQL & "TKDateU,UStoreID, TKPrice,CheckNo, DelMark,"
        vSQL = vSQL & "TKDateE, EStoreID,TKRemark "
        vSQL = vSQL & "From TK_I "
        ' A TK_I row is exported if it was started on the day at this store (TKDateS/StoreID) or
        ' used on the day at this store (TKDateU/UStoreID). A row meeting both conditions still
        ' appears once.
        vSQL = vSQL & " WHERE ( TKDateS = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID, False) & ")"
        vSQL = vSQL & "  or ( TKDateU = " & goFC.QuotDate(pvOPDate)
        vSQL = vSQL & "   and UStoreID = " & QuotStr(gStoreID, False) & ")"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF And Err.Number = 0 Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        '***
        If DBTableExists(goFC, "UCardLog2") = True Then
            ' This section runs only if the probe query succeeds. StoreID and OPDate come from the
            ' table's own columns here, not from constants.
            vTblName = "TABLECSV_UCardLog2"
            vSQL = " SELECT StoreID, OPDate, TxnType,"
            vSQL = vSQL & " CardID, DeviceID, TxnSeq, TxnAmt,"
            vSQL = vSQL & " BalanceAmt, TxnDateTime, RefNo, LogData,"
            vSQL = vSQL & " POSID, UserID, Remark, FileDate, AddAmtLog"
            vSQL = vSQL & " From UCardLog2"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            tRS = goFC.Execute(vSQL, 0)
            If Not tRS.EOF And Err.Number = 0 Then
                Call SaveDDTable(vTblName, tRS, pSW)
            End If
        End If

        '***
        If DBTableExists(goFC, "UCardLog") = True Then
            vTblName = "TABLECSV_UCardLog"
            vSQL = " SELECT StoreID, OPDate, TxnType,"
            vSQL = vSQL & " CardID, DeviceID, TxnSeq, TxnAmt,"
            vSQL = vSQL & " BalanceAmt, TxnDateTime, RefNo, LogData,"
            vSQL = vSQL & " POSID, UserID, Remark, FileDate, AddAmtLog"
            vSQL = vSQL & " From UCardLog"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            tRS = goFC.Execute(vSQL, 0)
            If Not tRS.EOF And Err.Number = 0 Then
                Call SaveDDTable(vTblName, tRS, pSW)
            End If
        End If

        If DBTableExists(goFC, "VIPPointI") = True Then
            ' The store ID is emitted in a column aliased Remark, so the table's own Remark column
            ' is not exported. Like OSHIFT and xxAPLog, this section tests only EOF and not
            ' Err.Number.
            vTblName = "TABLECSV_VIPPointI"
            vSQL = "SELECT "
            vSQL = vSQL & " vipno, vipname, itemtype, "
            vSQL = vSQL & "   transdate, point, "
            vSQL = vSQL & QuotStr(gStoreID, False) & " as Remark, "
            vSQL = vSQL & "   FileDate, UpdDate "
            vSQL = vSQL & " FROM VIPPointI "
            vSQL = vSQL & " WHERE TransDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            tRS = goFC.Execute(vSQL, 0)
            If Not tRS.EOF Then
                Call SaveDDTable(vTblName, tRS, pSW)
            End If
        End If

        '*****************************
        If DBTableExists(goFC, "OSHIFT") = True Then
            ' OSHIFT is exported only when the probe succeeds; it takes StoreID from the table
            ' rather than from gStoreID.
            vTblName = "TABLECSV_OSHIFT"
            vSQL = "SELECT "
            vSQL = vSQL & " StoreID, OPDate, ShiftID, ShiftName, "
            vSQL = vSQL & "   UserID, TimeB, TimeE, InvNoB,"
            vSQL = vSQL & "   InvNoE, U_CashAmt, U_CardAmt, U_CardTxnCount,"
            vSQL = vSQL & "   U_T100, U_T200, U_T210, U_S01,"
            vSQL = vSQL & "   U_S02, U_S03, U_F100, U_F50,"
            vSQL = vSQL & "   U_AddCashAmt, U_AddCardAmt, U_AddCount, U_TxnAmt,"
            vSQL = vSQL & "   U_TxnCount, InvAmt, InvCount, InvDelCount,"
            vSQL = vSQL & "   UCardAmt, CheckAmt, CashAmt, PayAmt1,"
            vSQL = vSQL & "   PayAmt2, PayAmt3, PayAmt4, T100,"
            vSQL = vSQL & "   T200, T210, S01, S02,"
            vSQL = vSQL & "   S03, F100, F50, ShiftCash,"
            vSQL = vSQL & "   ExpCash, SendCash, Reward, InvItemQty,"
            vSQL = vSQL & "   InvDelItemQty, CustTotal, CustPrice, PayType2Count,"
            vSQL = vSQL & "   ServiceCount, ServiceAmt, Discount, DiscountAmt,"
            vSQL = vSQL & "   SaveAnt, PayType1Count, TAX, InvDelAmt,"
            vSQL = vSQL & "   POSID, Remark, "
            vSQL = vSQL & "   FileDate, UpdDate"
            vSQL = vSQL & " From OSHIFT"
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(pvOPDate)
            vSQL = vSQL & " ORDER BY RNo"
            tRS = goFC.Execute(vSQL, 0)
            If Not tRS.EOF Then
                Call SaveDDTable(vTblName, tRS, pSW)
            End If
        End If

        '* xxAPLog
        vActionID = FormatFS(pvOPDate, "yyyyMMDD")
        ' xxAPLog has no date filter. Rows are matched on ActionID equal to pvOPDate formatted by
        ' FormatFS with the pattern "yyyyMMDD". That string must therefore match how ActionID
        ' values were written.
        vTblName = "TABLECSV_xxAPLog"
        vSQL = "SELECT "
        vSQL = vSQL & "  UserID, LoginWS, ProgID, "
        vSQL = vSQL & "  ActionID, LogMsg, Remark, "
        vSQL = vSQL & "   FileDate "
        vSQL = vSQL & " FROM xxAPLog "
        vSQL = vSQL & " WHERE ActionID = " & QuotStr(vActionID, False)
        vSQL = vSQL & " ORDER BY RNo"
        tRS = goFC.Execute(vSQL, 0)
        If Not tRS.EOF Then
            Call SaveDDTable(vTblName, tRS, pSW)
        End If

        ' Reached after the Resume Next switch even if later sections failed, so True means no
        ' error occurred before that point.
        DailyTXNbackup = True
ExitHandler:
        On Error Resume Next
        ' Close flushes buffered text to disk and runs on both the success and error paths.
        pSW.Close()
        Exit Function
ErrorHandler:
        ' Logs under this routine's name, then Resume clears the error state and routes through
        ' ExitHandler so the file is still closed.
        ErrorProc("bmBK3_DailyTXNbackup")
        Resume ExitHandler
    End Function
    '***************************************************************
    Public Function DBTableExists(ByVal pCnt As FitsConnection, ByVal pvTableName As String) As Boolean
        ' Probes for a table by running a count over it with an always-false filter. Returns False
        ' for a missing connection, a closed connection, a Nothing recordset or any error raised
        ' by Execute, which is logged through ErrorSave. pvTableName is concatenated into the SQL
        ' as is.
        On Error GoTo ErrorHandler
        DBTableExists = False
        Dim tRS As FitsRS

        ' Both guards return False before building any SQL, so an absent or closed connection
        ' reads as "table not there".
        If pCnt Is Nothing Then
            Exit Function
        End If


        If pCnt.IsOpen = False Then
            Exit Function
        End If

        ' An aggregate with no GROUP BY yields one row even when the WHERE clause matches nothing.
        ' So for an existing table this returns a single count of 0 without scanning data. This
        ' overwrites the shared vSQL.
        vSQL = "Select count(*) from " & pvTableName
        vSQL = vSQL & " Where 1 <> 1 "
        tRS = pCnt.Execute(vSQL, 0)
        If tRS Is Nothing Then
            Exit Function
        End If

        DBTableExists = True
ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorSave("fdBK3_DBTableExists", "")
        Resume ExitHandler
    End Function
    '***************************************************************
    Public Function SaveDDTable(ByVal psFileHeader As String, ByVal pRST As FitsRS, ByVal psw As System.IO.StreamWriter) As Boolean
        ' Writes psFileHeader, then the column names, then one formatted line per row, advancing
        ' pRST to EOF. Returns True only after all rows are written. An empty recordset leaves
        ' just the name line and returns False; DailyTXNbackup ignores the return value.
        On Error GoTo ErrorHandler
        SaveDDTable = False
        Dim pFN As String
        Dim tCnt As Integer
        Dim n As Integer
        Dim tStr As String
        Dim fldDataType As FitsDataType
        Dim strRec As String
        Dim nRow As Integer

        ' The name line is written before the EOF check, so callers must test EOF first to avoid a
        ' bare name with no columns.
        psw.WriteLine(psFileHeader)

        If pRST.EOF Then
            Exit Function
        End If

        nRow = 0
        tCnt = 0
        strRec = ""

        ' Only field 0 is checked. If it is named RNO in any case, n = 1 and that column is
        ' dropped from both the header and every row. For example, VCardLog's fields RNo, TxnDept,
        ' … export as TxnDept, ….
        If UCase(pRST.FieldName(0)) = "RNO" Then
            n = 1
        Else
            n = 0
        End If
        ' Column names are joined with commas, unquoted; the first column starts a fresh string so
        ' no leading comma appears.
        For tCnt = n To pRST.FieldCount - 1
            If tCnt = n Then
                strRec = pRST.FieldName(tCnt) & ""
            Else
                strRec = strRec & "," & pRST.FieldName(tCnt) & ""
            End If
        Next
        psw.WriteLine(strRec)

        Do While pRST.EOF = False
            nRow = nRow + 1
            For tCnt = n To pRST.FieldCount - 1
                ' Appending "" turns a null field into an empty string before type handling.
                tStr = pRST.Item(tCnt) & ""
                fldDataType = pRST.DataType(tCnt)
                pFN = pRST.FieldName(tCnt)
                ' Text is quoted through QuotStr, Numeric is normalised through ValFS, and
                ' DateTime is reformatted. Any other data type is written as its raw text,
                ' unquoted.
                Select Case fldDataType
                    Case FitsDataType.Text
                        tStr = QuotStr(tStr, False)
                    Case FitsDataType.Numeric
                        tStr = CStr(ValFS(tStr))
                    Case FitsDataType.DateTime
                        ' An empty date becomes a bare NULL, whereas an empty Text field becomes a
                        ' quoted empty literal.
                        If tStr = "" Then
                            tStr = "NULL"
                        Else
                            Select Case UCase(pFN)
                                Case "FILEDATE", "UPDDATE"
                                    ' Only FileDate and UpdDate keep the time. For these,
                                    ' gCalendar & " HH:mm:ss" is the format, while other date
                                    ' columns get gCalendar alone, which drops the time part.
                                    tStr = QuotStr(FormatFS(tStr, gCalendar & " HH:mm:ss"), False)
                                Case Else
                                    tStr = QuotStr(FormatFS(tStr, gCalendar), False)
                            End Select
                        End If
                End Select

                If tCnt = n Then
                    strRec = tStr & ""
                Else
                    strRec = strRec & "," & tStr & ""
                End If
            Next
            ' One physical line per record. Embedded commas or line breaks in text are left to
            ' QuotStr.
            psw.WriteLine(strRec)
            ' Without MoveNext the loop never reaches EOF. After the call, the recordset is left
            ' at EOF.
            pRST.MoveNext()
        Loop
        SaveDDTable = True

ExitHandler:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ' If an error occurs mid-table, rows already written stay in the stream and the function
        ' returns False. DailyTXNbackup then carries on with the next table, or jumps to its own
        ' handler if its error trapping is still active.
        ErrorProc("bmBK3_SaveDDTable")
        Resume ExitHandler
    End Function

End Module
