''' <summary>The message forms shown under Xvfb, answered and timed out.</summary>
Public Class DialogTests
    <Fact>
    Public Sub MsgFormsAnswerAndTimeOut()
        ' pbMain:=False is passed so that the dialogs can be shown on their own; the Answer scopes
        ' below decide how each one ends.
        Start.Run(pbMain:=False)
        Dim loMsg As New frmMsg()
        ' Answer(True) answers every dialog shown in its scope affirmatively and records each
        ' message text in Texts, in order; titles such as "標題" are not recorded.
        Using loAnswer As New Answer(True)
            Assert.True(loMsg.ShowMsg("問題", "標題", True))
            Assert.Equal("標題", loMsg.Text)
            ' Passing False as the third argument makes this a notice rather than a question, and
            ' it still returns True.
            Assert.True(loMsg.ShowMsg("通知", "", False))
            Assert.True(loMsg.ShowMsg("是否", "T", "Y"))
            Assert.True(loMsg.Sure("確認?", "", "好", "不要"))
            Assert.Equal("好", loMsg.cmdOK.Text)
            Assert.Equal({"問題", "通知", "是否", "確認?"}, loAnswer.Texts.ToArray())
        End Using
        Using New Answer(False)
            Assert.False(loMsg.ShowMsg("問題", "", True))
            Assert.False(loMsg.ShowMsg("是否", "T", "Y"))
            ' With "N" as the mode the form is a notice, so it returns True even under a negative
            ' answer, unlike the "Y" question above.
            Assert.True(loMsg.ShowMsg("通知", "T", "N"))
            Assert.False(loMsg.Sure("確認?"))
        End Using
        ' No Answer scope is open here, so the call returns only through its own timeout; the
        ' elapsed time must be at least 1.5 s, more than the 1 passed.
        Dim ldStart As Date = Now
        Assert.True(loMsg.ShowMsg("等待", 1, True))
        Assert.InRange((Now - ldStart).TotalSeconds, 1.5, 10)
        ' ShowGO returns at once, leaving the notice visible without its OK button; after the 3 s
        ' pause its 1 s timer has hidden it.
        loMsg.ShowGO("稍候", "", 1)
        Assert.True(loMsg.Visible)
        Assert.False(loMsg.cmdOK.Visible)
        Pause(3)
        Assert.False(loMsg.Visible)
        ' after the notice timed out, a question waits for its answer (given after 2.5 s)
        Using loAnswer As New Answer(True, 2500)
            Assert.True(loMsg.Sure("確認?"))
            Assert.Equal({"確認?"}, loAnswer.Texts.ToArray())
        End Using
        ' asked while a notice still shows: the notice and its timer give way
        Using loAnswer As New Answer(True, 2500)
            loMsg.ShowGO("稍候", "", 0)
            Assert.True(loMsg.Sure("確認?"))
            loMsg.ShowGO("稍候", "", 0)
            Assert.True(loMsg.ShowMsg("是否", "T", "Y"))
            Assert.Equal({"確認?", "是否"}, loAnswer.Texts.ToArray())
            ' The notice with a 5 s timer is still up when the timed message starts, and that
            ' message still returns True.
            loMsg.ShowGO("稍候", "", 5)
            Assert.True(loMsg.ShowMsg("等待", 1, True))
        End Using
    End Sub

    <Fact>
    Public Sub SureFormAnswers()
        Start.Run(pbMain:=False)
        Dim loSure As New frmSure()
        Using New Answer(True)
            Assert.True(loSure.Sure("繼續?", "", "是的"))
            Assert.Equal("是的", loSure.cmdOK.Text)
            ' ShowMsg without captions resets cmdOK to its default text instead of keeping "是的"
            ' from the earlier Sure call.
            Assert.True(loSure.ShowMsg("繼續?"))
            Assert.Equal("是", loSure.cmdOK.Text)
            Assert.True(loSure.ShowMsg("繼續?", "T", "y", "OK", "NO"))
            Assert.Equal("NO", loSure.cmdExit.Text)
        End Using
        Using New Answer(False)
            Assert.False(loSure.Sure("繼續?"))
            Assert.False(loSure.ShowMsg("繼續?"))
            Assert.True(loSure.ShowMsg("通知", "", False))
            Assert.True(loSure.ShowMsg("通知", "T", "N"))
        End Using
    End Sub
End Class
