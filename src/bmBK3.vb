Partial Module bmBK3
    ''' <summary>
    ''' Customer ID sent to the cloud service. SendAP7Mail, SendByHinet and SendByGMail pass it to
    ''' CheckCustReg before they build any mail object.
    ''' </summary>
    Public gsAP7CID As String
    ''' <summary>
    ''' CheckCustMCDateE and CheckCustReg open their TCP connections to this host and to gsAP7Port.
    ''' In SendAP7Mail's default mail type, it is also the SMTP host and the domain of the sender
    ''' address.
    ''' </summary>
    Public gsAP7Host As String
    Public gsAP7UpDir As String
    Public gsAP7Port As String
    ''' <summary>
    ''' Kept as text, but SendAP7Mail assigns it to an Integer port. Non-numeric text raises a
    ''' conversion error there, and the function returns False.
    ''' </summary>
    Public gsAP7SMTPPort As String
    Public gsUseBKPOS01 As String
    Public gsStartPOS As String
    Public gsTableService As String
    Public gsServerID As String
    Public gsSingleSEQ As String

    Public goFC_IDMENU As FitsConnection

    Public gvConvUTF8 As String

    Public gBK35EXEPATH As String

    Public gAP7Path As String
    Public gvBakPath As String
    Public gvUseInvE As String
    ''' <summary>
    ''' WriteInvE writes the item lines only when this is exactly "Y". Any other value, including
    ''' empty, writes the header line alone.
    ''' </summary>
    Public gvInvE_D As String
    Public gvInputCustCheck As String
    Public gsLoginCheck As String
    Public gsCasherNeedCard As String
    Public gsServiceNoCheck As String
    Public gsServiceNoReturn As String
    Public gvReturnPassword As String
    Public gvCashDrawerPassword As String
    Public gvInvE As String
    Public gvICType As String
    Public gvPrintPackALL As String
    Public gvFreeDrinkSet As String
    Public gvCalAmtMode As String

    Public gvInvELog As String

    Public gvHideCheckNo As String
    Public gdVIPPointRate As Decimal
    Public gvICPointRate As String
    Public gvCalcCashDrawerAmt As String
    Public gvTblStatusCheck As String

    Public gOPShift As String
    Public gCashRegWav As String
    Public gsInputCustCount As String
    Public gvLastCheckInfo

    Public gImgFilePath
    Public gvPrintRptSum
    Public gsMatAPP
    Public gsPOAPP
    Public gsVIPAPP
    Public gvKPSplitS1item
    Public gvKPSplitS2item
    Public gvS2ItemDeductAmt

    Public Const gCOLOR_ALERT = &HC000C0

    Public gvInputServID
    Public gvInputCardType
    Public gvKPPrintItemCode
    Public Const C_ITEMPRICEOFF = 0.01
    ''' <summary>
    ''' CalcProdDiffAmt leaves out of its main sales query any order item whose RefKPType equals
    ''' this code.
    ''' </summary>
    Public Const C_PREPAYCODE = "NI"
    Public gvInputSignID
    Public gvKPFontSize As Integer
    Public gvUseXPay
    Public gvCheckSetS2
    Public gvCheckLastOrderTime
    Public gvUseItemReturn
    Public gvSetOrderItemCode
    Public gvAutoAddS2item
    Public gvAutoSet
    Public gvInvAdjustIA
    Public gvCheckLOITEM
    Public gvKPPrintPrice
    Public gvInvPrintTime
    Public gsBatchKey As String
    Public gvDeductAmtCap
    Public gvCalcWeekDayNS
    Public gvHideTimeMark
    Public gvOpenTableFirst

    ''' <summary>
    ''' These start as empty strings, so comparing them with "" works before anything assigns them.
    ''' </summary>
    Public gOPDate As String = ""
    Public gStoreID As String = ""
    Public gvNoByDate As String = ""
    Public gPOSID As String = ""
    Public gvCustApp As String = ""
    Public gvCDType As String = ""
    Public gvCDPort As String = ""
    Public gvUCardPayType As String = ""

    ''' <summary>
    ''' Checks the licence period against an expiry date stored in the registry under section
    ''' AP7CID. If no date is stored, it writes a 31-day trial date. Zero or fewer remaining days
    ''' fails with a message. From 1 to 30 days it warns, and when a CID is given it asks the server
    ''' for the current date and stores it if it differs. Any positive remaining count returns True.
    ''' </summary>
    Public Function CheckAP7Auth(psAP7CID As String, ByRef psErrMsg As String) As Boolean
        On Error GoTo ErrorHandler

        Dim lsMCDateC As String
        Dim lsChkErrMsg As String
        Dim ldMCDateC As Date
        Dim liMCDays As Integer
        Dim lsMCDateE As String
        Dim lsCustReg As String
        Dim lbSucc As Boolean

        Dim lsErrMsg As String = ""

        lbSucc = False

        lsCustReg = ""
        ' An empty CID maps to the value name "NO", so every run without a CID reads and writes
        ' the same trial entry.
        If psAP7CID = "" Then
            lsCustReg = "NO"
        Else
            lsCustReg = psAP7CID
        End If

        ' GetSetting reads from the per-user registry area used by VB's settings functions. The
        ' default "" means that no date has been stored yet.
        lsMCDateE = GetSetting("AP7", "AP7CID", lsCustReg, "")
        If lsMCDateE = "" Then
            '如未設定有效期限, 設定為31天試用
            lsErrMsg = _T("本機還沒有取得線上授權, 自動啟用試用模式")
            WriteLog(lsErrMsg)
            ' Example: the first run gives today plus 31 days, so liMCDays is 31. That is above
            ' 30, so the first run passes without showing any message.
            liMCDays = 31
            ldMCDateC = DateAdd(DateInterval.Day, liMCDays, Date.Today)
            ' The date is stored as text formatted by FormatFS with gCalendar and later read back
            ' through CVDate, so that format must be one CVDate can parse.
            lsMCDateE = FormatFS(ldMCDateC, gCalendar)
            SaveSetting("AP7", "AP7CID", lsCustReg, lsMCDateE)
        Else
            ' DateDiff counts whole days from today to the stored date. A stored date of tomorrow
            ' gives 1; today's date gives 0, which falls into the expired branch below.
            liMCDays = DateDiff(DateInterval.Day, Date.Today, CVDate(lsMCDateE))
        End If

        ' Zero or negative means expired, and lbSucc stays False.
        If liMCDays <= 0 Then
            '授權期限  結束
            lsErrMsg = _T("授權使用期限結束") & ":" & lsMCDateE
            WriteLog(lsErrMsg)
            frmMsg.ShowMsg(lsErrMsg)
        Else
            ' Only the last 30 days produce a warning or a server check. A longer remaining period
            ' passes silently.
            If liMCDays <= 30 Then
                If psAP7CID = "" Then
                    '未設定CID 不連網
                    lsErrMsg = _T("授權使用期限還有:") & liMCDays & _T("天")
                    WriteLog(lsErrMsg)
                    frmMsg.ShowMsg(lsErrMsg)
                Else
                    ' If the server call fails, nothing is shown and the stored date is kept. The
                    ' result is still True, because lbSucc is set after this block.
                    If CheckCustMCDateE(psAP7CID, lsMCDateC, lsChkErrMsg) Then
                        If lsMCDateC <> "" Then
                            ' This is a plain string comparison, so a server date in any other
                            ' text form counts as a new date and is saved.
                            If lsMCDateC = lsMCDateE Then
                                lsErrMsg = _T("授權使用期限還有:") & liMCDays & _T("天")
                                WriteLog(lsErrMsg)
                                frmMsg.ShowMsg(lsErrMsg)
                            Else
                                lsErrMsg = _T("取得授權使用期限:") & lsMCDateC
                                WriteLog(lsErrMsg)
                                ' The recount from the server date only decides whether to show a
                                ' warning. Success was already decided from the stored date.
                                liMCDays = DateDiff(DateInterval.Day, Date.Today, CVDate(lsMCDateC))
                                '更新授權到期日
                                SaveSetting("AP7", "AP7CID", psAP7CID, lsMCDateC)
                                ' Once a date is stored under the real CID, the shared "NO" trial
                                ' entry is emptied.
                                SaveSetting("AP7", "AP7CID", "NO", "")
                                If liMCDays <= 30 Then
                                    lsErrMsg = _T("授權使用期限還有:") & liMCDays & _T("天")
                                    WriteLog(lsErrMsg)
                                    frmMsg.ShowMsg(lsErrMsg)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            lbSucc = True
        End If

