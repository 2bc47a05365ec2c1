Option Strict Off
Option Explicit On
Partial Module bmBK3

	''' <summary>
	''' Exports the listed lookup and menu tables into pvDir as one TXT file per table. It returns
	''' True only if the folder exists or can be made and every export succeeds. Otherwise pvErrMsg
	''' holds the missing-folder text or one line per failed table. A runtime error goes to
	''' ErrorSave and returns False.
	''' </summary>
	Function SaveLocalData(ByVal pvDir As String, ByRef pvErrMsg As String) As Boolean
		'----- 資料處理
		On Error GoTo ErrorHandler
		Dim vToTblDir As String
		Dim TABLENAME As String
		Dim vFileName As String
		Dim LogMsg As String
		' Each Execute call reassigns this one recordset. vSQL is not declared in this function,
		' so every query overwrites a variable declared at module level.
		Dim objRS As FitsRS

		SaveLocalData = False

		vToTblDir = pvDir
		LogMsg = ""
		' The folder is created when missing and then checked again. A MkDir that raises jumps to
		' ErrorHandler. A check that still fails reports through pvErrMsg instead.
		If DirExists(vToTblDir) = False Then
			MkDir(vToTblDir)
		End If
		If DirExists(vToTblDir) = False Then
			LogMsg = _T("下載目錄不存在.." & vToTblDir, "")
			pvErrMsg = LogMsg
		Else
			'----- 轉出 TABLE
			'----- 5.1 轉出 BKTABLE.AREANO
			TABLENAME = "TBLAREA"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT AreaNo, AreaName, Remark"
			vSQL = vSQL & " FROM TBLAREA ORDER BY AreaNo"

			objRS = goFC.Execute(vSQL, 0)
			' An empty result writes no file at all. It is not treated as an error, so an empty
			' table leaves no trace in LogMsg.
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					' Failures are appended rather than returned, so the remaining tables are
					' still exported after one fails.
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If

			'----- 5.2 轉出 TBLINFO
			TABLENAME = "TBLINFO"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT AreaNo, TblNo, TblName, TblType"
			' SeqCount is not read from TBLINFO. Every exported row carries a literal 0 in that
			' column.
			vSQL = vSQL & " , TblSeat, 0 as SeqCount, DispTop, DispLeft"
			vSQL = vSQL & " , DispWidth, DispHeight, Remark"
			vSQL = vSQL & " From TBLINFO " & " ORDER BY AreaNo, TblNo"

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If

			'----- 5.4 轉出 MENUTYPE
			TABLENAME = "MENUTYPE"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT TypeNo, TypeName, Price1Cap, "
			vSQL = vSQL & " Price2Cap , Price3Cap, Discount, Remark"
			vSQL = vSQL & " FROM MENUTYPE ORDER BY TypeNo"

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			'-- 5.5 轉出 MENUITEM
			TABLENAME = "MENUITEM"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
			vSQL = vSQL & " ItemType, Price1, Price2, Price3,"
			vSQL = vSQL & " KPtype , OpenCode, ImgFile, Remark, CtrlFlag, AvailTime "
			vSQL = vSQL & " FROM MENUITEM " & " ORDER BY TypeNo, ItemNo "

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If

			'----- 5.6 MENUNOTE
			TABLENAME = "MENUNOTE"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT TypeNo, ListNo, ItemNote, Remark"
			vSQL = vSQL & " FROM MENUNOTE ORDER BY TypeNo, ListNo"

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			TABLENAME = "KPORT"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT KPort, KPortType, KPortName, PrintList, PrintItem, Remark"
			vSQL = vSQL & " FROM KPORT " & " ORDER BY KPort"

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			TABLENAME = "MATLIST"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT MatNo, MatType, MatName, "
			vSQL = vSQL & " MatUnit, MatPrice, Remark"
			vSQL = vSQL & " FROM MATLIST ORDER BY MatNo, MatName"

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			TABLENAME = "MATUSAGE"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT MatName, ItemName, UQty1, "
			vSQL = vSQL & " UQty2, UQty3, Remark, StkNo, UUnit"
			vSQL = vSQL & " FROM MATUSAGE ORDER BY MatName, ItemName"

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			TABLENAME = "SHIFT"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT ShiftID, ShiftName, TimeB, TimeE, Remark"
			vSQL = vSQL & " FROM SHIFT " & " ORDER BY ShiftID "

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			TABLENAME = "RPTTIMESET"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT ListNo, RptTimeName, TimeB, TimeE, Remark"
			vSQL = vSQL & "  From RPTTIMESET"
			vSQL = vSQL & " ORDER BY ListNo"

			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			TABLENAME = "xxCODETYPE"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
			vSQL = vSQL & " FROM xxCODETYPE ORDER BY CodeType"
			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If

			TABLENAME = "xxCODE"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT CodeType, Code, Dscp, Remark, ProgCode"
			vSQL = vSQL & " FROM xxCODE " & " ORDER BY CodeType, Code"
			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If
			TABLENAME = "xxPARAM"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
			' The rows are sorted by RNo, but RNo is not among the exported columns.
			vSQL = vSQL & " FROM xxPARAM " & " ORDER BY RNo"
			objRS = goFC.Execute(vSQL, 0)
			If objRS.EOF = False Then
				If objRS.WriteToCSV(vFileName, "", False) = False Then
					LogMsg = LogMsg & vbCrLf & TABLENAME & _T("-轉出錯誤", "")
				End If
			End If

			TABLENAME = "BKINI"
			vFileName = vToTblDir & "\" & TABLENAME & ".TXT"
			' The INI file is copied unchanged under the name BKINI.TXT. A missing source file is
			' skipped silently and does not count as a failure.
			If FileExists(App.Path & "\..\DAT\IDPARAM.INI") Then
				FileCopy(App.Path & "\..\DAT\IDPARAM.INI", vFileName)
			End If

			' An empty LogMsg means no table reported a write failure. Only then is success logged
			' and True returned.
			If LogMsg <> "" Then
				pvErrMsg = LogMsg
			Else
				WriteLog("SaveLocalData OK")
				SaveLocalData = True
			End If
		End If

