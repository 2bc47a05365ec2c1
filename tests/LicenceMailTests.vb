''' <summary>
''' The licence check of the start and the mail to the manager, against the AP7 cloud
''' stand-in (which always refuses) on a port of the test's own, or with nothing listening.
''' </summary>
Public Class LicenceMailTests
    ''' <summary>Starts the cloud stand-in on a free port (piPort) and waits until it listens.</summary>
    Private Shared Function StartCloud(ByRef piPort As Integer) As Process
        ' Binding to port 0 makes the system choose a free port, which is read and then released
        ' so that the script can bind it.
        Dim loListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        loListener.Start()
        piPort = CType(loListener.LocalEndpoint, Net.IPEndPoint).Port
        loListener.Stop()
        ' bash runs the script directly, with its path quoted and the port as its one argument.
        Dim loCloud As Process = Process.Start(New ProcessStartInfo("bash", """" & Path.Combine(Start.RepoDir, "stubs", "ap7cloud.sh") & """ " & piPort) With {.UseShellExecute = False})
        ' Tries to connect up to 100 times, 50 ms apart (about 5 s); the process is returned even
        ' if it never listens, and the test's own checks then fail.
        For liTry As Integer = 1 To 100
            Try
                Using New Net.Sockets.TcpClient("127.0.0.1", piPort)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(50)
            End Try
        Next
        Return loCloud
    End Function

    Private Shared Function PortSQL(ByVal piPort As Integer) As String
        ' The AP7Port parameter points the program at the script's port.
        Return "UPDATE xxPARAM SET ParamValue = '" & piPort & "' WHERE ParamID = 'AP7Port'"
    End Function

    Private Shared Function Count(ByVal psText As String) As Integer
        ' Splitting on psText gives one more piece than there are occurrences, so the count is the
        ' length minus 1.
        Return Split(Start.LogText(), psText).Length - 1
    End Function

    <Fact>
    Public Sub FirstRunStartsTheTrialWhichPassesUnasked()
        Start.Run()
        ' A first run with no stored date starts a trial that ends 31 days from today, stored
        ' under AP7\AP7CID\NO.
        Dim lsDateE As String = Format(Today.AddDays(31), "yyyy/MM/dd")
        Assert.Equal(1, Count("本機還沒有取得線上授權, 自動啟用試用模式"))
        Assert.Equal(lsDateE, GetSetting("AP7", "AP7CID", "NO"))
        Assert.True(bmBK3.ChkAuthKey())
        ' 31 days left: the check passes again without a message, a new trial or the cloud.
        Dim lsMsg As String = ""
        ' The date is 31 days away, so the check shows no dialog and sends no command.
        Using loAnswer As New Answer()
            Assert.True(bmBK3.CheckAP7Auth(gsAP7CID, lsMsg))
            Assert.Empty(loAnswer.Texts)
        End Using
        Assert.Equal(lsDateE, GetSetting("AP7", "AP7CID", "NO"))
        Assert.Equal(1, Count("自動啟用試用模式"))
        Assert.Equal(0, Count("SendCMD"))
    End Sub

    <Fact>
    Public Sub ExpiredDateRefusesAndNearExpiryWithoutCIDWarns()
        Start.Run()
        Dim lsMsg As String = ""
        Dim lsToday As String = Format(Today, "yyyy/MM/dd")
        ' An end date of today already counts as expired: the check fails, with one dialog and one
        ' log line showing the date.
        SaveSetting("AP7", "AP7CID", "NO", lsToday)
        Using loAnswer As New Answer()
            Assert.False(bmBK3.CheckAP7Auth("", lsMsg))
            Assert.Equal({"授權使用期限結束:" & lsToday}, loAnswer.Texts.ToArray())
        End Using
        Assert.Equal(1, Count("授權使用期限結束:" & lsToday))
        ' With 10 days left and no CID, the check passes but shows the days left, and it still
        ' sends no command.
        SaveSetting("AP7", "AP7CID", "NO", Format(Today.AddDays(10), "yyyy/MM/dd"))
        Using loAnswer As New Answer()
            Assert.True(bmBK3.CheckAP7Auth("", lsMsg))
            Assert.Equal({"授權使用期限還有:10天"}, loAnswer.Texts.ToArray())
        End Using
        Assert.Equal(0, Count("SendCMD"))
    End Sub

    <Fact>
    Public Sub NearExpiryWithCIDAsksTheCloudWhichRefusesAndNothingChanges()
        Dim liPort As Integer
        Dim lsMsg As String = ""
        Dim lsReturn As String = ""
        Dim lsDateE As String = Format(Today.AddDays(10), "yyyy/MM/dd")
        Dim loCloud As Process = StartCloud(liPort)
        Try
            ' Setting the AP7CID parameter to AB123 gives gsAP7CID, and the end date is then kept
            ' under the CID's own key instead of NO.
            Start.Run(psSQL:=PortSQL(liPort) & ";UPDATE xxPARAM SET ParamValue = 'AB123' WHERE ParamID = 'AP7CID'")
            Assert.Equal("AB123", gsAP7CID)
            SaveSetting("AP7", "AP7CID", "AB123", lsDateE)
            Using loAnswer As New Answer()
                ' With a CID and 10 days left, the check asks the cloud without showing anything;
                ' the refusal is only logged, and the check still returns True with the date
                ' unchanged.
                Assert.True(bmBK3.CheckAP7Auth(gsAP7CID, lsMsg))
                Assert.Empty(loAnswer.Texts)
            End Using
            ' The command is AP7SCUST_CHK00 followed by the CID.
            Assert.Equal(1, Count("SendCMD:AP7SCUST_CHK00AB123"))
            Assert.Equal(1, Count("主機回應錯誤: AP7SCUST_CHK99REFUSED"))
            Assert.Equal(lsDateE, GetSetting("AP7", "AP7CID", "AB123"))
            Assert.Equal("", GetSetting("AP7", "AP7CID", "NO"))
            ' CheckCustReg returns the reply after its AP7SCUST_CHK prefix, here "99REFUSED", and
            ' returns False.
            Assert.False(bmBK3.CheckCustReg(gsAP7CID, lsReturn))
            Assert.Equal("99REFUSED", lsReturn)
        Finally
            ' Killing the script leaves the port closed for the part below.
            loCloud.Kill()
            loCloud.WaitForExit()
        End Try
        ' Nothing listens now: the refused connection is logged; only a refusal of the cloud fails
        ' the checks.
        Using loAnswer As New Answer()
            Assert.True(bmBK3.CheckAP7Auth(gsAP7CID, lsMsg))
            Assert.Empty(loAnswer.Texts)
        End Using
        ' Each check that cannot connect logs one connect error and one unreachable message, and
        ' it passes.
        Assert.Equal(1, Count("SockConnect Error:"))
        Assert.Equal(1, Count("無法連線到雲服務:127.0.0.1/" & liPort))
        Assert.True(bmBK3.CheckCustReg(gsAP7CID, lsReturn))
        Assert.Equal(2, Count("無法連線到雲服務:127.0.0.1/" & liPort))
        Assert.Equal(lsDateE, GetSetting("AP7", "AP7CID", "AB123"))
    End Sub

    <Fact>
    Public Sub MailWithAnAddressStopsAtTheRefusedRegistration()
        Dim liPort As Integer
        Dim loCloud As Process = StartCloud(liPort)
        Try
            Start.Run(psSQL:=PortSQL(liPort) & ";INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('AP7EMail', 'boss@shop.example/chef@shop.example')")
            ' With AP7EMail set, each of the three senders first checks the registration with an
            ' empty CID and stops on the refusal.
            Assert.False(bmBK3.SendAP7Mail("", "日報", "本日營業額", ""))
            Assert.Equal(1, Count("AP7EMailType: =>127.0.0.1"))
            Assert.False(bmBK3.SendByHinet("boss@shop.example", "日報", "本日營業額", ""))
            Using loAnswer As New Answer()
                ' Of the three calls, only this one shows the refusal in a dialog; the other two
                ' only log it.
                Assert.False(bmBK3.SendByGMail("", "日報", "本日營業額", "", False))
                Assert.Equal({"授權檢查失敗:99REFUSED"}, loAnswer.Texts.ToArray())
            End Using
            ' The vbLf at the end of the pattern shows that nothing follows "00" in each sent
            ' command.
            Assert.Equal(3, Count("SendCMD:AP7SCUST_CHK00" & vbLf))
            Assert.Equal(3, Count("授權檢查失敗:99REFUSED"))
            Assert.Equal(0, Count("未設定主管郵箱"))
        Finally
            loCloud.Kill()
            loCloud.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub MailWithoutAnAddressIsLoggedAndFalse()
        Dim liPort As Integer
        Dim loCloud As Process = StartCloud(liPort)
        Try
            Start.Run(psSQL:=PortSQL(liPort))
            Assert.False(bmBK3.SendAP7Mail("", "日報", "本日營業額", ""))
            Assert.False(bmBK3.SendByHinet("", "日報", "本日營業額", ""))
            Assert.False(bmBK3.SendByGMail("", "日報", "本日營業額", ""))
            ' Without AP7EMail, every sender logs the missing-address message and sends no
            ' command.
            Assert.Equal(3, Count("未設定主管郵箱:AP7EMail參數"))
            Assert.Equal(0, Count("SendCMD"))
            ' AP7EMail2 alone is an address for SendAP7Mail only.
            Start.Sql("INSERT INTO xxPARAM (ParamID, ParamValue) VALUES ('AP7EMail2', 'chef@shop.example')")
            ' SendByHinet still logs the missing address (4 in all), while SendAP7Mail accepts
            ' AP7EMail2 and reaches the registration check, whose refusal is logged once.
            Assert.False(bmBK3.SendByHinet("", "日報", "本日營業額", ""))
            Assert.Equal(4, Count("未設定主管郵箱"))
            Assert.False(bmBK3.SendAP7Mail("", "日報", "本日營業額", ""))
            Assert.Equal(4, Count("未設定主管郵箱"))
            Assert.Equal(1, Count("授權檢查失敗:99REFUSED"))
        Finally
            loCloud.Kill()
            loCloud.WaitForExit()
        End Try
    End Sub
End Class