ExitProc:
        On Error Resume Next
        Return lbSucc
' ErrorProc handles the error, and Resume Next carries on with the statement after the one that
' failed.
ErrorHandler:
        ErrorProc("CheckAP7Auth")
        Resume Next

    End Function

    ''' <summary>
    ''' Returns the first field of the first line of a comma-separated file in the format written by
    ''' WriteInvLast. It returns "" when the file is missing, when the line has fewer than two
    ''' fields, or when an error occurs.
    ''' </summary>
    Public Function GetInvLast(psFileName As String) As String
        Dim lsLine As String
        Dim larrLast() As String
        Dim lvTemp

        On Error GoTo ErrorHandler

        GetInvLast = ""

        If Not FileExists(psFileName) Then
            Exit Function
        End If

        Dim objRead As System.IO.StreamReader
        ' Encoding.Default matches the encoding WriteInvLast uses, so non-ASCII text reads back
        ' unchanged.
        objRead = New System.IO.StreamReader(psFileName, System.Text.Encoding.Default)

        lsLine = objRead.ReadLine()
        larrLast = Split(lsLine, ",")
        lvTemp = ""
        ' UBound >= 1 requires at least two fields. Example: "B0002,B0001" splits into two parts
        ' and returns "B0002"; a line with no comma returns "".
        If UBound(larrLast) >= 1 Then
            '格式 OK
            lvTemp = Trim(larrLast(0))
        End If
        GetInvLast = lvTemp

ExitProc:
        ' Close runs under Resume Next, so an error while closing cannot escape this function.
        On Error Resume Next
        objRead.Close()
        Exit Function
ErrorHandler:
        ErrorProc("GetInvLast")
        Resume Next

    End Function

    ''' <summary>
    ''' Overwrites the file (append is False) with a single line "next,last" and an optional third
    ''' field. Example: ("B0002","B0001","B9999") writes "B0002,B0001,B9999", and GetInvLast would
    ''' then return "B0002".
    ''' </summary>
    Public Function WriteInvLast(pvNextInvNo As String, pvLastInvNo As String, psFileName As String,
                                 Optional pvMaxInvNo As String = "") As Boolean

        Dim lsLine As String
        Dim objWrite As System.IO.StreamWriter

        On Error GoTo ErrorHandler

        WriteInvLast = False
        objWrite = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.Default)
        lsLine = pvNextInvNo & "," & pvLastInvNo
        ' The third field is added only when non-empty, so a two-field line still passes
        ' GetInvLast's check.
        If pvMaxInvNo <> "" Then
            lsLine = lsLine & "," & pvMaxInvNo
        End If
        objWrite.WriteLine(lsLine)
        WriteInvLast = True