ExitHandler:
		On Error Resume Next
		Exit Function

ErrorHandler:
		ErrorSave("SaveLocalData", "")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Inserts one xxCODE row with each text value passed through QuotStr and FileDate set from
	''' goFC.GetDateString. piRNo receives goFC.GetNewRNo() even when no row was written.
	''' </summary>
	Function xxCodeAddNew(ByVal psCodeType As String, ByVal psCode As String, ByVal psDscp As String, ByVal psRemark As String, Optional ByRef piRNo As Integer = 0) As Boolean
		'----- 新增一筆序號
		On Error GoTo ErrorHandler
		Dim vSQL As String
		Dim pvMsg As String

		pvMsg = ""
		Dim RecCnt As Integer

		vSQL = "INSERT INTO xxCODE (CodeType, Code, Dscp, Remark, FileDate) "
		vSQL = vSQL & " VALUES ( " & QuotStr(psCodeType, False)
		vSQL = vSQL & " , " & QuotStr(psCode, False)
		vSQL = vSQL & " , " & QuotStr(psDscp, False)
		vSQL = vSQL & " , " & QuotStr(psRemark, False)
		vSQL = vSQL & " , " & goFC.GetDateString & ")"

		' RecCnt is passed to Execute. The function returns True only if RecCnt comes back at
		' least 1, and stays False otherwise or on error.
		goFC.Execute(vSQL, RecCnt)
		piRNo = goFC.GetNewRNo()
		If RecCnt >= 1 Then
			xxCodeAddNew = True
		End If
ExitHandler:
		On Error Resume Next
		Exit Function

