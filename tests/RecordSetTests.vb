''' <summary>FitsRS and FitsConnection.Execute on the database the start opened.</summary>
Public Class RecordSetTests
    <Fact>
    Public Sub ExecuteCountsRaisesAndReadsFields()
        Start.Run()
        ' Start.Sql returns the count of affected rows.
        Assert.Equal(2, Start.Sql("INSERT INTO SHIFT (ShiftID, ShiftName, TimeB, TimeE, Remark) VALUES ('1', '早班', '08:00', '15:59', NULL), ('2', 'O''Neil', '16:00', '23:59', '晚')"))
        ' Fields are read by name (case ignored) or by index; NULL reads as "" and numbers read as
        ' text.
        Dim loRS As FitsRS = goFC.Execute("SELECT ShiftID, ShiftName, Remark, 12.5 AS Amt FROM SHIFT ORDER BY ShiftID")
        Assert.Equal("早班", loRS("shiftname"))
        Assert.Equal("1", loRS(0))
        Assert.Equal("", loRS("Remark"))
        Assert.Equal("12.5", loRS("Amt"))
        Assert.Equal(1, loRS.IndexOf("SHIFTNAME"))
        ' IndexOf ignores case and returns −1 for an unknown column.
        Assert.Equal(-1, loRS.IndexOf("Nothing"))
        Assert.Equal(FitsDataType.Text, loRS.DataType(1))
        ' WriteToLine quotes each field of the current row and joins them with the separator.
        Assert.Equal("""1"";""早班"";"""";""12.5""", loRS.WriteToLine(True, ";"))
        Assert.True(loRS.MoveNext())
        Assert.Equal("O'Neil", loRS("ShiftName"))
        ' Moving past the last row returns False and sets EOF, and MovePrevious still moves back
        ' from there.
        Assert.False(loRS.MoveNext())
        Assert.True(loRS.EOF)
        Assert.True(loRS.MovePrevious())
        Assert.True(loRS.MoveFirst())
        Assert.True(loRS.MoveLast())
        Assert.Equal("2", loRS(0))
        Assert.False(loRS.IsNull)
        ' IsNull is True for a result without rows.
        Assert.True(goFC.Execute("SELECT * FROM SHIFT WHERE 1 <> 1").IsNull)

        goFC.SQL = "UPDATE SHIFT SET Remark = 'x'"
        Dim liRec As Integer
        ' Given "", Execute runs the SQL set just before and returns the affected count in liRec.
        goFC.Execute("", liRec)
        Assert.Equal(2, liRec)
        ' Database errors reach the caller as OdbcException.
        Assert.Throws(Of System.Data.Odbc.OdbcException)(Function() goFC.Execute("SELECT * FROM NoSuchTable"))
    End Sub

    <Fact>
    Public Sub FilesAndCSVFollowTheirForms()
        Start.Run()
        Start.Sql("INSERT INTO PO_H (OrderNo, CustName, Amt, ShipDate, Remark) VALUES ('A1', 'O''Neil', 250, '2026/12/15', NULL)")
        Dim lsFile As String = Path.Combine(Start.WorkDir, "po.txt")
        Dim loRS As FitsRS = goFC.Execute("SELECT OrderNo, CustName, Amt, ShipDate, Remark FROM PO_H")
        Assert.True(loRS.WriteToCSV(lsFile, "PO_H", False))
        ' The CSV starts with TABLECSV and the table name, then the column names, then SQL
        ' literals: text in quotes with inner quotes doubled, numbers bare, dates in # with a
        ' time, and NULL as nothing.
        Assert.Equal({"TABLECSV,PO_H", "OrderNo,CustName,Amt,ShipDate,Remark", "'A1','O''Neil',250,#2026/12/15 00:00:00#,"}, File.ReadAllLines(lsFile))
        Assert.True(loRS.WriteToFile(lsFile, "", False, False, vbTab))
        ' The plain file writes the values as they read, with the date without a time.
        Assert.Equal({"OrderNo" & vbTab & "CustName" & vbTab & "Amt" & vbTab & "ShipDate" & vbTab & "Remark", "A1" & vbTab & "O'Neil" & vbTab & "250" & vbTab & "2026/12/15" & vbTab}, File.ReadAllLines(lsFile))
        Assert.True(SaveRST2CSV(loRS, lsFile, True))
        Assert.Equal(4, File.ReadAllLines(lsFile).Length)
    End Sub
End Class
