''' <summary>Upgrades, business date, table numbers, look-ups and codes.</summary>
Public Class DateLookupTests
    Private Function APLog(ByVal psMsg As String) As Integer
        ' The message is pasted into the SQL text, so it must not contain a single quote.
        Return CInt(Start.Scalar("SELECT count(*) FROM xxAPLog WHERE LogMsg = '" & psMsg & "'"))
    End Function

    <Fact>
    Public Sub UpdDBAddsMatRptColumnsOnce()
        Start.Run()
        bmBK3.UpdDB()
        ' The insert affects 1 row only because both new columns exist.
        Assert.Equal(1, Start.Sql("INSERT INTO MatRpt (MatName, Price, SCTime) VALUES ('米', 12.5, '10:30')"))
        Assert.Equal(1, APLog("新增欄位:(Price)"))
        Assert.Equal(1, APLog("新增欄位:(SCTime)"))
        ' The upgrade log row carries the test day 20261215 as its ActionID.
        Assert.Equal("20261215", Start.Scalar("SELECT ActionID FROM xxAPLog WHERE Remark = '更新MatRpt'"))
        bmBK3.UpdDB()
        ' A second call adds no column but still logs under Remark 更新MatRpt, which makes two such
        ' rows.
        Assert.Equal("2", Start.Scalar("SELECT count(*) FROM xxAPLog WHERE Remark = '更新MatRpt'"))
    End Sub

    <Fact>
    Public Sub CreateInvEKeepsTheTableAndRefusesItsServerCreateOnSQLite()
        Start.Run()
        ' The table is already there, so the call gives True without creating it.
        Assert.True(bmBK3.Create_InvE())
        Start.Sql("DROP TABLE InvE")
        ' The CREATE is written for SQL Server (dbo., IDENTITY): SQLite refuses it, so it is logged.
        Assert.False(bmBK3.Create_InvE())
        Assert.False(goFC.TableExists("InvE"))
        Assert.Equal(1, APLog("無法建立InvE,電子發票開立作業有問題"))
    End Sub

    <Fact>
    Public Sub AutoUpdOPDateMovesAnEmptyDay()
        ' The open ORDERH row is dated 12/13, before the business date, so it does not count as
        ' data of the day being moved.
        Start.Run("2026/12/14", psSQL:="INSERT INTO ORDERH (OPDate, OrderPID) VALUES ('2026/12/13', 'A1-1')")
        Dim lsMsg As String = ""
        Assert.True(bmBK3.AutoUpdOPDate("2026/12/14", "2026/12/15", lsMsg))
        Assert.Equal("", lsMsg)
        Assert.Equal("2026/12/15", goFC.Param("OPDate"))
        ' The update records the user ADMIN in Remark and the current time in UpdDate.
        Assert.Equal("ADMIN", Start.Scalar("SELECT Remark FROM xxPARAM WHERE ParamID = 'OPDate'"))
        Assert.StartsWith(Format(Now, "yyyy/MM/dd "), Start.Scalar("SELECT UpdDate FROM xxPARAM WHERE ParamID = 'OPDate'"))
    End Sub

    <Fact>
    Public Sub AutoUpdOPDateRefusesEachBlock()
        ' The lower-case 'y' blocks just as Y does.
        Start.Run("2026/12/14", psSQL:="INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('NoUpdOPDate', 'y')")
        Dim lsMsg As String = ""
        Assert.False(bmBK3.AutoUpdOPDate("2026/12/14", "2026/12/15", lsMsg))
        Assert.Equal("參數NoUpdOPDate設Y, 不調整營業日:2026/12/14", lsMsg)
        goFC.SetParamValue("NoUpdOPDate", "N")
        ' An order with a Null OPDate counts as not yet settled.
        Start.Sql("INSERT INTO ORDERH (OPDate, OrderPID) VALUES (NULL, 'A1-1')")
        Assert.False(bmBK3.AutoUpdOPDate("2026/12/14", "2026/12/15", lsMsg))
        Assert.Equal("營業日有問題, 還有資料未結算, 無法自動更新營業日期", lsMsg)
        Start.Sql("UPDATE ORDERH SET OPDate = '2026/12/14'")
        Assert.False(bmBK3.AutoUpdOPDate("2026/12/14", "2026/12/15", lsMsg))
        Assert.Equal("電腦日期為:2026/12/15" & vbCrLf & "系統營業日:2026/12/14" & vbCrLf & "營業日期有資料, 無法自動更新營業日期", lsMsg)
        Start.Sql("DELETE FROM ORDERH")
        Start.Sql("DELETE FROM xxPARAM WHERE ParamID = 'OPDate'")
        ' With the OPDate row gone the write fails, and the parameter reads back as "".
        Assert.False(bmBK3.AutoUpdOPDate("2026/12/14", "2026/12/15", lsMsg))
        Assert.Equal("寫入系統參數失敗, 無法自動更新營業日期", lsMsg)
        Assert.Equal("", goFC.Param("OPDate"))
    End Sub

    <Fact>
    Public Sub TableNumbersCountPerKeyAndDate()
        Start.Run(psSQL:="INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('SingleSEQ', 'N')")
        Dim liSeq As Integer
        ' The first number of a key and date is 1. The same date gives 2, and a new date starts
        ' again at 1. The key 0305 is the area and the table, each padded to two digits.
        Assert.True(bmBK3.GetTblSeq(bmBK3.gvNoByDate, "3", "5", "A5", liSeq))
        Assert.Equal(1, liSeq)
        Assert.True(bmBK3.GetTblSeq("20261215", "3", "5", "A5", liSeq))
        Assert.Equal(2, liSeq)
        Assert.True(bmBK3.GetTblSeq("20261216", "3", "5", "A5", liSeq))
        Assert.Equal(1, liSeq)
        Assert.Equal("20261216|1", Start.Scalar("SELECT NoByDate || '|' || LastNo FROM xxSEQNO WHERE SeqKey = '0305'"))
        ' The group follows the table name first (外賣 gives 外帶, 支出 gives 收支). Otherwise area 90
        ' gives 外帶 and area 92 gives 外送.
        Assert.Equal("內用", bmBK3.SetTblGroup("A5", "3"))
        Assert.Equal("外帶", bmBK3.SetTblGroup("外賣3", "1"))
        Assert.Equal("收支", bmBK3.SetTblGroup("支出", "1"))
        Assert.Equal("外帶", bmBK3.SetTblGroup("T1", "90"))
        Assert.Equal("外送", bmBK3.SetTblGroup("T1", "92"))
    End Sub

    <Fact>
    Public Sub TableNumbersShareKeysAndSkipOpenOnes()
        Start.Run(psSQL:="INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('SingleSEQ', 'N');" &
                         "INSERT INTO ORDERH (OPDate, OrderPID) VALUES (NULL, '外送-2')")
        Dim liSeq As Integer
        ' Area 90 and above: one counter for the area, whatever the table.
        Assert.True(bmBK3.GetTblSeq("20261215", "92", "5", "外送", liSeq))
        Assert.True(bmBK3.GetTblSeq("20261215", "92", "7", "外送", liSeq))
        ' The second call would give 2, but the open order 外送-2 holds that number, so it skips to
        ' 3 and logs the duplicate.
        Assert.Equal(3, liSeq)
        Assert.Contains("有重覆編號:92/7/外送/2", Start.LogText())
        Assert.Equal("3", Start.Scalar("SELECT LastNo FROM xxSEQNO WHERE SeqKey = '9200'"))
        ' 補帳 ignores the date: one sequence under a fixed key and date.
        Assert.True(bmBK3.GetTblSeq("20261215", "1", "1", "補帳1", liSeq))
        Assert.True(bmBK3.GetTblSeq("20261216", "2", "2", "補帳2", liSeq))
        Assert.Equal(2, liSeq)
        ' 補帳 numbers share key 9999 under the fixed date 20000101, so 補帳2 follows 補帳1 across two
        ' dates.
        Assert.Equal("20000101", Start.Scalar("SELECT NoByDate FROM xxSEQNO WHERE SeqKey = '9999'"))

        Start.Run(psSQL:="INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('SingleSEQ', 'y')")
        Assert.True(bmBK3.GetTblSeq("20261215", "3", "5", "A5", liSeq))
        Assert.True(bmBK3.GetTblSeq("20261215", "92", "1", "外送", liSeq))
        Assert.Equal(2, liSeq)
        ' With SingleSEQ set, every area and table shares the single key OH, so the second call
        ' gives 2.
        Assert.Equal("OH", Start.Scalar("SELECT group_concat(SeqKey) FROM xxSEQNO"))
        ' Clears the module-level value these calls left set, so it does not carry into other
        ' tests.
        bmBK3.gsSingleSEQ = ""
    End Sub

    <Fact>
    Public Sub LookUpsReadTheirTables()
        Start.Run(psSQL:="INSERT INTO SHIFT (ShiftID, ShiftName) VALUES ('2', '晚班');" &
                         "INSERT INTO MENUTYPE (TypeNo, TypeName, Price1Cap, Price2Cap, Price3Cap) VALUES (3, '飲料', '小', '中', '大')")
        Dim lsName As String = ""
        Assert.True(bmBK3.getShiftName("2", lsName))
        Assert.Equal("晚班", lsName)
        Assert.False(bmBK3.getShiftName("9", lsName))
        Assert.Equal("飲料", bmBK3.getTypeName("3"))
        ' An Integer argument is accepted, and a type number with no row gives "".
        Assert.Equal("", bmBK3.getTypeName(4))
        Assert.Equal("中", bmBK3.getPriceCap(3, "2"))
        Assert.Equal("", bmBK3.getPriceCap(3, "4"))
        Dim ls1 As String = "", ls2 As String = "", ls3 As String = "", ls4 As String = "x"
        Start.Sql("DELETE FROM xxCODE WHERE Code = '4'")
        Assert.True(bmBK3.getMainPayType(ls1, ls2, ls3, ls4))
        ' With code 4 deleted, the fourth name is emptied from "x" and the call still gives True.
        Assert.Equal({"信用卡", "禮券", "悠遊卡", ""}, {ls1, ls2, ls3, ls4})
    End Sub

    <Fact>
    Public Sub CodeAddNewGivesItsRNo()
        Start.Run()
        Dim liRNo As Integer
        ' The apostrophe in the remark is stored as given.
        Assert.True(bmBK3.xxCodeAddNew("Unit", "KG", "公斤", "O'kg", liRNo))
        Assert.Equal("Unit|KG|公斤|O'kg", Start.Scalar("SELECT CodeType || '|' || Code || '|' || Dscp || '|' || Remark FROM xxCODE WHERE RNo = " & liRNo))
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d$", Start.Scalar("SELECT FileDate FROM xxCODE WHERE RNo = " & liRNo))
        ' The new RNo lies above those of the codes already seeded.
        Assert.True(liRNo > 4)
    End Sub
End Class
