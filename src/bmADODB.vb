Option Strict Off
Option Explicit On

''' <summary>
''' The database globals and the ADO calls of the start: connections, rights, messages and the
''' program log.
''' </summary>
Public Module bmADODB
    Public vSQL As String = ""
    Public vRecAffected As Integer
    Public gCnt As ADODB.Connection
    Public gCntStr As String = ""
    Public gDBPwd As String = ""
    ''' <summary>"PG_SQL", "MS_SQL" or "SQLite", from the connection string.</summary>
    Public gDBDscp As String = ""

    Public Function ConnectADO(ByVal psCntStr As String, ByRef poCnt As ADODB.Connection, Optional ByVal piTimeOut As Integer = 15) As Boolean
        On Error GoTo ErrorHandler
        ConnectADO = False
        If psCntStr = "" Then Exit Function
        If poCnt Is Nothing Then poCnt = New ADODB.Connection
        If poCnt.State = ADODB.ObjectStateEnum.adStateOpen Then poCnt.Close()
        poCnt.ConnectionTimeout = piTimeOut
        poCnt.Open(psCntStr)
        ConnectADO = True
        Exit Function
ErrorHandler:
        ErrorSave("ConnectADO")
    End Function

    ''' <summary>
    ''' Opens gCnt on the database that the menu program handed over for the AP (psAPID, or the
    ''' registry's SYS\ID\APID): its connection string and password from ID_KIT.
    ''' </summary>
    Public Sub InitGCNT(ByVal psAPID As String)
        On Error GoTo ErrorHandler
        Dim lsCntStr As String

        If psAPID = "" Then psAPID = GetSetting("SYS", "ID", "APID", "")
        gCntStr = GetSetting("ID_KIT", "ADOCntStr", psAPID, "")
        gDBPwd = GetSetting("ID_KIT", "DBPWD", psAPID, "")
        lsCntStr = gCntStr
        If gDBPwd <> "" Then lsCntStr = lsCntStr & ";PWD=" & gDBPwd

        Select Case New FitsConnection(Nothing, gCntStr).Dscp
            Case DBType.Postgres
                gDBDscp = "PG_SQL"
                gGetDate = "to_char(now(), 'YYYY/MM/DD HH24:MI:SS')"
            Case DBType.SQLite
                gDBDscp = "SQLite"
                gGetDate = "strftime('" & gCalendar.Replace("yyyy", "%Y").Replace("MM", "%m").Replace("dd", "%d") & " %H:%M:%S', 'now', 'localtime')"
            Case Else
                gDBDscp = "MS_SQL"
                gGetDate = "GetDate()"
        End Select

        If Not ConnectADO(lsCntStr, gCnt, 30) Then
            WriteLog("InitGCNT: " & _T("無法連線資料庫", "") & ":" & psAPID)
        End If
        Exit Sub
ErrorHandler:
        ErrorProc("InitGCNT")
    End Sub

    ''' <summary>True when the group of the login (gGrpID) may run the program, by ID_RIGHT.</summary>
    Public Function SetRight(ByVal psProgID As String, ByRef psErrMsg As String, Optional ByVal poCnt As ADODB.Connection = Nothing) As Boolean
        On Error GoTo ErrorHandler
        Dim loFC As FitsConnection
        Dim loRS As FitsRS

        SetRight = False
        If poCnt Is Nothing Then
            If Not ConnectADO(gIDMENUCNTSTR, poCnt, 10) Then
                psErrMsg = _T("無法連線到選單資料庫", "")
                Exit Function
            End If
        End If
        loFC = New FitsConnection(poCnt, gIDMENUCNTSTR)
        loRS = loFC.ExecuteParam("SELECT RFlag FROM ID_RIGHT WHERE GrpID = ? AND ProgID = ?", 0, gGrpID, psProgID)
        If loRS.EOF OrElse UCase(loRS("RFlag")) <> "Y" Then
            psErrMsg = _T("沒有執行權限", "") & ":" & gGrpID & "/" & psProgID
            Exit Function
        End If
        SetRight = True
        Exit Function
ErrorHandler:
        psErrMsg = ErrorSave("SetRight")
    End Function

    ''' <summary>Loads the texts of LLID's language from the message table xxMSG for _T.</summary>
    Public Function InitMsgDB() As Boolean
        On Error GoTo ErrorHandler
        Dim loCnt As ADODB.Connection = Nothing
        Dim loRS As FitsRS

        InitMsgDB = False
        gMsgTable.Clear()
        If Not ConnectADO(gIDMENUCNTSTR, loCnt, 10) Then Exit Function
        loRS = New FitsConnection(loCnt, gIDMENUCNTSTR).ExecuteParam("SELECT MsgText, MsgTrans FROM xxMSG WHERE LLID = ?", 0, LLID)
        Do While Not loRS.EOF
            gMsgTable(loRS("MsgText")) = loRS("MsgTrans")
            loRS.MoveNext()
        Loop
        loCnt.Close()
        InitMsgDB = True
        Exit Function
ErrorHandler:
        ErrorSave("InitMsgDB")
    End Function

    ''' <summary>
    ''' A row of xxAPLog (and a log line): ActionID holds the business day as yyyyMMdd, so a day's
    ''' rows are found by it; the action goes in Remark.
    ''' </summary>
    Public Sub WriteAPLog(ByVal psProg As String, ByVal psAction As String, ByVal psMsg As String, Optional ByVal poCnt As FitsConnection = Nothing)
        On Error GoTo ErrorHandler
        Dim lvDay As Object = Now

        WriteLog(psProg & "/" & psAction & ":" & psMsg)
        If poCnt Is Nothing Then poCnt = goFC
        If poCnt Is Nothing Then Exit Sub
        If IsDate(gOPDate) Then lvDay = gOPDate
        poCnt.ExecuteParam("INSERT INTO xxAPLog (UserID, LoginWS, ProgID, ActionID, LogMsg, Remark, FileDate) VALUES (?, ?, ?, ?, ?, ?, ?)", 0,
                           gUserID, Environment.MachineName, psProg, FormatFS(lvDay, "yyyyMMdd"), psMsg, psAction, FormatFS(Now, gCalendar & " HH:mm:ss"))
        Exit Sub
ErrorHandler:
        ErrorSave("WriteAPLog")
    End Sub

    ''' <summary>The rows in the CSV form of FitsRS.WriteToCSV.</summary>
    Public Function SaveRST2CSV(ByVal poRS As FitsRS, ByVal psFile As String, Optional ByVal pbAppend As Boolean = False) As Boolean
        Return poRS.WriteToCSV(psFile, "", pbAppend)
    End Function
End Module