ErrorHandler:
		ErrorProc("xxCodeAddNew")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Works out how many invoices remain in the current batch from the last three digits of the
	''' NextInvNo setting. For example, a value ending in 137 gives 137 Mod 250 = 137, so
	''' piCountLeft = 113 and the result is False. A value ending in 000, 250, 500 or 750 gives 0,
	''' which means the batch is finished.
	''' </summary>
	Function CheckINVRollEnd(ByRef piCountLeft As Integer) As Boolean
		On Error GoTo ErrorHandler
		Dim iNo As Integer
		Dim vNextInNo As String = ""
		CheckINVRollEnd = False
		vNextInNo = GetSetting("BK3", "IP", "NextInvNo")
		' Only the last three characters are read, so the batch arithmetic assumes batch
		' boundaries fall on multiples of 250 within each thousand.
		iNo = ValFS(RightFS(vNextInNo, 3))
		iNo = iNo Mod 250 '每批是250張
		If iNo = 0 Then '可以整除
			piCountLeft = 0
			CheckINVRollEnd = True
		Else
			piCountLeft = 250 - iNo
			CheckINVRollEnd = False
		End If
ExitHandler:
		On Error Resume Next
		Exit Function

ErrorHandler:
		ErrorProc("CheckINVRollEnd")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Queries the invoice printer's status over a serial port. It returns True only when a
	''' supported printer type answers and bit 3 of the first reply byte is clear.
	''' </summary>
	Function CheckINVPrint(ByVal pvInvPrintType As String, ByVal pvInvPrintPort As String) As Boolean
		Dim COMPORT As IntPtr
		Dim vMsg As String
		Dim iStatus As Integer
		Dim Buffer() As Byte
		Dim SizeRead As Integer
		Dim vCmd As String
		Dim iSts As Integer

		On Error GoTo ErrorHandler
		CheckINVPrint = False
		' Any port name not beginning with COM leaves at once with False.
		If UCase(Mid(pvInvPrintPort, 1, 3)) <> "COM" Then
			GoTo ExitHandler
		End If
		vMsg = ""
		If UCase(Mid(pvInvPrintPort, 1, 3)) <> "COM" Then
			If UCase(Mid(pvInvPrintPort, 1, 3)) <> "LPT" Then
				vMsg = _T("只支援 COM/LPT 連接埠:", "") & pvInvPrintPort
				WriteLog("CheckInvPrint:" & vMsg)
				GoTo OpenError
			End If
		End If
		' The port is opened at 9600 baud. COMPORT receives the handle that every later port call
		' and the final PortClose use.
		If PortOpen(pvInvPrintPort, COMPORT, 9600, 0, 1000, 8) = False Then
			vMsg = _T("無法開啟連接埠:", "") & pvInvPrintPort
			WriteLog("CheckInvPrint:" & vMsg)
			GoTo OpenError
		End If
		DoEvents()

		Select Case pvInvPrintType
			Case "RP420", "DAYEH", "FE", "CF", "T70E2" '送出檢查指令
				vCmd = ""
				PortPut(COMPORT, vCmd)
				' The short pause gives the printer time to answer before the read. Reading too
				' early can return zero bytes, which is reported as no response.
				Pause(0.1)


				ReDim Buffer(3)

				SizeRead = 0
				If PortRead(COMPORT, Buffer, 3, SizeRead) = False Then '3個Byte
					vMsg = _T("連接埠無法讀取:", "") & pvInvPrintPort
					WriteLog("CheckInvPrint:" & vMsg)
					GoTo CheckINVPrintError
				End If
				' A read can succeed yet return nothing. That case is treated as an unresponsive
				' device rather than a good status.
				If SizeRead < 1 Then
					vMsg = _T("連接埠無回應", "")
					WriteLog("CheckInvPrint:" & vMsg)
					GoTo CheckINVPrintError
				End If
				iSts = Buffer(0)
				' Only the first reply byte is examined. Bit 3 set, or GetBit failing, makes the
				' check fail, and the raw bytes go to the log as hex.
				If GetBit(iSts, 3, iStatus) = False Then
					vMsg = _T("狀態有問題", "")
					WriteLog("CheckInvPrint:" & vMsg)
					GoTo CheckINVPrintError
				End If
				If iStatus = 1 Then
					vMsg = _T("設備有問題:" & HexDumpA(Buffer, 10, " "), "")
					WriteLog("CheckInvPrint:" & vMsg)
					GoTo CheckINVPrintError
				End If
			' Printer types outside the list fail the check even though the port opened.
			Case Else
				vMsg = _T("不支援此型別" & pvInvPrintType, "")
				WriteLog("CheckInvPrint:" & vMsg)
				GoTo CheckINVPrintError
		End Select

		CheckINVPrint = True
		GoTo ExitHandler
