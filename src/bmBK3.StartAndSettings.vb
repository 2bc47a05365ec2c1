' Shared startup and settings routines for the application and the companion programs it launches.
' InitAP7Prog reads the machine's registry and ini settings and opens the global connection goFC;
' the parameter-table routines (SetChkParam, initParamPanel) and UpdDB rely on goFC being set. The
' form routines map controls to keys by their names: "chk" or "txt" plus a key name, with
' containers prefixed pnl/tab/pag/grp searched recursively. Values are stored either in the
' database parameter table or in the registry. DailyIDMenuBackup opens its own connection and
' dumps nine menu, user and code tables to text files.
Option Strict Off
Option Explicit On
Imports System.IO
Imports ADODB


Partial Module bmBK3
    '每日自動備份,可帶回備份完成否
    Public Function DailyIDMenuBackup(ByVal pvBakDir As String) As Object
        ' Any untrapped runtime error after the directory check jumps to ErrorHandler, which
        ' leaves the result False because True is only assigned at the end.
        On Error GoTo ErrorHandler

        Dim lsTblName As Object
        Dim loCnt As ADODB.Connection
        Dim loCntF As FitsConnection
        Dim loRS As FitsRS
        Dim lBakTXTPath As Object
        Dim lvBakDir As Object
        Dim pErrMsg As String

        ' Stays False if the directory or connection cannot be had. Becomes True once all nine
        ' queries have run and every CSV write succeeded; a failed write is added to pErrMsg,
        ' which is logged.
        DailyIDMenuBackup = False
        pErrMsg = ""
        lvBakDir = pvBakDir

        ' Errors are suppressed around MkDir so that a failed create is caught by the second
        ' DirExists check rather than by the error handler.
        On Error Resume Next

        '建立備份目錄
        If bmBase.DirExists(lvBakDir) = False Then
            MkDir(lvBakDir)
        End If

        '備份目錄不存在
        If bmBase.DirExists(lvBakDir) = False Then
            Exit Function
        End If

        On Error GoTo ErrorHandler
        ' A private connection is built from gIDMENUCNTSTR instead of reusing goFC, so this
        ' routine does not depend on InitAP7Prog having run.
        loCnt = New ADODB.Connection
        '開資料庫
        If bmADODB.ConnectADO(bmBase.gIDMENUCNTSTR, loCnt, 10) = False Then
            Call bmADODB.WriteAPLog(App.EXEName, "DailyIDMenuBackup", "Connect_IDMENU_Fail", Nothing)
            Exit Function
        End If

        loCntF = New FitsConnection(loCnt, bmBase.gIDMENUCNTSTR)

        'ID_APSYS
        lsTblName = "ID_APSYS"
        ' Each table goes to <dir>\<table>.TXT, e.g. "D:\Bak\ID_APSYS.TXT"; every run uses the
        ' same file names.
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT  APID, APName, ServerPath,"
        bmADODB.vSQL = bmADODB.vSQL & " ClientPath, ClientEXEPath,ADOCntStr, DBPWD, "
        bmADODB.vSQL = bmADODB.vSQL & " DBServer, DBName, Remark"
        bmADODB.vSQL = bmADODB.vSQL & " From ID_APSYS"
        bmADODB.vSQL = bmADODB.vSQL & " Order BY APID "
        ' Each block below follows the same pattern: set the file name, build the query in the
        ' shared bmADODB.vSQL, execute, and write only when rows came back.
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                ' Errors accumulate as one line per failed table, so a single log entry lists
                ' every table that failed.
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "ID_MENU"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT APID, MenuNo, Caption, Remark "
        bmADODB.vSQL = bmADODB.vSQL & " From ID_MENU"
        bmADODB.vSQL = bmADODB.vSQL & " Order By APID, MenuNo"
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "ID_MENUITEM"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT APID, MenuNo, ItemNo, ProgID, Remark "
        bmADODB.vSQL = bmADODB.vSQL & " From ID_MENUITEM"
        bmADODB.vSQL = bmADODB.vSQL & " Order By APID, MenuNo, ItemNo "
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "ID_PROG"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT APID, ProgID, ProgName, ProgType , Remark"
        bmADODB.vSQL = bmADODB.vSQL & " From ID_PROG"
        bmADODB.vSQL = bmADODB.vSQL & " Order By APID, ProgID "
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "xxCODETYPE"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
        bmADODB.vSQL = bmADODB.vSQL & " FROM xxCODETYPE ORDER BY CodeType"
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "xxCODE"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT CodeType, Code, Dscp, Remark"
        bmADODB.vSQL = bmADODB.vSQL & " FROM xxCODE  ORDER BY CodeType, Code"

        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "xxPARAM"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
        bmADODB.vSQL = bmADODB.vSQL & " FROM xxPARAM  ORDER BY ParamID"
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "ID_GRP"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT GrpID, GrpName, Remark"
        bmADODB.vSQL = bmADODB.vSQL & " From ID_GRP"
        bmADODB.vSQL = bmADODB.vSQL & " ORDER BY GrpID"
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "ID_USER"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT GrpID, UserID, UserName, "
        bmADODB.vSQL = bmADODB.vSQL & "   UserPwd, LoginWS, PwdUpdDate, FreezeDate,"
        bmADODB.vSQL = bmADODB.vSQL & "   Remark"
        bmADODB.vSQL = bmADODB.vSQL & " From ID_USER"
        bmADODB.vSQL = bmADODB.vSQL & "   ORDER BY GrpID, UserID"
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        lsTblName = "ID_RIGHT"
        lBakTXTPath = lvBakDir & "\" & lsTblName & ".TXT"

        bmADODB.vSQL = "SELECT GrpID, APID, ProgID, "
        bmADODB.vSQL = bmADODB.vSQL & " RFlag, AFlag, DFlag, UFlag,"
        bmADODB.vSQL = bmADODB.vSQL & " QFlag , PFlag, CFlag, Remark"
        bmADODB.vSQL = bmADODB.vSQL & " From ID_RIGHT"
        bmADODB.vSQL = bmADODB.vSQL & " ORDER BY GrpID, APID, ProgID"
        loRS = loCntF.Execute(bmADODB.vSQL, 0)
        '不可輸出亂碼
        If loRS.EOF = False Then
            If loRS.WriteToCSV(lBakTXTPath, "", False) = False Then
                pErrMsg = pErrMsg & vbCrLf & lsTblName & bmBase._T("轉出錯誤", "")
            End If
        End If

        '傳回是否備份完成
        If pErrMsg <> "" Then Call bmADODB.WriteAPLog(App.EXEName, "DailyIDMenuBackup", pErrMsg, Nothing)
        ' True only when no table's write reported failure; empty tables do not affect the result.
        DailyIDMenuBackup = (pErrMsg = "")