ExitProc:
        On Error Resume Next
        objWrite.Close()
        Exit Function
ErrorHandler:
        ErrorProc("WriteInvLast")
        ' Jumping to ExitProc closes the writer, and the function returns False because the
        ' success flag was never set.
        Resume ExitProc
        Resume Next

    End Function

    ''' <summary>
    ''' Overwrites the file with psText as its first line, followed by one line per item when
    ''' gvInvE_D is "Y". It returns True only after every write succeeds; on error the writer is
    ''' closed and False is returned.
    ''' </summary>
    Public Function WriteInvE(psText As String, plsItems As List(Of String), psFileName As String) As Boolean
        Dim objWrite As System.IO.StreamWriter
        Dim lsTemp As String

        On Error GoTo ErrorHandler

        WriteInvE = False

        objWrite = New System.IO.StreamWriter(psFileName, False, System.Text.Encoding.Default)

        objWrite.WriteLine(psText)

        ' When the flag is not "Y", plsItems is never enumerated, so it is not touched at all.
        If gvInvE_D = "Y" Then
            For Each lsTemp In plsItems
                objWrite.WriteLine(lsTemp)
            Next
        End If

        WriteInvE = True

ExitProc:
        On Error Resume Next
        objWrite.Close()
        Exit Function
ErrorHandler:
        ErrorProc("WriteInvE")
        Resume ExitProc
        Resume Next

    End Function

    ''' <summary>
    ''' Connects to gsAP7Host:gsAP7Port and sends "AP7SCUST_CHK" followed by a two-character server
    ''' code and the CID. The reply's characters 13–14 are a status, where "00" means success, and
    ''' the text from character 15 on is returned as the expiry date. Any failure returns False with
    ''' the reason in psErrMsg.
    ''' </summary>
    Public Function CheckCustMCDateE(psAP7CID As String, ByRef psMCDateE As String, ByRef psErrMsg As String) As Boolean
        Dim loTcpClient As System.Net.Sockets.TcpClient
        Dim loStream As System.Net.Sockets.NetworkStream
        Dim lsCMD As String
        Dim liTimeOut As Integer
        Dim lbSockConnect As Boolean
        Dim lbSockSendRecv As Boolean
        Dim lsWaitEnd As String

        Dim lsServerCode As String

        On Error GoTo ErrorHandler

        Dim lsErrMsg As String = ""

        CheckCustMCDateE = False

        loTcpClient = New System.Net.Sockets.TcpClient

        lbSockConnect = SockConnect(loTcpClient, gsAP7Host, gsAP7Port, lsErrMsg, 30)
        If Not lbSockConnect Then
            WriteLog("SockConnect Error:" & lsErrMsg)
            lsErrMsg = _T("無法連線到雲服務") & ":" & gsAP7Host & "/" & gsAP7Port
            WriteLog(lsErrMsg)
            psErrMsg = lsErrMsg
            GoTo ExitProc
        End If

        loStream = loTcpClient.GetStream

        lsCMD = ""
        lsServerCode = ""
        ' The code is always two characters, "GB" or "00", so the CID always starts at character
        ' 15 of the command.
        If LLID = "GB" Then
            lsServerCode = LLID
        Else
            lsServerCode = "00"
        End If

        lsCMD = "AP7SCUST_CHK" & lsServerCode
        lsCMD = lsCMD & psAP7CID

        lsErrMsg = ""
        WriteLog("SendCMD:" & lsCMD)

        lsWaitEnd = "Y"
        ' The reply comes back through the same lsErrMsg variable, which is why the code below
        ' parses lsErrMsg.
        lbSockSendRecv = SockSendRecv(loStream, lsCMD, lsErrMsg, lsWaitEnd, 30)
        If Not lbSockSendRecv Then
            lsErrMsg = _T("連線錯誤, 回應") & ":" & lsErrMsg
            WriteLog(lsErrMsg)
            psErrMsg = lsErrMsg
            GoTo ExitProc
        End If
        ' Mid is 1-based. Example: for a reply made of 12 characters, then "00", then the date
        ' text, the check passes and psMCDateE receives the date text.
        If Mid(lsErrMsg, 13, 2) <> "00" Then
            lsErrMsg = _T("主機回應錯誤:") & " " & lsErrMsg
            WriteLog(lsErrMsg)
            psErrMsg = lsErrMsg
            GoTo ExitProc
        End If

        psMCDateE = Mid(lsErrMsg, 15)
        CheckCustMCDateE = True

ExitProc:
        On Error Resume Next
        ' If the connection failed, loStream was never assigned. The error this raises is ignored
        ' under Resume Next, and the client is still closed.
        loStream.Close()
        loTcpClient.Close()
        Exit Function
ErrorHandler:
        ErrorProc("CheckCustMCDateE")
        Resume Next

    End Function

    ''' <summary>
    ''' Uses the same command and reply layout as CheckCustMCDateE, but serves as the licence gate
    ''' for the mail senders. When the server status is not "00" it returns False, and psReturnMsg
    ''' holds the reply from the status onward. On status "00", psReturnMsg gets the text from
    ''' character 15.
    ''' </summary>
    Public Function CheckCustReg(psAP7CID As String, ByRef psReturnMsg As String) As Boolean
        Dim loTcpClient As System.Net.Sockets.TcpClient
        Dim loStream As System.Net.Sockets.NetworkStream
        Dim lsCMD As String
        Dim liTimeOut As Integer
        Dim lbSockConnect As Boolean
        Dim lbSockSendRecv As Boolean
        Dim lsWaitEnd As String

        Dim lsServerCode As String

        On Error GoTo ErrorHandler

        Dim lsErrMsg As String = ""

        CheckCustReg = True

        loTcpClient = New System.Net.Sockets.TcpClient

        lbSockConnect = SockConnect(loTcpClient, gsAP7Host, gsAP7Port, lsErrMsg, 30)
        If Not lbSockConnect Then
            WriteLog("SockConnect Error:" & lsErrMsg)
            lsErrMsg = _T("無法連線到雲服務") & ":" & gsAP7Host & "/" & gsAP7Port
            WriteLog(lsErrMsg)
            GoTo ExitProc
        End If

        loStream = loTcpClient.GetStream

        lsCMD = ""
        lsServerCode = ""
        If LLID = "GB" Then
            lsServerCode = LLID
        Else
            lsServerCode = "00"
        End If

        lsCMD = "AP7SCUST_CHK" & lsServerCode
        lsCMD = lsCMD & psAP7CID

        lsErrMsg = ""
        WriteLog("SendCMD:" & lsCMD)

        lsWaitEnd = "Y"
        lbSockSendRecv = SockSendRecv(loStream, lsCMD, lsErrMsg, lsWaitEnd, 30)
        If Not lbSockSendRecv Then
            lsErrMsg = _T("連線錯誤, 回應") & ":" & lsErrMsg
            WriteLog(lsErrMsg)
            psReturnMsg = lsErrMsg
            GoTo ExitProc
        End If
        If Mid(lsErrMsg, 13, 2) <> "00" Then
            CheckCustReg = False
            psReturnMsg = Mid(lsErrMsg, 13)
            GoTo ExitProc
        End If

        psReturnMsg = Mid(lsErrMsg, 15)

ExitProc:
        On Error Resume Next
        loStream.Close()
        loTcpClient.Close()
        Exit Function
ErrorHandler:
        ErrorProc("CheckCustReg")
        Resume Next

    End Function

    ''' <summary>
    ''' Resolves the recipients, chooses SMTP settings from the AP7MailType parameter, passes the
    ''' CheckCustReg gate, and then sends a plain-text UTF-8 mail with an optional attachment. It
    ''' returns True only after Send completes.
    ''' </summary>
    Public Function SendAP7Mail(psMailTo As String, psSubject As String, psMailText As String, psAttachFile As String, Optional pbSilentMode As Boolean = True) As Boolean
        Dim lsHost As String = ""
        Dim lsUsr As String = ""
        Dim lsPW As String = ""
        Dim liPort As Integer
        Dim lbEnableSSL As Boolean
        Dim lbUseAuth As Boolean
        Dim loSMTP As System.Net.Mail.SmtpClient
        Dim loMsg As System.Net.Mail.MailMessage
        Dim lsMailTo As String
        Dim lsMailType As String
        Dim lsMsg As String
        Dim lsReturn As String = ""

        On Error GoTo ErrorHandler

        SendAP7Mail = False

        lsMailTo = psMailTo
        ' With no recipient given, the AP7EMail and AP7EMail2 parameters are joined with a comma.
        ' For example, "a@x" and "b@y" give "a@x,b@y", and only the second set gives "b@y".
        If lsMailTo = "" Then
            lsMailTo = goFC.Param("AP7EMail")
            Dim lsAP7Email2 As String = goFC.Param("AP7EMail2")
            If lsAP7Email2 <> "" Then
                If lsMailTo <> "" Then lsMailTo = lsMailTo & ","
                lsMailTo = lsMailTo & lsAP7Email2
            End If
        End If

        ' Slash separators become commas, because MailAddressCollection.Add accepts a
        ' comma-separated list. For example, "a@x/b@y" becomes "a@x,b@y".
        If InStr(lsMailTo, "/", CompareMethod.Text) > 0 Then
            lsMailTo = lsMailTo.Replace("/", ",")
        End If
        If lsMailTo = "" Then
            lsMsg = _T("未設定主管郵箱") & ":" & _T("AP7EMail參數")
            WriteLog(lsMsg)
            Exit Function
        End If

        lsMailType = goFC.Param("AP7MailType")

        ' The type is upper-cased, so "gmail" and "GMAIL" choose the same case, and an empty value
        ' behaves like "AP7".
        Select Case lsMailType.ToUpper
            Case "", "AP7"
                ' In the default case, recipients containing the text tested here are handed to
                ' SendByGMail. Its result is returned without the settings or logging below.
                If InStr(lsMailTo, "selvilix", CompareMethod.Text) > 0 Then
                    lsMsg = _T("使用pos.relay郵箱發送")
                    SendAP7Mail = SendByGMail(lsMailTo, psSubject, psMailText, psAttachFile, pbSilentMode)
                    Exit Function
                End If

                lbUseAuth = False
                lsHost = gsAP7Host
                lsUsr = "ap7@" & gsAP7Host
                lsPW = "<AP7_SMTP_PASSWORD>"
                ' This is an implicit String-to-Integer conversion of the configured SMTP port.
                liPort = gsAP7SMTPPort
                lbEnableSSL = False

            Case "HINET"
                lsUsr = "pos.notify@mail.example"
                lsPW = "<HINET_SMTP_PASSWORD>"
                lsHost = "msa.hinet.net"
                liPort = 25
                lbEnableSSL = False

            Case "GMAIL"
                lsUsr = "pos.relay@mail.example"
                lsPW = "<GMAIL_SMTP_PASSWORD>"
                lsHost = "smtp.gmail.com"
                liPort = 587
                lbEnableSSL = True

        End Select

        lsMsg = "AP7EMailType: " & lsMailType & "=>" & lsHost
        WriteLog(lsMsg)

        ' The licence check runs after the settings are chosen but before any SMTP object exists.
        ' A failure is shown to the user only when pbSilentMode is False.
        If Not CheckCustReg(gsAP7CID, lsReturn) Then
            lsMsg = _T("授權檢查失敗") & ":" & lsReturn
            WriteLog(lsMsg)
            If Not pbSilentMode Then
                frmMsg.ShowMsg(lsMsg)
            End If
            Exit Function
        End If

        loSMTP = New System.Net.Mail.SmtpClient
        loMsg = New System.Net.Mail.MailMessage

        loSMTP.Host = lsHost
        loSMTP.Port = liPort
        loSMTP.EnableSsl = lbEnableSSL
        ' Default credentials are turned off so that the explicit NetworkCredential below is what
        ' the server receives.
        loSMTP.UseDefaultCredentials = False
        loSMTP.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        loSMTP.Credentials = New Net.NetworkCredential(lsUsr, lsPW)

        loMsg.SubjectEncoding = System.Text.Encoding.UTF8
        loMsg.BodyEncoding = System.Text.Encoding.UTF8
        loMsg.IsBodyHtml = False

        loMsg.From = New System.Net.Mail.MailAddress(lsUsr, _T("葆光雲服務"))
        loMsg.To.Add(lsMailTo)

        loMsg.Subject = psSubject
        loMsg.Body = psMailText

        ' A missing attachment is only logged, and the mail is still sent without it.
        If psAttachFile <> "" Then
            '加入附件
            If Not FileExists(psAttachFile) Then
                WriteLog("SendAP7Mail: AttachFIle Not Found")
            Else
                loMsg.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))
            End If
        End If

        ' Send blocks until the server accepts or rejects the message. A rejection throws, and
        ' ErrorSave records it before the function exits with False.
        loSMTP.Send(loMsg)

        ' DoEvents lets the UI process messages that queued while the blocking send ran.
        DoEvents()

        SendAP7Mail = True

