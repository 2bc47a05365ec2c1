' Voids and un-voids invoice rows, and rebuilds the e-invoice registry settings from a backup
' folder. InvoiceVoid sets the row's DelMark to 'X'. When gvInvE is "Y" it also writes a one-line
' record into the Void subfolder of the InvE_Dir setting, and on request it calls CheckVoid for
' the linked check number. InvoiceUnVoid undoes this: it deletes that Void file or writes an
' Unvoid record, clears DelMark and calls CheckUnVoid. Both read InvE_Dir from the BK3/IP registry
' section, and RestoreInvE_Reg writes that section after it copies and checks the backup text
' files. xxPARAM maps three columns through FitsData's Item store.
Imports System.IO
Partial Module bmBK3
#Region "電子發票作廢/取消作廢"
    ''' <summary>
    ''' Returns True only when exactly one invoice row was marked and, with pbVoidCheck, CheckVoid
    ''' also succeeded. An unknown number or a zero or multi-row update returns False with no
    ''' message. With pbVoidCheck False the linked check is neither inspected nor voided.
    ''' </summary>
    Public Function InvoiceVoid(ByVal psInvNo As String, Optional ByVal pbVoidCheck As Boolean = True) As Boolean
        On Error GoTo ErrorHand
        InvoiceVoid = False
        Dim oRs As FitsRS
        Dim vPOSID As Object
        Dim lsRNo As Object
        Dim lsCheckNo As Object, lsOpDate As Object
        Dim lsDelMark As Object
        Dim lsBno As Object
        Dim vText As Object
        Dim lsInvE_Dir As String
        ' The path is read up front because it is needed later to build the Void file name. When
        ' gvInvE is "Y", an empty or missing folder stops the void before the database is touched.
        lsInvE_Dir = GetSetting("BK3", "IP", "InvE_Dir", "")
        If gvInvE = "Y" Then
            If lsInvE_Dir = "" Then
                vMsg = "備份路徑錯誤(InvE_Dir)"
                frmMsg.ShowMsg(vMsg, "", False)
                Exit Function
            End If
            If DirExists(lsInvE_Dir) = False Then
                vMsg = "備份路徑錯誤:" & lsInvE_Dir
                frmMsg.ShowMsg(vMsg, "", False)
                Exit Function
            End If
        End If
        If psInvNo = "" Then
            vMsg = "參數錯誤"
            frmMsg.ShowMsg(vMsg, "", False)
            Exit Function
        End If
        ' QuotStr quotes the number into the SQL text. A number with no row reaches EOF and
        ' returns False silently.
        goFC.SQL = " select * from invoice where invno = " & QuotStr(psInvNo, False)
        oRs = goFC.Execute("", 0)
        If oRs.EOF Then
            Exit Function
        Else
            ' Appending "" turns a DBNull column into an empty string, so a null DelMark counts as
            ' not voided in the test below.
            lsRNo = oRs("rno") & ""
            lsOpDate = oRs("opdate") & ""
            lsDelMark = oRs("delmark") & ""
            lsCheckNo = oRs("checkno") & ""
            vPOSID = oRs("POSID") & ""
            lsBno = oRs("BNo") & ""
            ' Any non-empty DelMark counts as already voided, not only 'X'. The current mark is
            ' appended to the message.
            If lsDelMark <> "" Then
                vMsg = "本發票已作廢, 無法執行" & lsDelMark
                frmMsg.ShowMsg(vMsg, "", False)
                Exit Function
            End If
            ' A check already marked 'X' blocks the void before the invoice row is changed. A
            ' missing OCHECK row lets the void go on.
            If pbVoidCheck Then
                vSQL = "Select * From OCHECK "
                vSQL = vSQL & " WHERE CheckNo = " & QuotStr(lsCheckNo, False)
                oRs = goFC.Execute(vSQL, 0)
                If oRs.EOF = False Then
                    vText = oRs("DelMark") & ""
                    If vText = "X" Then
                        vMsg = "對應帳單已作廢, 請用[設定做廢記號]處理, 帳單號:" & lsCheckNo
                        frmMsg.ShowMsg(vMsg, "", False)
                        Exit Function
                    End If
                End If
            End If
            If gvUseInvE = "Y" Then
                ' E-invoice rows can only be changed on the POS whose POSID is stored in the row,
                ' compared against gPOSID.
                If vPOSID <> gPOSID Then
                    vMsg = "電子發票必需在同一台POS機上作異動處理"
                    frmMsg.ShowMsg(vMsg, "", False)
                    Exit Function
                End If
            End If
            vSQL = "UPDATE INVOICE SET DelMark = 'X' "
            vSQL = vSQL & " , UpdDate = " & gGetDate
            vSQL = vSQL & " WHERE InvNo = " & QuotStr(psInvNo, False)
            goFC.Execute(vSQL, vRecAffected)
            ' Exactly one affected row is required. Zero rows, or several rows sharing the number,
            ' end the function with False and nothing is logged.
            If vRecAffected = 1 Then
                WriteAPLog(App.EXEName, "發票作廢", "發票號碼:" & psInvNo, Nothing)
            Else
                Exit Function
            End If
            ' From here, errors are only noted in Err. A failed file write shows a message, the
            ' DelMark update above stays in place, and the function can still return True.
            On Error Resume Next
            Err.Number = 0
            vText = gOPDate & ","                      '營業日 = 設定檔中營業日軟體'營業日 = 確認日期,時間
            vText = vText & FormatFS(Now(), "yyyy/MM/dd") & ","
            vText = vText & FormatFS(Now(), "HH:mm:ss") & ","
            vText = vText & lsBno                   '統一編號
            If gvInvE = "Y" Then
                ' The file is named after the invoice number inside the Void subfolder. For
                ' example, InvE_Dir D:\InvE and number AB12345678 give
                ' D:\InvE\Void\AB12345678.TXT. InvoiceUnVoid looks for this same path to decide
                ' how to undo the void.
                Call WriteText(vText, AddBackslash(lsInvE_Dir, "\") & "Void\" & psInvNo & ".TXT", Nothing)
                If Err.Number <> 0 Then
                    vMsg = "寫入電子發票上傳檔案有問題" & psInvNo
                    WriteAPLog(App.EXEName, "發票作廢", vMsg, Nothing)
                    frmMsg.ShowMsg(vMsg, "", False)
                End If
            End If
            ' Normal trapping is restored before CheckVoid. A runtime error there goes to
            ' ErrorProc and returns False while the invoice stays marked.
            On Error GoTo ErrorHand
        End If
        DoEvents()
        If pbVoidCheck Then
            ' A False from CheckVoid returns False, but the marked invoice row and any Void file
            ' already written are left as they are.
            If CheckVoid(lsCheckNo) Then
            Else
                Exit Function
            End If
        End If
        InvoiceVoid = True
' Every error path arrives here through Resume ExitHand. Resume Next keeps anything at exit from
' re-entering the handler.
ExitHand:
        On Error Resume Next
        Exit Function
' The return value is still False here because it is set True only just before ExitHand.
ErrorHand:
        ErrorProc("InvoiceVoid")
        Resume ExitHand
        Resume Next
    End Function
    ''' <summary>
    ''' Guard failures for an empty number or a bad InvE_Dir return False silently, unlike in
    ''' InvoiceVoid. The current DelMark is not checked, so the function also runs on a row that is
    ''' not voided.
    ''' </summary>
    Public Function InvoiceUnVoid(ByVal psInvNo As String, Optional ByVal pbUnVoidCheck As Boolean = True) As Boolean
        On Error GoTo ErrorHand
        InvoiceUnVoid = False
        Dim oRs As FitsRS
        If psInvNo = "" Then Exit Function
        Dim lsInvE_Dir As String
        lsInvE_Dir = GetSetting("BK3", "IP", "InvE_Dir", "")
        If gvInvE = "Y" Then
            If lsInvE_Dir = "" Then Exit Function
            If DirExists(lsInvE_Dir) = False Then
                Exit Function
            End If
        End If
        goFC.SQL = " select * from invoice where invno = " & QuotStr(psInvNo, False)
        oRs = goFC.Execute("", 0)
        If oRs.EOF Then
            Exit Function
        End If
        Dim lsRNo As Object
        Dim lsInvDate As String
        Dim lsCheckNo As Object, lsDelMark As Object
        Dim lsOpDate As Object, lsPOSID As Object
        Dim lsBNO As String
        ' InvDate is kept for the Unvoid record. CVDate below raises on an empty or non-date
        ' value, which sends control to ErrorProc.
        lsInvDate = oRs("InvDate") & ""
        lsRNo = oRs("rno") & ""
        lsOpDate = oRs("opdate") & ""
        lsDelMark = oRs("delmark") & ""
        lsCheckNo = oRs("checkno") & ""
        lsPOSID = oRs("POSID") & ""
        lsBNO = oRs("BNo") & ""
        If gvUseInvE = "Y" Then
            If lsPOSID <> gPOSID Then
                vMsg = "電子發票必需在同一台POS機上作異動處理"
                frmSure.ShowMsg(vMsg, "", "N", "", "")
                Exit Function
            End If
        End If
        If gvInvE = "Y" Then
            Dim lsFName As Object
            lsFName = AddBackslash(lsInvE_Dir, "\") & "Void\" & psInvNo & ".TXT"
            ' When the Void file from InvoiceVoid still exists, deleting it is the whole file step
            ' and no Unvoid record is written. Otherwise an Unvoid record is produced.
            If FileExists(lsFName) Then
                System.IO.File.Delete(lsFName)
                vSQL = "UPDATE INVOICE SET DelMark = '' "
                vSQL = vSQL & " , UpdDate = " & goFC.GetDateString
                ' RNo is concatenated unquoted, so it must be numeric text. This update is keyed
                ' on RNo, while InvoiceVoid keys on InvNo.
                vSQL = vSQL & " WHERE RNo = " & lsRNo
                goFC.Execute(vSQL, vRecAffected)
                WriteAPLog(App.EXEName, "發票作廢取消", "電子發票號碼:" & psInvNo, Nothing)
            Else
                Dim lsNewFName As String, lsText As String
                lsNewFName = AddBackslash(lsInvE_Dir, "\") & "Unvoid\" & psInvNo & ".TXT"
                lsText = ""
                lsText = psInvNo                        '發票號碼
                ' A finished line has the form AB12345678,<issue yyyy/MM/dd>,<BNo>,<today
                ' yyyy/MM/dd>,<HH:mm:ss>,<fixed reason>.
                lsText = lsText & "," & Format(CVDate(lsInvDate), "yyyy/MM/dd") '開立日期
                lsText = lsText & "," & lsBNO           '統一編號
                lsText = lsText & "," & Format(Now, "yyyy/MM/dd")   '異動開立日期
                lsText = lsText & "," & Format(Now, "HH:mm:ss")  '異動時間
                lsText = lsText & "," & "操作錯誤"              '異動理由=操作錯誤
                ' An existing Unvoid file is only logged. WriteText is still called on the same
                ' path, so a repeated un-void reaches that file again.
                If FileExists(lsNewFName) Then
                    vMsg = "已做過回復發票作業!" & psInvNo
                    WriteAPLog(App.EXEName, "發票作廢", vMsg, Nothing)
                End If
                Call WriteText(lsText, lsNewFName, Nothing)
                If Err.Number <> 0 Then
                    vMsg = "寫入電子發票上傳檔案有問題,無法回復作廢發票:" & psInvNo
                    WriteAPLog(App.EXEName, "發票作廢", vMsg, Nothing)
                    frmSure.ShowMsg(vMsg, "", "N", "", "")
                    Exit Function
                End If
            End If
        End If
        ' This update runs for every invoice that got past the file step, including when gvInvE is
        ' not "Y", and the un-void is logged regardless of the affected-row count.
        vSQL = "UPDATE INVOICE SET DelMark = '' "
        vSQL = vSQL & " , UpdDate = " & goFC.GetDateString
        vSQL = vSQL & " WHERE RNo = " & lsRNo
        gCnt.Execute(vSQL, vRecAffected)
        WriteAPLog(App.EXEName, "發票作廢取消", "發票號碼:" & psInvNo, Nothing)

        ' CheckUnVoid runs last. If it fails, the function returns False with the invoice row
        ' already cleared.
        If pbUnVoidCheck Then
            If CheckUnVoid(lsCheckNo) = False Then
                Exit Function
            End If
        End If
        InvoiceUnVoid = True
ExitHand:
        On Error Resume Next
        Exit Function
ErrorHand:
        ErrorProc("InvoiceUnVoid")
        Resume ExitHand
        Resume Next
    End Function
#End Region
    ''' <summary>
    ''' psBNoDB must equal the BNo in InvData.txt, and psComPort becomes InvPrintPort. Returns True
    ''' only after every file check passes and all settings are saved. Cancelling the confirmation
    ''' or the folder dialog returns False.
    ''' </summary>
    Public Function RestoreInvE_Reg(ByVal psBNoDB As String, ByVal psComPort As String) As Boolean
        On Error GoTo ErrorHand
        RestoreInvE_Reg = False
        Dim lsPath As String, lsSPath As String, lsEPath As String
        Dim oFolder As FolderBrowserDialog
        Dim lsText As String, laAry() As String, lsMsg As String
        Dim lsInvDataFile As String, lsInvLastFile As String, lsInvNoBEFile As String, lsInvNoBENextFile As String
        Dim lsInvYear As String, lsDataTerm As String, lsInvMonth As String, lsApplyNumber As String
        Dim lsMinInvNo As String, lsMaxInvNo As String, lsNextInvNo As String, lsNoBENext As String
        Dim lsMinInvNoBE As String, lsMaxInvNoBE As String
        Dim lsAPIPassword As String, lsBNO As String, lsInvPort As String
        Dim lsPOSID As String, lsQRCode As String
        Dim lsDataYear As String
        Dim oReader As StreamReader
        Dim lbInPlace As Boolean
        ' The user must answer yes to go on; any other answer returns False before any folder is
        ' touched.
        lsMsg = "執行本作業前應先將原機資料庫或基本資料還原, 要繼續作業嗎?"
        If frmSure.ShowMsg(lsMsg, "", True) = False Then Exit Function
        ' The target is D:\InvE, or C:\InvE when D:\ is absent. It is preselected in the dialog
        ' only if it already exists.
        lsPath = "D:\"
        If Not System.IO.Directory.Exists(lsPath) Then lsPath = "C:\"
        lsSPath = lsPath & ("InvE")
        lsEPath = ""
        lsText = ""
        oFolder = New FolderBrowserDialog
        oFolder.ShowNewFolderButton = False
        If DirExists(lsSPath) Then
            oFolder.SelectedPath = lsSPath
        End If
        If oFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            lsEPath = oFolder.SelectedPath
            ' When a different folder is picked, the current target folder is kept under the name
            ' InvE_yyyyMMddHHmm. A fresh target folder is built with ADD, Void, Unvoid and ERR
            ' subfolders, and the backup files are copied in.
            If lsEPath <> lsSPath Then
                lbInPlace = False
                If DirExists(lsSPath) = False Then
                    If MakeDirPath(lsSPath) = False Then
                        lsMsg = _T("無法建立資料夾:", "") & lsSPath
                        frmMsg.ShowMsg(lsMsg, "", False)
                        Exit Function
                    End If
                Else
                    ' RenameDirectory takes only a new name, so the old folder stays beside the
                    ' new one, for example D:\InvE becomes D:\InvE_yyyyMMddHHmm. A second rename
                    ' within the same minute would find that name taken and go to ErrorProc.
                    My.Computer.FileSystem.RenameDirectory(lsSPath, "InvE_" & Format(Date.Now, "yyyyMMddHHmm"))
                    If MakeDirPath(lsSPath) = False Then
                        lsMsg = _T("無法建立資料夾:", "") & lsSPath
                        frmMsg.ShowMsg(lsMsg, "", False)
                        Exit Function
                    End If
                End If
                If MakeDirPath(lsSPath & "\ADD") = False Then
                    lsMsg = _T("無法建立資料夾:", "") & lsSPath & "\ADD"
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                Dim lsVoidPath As String
                lsVoidPath = lsSPath & "\Void"
                If MakeDirPath(lsVoidPath) = False Then
                    lsMsg = _T("無法建立資料夾:", "") & lsVoidPath
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                lsVoidPath = lsSPath & "\Unvoid"
                If MakeDirPath(lsVoidPath) = False Then
                    lsMsg = _T("無法建立資料夾:", "") & lsVoidPath
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
                lsVoidPath = lsSPath & "\ERR"
                If MakeDirPath(lsVoidPath) = False Then
                    lsMsg = _T("無法建立資料夾:", "") & lsVoidPath
                    frmMsg.ShowMsg(lsMsg, "", False)
                    Exit Function
                End If
            Else
                ' Picking the target folder itself means restoring in place: no folders are built,
                ' nothing is copied, and the files are read where they are.
                lbInPlace = True
            End If
            lsInvDataFile = lsEPath & "\InvData.txt"
            If FileExists(lsInvDataFile) = False Then
                lsMsg = _T("無法還原設定:InvData.txt找不到", "")
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            Else
                If lbInPlace = False Then
                    ' File.Copy without overwrite works here because the target folder has just
                    ' been made afresh.
                    File.Copy(lsInvDataFile, lsSPath & "\InvData.txt")
                End If
            End If
            ' From here each path points at the copy inside lsSPath, so the reads below use the
            ' same files whether or not the restore is in place.
            lsInvDataFile = lsSPath & "\InvData.txt"
            lsInvLastFile = lsEPath & "\InvLast.txt"
            If FileExists(lsInvLastFile) = False Then
                lsMsg = _T("無法還原設定:InvLast.txt找不到", "")
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            Else
                If lbInPlace = False Then
                    File.Copy(lsInvLastFile, lsSPath & "\InvLast.txt")
                End If
            End If
            lsInvLastFile = lsSPath & "\InvLast.txt"
            lsInvNoBEFile = lsEPath & "\InvNoBE.txt"
            If FileExists(lsInvNoBEFile) = False Then
                lsMsg = _T("無法還原設定:InvNoBE.txt找不到", "")
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            Else
                If lbInPlace = False Then
                    File.Copy(lsInvNoBEFile, lsSPath & "\InvNoBE.txt")
                End If
            End If
            lsInvNoBEFile = lsSPath & "\InvNoBE.txt"
            lsInvNoBENextFile = lsEPath & "\InvNoBENext.txt"
            ' InvNoBENext.txt is optional. When it is absent, the variable keeps the source path,
            ' FileExists below is false again, and lsNoBENext becomes empty.
            If FileExists(lsInvNoBENextFile) = False Then
            Else
                If lbInPlace = False Then
                    File.Copy(lsInvNoBENextFile, lsSPath & "\InvNoBENext.txt")
                End If
                lsInvNoBENextFile = lsSPath & "\InvNoBENext.txt"
            End If
            oReader = New StreamReader(lsInvDataFile, System.Text.Encoding.Default) '檔案資料格式 106/03/08 新增 補上 QRCode 以便判斷
            If oReader.EndOfStream Then
                lsMsg = _T("無法還原設定:InvData.txt檔案無資料", "")
                frmMsg.ShowMsg(lsMsg, "", False)
                oReader.Close()
                Exit Function
            End If
            lsText = oReader.ReadLine()
            oReader.Close()
            ' Only the first line is read. It needs at least seven fields, and an eighth field,
            ' when present, is the API password. InvYear and InvMonth taken here are replaced by
            ' the InvNoBE.txt values below.
            laAry = Split(lsText, ",")
            If laAry.Length < 7 Then
                lsMsg = _T("檔案格式錯誤:InvData.txt", "")
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            End If
            lsBNO = laAry(0)
            lsPOSID = laAry(1)
            lsQRCode = laAry(2)
            lsInvYear = laAry(3)
            lsMinInvNo = laAry(4)
            lsMaxInvNo = laAry(5)
            lsInvMonth = laAry(6)
            If laAry.Length > 7 Then
                lsAPIPassword = laAry(7)
            Else
                lsAPIPassword = ""
            End If
            oReader = New StreamReader(lsInvLastFile, System.Text.Encoding.Default)
            If oReader.EndOfStream Then
                lsMsg = _T("無法還原設定,檔案無資料:" & lsInvLastFile, "")
                frmMsg.ShowMsg(lsMsg, "", False)
                oReader.Close()
                Exit Function
            End If
            lsText = oReader.ReadLine()
            oReader.Close()
            laAry = Split(lsText, ",")
            If laAry.Length < 1 Then
                lsMsg = _T("檔案格式錯誤:" & lsInvLastFile, "")
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            End If
            ' The next number to issue is the first field of InvLast.txt. Its first two characters
            ' are the serial prefix compared with both batch files.
            lsNextInvNo = laAry(0)
            oReader = New StreamReader(lsInvNoBEFile, System.Text.Encoding.Default)   'InvNoBE.txt
            If oReader.EndOfStream Then
                lsMsg = _T("無法還原設定,檔案無資料:" & lsInvNoBEFile, "")
                frmMsg.ShowMsg(lsMsg, "", False)
                oReader.Close()
                Exit Function
            End If
            lsText = oReader.ReadLine()
            oReader.Close()
            laAry = Split(lsText, ",")
            ' InvNoBE.txt needs at least five fields: batch minimum, batch maximum, ApplyNumber,
            ' InvYear and InvMonth. These bounds, not the InvData.txt ones, become MinInvNo and
            ' MaxInvNo.
            If laAry.Length < 5 Then
                lsMsg = _T("檔案格式錯誤:" & lsInvNoBEFile, "")
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            End If
            lsMinInvNoBE = laAry(0)
            lsMaxInvNoBE = laAry(1)
            lsApplyNumber = laAry(2)
            lsInvYear = laAry(3)
            lsInvMonth = laAry(4)
            ' Only two characters are compared. A batch starting AB00000050 with next number
            ' AB00000123 passes, while next number CD00000123 stops the restore.
            If LeftFS(lsMinInvNoBE, 2) <> LeftFS(lsNextInvNo, 2) Then
                lsMsg = "本批號碼字軌與下一張號碼字軌不符, 無法作業"
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            End If
            ' An empty business day falls back to today in gCalendar format. getInvYearTerm
            ' derives the period into lsDataTerm, and the restored InvMonth must equal it.
            If gOPDate = "" Then gOPDate = Format(Date.Today, gCalendar)
            If getInvYearTerm(gOPDate, lsDataYear, lsDataTerm) = False Then
                Exit Function
            End If
            ' On a mismatch, the dialog's answer is ignored and the function always returns False.
            If lsInvMonth <> lsDataTerm Then
                lsMsg = _T("復原資料期別為:", "") & lsInvMonth
                lsMsg = lsMsg & vbCrLf & _T("系統營業日為:", "") & gOPDate
                lsMsg = lsMsg & vbCrLf & _T("對應不符,請檢查營業日設定", "")
                frmSure.ShowMsg(lsMsg, "", True)
                Exit Function
            End If
            If FileExists(lsInvNoBENextFile) Then
                oReader = New StreamReader(lsInvNoBENextFile, System.Text.Encoding.Default)   'InvNoBENext.txt
                If oReader.EndOfStream Then
                    lsMsg = _T("無法還原設定,檔案無資料:" & lsInvNoBENextFile, "")
                    frmMsg.ShowMsg(lsMsg, "", False)
                    oReader.Close()
                    Exit Function
                End If
                ' The first line of InvNoBENext.txt is kept whole and saved as InvNoBE_Next.
                lsNoBENext = oReader.ReadLine()
                oReader.Close()
            Else
                lsNoBENext = ""
            End If
            ' A prefetched next batch, when there is one, must carry the same serial prefix as the
            ' number in use.
            If lsNoBENext <> "" And LeftFS(lsNoBENext, 2) <> LeftFS(lsNextInvNo, 2) Then
                lsMsg = "預抓的下一批號碼檔案字軌與使用中號碼不符, 無法作業"
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            End If
            ' The BNo check comes after all file checks, so a wrong backup folder may already have
            ' been copied into lsSPath by this point.
            If lsBNO <> psBNoDB Then
                lsMsg = "要還原的資料統編為:" & lsBNO
                lsMsg = lsMsg & vbCrLf & "與參數檔設定不符合:" & psBNoDB
                lsMsg = lsMsg & vbCrLf & "請檢查設定"
                frmMsg.ShowMsg(lsMsg, "", False)
                Exit Function
            End If
            lsInvPort = psComPort
            ' Settings are written only after every check has passed, so a failed restore leaves
            ' them unchanged. The folder rename and copies above stay in place. POSID goes to both
            ' the AP7 and BK3 SYS sections.
            Call SaveSetting("BK3", "IP", "InvE_Dir", lsSPath)
            Call SaveSetting("AP7", "SYS", "POSID", lsPOSID)
            Call SaveSetting("BK3", "SYS", "POSID", lsPOSID)
            Call SaveSetting("BK3", "IP", "QRCode", lsQRCode)
            Call SaveSetting("BK3", "IP", "MinInvNo", lsMinInvNoBE)
            Call SaveSetting("BK3", "IP", "MaxInvNo", lsMaxInvNoBE)
            Call SaveSetting("BK3", "IP", "NextInvNo", lsNextInvNo)
            Call SaveSetting("BK3", "IP", "InvYear", lsInvYear)
            Call SaveSetting("BK3", "IP", "InvMonth", lsInvMonth)
            Call SaveSetting("BK3", "IP", "BNO", lsBNO)
            Call SaveSetting("BK3", "IP", "APIPassword", lsAPIPassword)
            Call SaveSetting("BK3", "IP", "ApplyNumber", lsApplyNumber)
            Call SaveSetting("BK3", "IP", "InvNoBE_Next", lsNoBENext)
            ' Printer type, print flags and the InvE switch are fixed values, not read from the
            ' backup. The InvE switch under SYS is written last.
            Call SaveSetting("BK3", "IP", "InvPrintType", "T70E2")
            Call SaveSetting("BK3", "IP", "InvPrintPort", lsInvPort)
            Call SaveSetting("BK3", "IP", "PrintInvoice", "Y")
            Call SaveSetting("BK3", "IP", "PrintDetail", "")
            Call SaveSetting("BK3", "SYS", "InvE", "Y")
            RestoreInvE_Reg = True
        End If
ExitHand:
        On Error Resume Next
        ' oReader can still be Nothing here. The Resume Next above keeps Close from raising.
        oReader.Close()
        Exit Function
ErrorHand:
        ErrorProc("RestoreInvE_Reg")
        Resume ExitHand
        Resume Next
    End Function
End Module
''' <summary>
''' Typed wrapper over FitsData for the xxPARAM table. Each constructor passes the table name, and
''' each property reads and writes the column of the same name through Item, so those strings must
''' match the column names.
''' </summary>
Public Class xxPARAM
    Inherits FitsData
    Sub New()
        MyBase.New("xxPARAM")  '建構函式，用來初始化 FitsData 實體
    End Sub
    Sub New(ByVal pCnt As FitsConnection)
        MyBase.New("xxPARAM", pCnt)
    End Sub
    Sub New(ByVal pRS As FitsRS)
        '使用資料庫資料列初始化，這只是其中一種方法(Alternate method)
        MyBase.New("xxPARAM", pRS)
    End Sub
#Region "Properties"
    ''' <summary>
    ''' ParamID, ParamName and ParamValue are plain pass-throughs to Item, with no validation or
    ''' trimming here.
    ''' </summary>
    Public Property ParamID() As String
        Set(ByVal Value As String)
            Me.Item("ParamID") = Value
        End Set
        Get
            Return Me.Item("ParamID")
        End Get
    End Property
    Public Property ParamName() As String
        Set(ByVal Value As String)
            Me.Item("ParamName") = Value
        End Set
        Get
            Return Me.Item("ParamName")
        End Get
    End Property
    Public Property ParamValue() As String
        Set(ByVal Value As String)
            Me.Item("ParamValue") = Value
        End Set
        Get
            Return Me.Item("ParamValue")
        End Get
    End Property
#End Region
End Class
