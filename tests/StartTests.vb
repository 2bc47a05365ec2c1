''' <summary>The start with the login handed over, without the right, and the program's facts.</summary>
Public Class StartTests
    <Fact>
    Public Sub StartLogsOpensAndLoadsTheDay()
        Using New Answer()
            Start.Run("2026/12/15")
        End Using
        Dim lsLog As String = Start.LogText()
        Assert.Contains("EXE=AP201", lsLog)
        Assert.Contains("Calendar=yyyy/MM/dd", lsLog)
        Assert.Contains("Init OK.", lsLog)
        Assert.True(goFC.IsOpen)
        Assert.Equal("2026/12/15", bmBK3.gOPDate)
        Assert.Equal("20261215", bmBK3.gvNoByDate)
        Assert.Equal("S01", bmBK3.gStoreID)
        Assert.Equal("WS01", bmBK3.gPOSID)
        Assert.Equal("127.0.0.1", bmBK3.gsAP7Host)
    End Sub

    <Fact>
    Public Sub MissingOPDateIsResetToTodayWithItsMessage()
        Dim loAnswer As New Answer()
        Using loAnswer
            Start.Run("")
        End Using
        Assert.Equal(Format(Now, "yyyy/MM/dd"), bmBK3.gOPDate)
        Assert.Equal(bmBK3.gOPDate, goFC.Param("OPDATE"))
        Assert.Contains("營業日重設為", loAnswer.All)
    End Sub

    <Fact>
    Public Sub GroupWithoutTheRightIsRefused()
        Start.Run(pbMain:=False)
        Dim lsErrMsg As String = ""
        InitGlobal("AP7.ini", "")
        Assert.True(SetRight("AP201", lsErrMsg, Nothing))
        SaveSetting("SYS", "ID", "GrpID", "GUEST")
        InitGlobal("AP7.ini", "")
        Assert.False(SetRight("AP201", lsErrMsg, Nothing))
        Assert.Contains("GUEST/AP201", lsErrMsg)
    End Sub

    <Fact>
    Public Sub ProgramWithoutTheRightShowsTheMessageAndEnds()
        Start.Run(psUser:="GUEST", psGrpID:="GUEST", pbMain:=False)
        Dim loInfo As New ProcessStartInfo("mono", """" & Path.Combine(ExeDir, "AP201.exe") & """") With {.UseShellExecute = False}
        Using loProc As Process = Process.Start(loInfo)
            Dim loFind As New ProcessStartInfo("xdotool", "search --sync --name ""^AP201$"" key Return") With {.UseShellExecute = False}
            Using loKey As Process = Process.Start(loFind)
                Assert.True(loKey.WaitForExit(30000))
            End Using
            Assert.True(loProc.WaitForExit(30000))
        End Using
        Assert.Contains("程式執行權限檢查錯誤:沒有執行權限:GUEST/AP201", Start.LogText())
        Assert.DoesNotContain("Init OK.", Start.LogText())
    End Sub

    <Fact>
    Public Sub AppFactsAreThoseOfTheRunningExe()
        Start.Run(pbMain:=False)
        Assert.Equal(ExeDir, App.Path)
        Assert.Equal("AP201", App.EXEName)
        Assert.Equal("1.0.0.0", App.Version)
        Assert.Equal("AP201", App.Title)
        Assert.Equal(Format(File.GetLastWriteTime(Path.Combine(ExeDir, "AP201.exe")), "yyyy-MM-dd HH:mm:ss"), App.UpdateDate)
        Assert.False(App.PrevInstance)
    End Sub
End Class
