''' <summary>Program id mappings and the amount rules.</summary>
Public Class ProgIdAmountTests
    <Fact>
    Public Sub ProgramIdsMapBothWays()
        Start.Run(pbMain:=False)
        ' getAP7ProgID maps BK program ids to AP7 ids by prefix or by whole name, and ids it does
        ' not know, such as BK0216 or XY1, come back unchanged.
        Assert.Equal("APV101", bmBK3.getAP7ProgID("VIP101"))
        Assert.Equal("AP601", bmBK3.getAP7ProgID("BHQ0601"))
        Assert.Equal("APS01", bmBK3.getAP7ProgID("ID0101"))
        Assert.Equal("AP101", bmBK3.getAP7ProgID("BK0101"))
        Assert.Equal("AP402", bmBK3.getAP7ProgID("BKPO"))
        Assert.Equal("APSendHQ", bmBK3.getAP7ProgID("BKSendBHQ"))
        Assert.Equal("BK0216", bmBK3.getAP7ProgID("BK0216"))
        Assert.Equal("XY1", bmBK3.getAP7ProgID("XY1"))
        ' getBKProgID is the reverse mapping and accepts lower case ("ap201").
        Assert.Equal("BK0201", bmBK3.getBKProgID("ap201"))
        Assert.Equal("BKPO", bmBK3.getBKProgID("AP402"))
        Assert.Equal("VIP101", bmBK3.getBKProgID("APV101"))
        Assert.Equal("BKSendBHQ", bmBK3.getBKProgID("APSendHQ"))
        Assert.Equal("AP999", bmBK3.getBKProgID("AP999"))
    End Sub

    <Fact>
    Public Sub AmountsFollowFormatAndMode()
        Using New Answer()
            Start.Run()
        End Using
        Assert.Equal("#,##0", gAmtFmt)
        Assert.Equal(12D, bmBK3.TrimAmtFS(12D))
        bmBK3.gvCalAmtMode = "1"
        ' In mode 1 amounts go down to the whole number below: 12.9 → 12 and −12.3 → −13.
        Assert.Equal(12D, bmBK3.TrimAmtFS(12.9D))
        Assert.Equal(-13D, bmBK3.TrimAmtFS(-12.3D))
        bmBK3.gvCalAmtMode = "2"
        ' In mode 2 halves round up: 12.5 → 13, 12.4 → 12.
        Assert.Equal(13D, bmBK3.TrimAmtFS(12.5D))
        Assert.Equal(12D, bmBK3.TrimAmtFS(12.4D))
        gAmtFmt = "General Number"
        ' With "General Number" the result has one decimal and halves go to the even digit: 2.25 →
        ' 2.2, 2.35 → 2.4.
        Assert.Equal(2.2D, bmBK3.TrimAmtFS(2.25D))
        Assert.Equal(2.4D, bmBK3.TrimAmtFS(2.35D))
        gAmtFmt = "#,##0.0"
        Assert.Equal(1234.6D, bmBK3.TrimAmtFS(1234.56D))
        ' The format is put back because gAmtFmt is shared by later tests.
        gAmtFmt = "#,##0"
    End Sub
End Class