ExitProc:
        On Error Resume Next
        ' Disposing the message releases any attachment file it opened. This runs under Resume
        ' Next, so it is harmless when the message was never created.
        loMsg.Dispose()
        loMsg = Nothing
        loSMTP = Nothing
        Exit Function
ErrorHandler:
        ErrorSave("SendAP7Mail")
        Resume ExitProc
        Resume Next

    End Function

    ''' <summary>
    ''' Follows SendAP7Mail's steps, but takes recipients from AP7EMail alone when none are given
    ''' and always uses the fixed settings assigned below. It has the same licence gate, attachment
    ''' handling and False-on-error result.
    ''' </summary>
    Public Function SendByHinet(psMailTo As String, psSubject As String, psMailText As String, psAttachFile As String, Optional pbSilentMode As Boolean = True) As Boolean
        Dim lsHost As String = ""
        Dim lsUsr As String = ""
        Dim lsPW As String = ""
        Dim liPort As Integer
        Dim lbEnableSSL As Boolean
        Dim loSMTP As System.Net.Mail.SmtpClient
        Dim loMsg As System.Net.Mail.MailMessage
        Dim lsMailTo As String
        Dim lsMsg As String
        Dim lsReturn As String = ""

        On Error GoTo ErrorHandler

        SendByHinet = False

        lsMailTo = psMailTo
        If lsMailTo = "" Then
            lsMailTo = goFC.Param("AP7EMail")
        End If

        If InStr(lsMailTo, "/", CompareMethod.Text) > 0 Then
            lsMailTo = lsMailTo.Replace("/", ",")
        End If
        If lsMailTo = "" Then
            lsMsg = _T("未設定主管郵箱") & ":" & _T("AP7EMail參數")
            WriteLog(lsMsg)
            Exit Function
        End If

        lsHost = "smtp.gmail.com"
        lsUsr = "pos.relay@mail.example"
        lsPW = "<GMAIL_SMTP_PASSWORD>"
        liPort = 587
        lbEnableSSL = True

        ' No SMTP object is created unless the licence check passes.
        If Not CheckCustReg(gsAP7CID, lsReturn) Then
            lsMsg = _T("授權檢查失敗") & ":" & lsReturn
            WriteLog(lsMsg)
            If Not pbSilentMode Then
                frmMsg.ShowMsg(lsMsg)
            End If
            Exit Function
        End If

        loSMTP = New System.Net.Mail.SmtpClient
        loMsg = New System.Net.Mail.MailMessage

        loSMTP.Host = lsHost
        loSMTP.Port = liPort
        loSMTP.Credentials = New Net.NetworkCredential(lsUsr, lsPW)
        loSMTP.EnableSsl = lbEnableSSL

        loMsg.SubjectEncoding = System.Text.Encoding.UTF8
        loMsg.BodyEncoding = System.Text.Encoding.UTF8
        loMsg.IsBodyHtml = False

        loMsg.From = New System.Net.Mail.MailAddress(lsUsr, _T("葆光雲服務"))
        loMsg.To.Add(lsMailTo)

        loMsg.Subject = psSubject
        loMsg.Body = psMailText

        If psAttachFile <> "" Then
            '加入附件
            If Not FileExists(psAttachFile) Then
                WriteLog("SendAP7Mail: AttachFIle Not Found")
            Else
                loMsg.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))
            End If
        End If

        loSMTP.Send(loMsg)

        DoEvents()

        SendByHinet = True

ExitProc:
        On Error Resume Next
        loMsg.Dispose()
        loMsg = Nothing
        loSMTP = Nothing
        Exit Function
ErrorHandler:
        ErrorSave("SendByHinet")
        Resume ExitProc
        Resume Next

    End Function

    ''' <summary>
    ''' Same flow as SendByHinet: recipients default to AP7EMail, fixed settings are used,
    ''' CheckCustReg gates the send, and it returns True only after Send completes. SendAP7Mail
    ''' calls it for recipients that match its test.
    ''' </summary>
    Public Function SendByGMail(psMailTo As String, psSubject As String, psMailText As String, psAttachFile As String, Optional pbSilentMode As Boolean = True) As Boolean
        Dim lsHost As String = ""
        Dim lsUsr As String = ""
        Dim lsPW As String = ""
        Dim liPort As Integer
        Dim lbEnableSSL As Boolean
        Dim loSMTP As System.Net.Mail.SmtpClient
        Dim loMsg As System.Net.Mail.MailMessage
        Dim lsMailTo As String
        Dim lsMsg As String
        Dim lsReturn As String = ""

        On Error GoTo ErrorHandler

        SendByGMail = False

        lsMailTo = psMailTo
        If lsMailTo = "" Then
            lsMailTo = goFC.Param("AP7EMail")
        End If

        If InStr(lsMailTo, "/", CompareMethod.Text) > 0 Then
            lsMailTo = lsMailTo.Replace("/", ",")
        End If
        If lsMailTo = "" Then
            lsMsg = _T("未設定主管郵箱") & ":" & _T("AP7EMail參數")
            WriteLog(lsMsg)
            Exit Function
        End If

        lsHost = "smtp.gmail.com"
        lsUsr = "pos.relay@mail.example"
        lsPW = "<GMAIL_SMTP_PASSWORD>"
        liPort = 587
        lbEnableSSL = True

        If Not CheckCustReg(gsAP7CID, lsReturn) Then
            lsMsg = _T("授權檢查失敗") & ":" & lsReturn
            WriteLog(lsMsg)
            If Not pbSilentMode Then
                frmMsg.ShowMsg(lsMsg)
            End If
            Exit Function
        End If

        loSMTP = New System.Net.Mail.SmtpClient
        loMsg = New System.Net.Mail.MailMessage

        loSMTP.Host = lsHost
        loSMTP.Port = liPort
        loSMTP.Credentials = New Net.NetworkCredential(lsUsr, lsPW)
        loSMTP.EnableSsl = lbEnableSSL

        loMsg.SubjectEncoding = System.Text.Encoding.UTF8
        loMsg.BodyEncoding = System.Text.Encoding.UTF8
        loMsg.IsBodyHtml = False

        loMsg.From = New System.Net.Mail.MailAddress(lsUsr, _T("葆光雲服務"))
        loMsg.To.Add(lsMailTo)

        loMsg.Subject = psSubject
        loMsg.Body = psMailText

        If psAttachFile <> "" Then
            '加入附件
            If Not FileExists(psAttachFile) Then
                WriteLog("SendAP7Mail: AttachFIle Not Found")
            Else
                loMsg.Attachments.Add(New System.Net.Mail.Attachment(psAttachFile))
            End If
        End If

        loSMTP.Send(loMsg)

        DoEvents()

        SendByGMail = True