ExitSub:
        ' Close runs with errors suppressed so that closing a connection that never opened cannot
        ' raise again inside the cleanup path.
        On Error Resume Next
        loCnt.Close()
        Exit Function
ErrorHandler:
        Call bmBase.ErrorProc("bmBK3_DailyIDMenuBackup")
        GoTo ExitSub
        Resume Next
    End Function

    Public Sub SetChkParam(ByVal objChk As CheckBox)
        On Error GoTo ErrorHandler
        Dim pParamID, pParamValue As String
        Dim pRemark As String

        pRemark = ""
        ' The parameter ID is the control name minus its first three characters, e.g.
        ' "chkAutoPrint" gives "AutoPrint".
        pParamID = Mid(objChk.Name, 4)

        If objChk.Checked = True Then
            pParamValue = "Y"
        Else
            ' Unchecked is stored as an empty string rather than "N", matching initParamPanel,
            ' which only tests for "Y".
            pParamValue = ""
        End If

        goFC.SetParamValue(pParamID, pParamValue)

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("SetChkParam")
        GoTo ExitSub
        Resume Next
    End Sub

    Public Sub initParamPanel(ByVal pPanel As Control)
        On Error GoTo ErrorHandler
        Dim poCtl As Control
        Dim pCHK As CheckBox
        Dim pTXT As TextBox
        Dim pParamID As String
        Dim pParamValue As String
        Dim lsLog As String

        lsLog = ""
        pParamValue = ""

        For Each poCtl In pPanel.Controls

            ' Containers are recognised by name prefix, case-insensitively, and not by type, so a
            ' panel named without pnl/tab/pag/grp is not searched.
            Select Case LCase(bmBase.LeftFS(poCtl.Name, 3))
                Case "pnl", "tab", "pag", "grp"
                    Call initParamPanel(poCtl)
                Case Else
                    If TypeOf poCtl Is CheckBox Then
                        pCHK = poCtl
                        ' The "chk" test is case-sensitive, unlike the container test above, so
                        ' "CHKFoo" is skipped.
                        If LeftFS(pCHK.Name, 3) <> "chk" Then
                            GoTo Skip_chk
                        End If
                        pParamID = Mid(pCHK.Name, 4)
                        lsLog = "ParamID:" & pParamID
                        If goFC.GetParamValue(pParamID, pParamValue) = True Then
                            ' A value of "Y" in any case checks the box; any other value leaves
                            ' the box's current state unchanged rather than clearing it.
                            If UCase(pParamValue) = "Y" Then
                                pCHK.Checked = True
                            End If
                        End If
