''' <summary>
''' The invoice printer status and the cash drawer, on the device stand-in linked
''' at COM&lt;n&gt; in the current folder (where the port is opened by its name), or a file for WINDRV.
''' </summary>
Public Class DeviceTests
    Private Shared moRandom As New Random()

    ''' <summary>Starts a device that gives psStatus and keeps what it receives in psOut; returns its port name.</summary>
    Private Shared Function StartDevice(ByVal psStatus As String, ByVal psOut As String, ByRef poDevice As Process) As String
        Dim lsPort As String = "COM" & moRandom.Next(10000, 99999)
        Dim lsLink As String = Path.Combine(Directory.GetCurrentDirectory(), lsPort)
        poDevice = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}"" ""{1}"" {2} ""{3}""",
                                 Path.Combine(Start.RepoDir, "stubs", "device.sh"), lsLink, psStatus, psOut)) With {.UseShellExecute = False})
        For liTry As Integer = 1 To 100
            If File.Exists(lsLink) Then Exit For
            Threading.Thread.Sleep(50)
        Next
        Return lsPort
    End Function

    Private Shared Sub StopDevice(ByVal poDevice As Process, ByVal psPort As String)
        poDevice.Kill()
        poDevice.WaitForExit()
        File.Delete(Path.Combine(Directory.GetCurrentDirectory(), psPort))
    End Sub

    ''' <summary>The bytes in psOut once piCount have arrived (or after 5 seconds).</summary>
    Private Shared Function Received(ByVal psOut As String, ByVal piCount As Integer) As String
        Dim ldEnd As Date = Now.AddSeconds(5)
        Do While New FileInfo(psOut).Length < piCount And Now < ldEnd
            Threading.Thread.Sleep(50)
        Loop
        Return HexDumpA(File.ReadAllBytes(psOut), 100, " ")
    End Function

    <Fact>
    Public Sub InvoicePrinterWithStatusOKIsReady()
        Start.Run()
        Dim loDevice As Process = Nothing
        Dim lsPort As String = StartDevice("00", Path.Combine(Start.WorkDir, "inv.bin"), loDevice)
        Try
            Assert.True(bmBK3.CheckINVPrint("RP420", lsPort))
        Finally
            StopDevice(loDevice, lsPort)
        End Try
        Assert.DoesNotContain("CheckInvPrint:", Start.LogText())
    End Sub

    <Fact>
    Public Sub InvoicePrinterFaultsAreFalse()
        Start.Run()
        Dim loDevice As Process = Nothing
        Dim lsPort As String = StartDevice("08", Path.Combine(Start.WorkDir, "inv.bin"), loDevice)
        Try
            Assert.False(bmBK3.CheckINVPrint("FE", lsPort))
            Assert.Contains("CheckInvPrint:設備有問題:08 00 00 00", Start.LogText())
            ' The one status byte is taken: the next check waits its second and finds no answer.
            Dim ldStart As Date = Now
            Assert.False(bmBK3.CheckINVPrint("FE", lsPort))
            Assert.InRange((Now - ldStart).TotalSeconds, 1, 3)
            Assert.Contains("CheckInvPrint:連接埠無回應", Start.LogText())
            Assert.False(bmBK3.CheckINVPrint("TM-88", lsPort))
            Assert.Contains("CheckInvPrint:不支援此型別TM-88", Start.LogText())
        Finally
            StopDevice(loDevice, lsPort)
        End Try
        ' A port that does not open and one not named COM are refused; no handle of the process is closed.
        Dim lbStdIn As Boolean = File.Exists("/proc/self/fd/0")
        Assert.False(bmBK3.CheckINVPrint("RP420", lsPort))
        Assert.Contains("CheckInvPrint:無法開啟連接埠:" & lsPort, Start.LogText())
        Assert.False(bmBK3.CheckINVPrint("RP420", "LPT1"))
        Assert.False(bmBK3.CheckINVPrint("RP420", "XYZ"))
        Assert.Equal(lbStdIn, File.Exists("/proc/self/fd/0"))
    End Sub

    <Fact>
    Public Sub CashDrawerKickBytesReachTheDevice()
        Start.Run()
        For Each lsCase As String() In {({"STAR", "07"}), ({"CDPORT", "17"}), ({"", "1B 70 30 32 FA"})}
            Dim lsOut As String = Path.Combine(Start.WorkDir, "cd" & lsCase(0) & ".bin")
            Dim loDevice As Process = Nothing
            Dim lsPort As String = StartDevice("00", lsOut, loDevice)
            Try
                bmBK3.OPENCASHDRAWER(lsCase(0), lsPort)
                Assert.Equal(lsCase(1), Received(lsOut, (lsCase(1).Length + 1) \ 3))
            Finally
                StopDevice(loDevice, lsPort)
            End Try
        Next
        ' WINDRV: the printer named is a file here, and no handle of the process is closed.
        Dim lsPrinter As String = Path.Combine(Start.WorkDir, "POS58")
        Dim lbStdIn As Boolean = File.Exists("/proc/self/fd/0")
        bmBK3.OPENCASHDRAWER("WINDRV", lsPrinter)
        Assert.Equal("1B 70 30 32 FA", HexDumpA(File.ReadAllBytes(lsPrinter), 100, " "))
        Assert.Equal(lbStdIn, File.Exists("/proc/self/fd/0"))
        bmBK3.OPENCASHDRAWER_WINDRV(Path.Combine(Start.WorkDir, "NoDir", "POS58"))
        Assert.Contains("出單機連線錯誤:" & Path.Combine(Start.WorkDir, "NoDir", "POS58"), Start.LogText())
    End Sub
End Class