ExitProc:
        On Error Resume Next
        loMsg.Dispose()
        loMsg = Nothing
        loSMTP = Nothing
        Exit Function
ErrorHandler:
        ErrorSave("SendByGMail")
        Resume ExitProc
        Resume Next

    End Function

    ''' <summary>
    ''' Compares one day's billed sales with ProdRpt figures and fills pFG with one row per matched
    ''' item plus a totals row. Grouped order lines either match a ProdRpt row and go through
    ''' CalcItem, or have their amount added to pdNonProdAmt. A second query then sets pdErrDeptAmt
    ''' to that day's sales by OPDate minus the unmatched amount.
    ''' </summary>
    Public Function CalcProdDiffAmt(psProdDate As String, pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic,
                                    ByRef pdSalesAmt As Decimal, ByRef pdProdSales As Decimal,
                                    ByRef pdPriceDiffAmt As Decimal,
                                    ByRef pdNonProdAmt As Decimal, ByRef pdErrDeptAmt As Decimal) As Boolean
        Dim lsItemName As String
        Dim lsPriceType As String
        Dim ldSumAmt As Decimal
        Dim ldSumCheckAmt As Decimal
        Dim ldNonProdAmt As Decimal
        Dim ldOrderPrice As Decimal
        Dim ldCmpPrice As Decimal
        Dim lsLine As String
        Dim lvCheckSignSum As Decimal
        Dim ldProdSales As Decimal
        Dim lvRS As FitsRS
        Dim lvRSProd As FitsRS
        Dim lsSearch As String
        Dim ldOrderQty As Decimal
        Dim ldProdDiffAmt As Decimal

        Dim lsSearchName As String
        Dim lsLastItemName As String
        Dim lsRealPrice As String
        Dim lsTemp As String
        Dim lsCmp As String
        Dim ldSumAmt2 As Decimal
        Dim ldProdSumAmt As Decimal

        ' There are eight columns, indexed 0 to 7: item name, OP flag, sales quantity, count-sales
        ' quantity, sales amount, count-sales amount, quantity difference and price difference.
        Const C_HEADER As String = "品名|OP|>銷售量|>盤銷量|>銷售額|>盤銷額|>差量|>差價"

        On Error GoTo ErrorHandler

        CalcProdDiffAmt = False

        ' Setting Rows to 1 keeps only the header row, clearing any earlier results before the
        ' header is reapplied.
        pFG.Rows = 1

        GridFunc.FGSetHeader(pFG, _T(C_HEADER))
        pFG.ColWidth(0) = 250
        pFG.ColWidth(1) = 50

        vSQL = ""
        vSQL = vSQL & "SELECT i.ItemName, i.PriceType, i.Price, Sum(i.Qty) as SumQty, Sum(i.Amt) as SumAmt "
        vSQL = vSQL & "  FROM ORDERI i Left Join Ocheck c "
        vSQL = vSQL & "    on i.RefCheckNo = c.CheckNo"
        vSQL = vSQL & " Where c.OPDate = " & goFC.QuotDate(psProdDate)
        vSQL = vSQL & "   AND c.BillTime <> '' "
        vSQL = vSQL & "   AND i.RefCheckNo <> '' "
        ' RefKPType is NULL-checked explicitly, because "<>" against NULL is not true and would
        ' drop ordinary items.
        vSQL = vSQL & "   AND ( i.RefKPType is NULL or i.RefKPType <> '" & C_PREPAYCODE & "' )"
        ' Lines with a negative price are left out, while zero-price lines stay in.
        vSQL = vSQL & "   AND i.Price >= 0 "
        vSQL = vSQL & " GROUP BY i.ItemName, i.PriceType, i.Price"
        vSQL = vSQL & " Order BY i.ItemName, i.PriceType, i.Price"
        lvRS = goFC.Execute(vSQL)

        lsLastItemName = ""
        While Not lvRS.EOF
            lsItemName = lvRS("ItemName")
            lsPriceType = lvRS("PriceType")
            ldOrderQty = ValFS(lvRS("SumQty"))
            ldSumAmt = ValFS(lvRS("SumAmt"))
            ldOrderPrice = ValFS(lvRS("Price"))

            '累算帳單金額
            ldSumCheckAmt = ldSumCheckAmt + ldSumAmt

            ' Items with PriceType "N" are looked up by name plus price in parentheses. For
            ' example, "Tea" at 30 becomes "Tea(30)". The "Y" flag also fills the OP column and is
            ' passed to CalcItem.
            If lsPriceType = "N" Then
                lsSearchName = lsItemName & "(" & ldOrderPrice & ")"
                lsRealPrice = "Y"
            Else
                lsSearchName = lsItemName
                lsRealPrice = ""
            End If

            '進貨/領用
            vSQL = "Select * From ProdRpt"
            vSQL = vSQL & " Where ProdDate = " & goFC.QuotDate(psProdDate)
            vSQL = vSQL & "   And ItemName = " & QuotStr(lsSearchName)
            ' ProdRpt is queried once per grouped row, matching on date and on the name built
            ' above.
            lvRSProd = goFC.Execute(vSQL)

            If lvRSProd.EOF Then
                ' Unmatched groups with a non-zero amount add to pdNonProdAmt, and zero amounts
                ' are ignored.
                If ldSumAmt <> 0 Then
                    ldNonProdAmt = ldNonProdAmt + ldSumAmt
                    lsTemp = lsItemName & "=>" & ldSumAmt
                End If
            Else
                ' Column 0 of the last grid row holds the previous name, or the header text before
                ' any row is added. Example: "Tea" at 30 and at 35 with PriceType not "N": the
                ' first adds a "Tea" row, and the second is skipped, so CalcItem never sees it.
                If lsItemName <> pFG(pFG.Rows - 1, 0) Or lsRealPrice = "Y" Then
                    CalcItem(psProdDate, lsItemName, lsRealPrice, ldOrderPrice, ldOrderQty,
                             ldProdSales, ldSumAmt, ldCmpPrice)
                    ' pdProdSales receives this running sum of the compare amounts, not a
                    ' quantity.
                    ldProdDiffAmt = ldProdDiffAmt + ldCmpPrice

                    lsLine = lsSearchName
                    lsLine = lsLine & vbTab & lsRealPrice
                    lsLine = lsLine & vbTab & ldOrderQty
                    lsLine = lsLine & vbTab & ldProdSales
                    lsLine = lsLine & vbTab & ldSumAmt
                    lsLine = lsLine & vbTab & ldCmpPrice
                    ' The quantity difference is sales quantity minus count-sales quantity, so a
                    ' positive value means more was sold than counted.
                    lsLine = lsLine & vbTab & (ldOrderQty - ldProdSales)
                    ' The price difference is the compare amount minus the sales amount. For
                    ' example, 300 − 270 gives 30. It is left blank when zero, and only non-zero
                    ' values add to pdPriceDiffAmt.
                    ldSumAmt2 = ldCmpPrice - ldSumAmt
                    If ldSumAmt2 <> 0 Then
                        lsLine = lsLine & vbTab & ldSumAmt2
                        ldProdSumAmt = ldProdSumAmt + ldSumAmt2
                    End If
                    pFG.AddItem(lsLine)
                End If
            End If
            lvRS.MoveNext()
        End While

        ' The totals row is added first and then filled by summing rows 1 to Rows−2, which skips
        ' both the header and the totals row itself, in columns 4, 5 and 7.
        lsLine = "合計"
        pFG.AddItem(lsLine)

        pdSalesAmt = ldSumCheckAmt
        pdNonProdAmt = ldNonProdAmt
        pdProdSales = ldProdDiffAmt
        pdPriceDiffAmt = ldProdSumAmt

        pFG(pFG.Rows - 1, 4) = pFG.Aggregate(C1.Win.C1FlexGrid.AggregateEnum.Sum, 1, 4, pFG.Rows - 2, 4)
        pFG(pFG.Rows - 1, 5) = pFG.Aggregate(C1.Win.C1FlexGrid.AggregateEnum.Sum, 1, 5, pFG.Rows - 2, 5)
        pFG(pFG.Rows - 1, 7) = pFG.Aggregate(C1.Win.C1FlexGrid.AggregateEnum.Sum, 1, 7, pFG.Rows - 2, 7)

        Dim ldLastSalesAmt As Decimal
        ' This sum reads ORDERI by its own OPDate without joining to checks, so unbilled lines are
        ' included. RefKPType must be empty, "DO", or start with K or R.
        vSQL = " Select sum( i.Amt ) as sumAmt "
        vSQL = vSQL & "   From orderi i "
        vSQL = vSQL & " WHERE i.OPDate = " & goFC.QuotDate(psProdDate)
        vSQL = vSQL & "   and i.Price >= 0 "
        vSQL = vSQL & "   and ( i.refkptype = '' "
        vSQL = vSQL & "   or i.refkptype = 'DO' "
        vSQL = vSQL & "   or i.refkptype like 'K%' "
        vSQL = vSQL & "   or i.refkptype like 'R%'  ) "
        lvRS = goFC.Execute(vSQL)
        ' Appending "" turns a NULL sum (no matching rows) into text before ValFS converts it.
        ldLastSalesAmt = ValFS(lvRS("SumAmt") & "")
        pdErrDeptAmt = ldLastSalesAmt - pdNonProdAmt

        CalcProdDiffAmt = True

ExitProc:
        On Error Resume Next
        Exit Function
ErrorHandler:
        ErrorProc("CalcProdDiffAmt")
        Resume Next

    End Function

End Module