Skip_chk:
                    ElseIf TypeOf poCtl Is TextBox Then
                        pTXT = poCtl
                        If LeftFS(pTXT.Name, 3) <> "txt" Then
                            GoTo Skip_txt
                        End If
                        pParamID = Mid(pTXT.Name, 4)
                        lsLog = "ParamID:" & pParamID
                        ' The text box is only overwritten when the parameter is found; otherwise
                        ' its designer text stays.
                        If goFC.GetParamValue(pParamID, pParamValue) = True Then
                            pTXT.Text = pParamValue
                        End If
Skip_txt:
                    End If
            End Select

        Next poCtl

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("initParamPanel")
        GoTo ExitSub
        Resume Next
    End Sub


    Public Sub LoadChkSetting(ByVal poCheckBox As CheckBox, Optional ByVal psEXEName As String = "")
        On Error GoTo ErrorHandler
        Dim lsSectionName As String
        Dim lsRegEXEName As String
        Dim lsValue As String
        Dim lsProgID As String

        '設定Registry的EXEName
        If psEXEName = "" Then
            lsRegEXEName = App.EXEName
        Else
            lsRegEXEName = psEXEName
        End If

        ' The registry value name is the checkbox name without its three-character prefix, under
        ' section AP7 / <exe name>.
        lsSectionName = Mid(poCheckBox.Name, 4)

        lsValue = GetSetting("AP7", lsRegEXEName, lsSectionName, "")

        If lsValue = "Y" Then
            poCheckBox.Checked = True
            Exit Sub
        Else
            ' Fallback lookup: section BK3 / getBKProgID(exe), and here the value name is the full
            ' checkbox name including "chk", e.g. "chkAutoPrint".
            lsProgID = getBKProgID(lsRegEXEName)
            lsValue = GetSetting("BK3", lsProgID, poCheckBox.Name, "")
            If lsValue = "Y" Then
                poCheckBox.Checked = True
                Exit Sub
            End If
        End If

        ' Reached only when neither registry location holds "Y", so unlike initRegistryPanel this
        ' routine explicitly clears the box.
        poCheckBox.Checked = False

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("LoadChkSetting")
        GoTo ExitSub
        Resume Next
    End Sub


    Public Sub initRegistryPanel(ByVal pPanel As Control, Optional ByVal psRegProgID As String = "")
        On Error GoTo ErrorHandler
        Dim poCtl As Control
        Dim pCHK As CheckBox
        Dim pTXT As TextBox
        Dim lsSectionName As String
        Dim lsRegEXEName As String
        Dim pValue As String
        Dim lsLog As String

        lsLog = ""
        pValue = ""

        '設定Registry的EXEName
        If psRegProgID = "" Then
            lsRegEXEName = App.EXEName
        Else
            lsRegEXEName = psRegProgID
        End If

        For Each poCtl In pPanel.Controls

            Select Case LCase(bmBase.LeftFS(poCtl.Name, 3))
                Case "pnl", "tab", "pag", "grp"
                    ' The caller's original psRegProgID is passed down, not the resolved name, so
                    ' nested containers resolve the same exe name the same way.
                    Call initRegistryPanel(poCtl, psRegProgID)
                Case Else
                    If TypeOf poCtl Is CheckBox Then
                        pCHK = poCtl
                        If LeftFS(pCHK.Name, 3) <> "chk" Then
                            GoTo Skip_chk
                        End If
                        lsSectionName = Mid(pCHK.Name, 4)
                        pValue = GetSetting("AP7", lsRegEXEName, lsSectionName, "")

                        ' Only "Y" (exact case) checks the box; other values leave it unchanged.
                        If pValue = "Y" Then
                            pCHK.Checked = True
                        End If
