''' <summary>The day's backup and its load, menu/local/IDMENU exports, purchase-order files, held bill lines, purges.</summary>
Public Class BackupTests
    ''' <summary>
    ''' Seeds one day, 2026/12/15 at store S01, with a row in each transaction table, plus two rows
    ''' that belong to 2026/12/14 and must stay out of that day's backup and clear: the OCHECK check
    ''' C000 and the xxAPLog row with ActionID 20261214. The doubled quote in O''Neil and the
    ''' decimal amounts 299.5 and 25.5 let the output lines show how quotes and decimals are
    ''' written.
    ''' </summary>
    Private Const DaySQL As String =
        "INSERT INTO M_CHECK (StoreID, OPDate, UserID, CustTotal, OrderAmt, Service, Tax, Discount, CheckAmt, CashAmt, CardAmt, SignAmt, PPayAmt, OtherAmt, POSID, Remark, FileDate, UpdDate) VALUES ('S01', '2026/12/15', 'U1', 3, 300, 30, 0, 5, 325, 299.5, 25.5, 0, 0, 0, 'WS01', 'r', '2026/12/15 10:00:00', '2026/12/15 11:00:00');" &
        "INSERT INTO OCHECK (StoreID, OPDate, CheckDate, CheckNo, BillTime, CheckAmt, PayType, POSID) VALUES ('S01', '2026/12/15', '2026/12/15', 'C001', '12:30', 325, '1', 'WS01'), ('S01', '2026/12/14', '2026/12/14', 'C000', '23:10', 80, '1', 'WS01');" &
        "INSERT INTO M_SLIP (SlipDate, SlipType, SlipNo, SlipItem, SlipCode, Amt, UserID, UpdUserID, Remark, FileDate, UpdDate) VALUES ('2026/12/15', 'O', 'S1', '雜支', 'X', 120, 'U1', 'U2', 'O''Neil', '2026/12/15 10:00:00', '2026/12/15 10:05:00');" &
        "INSERT INTO VCardLog (TxnDept, TxnType, CardNo, TxnDate, TxnAmt, TxnPoint, RefCheckNo, POSID, UserID, Remark, FileDate) VALUES ('D', 'A', 'V1', '2026/12/15', 100, 1, 'C001', 'WS01', 'U1', '', '2026/12/15 10:00:00');" &
        "INSERT INTO UCardLog2 (StoreID, OPDate, TxnType, CardID, TxnAmt, FileDate) VALUES ('S01', '2026/12/15', 'P', 'U9', 50, '2026/12/15 12:00:00');" &
        "INSERT INTO xxAPLog (UserID, ActionID, LogMsg, FileDate) VALUES ('U1', '20261214', 'old', '2026/12/14 10:00:00')"

    ''' <summary>The rows of a table (RNo left out), fields joined by "|".</summary>
    Private Function Rows(ByVal psTable As String) As String
        ' Ordering by RNo makes the snapshot compare row order as well as content. Starting the
        ' field loop at 1 skips column 0. Each row ends in a line feed, so an empty table gives
        ' "", which the check after ClearTxnData relies on.
        Dim loRS As FitsRS = goFC.Execute("SELECT * FROM " & psTable & " ORDER BY RNo")
        Dim lsRows As String = ""
        Do While Not loRS.EOF
            For liField As Integer = 1 To loRS.FieldCount - 1
                lsRows &= loRS(liField) & "|"
            Next
            lsRows &= vbLf
            loRS.MoveNext()
        Loop
        Return lsRows
    End Function

    Private Function Sections(ByVal psFile As String) As String
        ' Keeps only the section marker lines, in file order, so one string shows which tables
        ' were written and in what sequence. The file is read with Encoding.Default, the same
        ' encoding the loaders and other readers here use.
        Return String.Join(" ", File.ReadAllLines(psFile, System.Text.Encoding.Default).Where(Function(s) s.StartsWith("TABLECSV")))
    End Function

    <Fact>
    Public Sub DailyTXNbackupWritesTheDaysSections()
        ' The extra TK_H row gives the ticket sections data. Dropping UCardLog makes the backup
        ' run against a missing table; the expected sections show that it writes no section for it
        ' and goes on with UCardLog2.
        Start.Run(psSQL:=DaySQL & ";INSERT INTO TK_H (CSNO, TKBatch, StoreID, TKDateS, TKValidDate, Remark) VALUES ('T1', 'B1', 'S01', '2026/12/15', '2026/12/15', 'X');DROP TABLE UCardLog")
        ' Adds a log row for the backed-up day; the file's last line must hold it as
        ' '20261215','day','Test', while the seeded 20261214 row stays out.
        WriteAPLog("AP201", "Test", "day")
        Dim lsFile As String = Path.Combine(Start.WorkDir, "DD20261215_S01.txt")
        Assert.True(DailyTXNbackup("2026/12/15", lsFile))
        Assert.Equal("TABLECSV_M_CHECK TABLECSV_OCHECK TABLECSV_M_SLIP TABLECSV_VCardLog TABLECSV_TK_H_X TABLECSV_TK_H TABLECSV_UCardLog2 TABLECSV_xxAPLog", Sections(lsFile))
        Dim lsLines() As String = File.ReadAllLines(lsFile)
        ' Index 2 is the first data row: index 0 is the section marker and index 1 is the header.
        ' Text is quoted, numbers are bare, and 299.5 keeps its decimals.
        Assert.Equal("'S01','2026/12/15','U1',3,300,30,0,5,325,299.5,25.5,0,0,0,'WS01','r','2026/12/15 10:00:00','2026/12/15 11:00:00'", lsLines(2))
        ' Exactly one of the two seeded OCHECK rows, 12:30 on 12/15 or 23:10 on 12/14, reaches the
        ' file.
        Assert.Equal(1, lsLines.Count(Function(s) s.Contains("'12:30'") Or s.Contains("'23:10'")))
        Assert.StartsWith("TxnDept,", lsLines(Array.IndexOf(lsLines, "TABLECSV_VCardLog") + 1))
        Assert.Contains("'20261215','day','Test'", lsLines.Last())
        Assert.False(DBTableExists(goFC, "UCardLog"))
        ' With Nothing in place of a connection, DBTableExists gives False even for a table that
        ' exists.
        Assert.False(DBTableExists(Nothing, "OCHECK"))

        ' a failure before the ticket sections: False, the sections before it stay
        Start.Sql("DROP TABLE MATIO")
        ' The file written by the first call held eight sections, and only three remain. So a
        ' failing backup rewrites the file from the start instead of appending, and it stops at
        ' the failing query.
        Assert.False(DailyTXNbackup("2026/12/15", lsFile))
        Assert.Equal("TABLECSV_M_CHECK TABLECSV_OCHECK TABLECSV_M_SLIP", Sections(lsFile))
        Assert.Contains("bmBK3_DailyTXNbackup Error", Start.LogText())
    End Sub

    <Fact>
    Public Sub BackupLoadedIntoTheClearedDayGivesBackItsRows()
        Start.Run(psSQL:=DaySQL)
        WriteAPLog("AP201", "Test", "day")
        ' OCHECK and UCardLog2 are seeded in part: their Null texts come back as '', so the second backup checks them
        Dim lsTables() As String = {"M_CHECK", "M_SLIP", "VCardLog", "xxAPLog"}
        ' These four tables are snapshotted because they come back exactly. OCHECK and UCardLog2
        ' are checked further down by comparing two backup files instead.
        Dim lsBefore() As String = lsTables.Select(Function(t) Rows(t)).ToArray()
        Dim lsFile As String = Path.Combine(Start.WorkDir, "DD20261215_S01.txt")
        Assert.True(DailyTXNbackup("2026/12/15", lsFile))

        Assert.True(ClearTxnData("2026/12/15"))
        ' UCardLog2 is empty too, so the clear reaches every per-day table seeded here, not only
        ' the ones in the snapshot.
        Assert.Equal("", Rows("M_CHECK") & Rows("M_SLIP") & Rows("VCardLog") & Rows("UCardLog2"))
        Assert.Equal("C000", Start.Scalar("SELECT group_concat(CheckNo) FROM OCHECK"))
        ' The log row WriteAPLog added for 12/15 is removed, and the 12/14 row is kept.
        Assert.Equal("20261214", Start.Scalar("SELECT group_concat(ActionID) FROM xxAPLog"))

        ' Starting at -1 makes it visible that the loader sets the count.
        Dim liCount As Integer = -1
        Assert.True(LoadBK3DDfile(lsFile, liCount))
        ' the count is that of the file's last section (xxAPLog): it starts again at each section
        Assert.Equal(1, liCount)
        Assert.Equal(lsBefore, lsTables.Select(Function(t) Rows(t)).ToArray())
        Dim lsAgain As String = Path.Combine(Start.WorkDir, "DD20261215_2.txt")
        Assert.True(DailyTXNbackup("2026/12/15", lsAgain))
        ' Byte-equal files show that OCHECK and UCardLog2 are reloaded in a form that backs up to
        ' the same text.
        Assert.Equal(File.ReadAllText(lsFile), File.ReadAllText(lsAgain))

        ' a section without rows, then the next one
        File.WriteAllLines(lsAgain, {"TABLECSV_VCardLog", "CardNo", "TABLECSV_M_CHECK", "StoreID,OPDate", "'S09','2026/12/16'"})
        Assert.True(LoadBK3DDfile(lsAgain, liCount))
        ' The VCardLog section holds only a header, yet the load goes on; its count of 1 is the
        ' single S09 row inserted by the following M_CHECK section.
        Assert.Equal("1|1", liCount & "|" & Start.Scalar("SELECT count(*) FROM M_CHECK WHERE StoreID = 'S09'"))
    End Sub

    <Fact>
    Public Sub ClearTxnDataRefusesANonDateAndKeepsOtherStoresTickets()
        ' The S02 rows test which store's data the clear removes. Dropping UCardLog2 makes the
        ' clear run against a missing table.
        Start.Run(psSQL:=DaySQL & ";INSERT INTO M_CHECK (StoreID, OPDate) VALUES ('S02', '2026/12/15');" &
                  "INSERT INTO TK_H (CSNO, StoreID, TKDateS) VALUES ('T1', 'S01', '2026/12/15'), ('T2', 'S02', '2026/12/15');" &
                  "INSERT INTO TK_I (TKNo, StoreID, TKDateS, UStoreID, TKDateU) VALUES ('K1', 'S02', '2026/12/14', 'S01', '2026/12/15'), ('K2', 'S02', '2026/12/15', 'S02', NULL);DROP TABLE UCardLog2")
        Assert.False(ClearTxnData("2026/13/45"))
        ' The rejected date deletes nothing: both M_CHECK rows are still there.
        Assert.Equal("2", Start.Scalar("SELECT count(*) FROM M_CHECK"))

        Assert.True(ClearTxnData("2026/12/15"))
        ' M_CHECK is cleared by date alone, so the S02 row goes as well.
        Assert.Equal("0", Start.Scalar("SELECT count(*) FROM M_CHECK"))
        ' Ticket headers are removed only for S01, so T2 of S02 remains.
        Assert.Equal("T2", Start.Scalar("SELECT group_concat(CSNO) FROM TK_H"))
        ' K1 was issued at S02 on 12/14 but used at S01 on 12/15, and it is deleted. K2 was issued
        ' on 12/15 but never used, and it stays. Tickets therefore go by their use store and use
        ' date.
        Assert.Equal("K2", Start.Scalar("SELECT group_concat(TKNo) FROM TK_I"))
        Assert.Equal("20261214", Start.Scalar("SELECT group_concat(ActionID) FROM xxAPLog"))
        Assert.Contains("TK_H del:1", Start.LogText())
    End Sub

    <Fact>
    Public Sub DailyMenuBackupWritesTheMasterSections()
        ' a MENUITEM without CtrlFlag and AvailTime takes the second query
        Start.Run(psSQL:="ALTER TABLE MENUITEM DROP COLUMN CtrlFlag;ALTER TABLE MENUITEM DROP COLUMN AvailTime;" &
                  "INSERT INTO MENUITEM (TypeNo, ItemNo, ItemName, Price1) VALUES (2, 1, '麵', 100);INSERT INTO SHIFT (ShiftID, ShiftName, TimeB, TimeE) VALUES ('1', '早班', '08:00', '15:59')")
        Dim lsFile As String = Path.Combine(Start.WorkDir, "MENU.txt")
        ' With TBLAREA empty the backup gives False and leaves no file behind.
        Assert.False(DailyMenuBackup("S01", lsFile))
        Assert.False(File.Exists(lsFile))

        Start.Sql("INSERT INTO TBLAREA (AreaNo, AreaName) VALUES (1, '大廳')")
        Assert.True(DailyMenuBackup("S01", lsFile))
        Assert.Equal("TABLECSV_TBLAREA TABLECSV_MENUITEM TABLECSV_SHIFT TABLECSV_xxCODETYPE TABLECSV_xxCODE TABLECSV_xxPARAM", Sections(lsFile))
        Dim lsLines() As String = File.ReadAllLines(lsFile)
        ' The MENUITEM header is that of the second query, without CtrlFlag and AvailTime. Null
        ' fields appear as nothing between commas, and text is quoted.
        Assert.Equal({"TABLECSV_TBLAREA", "AreaNo,AreaName,Remark", "1,'大廳',", "TABLECSV_MENUITEM",
                      "TypeNo,ItemNo,ItemName,ItemCode,ItemType,Price1,Price2,Price3,KPType,OpenCode,ImgFile,Remark", "2,1,'麵',,,100,,,,,,"}, lsLines.Take(6))
        Assert.Contains("'BakPath','備份路徑','BAK',", lsLines)

        ' neither MENUITEM query runs: False
        Start.Sql("DROP TABLE MENUITEM")
        Assert.False(DailyMenuBackup("S01", Path.Combine(Start.WorkDir, "MENU2.txt")))
    End Sub

    <Fact>
    Public Sub SaveLocalDataWritesOneFilePerTable()
        Start.Run(psSQL:="INSERT INTO TBLAREA (AreaNo, AreaName) VALUES (1, '大廳');INSERT INTO SHIFT (ShiftID, ShiftName, TimeB, TimeE) VALUES ('1', '早班', '08:00', '15:59')")
        Dim lsDir As String = Path.Combine(Start.WorkDir, "LOCAL")
        Dim lsErrMsg As String = ""
        Assert.True(SaveLocalData(lsDir, lsErrMsg))
        ' Each table becomes <table>.TXT. Ordinal sorting puts the upper-case names before the xx
        ' ones.
        Assert.Equal({"SHIFT.TXT", "TBLAREA.TXT", "xxCODE.TXT", "xxCODETYPE.TXT", "xxPARAM.TXT"}, Directory.GetFiles(lsDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        ' A header line, then one line per row; the Null Remark leaves the line ending in a comma.
        Assert.Equal({"ShiftID,ShiftName,TimeB,TimeE,Remark", "'1','早班','08:00','15:59',"}, File.ReadAllLines(Path.Combine(lsDir, "SHIFT.TXT")))
        Assert.Contains("SaveLocalData OK", Start.LogText())
    End Sub

    <Fact>
    Public Sub DailyIDMenuBackupWritesOneFilePerIDTable()
        ' Setting a date column shows how dates are written.
        Start.Run(psSQL:="UPDATE ID_USER SET PwdUpdDate = '2026/12/01' WHERE UserID = 'ADMIN'")
        Dim lsDir As String = Path.Combine(Start.WorkDir, "IDBAK")
        Assert.True(DailyIDMenuBackup(lsDir))
        Assert.Equal({"ID_APSYS.TXT", "ID_GRP.TXT", "ID_PROG.TXT", "ID_RIGHT.TXT", "ID_USER.TXT", "xxCODE.TXT", "xxCODETYPE.TXT", "xxPARAM.TXT"},
                     Directory.GetFiles(lsDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        ' Dates are written as #yyyy/MM/dd HH:mm:ss#, an empty password as '' and a Null as
        ' nothing.
        Assert.Equal({"GrpID,UserID,UserName,UserPwd,LoginWS,PwdUpdDate,FreezeDate,Remark", "'ADMIN','ADMIN','admin','',,#2026/12/01 00:00:00#,,", "'GUEST','GUEST','guest','',,,,"},
                     File.ReadAllLines(Path.Combine(lsDir, "ID_USER.TXT")))

        ' a table's file cannot be written: False, and the failure logged
        File.Delete(Path.Combine(lsDir, "ID_USER.TXT"))
        ' A folder under the file's name makes the write of that table fail.
        Directory.CreateDirectory(Path.Combine(lsDir, "ID_USER.TXT"))
        Assert.False(DailyIDMenuBackup(lsDir))
        Assert.Contains("ID_USER轉出錯誤", Start.Scalar("SELECT LogMsg FROM xxAPLog WHERE Remark = 'DailyIDMenuBackup'"))
        ' Emptying the log lets the next Scalar find the one new message.
        Start.Sql("DELETE FROM xxAPLog")

        ' With an empty connection string for the IDMENU database the backup stops before writing
        ' anything and logs Connect_IDMENU_Fail.
        gIDMENUCNTSTR = ""
        Assert.False(DailyIDMenuBackup(lsDir))
        Assert.Equal("Connect_IDMENU_Fail", Start.Scalar("SELECT LogMsg FROM xxAPLog WHERE Remark = 'DailyIDMenuBackup'"))
    End Sub

    <Fact>
    Public Sub PurchaseOrderFilesGoThereAndBack()
        Start.Run(psSQL:="INSERT INTO PO_H (SourceID, OrderType, OrderNo, OrderDate, CustName, Amt, ShipDate, ShipTime, StoreID, FileDate) VALUES ('S01', 'D', 'A1', '2026/12/14', 'O''Neil', 250.5, '2026/12/16', '12:00', 'S01', '2026/12/14 09:00:00');" &
                  "INSERT INTO PO_I (SourceID, OrderType, OrderNo, OrderDate, ShipDate, ListNo, TypeNo, ItemName, Price, Qty, Amt, StoreID) VALUES ('S01', 'D', 'A1', '2026/12/14', '2026/12/16', 1, 2, '麵', 100, 1, 100, 'S01'), ('S01', 'D', 'A1', '2026/12/14', '2026/12/16', 2, 2, '飯', 75.25, 2, 150.5, 'S01')")
        Dim lsDir As String = Start.WorkDir
        Dim lsBak As String = Path.Combine(lsDir, "BAK")
        ' Pointing BakPath into the work folder puts the backup copy at BAK\PO.
        Start.Sql("UPDATE xxPARAM SET ParamValue = '" & lsBak & "' WHERE ParamID = 'BakPath'")
        Dim lsOrder As String = Rows("PO_H") & Rows("PO_I")
        Dim lsStoreID As String = "", lsOrderNo As String = ""

        ' the String form (PO_I with its RNo column, a copy under BakPath\PO)
        Assert.True(GenPOFile(lsDir, "A1"))
        Assert.Equal(File.ReadAllText(Path.Combine(lsDir, "POA1_S01.txt")), File.ReadAllText(Path.Combine(lsBak, "PO", "POA1_S01.txt")))
        ' Index 4 is the PO_I header: 0 is the PO_H marker, 1 its header, 2 its one row, and 3 the
        ' PO_I marker.
        Assert.StartsWith("RNo,SourceID,", File.ReadAllLines(Path.Combine(lsDir, "POA1_S01.txt"))(4))
        Start.Sql("DELETE FROM PO_I")
        Start.Sql("DELETE FROM PO_H")
        Assert.True(LoadPOFile(lsDir, "POA1_S01.txt", lsStoreID, lsOrderNo))
        ' The store and the order number are handed back through the ByRef arguments.
        Assert.Equal("S01/A1", lsStoreID & "/" & lsOrderNo)
        Assert.Equal(lsOrder, Rows("PO_H") & Rows("PO_I"))
        ' loaded again without overwrite: the order is kept as it is
        Assert.False(LoadPOFile(lsDir, "POA1_S01.txt", lsStoreID, lsOrderNo))
        Assert.Equal(lsOrder, Rows("PO_H") & Rows("PO_I"))

        ' the Object form (no RNo), loaded over the order
        Assert.True(GenPOFile(CObj(lsDir), CObj("A1")))
        ' The last argument True allows the existing order to be replaced.
        Assert.True(LoadPOFile(lsDir, "POA1_S01.txt", lsStoreID, lsOrderNo, True))
        Assert.Equal(lsOrder, Rows("PO_H") & Rows("PO_I"))

        ' an unknown order: only the DELETE marker, which removes the order where it is loaded
        Assert.False(GenPOFile(lsDir, "B2"))
        Assert.Equal({"TABLECSV_DELETE"}, File.ReadAllLines(Path.Combine(lsDir, "POB2_S01.txt")))
        ' A generation that finds no order makes no backup copy.
        Assert.False(File.Exists(Path.Combine(lsBak, "PO", "POB2_S01.txt")))
        Start.Sql("INSERT INTO PO_H (OrderNo) VALUES ('B2')")
        Assert.True(LoadPOFile(lsDir, "POB2_S01.txt", lsStoreID, lsOrderNo, True))
        ' The B2 header inserted just before is removed by the DELETE marker.
        Assert.Equal("0", Start.Scalar("SELECT count(*) FROM PO_H WHERE OrderNo = 'B2'"))

        ' a section without rows, then the next one
        File.WriteAllLines(Path.Combine(lsDir, "POC3_S01.txt"), {"TABLECSV_PO_H", "OrderNo,CustName", "TABLECSV_PO_I", "OrderNo,ItemName", "'C3','湯'"})
        Assert.True(LoadPOFile(lsDir, "POC3_S01.txt", lsStoreID, lsOrderNo))
        ' A PO_H section with only a header inserts nothing (0), and the PO_I section after it is
        ' still loaded.
        Assert.Equal("0|湯", Start.Scalar("SELECT (SELECT count(*) FROM PO_H WHERE OrderNo = 'C3') || '|' || group_concat(ItemName) FROM PO_I WHERE OrderNo = 'C3'"))
    End Sub

    <Fact>
    Public Sub HeldBillLinesGoThroughTheTerminalsFile()
        ' Two lines of check C001 fall on 12/15 and one on 12/14; only 麵 has a MENUITEM row, with
        ' Remark, CtrlFlag and AvailQty.
        Start.Run(psSQL:="INSERT INTO ORDERI (OrderDate, RefCheckNo, ItemName, PriceCap, Qty, Amt, Price, PriceType, ItemType, TypeNo, RefKPType, Remark, ItemCode) VALUES " &
                  "('2026/12/15', 'C001', '麵', '大', 1, 100, 100, '1', 'A', 2, 'K1', '加辣', 'M01'), ('2026/12/15', 'C001', '飯', '', 2, 150.5, 75.25, '1', 'A', 3, '', '', 'M02'), ('2026/12/14', 'C001', '湯', '', 1, 30, 30, '1', 'A', 3, '', '', 'M03');" &
                  "INSERT INTO MENUITEM (TypeNo, ItemNo, ItemName, Remark, CtrlFlag, AvailQty) VALUES (2, 1, '麵', '招牌', 'S', 5)")
        ' The file sits in App.Path and is named after the terminal, WS01.
        Dim lsFile As String = Path.Combine(App.Path, "TxnTmp_WS01.txt")
        Assert.True(TxnTmpFileSave("2026/12/15", "C001"))
        ' One tab-separated line per 12/15 item, numbered from 1. The MENUITEM remark 招牌, AvailQty
        ' 5 and CtrlFlag S are joined in, and they are empty for 飯, which has no MENUITEM row. The
        ' 12/14 line is left out.
        Assert.Equal({"1|麵|大|1|100|100|1|A|2|K1|加辣||招牌|5|M01|S", "2|飯||2|150.5|75.25|1|A|3||||||M02|"}, File.ReadAllLines(lsFile).Select(Function(s) s.Replace(vbTab, "|")))
        Assert.False(TxnTmpFileSave("2026/12/15", "C999"))
        ' A check with no lines gives False and leaves the earlier file untouched.
        Assert.True(File.Exists(lsFile))

        Dim loFG As New C1.Win.C1FlexGrid.Classic.C1FlexGridClassic()
        Assert.True(TxnTmpFileLoad(loFG))
        ' Loading consumes the file.
        Assert.False(File.Exists(lsFile))
        ' Three rows: the grid's header row plus the two lines.
        Assert.Equal(3, loFG.Rows)
        ' Column 1 holds the item name, column 4 the amount and column 14 the item code.
        Assert.Equal("麵|150.5|M02", loFG(1, 1) & "|" & loFG(2, 4) & "|" & loFG(2, 14))
        Assert.True(TxnTmpFileLoad(loFG))
        ' With no file left, the load still gives True and leaves the grid as it was.
        Assert.Equal(3, loFG.Rows)
    End Sub

    <Fact>
    Public Sub ClearOrderByDaysKeepsTheLastDays()
        ' The row 31 days old falls before the cut-off, and the row exactly 30 days old must
        ' survive it.
        Dim lsOld As String = Format(Today.AddDays(-31), "yyyy/MM/dd"), lsEdge As String = Format(Today.AddDays(-30), "yyyy/MM/dd"), lsNow As String = Format(Today, "yyyy/MM/dd")
        Start.Run(psSQL:=String.Format("INSERT INTO ORDERH (OPDate, OrderPID) VALUES ('{0}', 'P0'), ('{1}', 'P1');INSERT INTO OCHECK (OPDate, CheckNo) VALUES ('{0}', 'C0'), ('{2}', 'C2');" &
                  "INSERT INTO MATORDER (OrderDate, OrderNo) VALUES ('{0}', 'M0');INSERT INTO PO_H (OrderNo, ShipDate) VALUES ('A0', '{0}'), ('A2', '{2}');INSERT INTO PO_I (OrderNo, ShipDate) VALUES ('A0', '{0}');" &
                  "INSERT INTO xxAPLog (ActionID, LogMsg, FileDate) VALUES ('x', 'old', '{0} 23:00:00'), ('x', 'edge', '{1} 00:10:00')", lsOld, lsEdge, lsNow))
        ClearOrderByDays(30)
        ' Only the rows dated today or at the edge remain; PO_I and MATORDER end up with zero
        ' rows.
        Assert.Equal("P1|C2|A2|0|0", Start.Scalar("SELECT (SELECT group_concat(OrderPID) FROM ORDERH) || '|' || (SELECT group_concat(CheckNo) FROM OCHECK) || '|' || (SELECT group_concat(OrderNo) FROM PO_H) || '|' || (SELECT count(*) FROM PO_I) || '|' || (SELECT count(*) FROM MATORDER)"))
        ' The old log row, at 23:00 31 days ago, is purged. The purge then logs its completion
        ' with the cut-off date, which is the edge date.
        Assert.Equal("edge," & "作業完成, 清除資料日期:" & lsEdge, Start.Scalar("SELECT group_concat(LogMsg) FROM xxAPLog"))
        Dim lsLog As String = Start.LogText()
        For Each lsCount As String In {"點單記錄檔清除資料筆數:1", "帳單檔清除資料筆數:1", "MATORDER檔清除資料筆數:1", "MATIO檔清除資料筆數:0", "PO_H檔清除資料筆數:1", "作業記錄檔清除資料筆數:1"}
            Assert.Contains(lsCount, lsLog)
        Next

        ' an error stops the purge there: the tables before it purged, those after it kept
        Start.Sql(String.Format("INSERT INTO ORDERH (OPDate) VALUES ('{0}')", lsOld))
        Start.Sql(String.Format("INSERT INTO PO_H (OrderNo, ShipDate) VALUES ('A0', '{0}')", lsOld))
        Start.Sql("DROP TABLE PRODRPT")
        ClearOrderByDays(30)
        ' ORDERH is back to 1 row, so its old row was purged before the failure at PRODRPT. PO_H
        ' keeps A0 alongside A2, so it comes after PRODRPT.
        Assert.Equal("1|2", Start.Scalar("SELECT (SELECT count(*) FROM ORDERH) || '|' || (SELECT count(*) FROM PO_H)"))
        Assert.Contains("ClearOrderByDays Error", Start.LogText())
    End Sub
End Class
