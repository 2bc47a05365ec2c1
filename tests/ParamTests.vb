''' <summary>Starting a BK program, the xxPARAM record, parameter and registry panels.</summary>
Public Class ParamTests
    Private Function Chk(ByVal psName As String, Optional ByVal pbChecked As Boolean = False) As CheckBox
        ' Builds an unparented named check box for the panel and setting routines.
        Return New CheckBox With {.Name = psName, .Checked = pbChecked}
    End Function

    ''' <summary>pnlX with chkAutoPrint, txtBakPath, cbxAutoPrint (no prefix) and grpY holding chkNoUpdOPDate (checked).</summary>
    Private Function Panel() As Panel
        Dim loPanel As New Panel With {.Name = "pnlX"}
        Dim loGrp As New GroupBox With {.Name = "grpY"}
        loGrp.Controls.Add(Chk("chkNoUpdOPDate", True))
        loPanel.Controls.AddRange({Chk("chkAutoPrint"), New TextBox With {.Name = "txtBakPath", .Text = "old"}, Chk("cbxAutoPrint"), loGrp})
        Return loPanel
    End Function

    Private Function Box(ByVal poPanel As Control, ByVal psName As String) As Control
        ' Find with True also searches nested containers, so chkNoUpdOPDate inside grpY is found;
        ' (0) throws when nothing matches.
        Return poPanel.Controls.Find(psName, True)(0)
    End Function

    <Fact>
    Public Sub StartBKProgCopiesPrintersAndStartsTheProgram()
        Start.Run()
        SaveSetting("AP7", "KP", "OrderPrinter", "P1")
        SaveSetting("AP7", "KP", "BillPrinter", "P2")
        SaveSetting("AP7", "KP", "OK_Printer", "P3")
        SaveSetting("BK3", "KP", "PrintCheck", "TM-X")
        SaveSetting("BK3", "KP", "OPrinter2", "Old")
        Dim lsDone As String = Path.Combine(Start.WorkDir, "started.txt")
        Dim lsProg As String = Path.Combine(Start.WorkDir, "bkpos01.exe")
        ' The program is a shell script that writes its working folder to started.txt, so the test
        ' can see where StartBKProg ran it.
        File.WriteAllText(lsProg, "#!/bin/sh" & vbLf & "pwd > """ & lsDone & """" & vbLf)
        Process.Start("chmod", "+x """ & lsProg & """").WaitForExit()
        bmBK3.StartBKProg("BKPOS01.EXE", Start.WorkDir)
        ' Waits up to about 10 s for the script to write the file.
        For liWait As Integer = 1 To 100
            If File.Exists(lsDone) AndAlso File.ReadAllText(lsDone) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The program ran in Start.ExeDir, not in the folder passed as the second argument.
        Assert.Equal(Start.ExeDir, Trim(File.ReadAllText(lsDone)).TrimEnd(ChrW(10)))
        ' OrderPrinter is copied to OPrinter and BillPrinter to CPrinter, PrintOrder gets a fixed
        ' value, and PrintCheck and OPrinter2 keep what they held.
        Assert.Equal({"TM-88S1", "P1", "TM-X", "P2", "Old"}, {"PrintOrder", "OPrinter", "PrintCheck", "CPrinter", "OPrinter2"}.Select(Function(s) GetSetting("BK3", "KP", s)).ToArray())
        ' StartBKProg also writes the program id BK, the connection string and the ADMIN group and
        ' user into the settings.
        Assert.Equal("BK", GetSetting("SYS", "ID", "APID"))
        Assert.Equal(bmADODB.gCntStr, GetSetting("ID_KIT", "ADOCntStr", "BK"))
        Assert.Equal("ADMIN|ADMIN", GetSetting("SYS", "ID", "GrpID") & "|" & GetSetting("SYS", "ID", "UserID"))
    End Sub

    <Fact>
    Public Sub ParamRecordReadsARowAndIsSet()
        Start.Run()
        ' Fields are read from the row; the indexer ignores case ("paramvalue") and reflects a
        ' property just set.
        Dim loParam As New xxPARAM(goFC.Execute("SELECT * FROM xxPARAM WHERE ParamID = 'StoreID'"))
        Assert.Equal("StoreID|店別|S01", loParam.ParamID & "|" & loParam.ParamName & "|" & loParam.ParamValue)
        loParam.ParamValue = "S02"
        Assert.Equal("S02", loParam("paramvalue"))
        ' Built from the connection alone, the record has empty values.
        Assert.Equal("", New xxPARAM(goFC).ParamValue)
    End Sub

    <Fact>
    Public Sub ParamPanelLoadsAndSavesXXPARAM()
        Start.Run(psSQL:="INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('AutoPrint', 'y'), ('NoUpdOPDate', 'N')")
        Dim loPanel As Panel = Panel()
        bmBK3.initParamPanel(loPanel)
        Assert.True(CType(Box(loPanel, "chkAutoPrint"), CheckBox).Checked)
        ' Box names match ParamIDs with the chk or txt prefix dropped (chkAutoPrint → AutoPrint,
        ' and lower-case 'y' counts); cbxAutoPrint is left unchecked.
        Assert.False(CType(Box(loPanel, "cbxAutoPrint"), CheckBox).Checked)
        Assert.True(CType(Box(loPanel, "chkNoUpdOPDate"), CheckBox).Checked)  'N never clears a box
        Assert.Equal("BAK", Box(loPanel, "txtBakPath").Text)
        ' SetChkParam stores an unchecked box as "" and a checked one as "Y", adding the row for a
        ' new name such as NewFlag.
        bmBK3.SetChkParam(Chk("chkAutoPrint"))
        bmBK3.SetChkParam(Chk("chkNewFlag", True))
        Assert.Equal("", goFC.Param("AutoPrint"))
        Assert.Equal("Y", goFC.Param("NewFlag"))
    End Sub

    <Fact>
    Public Sub RegistryPanelLoadsAndSavesSettings()
        Start.Run()
        SaveSetting("AP7", "AP201", "AutoPrint", "Y")
        SaveSetting("AP7", "AP201", "BakPath", "D1")
        SaveSetting("AP7", "AP201", "NoUpdOPDate", "N")
        Dim loPanel As Panel = Panel()
        ' With no program given, the panel reads the AP7\AP201 settings under each name without
        ' its prefix.
        bmBK3.initRegistryPanel(loPanel)
        Assert.True(CType(Box(loPanel, "chkAutoPrint"), CheckBox).Checked)
        Assert.False(CType(Box(loPanel, "cbxAutoPrint"), CheckBox).Checked)
        Assert.True(CType(Box(loPanel, "chkNoUpdOPDate"), CheckBox).Checked)
        Assert.Equal("D1", Box(loPanel, "txtBakPath").Text)
        SaveSetting("AP7", "AP999", "NoUpdOPDate", "Y")
        loPanel = Panel()
        CType(Box(loPanel, "chkNoUpdOPDate"), CheckBox).Checked = False
        ' Under AP999 only NoUpdOPDate is set, and the boxes and text fields without a setting are
        ' cleared rather than left as they were.
        bmBK3.initRegistryPanel(loPanel, "AP999")
        Assert.True(CType(Box(loPanel, "chkNoUpdOPDate"), CheckBox).Checked)
        Assert.False(CType(Box(loPanel, "chkAutoPrint"), CheckBox).Checked)
        Assert.Equal("", Box(loPanel, "txtBakPath").Text)

        ' LoadChkSetting: AP7\<exe>\<name>, else BK3\<BK id>\<control name>, else cleared.
        Dim loChk As CheckBox = Chk("chkAutoPrint")
        bmBK3.LoadChkSetting(loChk)
        Assert.True(loChk.Checked)
        SaveSetting("BK3", "BK0201", "chkOld", "Y")
        loChk = Chk("chkOld")
        bmBK3.LoadChkSetting(loChk)
        Assert.True(loChk.Checked)
        loChk = Chk("chkNoUpdOPDate", True)
        bmBK3.LoadChkSetting(loChk)
        ' Unlike the parameter panel, the stored "N" clears the box.
        Assert.False(loChk.Checked)
        SaveSetting("BK3", "BKPO", "chkNoUpdOPDate", "Y")
        ' AP7\AP402 has no value here, so the BK3 section used is BKPO, the BK id that AP402 maps
        ' to.
        bmBK3.LoadChkSetting(loChk, "AP402")
        Assert.True(loChk.Checked)

        ' An unchecked box is saved as "" rather than removed, which is why the default "x" is not
        ' returned.
        bmBK3.SetChkSetting(Chk("chkAutoPrint"))
        bmBK3.SetChkSetting(Chk("chkNew", True), "AP999")
        Assert.Equal("", GetSetting("AP7", "AP201", "AutoPrint", "x"))
        Assert.Equal("Y", GetSetting("AP7", "AP999", "New"))
    End Sub
End Class
