''' <summary>Invoice number batches through the InvPost stand-in, periods, restoring the settings.</summary>
Public Class InvoiceBatchTests
    ''' <summary>
    ''' Reads a file of the InvE folder with trailing whitespace and line ends removed, so the
    ''' comparisons ignore how the writer ends its line.
    ''' </summary>
    Private Shared Function Text(ByVal psDir As String, ByVal psFile As String) As String
        Return File.ReadAllText(Path.Combine(psDir, psFile)).TrimEnd()
    End Function

    ''' <summary>
    ''' Polls up to 100 times at 0.1 s (about 10 s) for the file to exist and be non-empty, because
    ''' it appears only some time after the call that requests it; if it never does, the loop ends
    ''' and the function returns its default False.
    ''' </summary>
    Private Shared Function WaitFor(ByVal psFile As String) As Boolean
        For liTry As Integer = 1 To 100
            If File.Exists(psFile) AndAlso New FileInfo(psFile).Length > 0 Then Return True
            Pause(0.1)
        Next
    End Function

    <Fact>
    Public Sub NextBatchTakenInThroughInvPost()
        ' This invoice, AA00000011 dated 2026/12/15, is the one CheckNextNoDup finds at the end.
        Start.Run(psSQL:="INSERT INTO INVOICE (InvNo, InvDate) VALUES ('AA00000011', '2026/12/15')")
        ' SetupInvE returns the InvE folder, which is passed to or read by all the calls below.
        Dim lsDir As String = VoidTests.SetupInvE()
        Dim lsNext As String = Path.Combine(lsDir, "InvNoBENext.txt"), lsLast As String = Path.Combine(lsDir, "InvLast.txt")
        SaveSetting("BK3", "IP", "LastInvNo", "AA00000249")
        ' Neither call can succeed yet because InvNoBENext.txt has not been written;
        ' CheckInvNOBENext turns True only after WaitFor sees the file.
        Assert.False(SetInvNoBE(lsDir, "AA00000249"))
        Assert.False(CheckInvNOBENext())
        Assert.True(WaitFor(lsNext))
        Assert.True(CheckInvNOBENext())
        ' By this point InvNoBE.txt holds the batch as min,max,apply number,year,period
        ' (AA00000000–AA00000249, apply 1, 2026, 11-12), and InvLast.txt starts at the batch
        ' minimum. InvNoBENext.txt holds the following 250 numbers, AA00000250–AA00000499, with
        ' apply number 2. The registry settings mirror the current batch.
        Assert.True(ChangeNextInvNo())
        Assert.Equal("AA00000000,AA00000249,1,2026,11-12", Text(lsDir, "InvNoBE.txt"))
        Assert.Equal("AA00000000,AA00000249,AA00000249", Text(lsDir, "InvLast.txt"))
        Assert.Equal("AA00000250,AA00000499,2,2026,11-12", Text(lsDir, "InvNoBENext.txt"))
        Assert.Equal({"AA00000000", "AA00000249", "AA00000000", "2026", "11-12", "1"},
                     {"MinInvNo", "MaxInvNo", "NextInvNo", "InvYear", "InvMonth", "ApplyNumber"}.Select(Function(k) GetSetting("BK3", "IP", k)))
        ' Deleting the next-batch file makes CheckInvE_Next request it again, and the log records
        ' the request as a GetNext for year 2026, period 11-12.
        File.Delete(lsNext)
        Assert.True(CheckInvE_Next())
        Assert.True(WaitFor(lsNext))
        Assert.Contains("下載下一批發票:GetNext 2026,11-12", Start.LogText())

        ' GetInvLast returns the first field of InvLast.txt, here the batch minimum.
        Assert.Equal("AA00000000", GetInvLast(lsLast))
        ' WriteInvLast writes the number, the previous number and the batch end, comma separated
        ' in that order.
        Assert.True(WriteInvLast("AA00000011", "AA00000010", lsLast, "AA00000249"))
        Assert.Equal("AA00000011,AA00000010,AA00000249", Text(lsDir, "InvLast.txt"))
        Assert.Equal("AA00000011", GetInvLast(lsLast))
        ' A missing folder makes the write return False instead of throwing.
        Assert.False(WriteInvLast("AA00000012", "AA00000011", Path.Combine(lsDir, "None", "InvLast.txt")))
        ' A file holding a single field yields an empty result from GetInvLast.
        File.WriteAllText(lsLast, "AA00000011")
        Assert.Equal("", GetInvLast(lsLast))
        Dim liLeft As Integer, lsDate As String = ""
        SaveSetting("BK3", "IP", "NextInvNo", "AA00000350")
        ' The count left works out as 500 minus the serial of NextInvNo: 500 − 350 = 150, so it
        ' runs up through AA00000499, the end of the next batch. At AA00000500 nothing is left and
        ' the roll is reported as ended with True.
        Assert.False(CheckINVRollEnd(liLeft))
        Assert.Equal(150, liLeft)
        SaveSetting("BK3", "IP", "NextInvNo", "AA00000500")
        Assert.True(CheckINVRollEnd(liLeft))
        Assert.Equal(0, liLeft)
        ' CheckNextNoDup returns True for a number already in INVOICE and passes back that
        ' invoice's date in lsDate; AA00000012 has no row.
        Assert.True(CheckNextNoDup("AA00000011", lsDate))
        Assert.Equal("2026/12/15", lsDate)
        Assert.False(CheckNextNoDup("AA00000012", lsDate))
        ' With InvE_Dir cleared there is no folder to check, so the call returns False.
        SaveSetting("BK3", "IP", "InvE_Dir", "")
        Assert.False(CheckInvE_Next())
    End Sub

    <Fact>
    Public Sub PeriodKeptOrSwitched()
        ' The NULL OPDate marks this invoice as not yet closed, which blocks the period switch
        ' below until the UPDATE gives it a date.
        Start.Run(psSQL:="INSERT INTO INVOICE (OPDate, InvNo, POSID) VALUES (NULL, 'AB00000001', 'WS01')")
        Dim lsDir As String = VoidTests.SetupInvE()
        Dim lsYear As String = "", lsTerm As String = ""
        ' getInvYearTerm maps a date, given as text or as Date, to its year and two-month period:
        ' December gives 11-12 and March gives 03-04.
        Assert.True(getInvYearTerm("2026/12/15", lsYear, lsTerm) And lsYear & lsTerm = "202611-12")
        Assert.True(getInvYearTerm(#3/1/2027#, lsYear, lsTerm) And lsYear & lsTerm = "202703-04")
        ' True with the operating date set by the start; an unparsable operating date makes it
        ' False at the end.
        Assert.True(CheckChangeTerm())
        Using loAnswer As New Answer(True)
            ' With no InvNoBE.txt in the folder, CheckINVTerm shows the message asking for new
            ' numbers, with the file path appended, and returns False.
            Assert.False(CheckINVTerm(lsDir))
            File.WriteAllText(Path.Combine(lsDir, "InvNoBE.txt"), "AB00000000,AB00000249,1,2026,11-12")
            Assert.True(CheckINVTerm(lsDir))
            ' An operating date in 2027 needs a new period, which the unclosed invoice refuses
            ' with the second message, so InvNoBE.txt stays as written.
            bmBK3.gOPDate = "2027/01/05"
            Assert.False(CheckINVTerm(lsDir))
            Assert.Equal({"在備份路徑找不到本批發票設定資料,請重新取號" & lsDir & "\InvNoBE.txt", "尚有未結帳交易，不可以換期別"}, loAnswer.Texts)
        End Using
        Assert.Equal("AB00000000,AB00000249,1,2026,11-12", Text(lsDir, "InvNoBE.txt"))
        ' Closed: the new period's batch is fetched by InvPost, or taken from InvNextTerm.txt when there.
        Start.Sql("UPDATE INVOICE SET OPDate = '2026/12/15'")
        ' The new period's batch continues the AB track at 250 with apply number 1 for 2027,
        ' period 01-02, and the InvMonth setting follows the new period.
        Assert.True(CheckINVTerm(lsDir))
        Assert.Equal("AB00000250,AB00000499,1,2027,01-02", Text(lsDir, "InvNoBE.txt"))
        Assert.Equal("01-02", GetSetting("BK3", "IP", "InvMonth"))
        bmBK3.gOPDate = "2027/03/02"
        ' When InvNextTerm.txt exists, its line becomes InvNoBE.txt unchanged and the file is
        ' deleted.
        File.WriteAllText(Path.Combine(lsDir, "InvNextTerm.txt"), "CD00000000,CD00000249,3,2027,03-04")
        Assert.True(CheckINVTerm(lsDir))
        Assert.Equal("CD00000000,CD00000249,3,2027,03-04", Text(lsDir, "InvNoBE.txt"))
        Assert.False(File.Exists(Path.Combine(lsDir, "InvNextTerm.txt")))
        Assert.False(getInvYearTerm("x", lsYear, lsTerm))
        bmBK3.gOPDate = "x"
        Assert.False(CheckChangeTerm())
        ' The error notice (frmMsg.ShowGO) closed: under Mono a form once shown modeless disables
        ' itself in its next ShowDialog, which then waits for its own timer.
        Application.OpenForms.OfType(Of frmMsg).ToList().ForEach(Sub(f) f.Close())
    End Sub

    ''' <summary>
    ''' Runs RestoreInvE_Reg answering its folder dialog with psFolder: Mono shows it as a
    ''' CommonDialog+DialogForm whose private field "owner" is the FolderBrowserDialog. The target is
    ''' D:\InvE, else C:\InvE; Mono maps no drive letter, so it is C:/InvE under the current folder.
    ''' </summary>
    Private Shared Function Restore(ByVal psFolder As String, Optional ByRef piShown As Integer = 0) As Boolean
        ' The current folder is switched to the work folder for the call and put back afterwards,
        ' so the target folder resolves inside the work folder.
        Dim lsCurDir As String = Environment.CurrentDirectory, liShown As Integer
        Environment.CurrentDirectory = Start.WorkDir
        ' A WinForms timer still ticks while RestoreInvE_Reg runs its modal dialogs on the same
        ' thread, so the handler can act on them every 100 ms.
        Using loTimer As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler loTimer.Tick,
                Sub()
                    For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
                        ' Forms without a private "owner" field, or whose owner is not a
                        ' FolderBrowserDialog, are skipped, which leaves the message boxes to the
                        ' Answer scope.
                        Dim loOwner = loForm.GetType().GetField("owner", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                        Dim loDialog = If(loOwner Is Nothing, Nothing, TryCast(loOwner.GetValue(loForm), FolderBrowserDialog))
                        If loDialog Is Nothing OrElse Not loForm.Visible Then Continue For
                        ' liShown counts each tick that finds the dialog visible; the tests expect
                        ' 1, so the OK click must close the dialog before the next tick.
                        liShown += 1
                        loDialog.SelectedPath = psFolder
                        loForm.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                    Next
                End Sub
            ' "12345678" is compared with the first field of InvData.txt, and "COM3" ends up in
            ' the IP\InvPrintPort setting.
            Restore = RestoreInvE_Reg("12345678", "COM3")
        End Using
        piShown = liShown
        Environment.CurrentDirectory = lsCurDir
    End Function

    ''' <summary>
    ''' Writes the four files of a consistent backup: the InvData.txt line starts with psBNo and
    ''' carries POSID WS03, the AB00000000–AB00000249 batch, period 11-12 and the password. The next
    ''' number in InvLast.txt is AB00000010.
    ''' </summary>
    Private Shared Function Backup(ByVal psDir As String, ByVal psBNo As String) As String
        Backup = Path.Combine(Start.WorkDir, psDir)
        Directory.CreateDirectory(Backup)
        File.WriteAllText(Path.Combine(Backup, "InvData.txt"), psBNo & ",WS03,QR1,2026,AB00000000,AB00000249,11-12,pw")
        File.WriteAllText(Path.Combine(Backup, "InvLast.txt"), "AB00000010,AB00000009,AB00000249")
        File.WriteAllText(Path.Combine(Backup, "InvNoBE.txt"), "AB00000000,AB00000249,1,2026,11-12")
        File.WriteAllText(Path.Combine(Backup, "InvNoBENext.txt"), "AB00000250,AB00000499,2,2026,11-12")
    End Function

    <Fact>
    Public Sub SettingsRestoredFromTheChosenFolder()
        Start.Run()
        Dim lsBak As String = Backup("BAK", "12345678"), liShown As Integer
        Using loAnswer As New Answer(True)
            ' Only the confirmation question goes to Answer; the timer chooses the folder.
            Assert.True(Restore(lsBak, liShown))
            Assert.Equal("執行本作業前應先將原機資料庫或基本資料還原, 要繼續作業嗎?", loAnswer.All)
        End Using
        Assert.Equal(1, liShown)
        Dim lsInvE As String = Path.Combine(Start.WorkDir, "C:", "InvE")
        ' Restoring creates the four working subfolders under the target.
        Assert.Equal(4, {"ADD", "ERR", "Unvoid", "Void"}.Count(Function(d) Directory.Exists(Path.Combine(lsInvE, d))))
        For Each lsFile As String In {"InvData.txt", "InvLast.txt", "InvNoBE.txt", "InvNoBENext.txt"}
            Assert.Equal(Text(lsBak, lsFile), Text(lsInvE, lsFile))
        Next
        ' NextInvNo comes from the first field of InvLast.txt and MinInvNo from InvNoBE.txt.
        ' InvNoBE_Next holds the whole InvNoBENext.txt line, and SYS\InvE is set to Y.
        Assert.Equal({"C:\InvE", "WS03", "AB00000000", "AB00000010", "11-12", "pw", "1", "AB00000250,AB00000499,2,2026,11-12", "COM3", "Y"},
                     {"IP\InvE_Dir", "SYS\POSID", "IP\MinInvNo", "IP\NextInvNo", "IP\InvMonth", "IP\APIPassword", "IP\ApplyNumber", "IP\InvNoBE_Next", "IP\InvPrintPort", "SYS\InvE"}.Select(
                         Function(k) GetSetting("BK3", Split(k, "\")(0), Split(k, "\")(1))))
        Assert.Equal("WS03", GetSetting("AP7", "SYS", "POSID"))
        ' Restored again over the folder the first restore left: that folder is kept aside as InvE_...
        ' The next-batch file is not needed.
        File.Delete(Path.Combine(lsBak, "InvNoBENext.txt"))
        Using New Answer(True)
            Assert.True(Restore(lsBak))
        End Using
        ' Without InvNoBENext.txt the InvNoBE_Next setting is cleared.
        Assert.Equal("", GetSetting("BK3", "IP", "InvNoBE_Next"))
        ' Single() requires exactly one kept InvE_ folder after the second restore.
        Dim lsKept As String = Directory.GetDirectories(Path.Combine(Start.WorkDir, "C:"), "InvE_*").Single()
        Assert.Equal(Text(lsBak, "InvData.txt"), Text(lsKept, "InvData.txt"))
        Assert.Equal(Text(lsBak, "InvData.txt"), Text(lsInvE, "InvData.txt"))
    End Sub

    <Fact>
    Public Sub RestoreRefusedOnMismatches()
        Start.Run()
        Dim liShown As Integer
        Using New Answer(False)
            ' Answering no to the confirmation stops before the folder dialog, so the timer never
            ' finds it.
            Assert.False(Restore("C:\InvE", liShown))
        End Using
        Assert.Equal(0, liShown)
        ' The target folder itself is chosen (files read in place); each step breaks a check made before the last one broken.
        Dim lsDir As String = Backup(Path.Combine("C:", "InvE"), "87654321")
        Dim Refused = Sub(psMsg As String)
                          Using loAnswer As New Answer(True)
                              Assert.False(Restore("C:\InvE"))
                              Assert.Equal(psMsg, loAnswer.Texts.Last())
                          End Using
                      End Sub
        Refused("要還原的資料統編為:87654321" & vbCrLf & "與參數檔設定不符合:12345678" & vbCrLf & "請檢查設定")
        ' The next batch is now on track AC while the current batch is on AB.
        File.WriteAllText(Path.Combine(lsDir, "InvNoBENext.txt"), "AC00000250,AC00000499,2,2026,11-12")
        Refused("預抓的下一批號碼檔案字軌與使用中號碼不符, 無法作業")
        ' Period 09-10 does not contain the operating date 2026/12/15.
        File.WriteAllText(Path.Combine(lsDir, "InvNoBE.txt"), "AB00000000,AB00000249,1,2026,09-10")
        Refused("復原資料期別為:09-10" & vbCrLf & "系統營業日為:2026/12/15" & vbCrLf & "對應不符,請檢查營業日設定")
        ' The current batch on AC no longer matches the AB00000010 next number in InvLast.txt.
        File.WriteAllText(Path.Combine(lsDir, "InvNoBE.txt"), "AC00000000,AC00000249,1,2026,11-12")
        Refused("本批號碼字軌與下一張號碼字軌不符, 無法作業")
        ' A missing InvData.txt is reported before any other check.
        File.Delete(Path.Combine(lsDir, "InvData.txt"))
        Refused("無法還原設定:InvData.txt找不到")
        ' None of the refused restores wrote InvE_Dir.
        Assert.Equal("", GetSetting("BK3", "IP", "InvE_Dir"))
    End Sub
End Class