' All three labels share one exit, so every path, successful or not, reaches PortClose.
CheckINVPrintError:
OpenError:
ExitHandler:
		' Resume Next keeps PortClose from raising when the port was never opened or the handle is
		' not valid.
		On Error Resume Next
		PortClose(COMPORT)
		Exit Function

ErrorHandler:
		ErrorSave("CheckINVPrint", "")
		Resume ExitHandler
	End Function

	Private Function CheckNextTermFile() As Boolean
		On Error GoTo ErrorHandler

		CheckNextTermFile = False
		CheckNextTermFile = True
ExitHandler:
		On Error Resume Next
		Exit Function
ErrorHandler:
		ErrorProc("CheckNextTermFile")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Returns True only if gOPDate can be turned into an invoice year and term.
	''' </summary>
	Public Function CheckChangeTerm() As Boolean
		On Error GoTo ErrorHandler
		Dim pvInvYear As String
		Dim pvInvTerm As String
		Dim pvErrMsg As String

		CheckChangeTerm = False
		pvErrMsg = ""
		pvInvTerm = ""
		pvInvYear = ""
		If getInvYearTerm(gOPDate, pvInvYear, pvInvTerm) = False Then
			pvErrMsg = "CheckChangeTerm/getinvYearTerm Error:" & gOPDate
			WriteLog(pvErrMsg)
			GoTo ExitHandler
		End If
		CheckChangeTerm = True
ExitHandler:
		On Error Resume Next
		Exit Function
ErrorHandler:
		ErrorProc("CheckChangeTerm")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Compares the term stored in InvNoBE.txt under pvPath with the term of gOPDate. When they
	''' differ, it switches to the next batch file and rewrites the batch settings through
	''' SetInvNoBE. Every failure path shows frmMsg and leaves the result False.
	''' </summary>
	Public Function CheckINVTerm(ByVal pvPath) As Boolean
		'--------- 檢查下一期的 invNOBE.TXT 的Header有跟 現在的期別的號不一樣, 要抓下一期的第一個號碼
		On Error GoTo ErrorHandler
		Dim pvInvYear As String
		Dim pvInvTerm As String
		Dim pvErrMsg As String
		Dim pvStartInvNo As String
		Dim pvInNextName As String
		Dim pvOutDataName As String
		Dim objRS As FitsRS
		Dim pvNOBEYearTerm As String
		'----- 檢查
		Dim sPrg As String
		Dim pvInvNoBE As String
		Dim pvInputName As String

		'デフ、E用の期別ファイルが存在するか？

		CheckINVTerm = False
		pvErrMsg = ""
		pvInvTerm = ""
		pvInvYear = ""
		If getInvYearTerm(gOPDate, pvInvYear, pvInvTerm) = False Then
			pvErrMsg = "期別判斷錯誤:" & gOPDate
			WriteLog(pvErrMsg)
			My.Forms.frmMsg.ShowMsg(pvErrMsg, "", False)
			GoTo ExitHandler
		End If
		'Check nobe file is exists
		pvPath = AddBackslash(pvPath, "\")
		pvInputName = pvPath & "InvNoBE.txt"
		pvNOBEYearTerm = ""
		If FileExists(pvInputName) = False Then
			pvErrMsg = _T("在備份路徑找不到本批發票設定資料,請重新取號", "") & pvInputName
			WriteLog("CheckInvTerm:" & pvErrMsg)
			My.Forms.frmMsg.ShowMsg(pvErrMsg, "", False)
		Else
			Dim inputFile As System.IO.StreamReader
			inputFile = New System.IO.StreamReader(pvInputName, System.Text.Encoding.Default)
			' Only the first line of the file is read. It must hold the comma-separated fields
			' described below.
			pvInvNoBE = inputFile.ReadLine()
			inputFile.Close()
			pvInvNoBE = Trim(pvInvNoBE)
			If pvInvNoBE <> "" Then
				Dim strLine() As String
				'0 period number 期別
				'1 批發票起始號碼
				'2 批發票終止號碼
				'3 批發票所屬期別開始,年月
				'4 批發票所屬期別截止,年月
				'5 批發票種類(35 / 31)
				'6 批發票來源(1:本機自動編號/2 : 傳票排列/3 : 亂數)
				'7 傳票起始號碼(亂數為亂數最大號碼)
				strLine = Split(pvInvNoBE, ",")
				' Field 4 must match the exact "MM-MM" text produced by getInvYearTerm. A line
				' with fewer than five fields raises an error, which is handled as a failure.
				pvNOBEYearTerm = strLine(4) 'Used Year Term
			End If
			If pvNOBEYearTerm = "" Then
				pvErrMsg = _T("沒電子發票設定檔資料錯誤(invNOBE.txt),無法開立發票", "")
				WriteLog("CheckInvTerm:" & pvErrMsg)
				My.Forms.frmMsg.ShowMsg(pvErrMsg, "", False)
			ElseIf pvNOBEYearTerm = pvInvTerm Then '有找到目前期號的發票設定資料
				CheckINVTerm = True
			Else
				' The term may not change while this POS still has invoices with no opdate. Any
				' such row blocks the switch.
				goFC.SQL = "select * from invoice where opdate is null and posid = " & QuotStr(gPOSID, False)
				objRS = goFC.Execute("", 0)
				If objRS.EOF = False Then
					pvErrMsg = _T("尚有未結帳交易，不可以換期別", "")
					WriteLog("CheckInvTerm:" & pvErrMsg)
					My.Forms.frmMsg.ShowMsg(pvErrMsg, "", False)
					GoTo ExitHandler
				End If

				'Check Next Term Exists
				pvInNextName = pvPath & "\InvNextTerm.txt"
				pvOutDataName = pvPath & "\" & "InvNoBENext.txt"
				' The old next-batch file is deleted before a new one is looked for, so stale data
				' cannot pass the FileExists check. File.Delete does not raise when the file is
				' absent.
				System.IO.File.Delete(pvOutDataName) '刪掉舊的BE檔,避免讀到舊資料
				DoEvents()
				' A prepared InvNextTerm.txt, as fetched ahead of time by CheckInvE_Next, is
				' renamed into place. Without it, InvPost GetNext is run and waited on with a
				' limit of 15. Either way, InvNoBENext.txt must exist afterwards.
				If FileExists(pvInNextName) = False Then
					System.IO.File.Delete(pvOutDataName)
					DoEvents()
					sPrg = "InvPost GetNext " & pvInvYear & "," & pvInvTerm
					ShellAndWait(sPrg, vbHide, 15)
					'---檢查 invNOBEnext.txt 發票序號設定檔是否存在
					If FileExists(pvOutDataName) = False Then
						pvErrMsg = _T("取下一批號碼錯誤, 檔案找不到:" & pvOutDataName, "")
						WriteLog("CheckInvTerm:" & pvErrMsg)
						My.Forms.frmMsg.ShowMsg(pvErrMsg, "", False)
						GoTo ExitHandler
					End If
				Else
					System.IO.File.Move(pvInNextName, pvOutDataName)
				End If

				' The LastInvNo setting is passed to SetInvNoBE as the start number for the new
				' batch.
				pvStartInvNo = GetSetting("BK3", "IP", "LastInvNo")

				SetInvNoBE(pvPath, pvStartInvNo)

				pvErrMsg = _T("發票換期成功:" & pvInvTerm, "")
				WriteAPLog(App.EXEName, "CheckInvTerm", pvErrMsg, Nothing)
				WriteLog("CheckInvTerm:" & pvErrMsg)
				CheckINVTerm = True
			End If
		End If
ExitHandler:
		On Error Resume Next
		Exit Function
ErrorHandler:
		ErrorProc("CheckINVTerm")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Runs in the background so that the next invoice batch and, near a term boundary, the next
	''' term's numbers are already on disk before CheckINVTerm needs them. InvPost.exe is started
	''' without waiting, so the files may appear later. The function returns False when InvE_Dir is
	''' unset or missing, or when the year and term cannot be worked out.
	''' </summary>
	Public Function CheckInvE_Next()
		On Error GoTo ErrorHandler
		Dim TXTData As String
		Dim pvErrMsg As String

		Dim pvInNextName As String
		Dim pvInTermName As String
		Dim pvPath As String
		Dim pvYear As String
		Dim pvTerm As String
		Dim pvYearMaxInvNo As String
		pvErrMsg = ""
		CheckInvE_Next = False
		pvPath = GetSetting("BK3", "IP", "InvE_Dir")
		pvYearMaxInvNo = GetSetting("BK3", "IP", "MaxInvNo")
		If pvPath = "" Then
			Exit Function
		End If
		If DirExists(pvPath) = False Then
			GoTo retData
		End If
		pvTerm = ""
		pvYear = ""
		If getInvYearTerm(gOPDate, pvYear, pvTerm) = False Then
			pvErrMsg = _T("getInvYearTerm錯誤:", "") & gOPDate
			WriteLog(pvErrMsg)
		Else
			pvInNextName = pvPath & "\InvNoBENext.txt"
			' GetNext is requested only while InvNoBENext.txt is absent, so repeated calls do not
			' start duplicate downloads.
			If FileExists(pvInNextName) = False Then
				TXTData = "GetNext " & pvYear & "," & pvTerm
				StartProg("InvPost.exe", TXTData, vbHide)
				pvErrMsg = _T("下載下一批發票:", "") & TXTData
				WriteLog(pvErrMsg)
				WriteAPLog(App.EXEName, "CheckinvE_Next", pvErrMsg, Nothing)
			End If
			'Check Next Term Exists
			Dim Td As Date
			Dim iM, iDay As Integer
			Dim Nextdate As Object

			' This uses the machine's current date, not gOPDate. Terms start on odd months, so
			' only an even month can be close to the next term.
			Td = Date.Today
			iM = Month(Td)
			If iM Mod 2 = 0 Then
				Nextdate = DateAdd(DateInterval.Month, 1, Td)
				Nextdate = DateSerial(Year(Nextdate), Month(Nextdate), 1)
				' This is the number of days until the first of the next month. For example, on
				' day 28 of a 30-day even month, it is 3, so the next term's numbers are fetched.
				iDay = DateDiff(DateInterval.Day, Date.Today, Nextdate) '相差天數
				If iDay <= 3 Then '隔天就是下期
					' Nextdate falls in the following month, so the year and term for GetTerm are
					' those of the next term, not the current one.
					If getInvYearTerm(Nextdate, pvYear, pvTerm) = False Then
						pvErrMsg = _T("getInvYearTerm錯誤,", "") & " Date:" & Format(Nextdate, gCalendar)
						WriteLog(pvErrMsg)
						GoTo retData
					End If
					pvInTermName = pvPath & "\InvNextTerm.txt"
					If FileExists(pvInTermName) = False Then '要取下期的號碼
						TXTData = "GetTerm " & pvYear & "," & pvTerm
						StartProg("InvPost.exe", TXTData, vbHide)
						pvErrMsg = _T("下載下期發票:", "") & TXTData
						WriteLog(pvErrMsg)
					End If
				End If
			End If
			CheckInvE_Next = True
		End If
retData:
ExitHandler:
		On Error Resume Next
		Exit Function
ErrorHandler:
		ErrorProc("bmBK3_CheckInvE_Next")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Counts the .txt files in pvDir whose last write falls on an earlier calendar day and warns
	''' when there are any. It returns True once the scan completes, and False when pvDir is empty
	''' or missing.
	''' </summary>
	Public Function CheckUnSendInv(ByVal pvDir As String)
		On Error GoTo ErrorHandler
		Dim vFileName As String
		Dim pvErrMsg As String

		Dim tTime As Date
		Dim UNSendCount As Integer
		Dim CheckCount As Integer

		CheckUnSendInv = False
		pvErrMsg = ""
		If pvDir = "" Then
			Exit Function
		End If
		If DirExists(pvDir) = False Then
			GoTo retData
		End If
		vFileName = Dir(pvDir & "\*.txt")
		UNSendCount = 0
		Do While vFileName <> ""
			tTime = System.IO.File.GetLastWriteTime(pvDir & "\" & vFileName)
			' DateDiff with "d" counts the day boundaries crossed, not elapsed hours. A file
			' written late yesterday already counts, while one written early today does not.
			CheckCount = DateDiff("d", tTime, Date.Now)
			If CheckCount > 0 Then
				UNSendCount = UNSendCount + 1
			End If
			vFileName = Dir()
		Loop
		If UNSendCount > 0 Then
			pvErrMsg = _T("有", "") & UNSendCount & _T("張發票超過1日未上傳", "")
			pvErrMsg = pvErrMsg & vbCrLf & _T("請檢查!", "")
			My.Forms.frmMsg.ShowMsg(pvErrMsg, "", False)
		End If
		CheckUnSendInv = True
retData:
ExitHandler:
		On Error Resume Next
		Exit Function
ErrorHandler:
		ErrorProc("fdInvE_CheckUnSendInv")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Every .txt file in pvDir counts as one failed upload, whatever its age or content. A
	''' non-zero count shows a warning naming the folder.
	''' </summary>
	Public Function CheckSendInvERR(ByVal pvDir As String)
		On Error GoTo ErrorHandler
		Dim vFileName As String
		Dim pvErrMsg As String

		Dim UNSendCount As Integer

		CheckSendInvERR = False
		If pvDir = "" Then
			Exit Function
		End If
		If DirExists(pvDir) = False Then
			GoTo retData
		End If
		vFileName = Dir(pvDir & "\*.txt")
		UNSendCount = 0
		Do While vFileName <> ""
			UNSendCount = UNSendCount + 1
			vFileName = Dir()
		Loop
		pvErrMsg = ""
		If UNSendCount > 0 Then
			pvErrMsg = _T("有", "") & UNSendCount & _T("張發票上傳錯誤", "")
			pvErrMsg = pvErrMsg & vbCrLf & _T("請檢查", "") & pvDir & _T("資料夾!", "")
			My.Forms.frmMsg.ShowMsg(pvErrMsg, "", False)
		End If
		CheckSendInvERR = True
retData:
ExitHandler:
		On Error Resume Next
		Exit Function
ErrorHandler:
		ErrorProc("fdInvE_CheckSendInvERR")
		Resume ExitHandler
	End Function

	''' <summary>
	''' Maps a date string to its calendar year and one of six two-month terms. For example, a date
	''' in month 7 gives psTerm "07-08". A string CVDate cannot convert raises an error and returns
	''' False.
	''' </summary>
	Public Function getInvYearTerm(ByVal psInvDate As String, ByRef psYear As String, ByRef psTerm As String) As Boolean
		On Error GoTo ErrorHandler
		getInvYearTerm = False
		Dim pvDate As Date
		pvDate = CVDate(psInvDate)

		psYear = Year(pvDate)
		Select Case Month(pvDate)
			Case 1, 2
				psTerm = "01-02"
			Case 3, 4
				psTerm = "03-04"
			Case 5, 6
				psTerm = "05-06"
			Case 7, 8
				psTerm = "07-08"
			Case 9, 10
				psTerm = "09-10"
			Case 11, 12
				psTerm = "11-12"
		End Select
		getInvYearTerm = True
ExitHandler:
		On Error Resume Next
		Exit Function
ErrorHandler:
		ErrorProc("getInvYearTerm")
		Resume ExitHandler
	End Function
End Module