Skip_chk:
                    ElseIf TypeOf poCtl Is TextBox Then
                        pTXT = poCtl
                        If LeftFS(pTXT.Name, 3) <> "txt" Then
                            GoTo Skip_txt
                        End If
                        lsSectionName = Mid(pTXT.Name, 4)
                        ' Text boxes are always overwritten, with an empty string when the value
                        ' is absent, so designer defaults are lost.
                        pTXT.Text = GetSetting("AP7", lsRegEXEName, lsSectionName, "")
Skip_txt:
                    End If
            End Select

        Next poCtl

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("initRegistryPanel")
        GoTo ExitSub
        Resume Next
    End Sub


    Public Sub SetChkSetting(ByVal objChk As CheckBox, Optional ByVal psRegProgID As String = "")
        On Error GoTo ErrorHandler
        Dim lsSectionName As String
        Dim lsRegEXEName As String
        Dim lsLog As String
        Dim lsValue As String

        lsLog = ""
        lsValue = ""

        '設定Registry的EXEName
        If psRegProgID = "" Then
            lsRegEXEName = App.EXEName
        Else
            lsRegEXEName = psRegProgID
        End If

        lsSectionName = Mid(objChk.Name, 4)
        If objChk.Checked = True Then
            lsValue = "Y"
        Else
            lsValue = ""
        End If

        ' Writes to the same AP7 / <exe name> / <name without prefix> location that LoadChkSetting
        ' and initRegistryPanel read first.
        SaveSetting("AP7", lsRegEXEName, lsSectionName, lsValue)

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("SetChkSetting")
        GoTo ExitSub
        Resume Next
    End Sub
    Public Sub UpdDB()
        ' Errors are suppressed for the whole routine and tested through Err.Number after each
        ' statement, so schema changes that fail do not stop startup.
        On Error Resume Next
        Dim poRS As FitsRS
        Dim lsSQL As String

        '購買單
        lsSQL = "Select SCTime ,price from MatRpt "
        ' The condition is always false, so the probe returns no rows; it errors only if MatRpt or
        ' one of the two named columns is missing.
        lsSQL = lsSQL & " Where 1 <> 1 "
        poRS = goFC.Execute(lsSQL, 0)
        If Err.Number <> 0 Then
            ' gDBDscp selects the dialect: PostgreSQL syntax with numeric(15,4), otherwise
            ' bracketed names and the Money type.
            If gDBDscp = "PG_SQL" Then
                lsSQL = "ALTER TABLE matrpt ADD COLUMN price numeric(15,4) null"
            Else
                lsSQL = "ALTER TABLE MatRpt ADD [Price] Money NULL "
            End If
            ' Err is cleared before each ALTER so that Err.Number reflects only that statement; a
            ' failure is logged as the column already existing.
            Err.Clear()
            goFC.Execute(lsSQL, 0)
            If Err.Number = 0 Then
                Call bmADODB.WriteAPLog(App.EXEName, "更新MatRpt", "新增欄位:(Price)", Nothing)
            Else
                Call bmADODB.WriteAPLog(App.EXEName, "更新MatRpt", "欄位(Price)已存在", Nothing)
            End If
            If gDBDscp = "PG_SQL" Then
                lsSQL = "ALTER TABLE matrpt ADD COLUMN SCTime varchar(5) NULL"
            Else
                lsSQL = "ALTER TABLE MatRpt ADD [SCTime] Varchar(5) NULL "
            End If
            Err.Clear()
            goFC.Execute(lsSQL, 0)
            If Err.Number = 0 Then
                Call bmADODB.WriteAPLog(App.EXEName, "更新MatRpt", "新增欄位:(SCTime)", Nothing)
            Else
                Call bmADODB.WriteAPLog(App.EXEName, "更新MatRpt", "欄位(SCTime)已存在", Nothing)
            End If
        End If
        ' The MATLIST MatNo change is attempted on every call, whether or not the probe failed,
        ' and any error from it is ignored.
        Err.Clear()
        lsSQL = "Alter Table MATLIST Alter Column MatNo Varchar(24) NULL "
        goFC.Execute(lsSQL, 0)
ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("bmBK3_UpdDB")
        GoTo ExitSub
        Resume Next
    End Sub

    Public Sub InitAP7Prog(Optional ByVal pbChkRight As Boolean = True)
        On Error GoTo ErrorHandler

        Dim psAPVersion As String
        Dim psErrMsg, IniFile As String

        psErrMsg = ""
        psAPVersion = ""
        ' Server ID, menu title and work directory come from registry section SYS / AP7; the work
        ' directory defaults to C:\APClient and is created if missing.
        gsServerID = GetSetting("SYS", "AP7", "ServerID")

        gIDMENUTitle = GetSetting("SYS", "AP7", "IDMENUTITLE")
        gWorkDir = GetSetting("SYS", "AP7", "WorkDir")
        If gWorkDir = "" Then gWorkDir = "C:\APClient"
        If DirExists(gWorkDir) = False Then
            Call System.IO.Directory.CreateDirectory(gWorkDir)
        End If

        IniFile = "AP7.ini"

        ' A missing ini file only shows a message; initialisation continues with InitGlobal using
        ' that name.
        If FileExists(App.Path & "\..\DAT\" & IniFile) = False Then
            MsgBox("ini Error:" & App.Path & "\..\DAT\" & IniFile)
        End If

        InitGlobal(IniFile, "")
        If bmADODB.InitMsgDB = False Then
            WriteLog("InitMsgDB Fail.")
        End If
        WriteLog("................")
        WriteLog("EXE=" & App.EXEName)
        WriteLog("INI=" & IniFile)
        WriteLog("LLID=" & LLID)
        WriteLog("AmtFmt=" & gAmtFmt)
        WriteLog("Calendar=" & gCalendar)
        WriteLog("DateSep=" & gDateSep)
        '檢查程式是否有執行權限
        If pbChkRight Then
            ' When the rights check fails the message is shown and logged, and End terminates the
            ' process immediately without running ExitSub.
            If bmADODB.SetRight(App.EXEName, psErrMsg, Nothing) = False Then
                psErrMsg = _T("程式執行權限檢查錯誤", "") & ":" & psErrMsg
                MsgBox(psErrMsg)
                WriteLog(psErrMsg)
                End
            End If
        End If

        bmADODB.InitGCNT("")
        ' For a SQLite connection string the title is forced to "AP", the BK executables are taken
        ' from ..\EXE next to the app, and the server ID is cleared.
        If InStr(gCntStr, "SQLite", vbTextCompare) > 0 Then
            gIDMENUTitle = "AP"
            gBK35EXEPATH = App.Path & "\..\EXE"
            gsServerID = ""
        End If

        WriteLog("IDMENUTITLE=" & gIDMENUTitle)
        WriteLog("ServerID=" & gsServerID)
        WriteLog("WorkDir=" & gWorkDir)
        ' goFC is created only after InitGCNT has set gCnt and gCntStr; routines that use goFC
        ' must run after this line.
        goFC = New FitsConnection(gCnt, gCntStr)
        initBK3()

        WriteLog("AP7CID=" & gsAP7CID)
        WriteLog("AP7UpDir=" & gsAP7UpDir)

        WriteLog("Init OK. ")

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("InitAP7Prog")
        GoTo ExitSub
        Resume Next
    End Sub
    Public Sub StartBKProg(ByVal psBKEXE As String, ByVal psExePath As String)
        On Error GoTo ErrorHandler
        Dim lsPrinter As String
        '計算單主程式,用AP7的參數設定或更新BK3的參數設定
        '1.出單機印表機
        '2.收銀機印表機
        '3.優惠收據印表機
        SaveSetting("SYS", "ID", "IDMENUCNTSTR", bmBase.gIDMENUCNTSTR)
        SaveSetting("SYS", "ID", "APID", "BK")
        SaveSetting("ID_KIT", "ADOCntStr", "BK", bmADODB.gCntStr)
        SaveSetting("ID_KIT", "DBPWD", "BK", bmADODB.gDBPwd)
        SaveSetting("SYS", "ID", "GrpID", bmBase.gGrpID)
        SaveSetting("SYS", "ID", "UserID", bmBase.gUserID)
        ' Printer settings are copied only when launching BKPOS01.EXE; the name comparison is
        ' case-insensitive.
        If UCase(psBKEXE) = "BKPOS01.EXE" Then
            lsPrinter = GetSetting("AP7", "KP", "OrderPrinter", "")
            If (lsPrinter <> "") Then
                ' The print-format value is filled with "TM-88S1" only when empty, while OPrinter
                ' itself is overwritten whenever the AP7 setting is non-empty.
                If (GetSetting("BK3", "KP", "PrintOrder", "") = "") Then
                    SaveSetting("BK3", "KP", "PrintOrder", "TM-88S1")
                End If
                SaveSetting("BK3", "KP", "OPrinter", lsPrinter)
            End If
            lsPrinter = GetSetting("AP7", "KP", "BillPrinter", "")
            If (lsPrinter <> "") Then
                If (GetSetting("BK3", "KP", "PrintCheck", "") = "") Then
                    SaveSetting("BK3", "KP", "PrintCheck", "TM-88S1")
                End If
                SaveSetting("BK3", "KP", "CPrinter", lsPrinter)
            End If
            lsPrinter = GetSetting("AP7", "KP", "OK_Printer", "")
            If (lsPrinter <> "") Then
                ' Unlike the two printers above, OPrinter2 is only set when BK3 has no value yet,
                ' so an existing BK3 choice wins.
                If (GetSetting("BK3", "KP", "OPrinter2", "") = "") Then
                    SaveSetting("BK3", "KP", "OPrinter2", lsPrinter)
                End If
            End If
        End If
        ' The program is started from psExePath joined with psBKEXE, e.g. "C:\AP\EXE" and
        ' "BKPOS01.EXE" give "C:\AP\EXE\BKPOS01.EXE".
        StartDoc(psExePath & "\" & psBKEXE, vbNormalFocus)
ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("StartBKProg")
        GoTo ExitSub
        Resume Next
    End Sub

End Module
