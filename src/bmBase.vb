Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Shared globals and helpers: settings, log, texts, SQL literals, conversions, files, programs,
''' sockets and ports.
''' </summary>
Public Module bmBase
    Public vMsg As String = ""
    Public gUserID As String = ""
    Public gGrpID As String = ""
    Public gIDMENUCNTSTR As String = ""
    Public gIDMENUTitle As String = ""
    Public gWorkDir As String = ""
    Public LLID As String = ""
    Public gAmtFmt As String = "#,##0"
    Public gCalendar As String = "yyyy/MM/dd"
    Public gDateSep As String = "/"
    ''' <summary>The SQL for "now", set by InitGCNT for the database in use.</summary>
    Public gGetDate As String = ""

    ''' <summary>Texts of the message table for LLID, filled by InitMsgDB.</summary>
    Friend gMsgTable As New Dictionary(Of String, String)

    ''' <summary>Time-out of each open port, by handle.</summary>
    Private moPortTimeOut As New Dictionary(Of IntPtr, Integer)

    Private Const O_WRONLY As Integer = 1
    Private Const O_RDWR As Integer = 2
    Private Const O_CREAT As Integer = &H40
    Private Const O_NOCTTY As Integer = &H100
    Private Const O_APPEND As Integer = &H400
    Private Const POLLIN As Short = 1

    <StructLayout(LayoutKind.Sequential)>
    Private Structure PollFd
        Public fd As Integer
        Public events As Short
        Public revents As Short
    End Structure

    <DllImport("libc", EntryPoint:="open", SetLastError:=True)>
    Private Function sys_open(ByVal path As String, ByVal flags As Integer, ByVal mode As Integer) As Integer
    End Function
    <DllImport("libc", EntryPoint:="read", SetLastError:=True)>
    Private Function sys_read(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="write", SetLastError:=True)>
    Private Function sys_write(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", EntryPoint:="close", SetLastError:=True)>
    Private Function sys_close(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc", EntryPoint:="poll", SetLastError:=True)>
    Private Function sys_poll(ByRef fds As PollFd, ByVal nfds As UIntPtr, ByVal timeout As Integer) As Integer
    End Function

    ''' <summary>
    ''' Reads the login that the menu program handed over (registry SYS\ID) and the ini file
    ''' DAT\psIni (key=value lines; psSection, when given, reads only that [section]).
    ''' </summary>
    Public Sub InitGlobal(ByVal psIni As String, Optional ByVal psSection As String = "")
        On Error GoTo ErrorHandler
        Dim lsFile As String
        Dim lsLine As String
        Dim lsSection As String = ""
        Dim liPos As Integer
        Dim lsKey As String
        Dim lsValue As String

        gIDMENUCNTSTR = GetSetting("SYS", "ID", "IDMENUCNTSTR", "")
        gGrpID = GetSetting("SYS", "ID", "GrpID", "")
        gUserID = GetSetting("SYS", "ID", "UserID", "")

        lsFile = App.Path & "\..\DAT\" & psIni
        If Not FileExists(lsFile) Then Exit Sub
        For Each lsLine In File.ReadAllLines(lsFile, System.Text.Encoding.Default)
            lsLine = Trim(lsLine)
            If LeftFS(lsLine, 1) = "[" Then
                lsSection = Mid(lsLine, 2, Len(lsLine) - 2)
                Continue For
            End If
            liPos = InStr(lsLine, "=")
            If liPos < 2 Or LeftFS(lsLine, 1) = ";" Then Continue For
            If psSection <> "" And UCase(lsSection) <> UCase(psSection) Then Continue For
            lsKey = UCase(Trim(Left(lsLine, liPos - 1)))
            lsValue = Trim(Mid(lsLine, liPos + 1))
            Select Case lsKey
                Case "LLID" : LLID = lsValue
                Case "AMTFMT" : gAmtFmt = lsValue
                Case "CALENDAR" : gCalendar = lsValue
                Case "DATESEP" : gDateSep = lsValue
            End Select
        Next
        Exit Sub
ErrorHandler:
        ErrorProc("InitGlobal")
    End Sub

    ''' <summary>The text in LLID's language from the message table (by psID, else by the text itself).</summary>
    Public Function _T(ByVal psText As String, Optional ByVal psID As String = "") As String
        Dim lsTrans As String = ""
        If psID <> "" AndAlso gMsgTable.TryGetValue(psID, lsTrans) Then Return lsTrans
        If psText <> "" AndAlso gMsgTable.TryGetValue(psText, lsTrans) Then Return lsTrans
        Return psText
    End Function

    ''' <summary>An SQL string literal with its quotes doubled; N'' on SQL Server when pbUnicode.</summary>
    Public Function QuotStr(ByVal pvText As Object, Optional ByVal pbUnicode As Boolean = True) As String
        Dim lsText As String = ""
        If Not IsDBNull(pvText) AndAlso pvText IsNot Nothing Then lsText = CStr(pvText)
        QuotStr = "'" & Replace(lsText, "'", "''") & "'"
        If pbUnicode And gDBDscp = "MS_SQL" Then QuotStr = "N" & QuotStr
    End Function

    ''' <summary>The number in any value: Null, "" and text that is no number give 0.</summary>
    Public Function ValFS(ByVal pvValue As Object) As Decimal
        On Error GoTo ErrorHandler
        ValFS = 0
        If pvValue Is Nothing OrElse IsDBNull(pvValue) Then Exit Function
        If TypeOf pvValue Is Boolean Then Exit Function
        If IsNumeric(pvValue) Then ValFS = CDec(pvValue)
        Exit Function
ErrorHandler:
        ValFS = 0
    End Function

    ''' <summary>
    ''' Format that first turns date or number text into its value and takes date letters in
    ''' either case, as VB6's Format did: "yyyyMMDD" gives 20261215.
    ''' </summary>
    Public Function FormatFS(ByVal pvValue As Object, ByVal psFmt As String) As String
        Dim lvValue As Object = pvValue
        If pvValue Is Nothing OrElse IsDBNull(pvValue) Then Return ""
        If TypeOf pvValue Is String Then
            If IsNumeric(pvValue) Then
                lvValue = CDec(pvValue)
            ElseIf IsDate(pvValue) Then
                lvValue = CDate(pvValue)
            End If
        End If
        If TypeOf lvValue Is Date Then
            psFmt = psFmt.Replace("Y", "y").Replace("D", "d")
        End If
        Return Format(lvValue, psFmt)
    End Function

    Public Function LeftFS(ByVal pvText As Object, ByVal piLen As Integer) As String
        If pvText Is Nothing OrElse IsDBNull(pvText) Then Return ""
        Return Left(CStr(pvText), piLen)
    End Function

    Public Function RightFS(ByVal pvText As Object, ByVal piLen As Integer) As String
        If pvText Is Nothing OrElse IsDBNull(pvText) Then Return ""
        Return Right(CStr(pvText), piLen)
    End Function

    Public Function CVDate(ByVal pvDate As Object) As Date
        Return CDate(pvDate)
    End Function

    Public Sub DoEvents()
        Application.DoEvents()
    End Sub

    ''' <summary>Waits pdSec seconds while the forms go on.</summary>
    Public Sub Pause(ByVal pdSec As Double)
        Dim ldEnd As Date = Now.AddSeconds(pdSec)
        Do While Now < ldEnd
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Logs the current error with its routine and shows it; returns the text.</summary>
    Public Function ErrorProc(ByVal psProc As String) As String
        ErrorProc = ErrorSave(psProc)
        frmMsg.ShowGO(ErrorProc)
    End Function

    ''' <summary>Logs the current error with its routine (and SQL) only.</summary>
    Public Function ErrorSave(ByVal psProc As String, Optional ByVal psSQL As String = "") As String
        ErrorSave = psProc & " Error " & Err.Number & ": " & Err.Description
        If psSQL <> "" Then ErrorSave = ErrorSave & vbCrLf & "SQL:" & psSQL
        WriteLog(ErrorSave)
    End Function

    ''' <summary>A timestamped line in the day's log file, LOG\&lt;exe&gt;_yyyyMMdd.log of the work folder.</summary>
    Public Sub WriteLog(ByVal psMsg As String)
        On Error Resume Next
        Dim lsDir As String = gWorkDir
        If lsDir = "" Then lsDir = App.Path & "\.."
        lsDir = AddBackslash(lsDir, "\") & "LOG"
        If Not DirExists(lsDir) Then MakeDirPath(lsDir)
        WriteText(Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & psMsg,
                  lsDir & "\" & App.EXEName & "_" & Format(Now, "yyyyMMdd") & ".log", Nothing)
    End Sub

    ''' <summary>Appends one line to the file (Encoding.Default when poEncoding is Nothing).</summary>
    Public Sub WriteText(ByVal psText As String, ByVal psFile As String, ByVal poEncoding As System.Text.Encoding)
        If poEncoding Is Nothing Then poEncoding = System.Text.Encoding.Default
        Using loWriter As New StreamWriter(psFile, True, poEncoding)
            loWriter.WriteLine(psText)
        End Using
    End Sub

    ''' <summary>
    ''' The "\" of the path as this system's separator: Mono's MONO_IOMAP maps it for file streams
    ''' and copies, but Exists and CreateDirectory map it only in a rooted path.
    ''' </summary>
    Public Function DirExists(ByVal psDir As String) As Boolean
        Return psDir <> "" AndAlso Directory.Exists(psDir.Replace("\", Path.DirectorySeparatorChar))
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Return psFile <> "" AndAlso File.Exists(psFile.Replace("\", Path.DirectorySeparatorChar))
    End Function

    Public Function AddBackslash(ByVal psPath As String, Optional ByVal psSep As String = "\") As String
        If psPath.EndsWith(psSep) Or psPath.EndsWith("/") Then Return psPath
        Return psPath & psSep
    End Function

    Public Function MakeDirPath(ByVal psDir As String) As Boolean
        On Error Resume Next
        Directory.CreateDirectory(psDir.Replace("\", Path.DirectorySeparatorChar))
        Return DirExists(psDir)
    End Function

    Public Function GetFileName(ByVal psPath As String) As String
        Return Mid(psPath, InStrRev(psPath.Replace("/", "\"), "\") + 1)
    End Function

    Public Function GetFileNameNoExt(ByVal psPath As String) As String
        Dim lsName As String = GetFileName(psPath)
        If InStrRev(lsName, ".") > 0 Then lsName = Left(lsName, InStrRev(lsName, ".") - 1)
        Return lsName
    End Function

    ''' <summary>The text without the quotes (' or ") around it.</summary>
    Public Function UnQuot(ByVal psText As String) As String
        If Len(psText) >= 2 AndAlso (psText.StartsWith("'") Or psText.StartsWith("""")) AndAlso Right(psText, 1) = Left(psText, 1) Then
            Return Mid(psText, 2, Len(psText) - 2)
        End If
        Return psText
    End Function

    ''' <summary>"20121004" gives "2012/10/04" (with gDateSep).</summary>
    Public Function DateAddSep(ByVal psDate As String) As String
        Return Left(psDate, 4) & gDateSep & Mid(psDate, 5, 2) & gDateSep & Mid(psDate, 7, 2)
    End Function

    ''' <summary>A parameter of xxPARAM, on poCnt or else on the program's database.</summary>
    Public Function GetParamValue(ByVal psID As String, ByRef psValue As String, Optional ByVal poCnt As FitsConnection = Nothing) As Boolean
        If poCnt Is Nothing Then poCnt = goFC
        Return poCnt.GetParamValue(psID, psValue)
    End Function

    ''' <summary>
    ''' Starts a program as Windows did: "Prog args" or (psProg, psArgs); a bare name is looked for
    ''' beside this exe, with ".exe" added when needed. Returns the process.
    ''' </summary>
    Public Function StartProg(ByVal psProg As String, Optional ByVal psArgs As String = "", Optional ByVal piStyle As Integer = 1) As Process
        Dim lsProg As String = Trim(psProg)
        Dim liPos As Integer
        Dim loInfo As New ProcessStartInfo

        If psArgs = "" And Not FileExists(lsProg) Then
            liPos = InStr(lsProg, " ")
            If liPos > 0 Then
                psArgs = Mid(lsProg, liPos + 1)
                lsProg = Left(lsProg, liPos - 1)
            End If
        End If
        If Not Path.IsPathRooted(lsProg.Replace("\", "/")) Then lsProg = App.Path & "\" & lsProg
        If Not FileExists(lsProg) And FileExists(lsProg & ".exe") Then lsProg = lsProg & ".exe"
        lsProg = lsProg.Replace("\", Path.DirectorySeparatorChar)
        ' Names match in any case, as on Windows.
        For Each lsFile As String In Directory.GetFiles(Path.GetDirectoryName(lsProg))
            If String.Compare(lsFile, lsProg, True) = 0 Then lsProg = lsFile
        Next
        loInfo.FileName = lsProg
        loInfo.Arguments = psArgs
        loInfo.UseShellExecute = False
        loInfo.WorkingDirectory = App.Path
        If piStyle = AppWinStyle.Hide Then loInfo.WindowStyle = ProcessWindowStyle.Hidden
        Return Process.Start(loInfo)
    End Function

    ''' <summary>Opens a file with the program that goes with it; a program itself is started.</summary>
    Public Sub StartDoc(ByVal psFile As String, Optional ByVal piStyle As Integer = 1)
        StartProg(psFile, "", piStyle)
    End Sub

    ''' <summary>Starts the command and waits for it at most piTimeOutSec seconds.</summary>
    Public Function ShellAndWait(ByVal psCmd As String, Optional ByVal piStyle As Integer = 0, Optional ByVal piTimeOutSec As Integer = 0) As Boolean
        On Error GoTo ErrorHandler
        Dim loProc As Process = StartProg(psCmd, "", piStyle)
        If piTimeOutSec > 0 Then
            ShellAndWait = loProc.WaitForExit(piTimeOutSec * 1000)
        Else
            loProc.WaitForExit()
            ShellAndWait = True
        End If
        Exit Function
ErrorHandler:
        ErrorSave("ShellAndWait", psCmd)
        ShellAndWait = False
    End Function

    Public Function GetBit(ByVal piValue As Integer, ByVal piBit As Integer, ByRef piBitValue As Integer) As Boolean
        If piBit < 0 Or piBit > 30 Then Return False
        piBitValue = (piValue >> piBit) And 1
        Return True
    End Function

    ''' <summary>The first piCount bytes as hex pairs joined by psSep.</summary>
    Public Function HexDumpA(ByVal pbBytes() As Byte, ByVal piCount As Integer, ByVal psSep As String) As String
        Dim lsHex As New List(Of String)
        For liByte As Integer = 0 To Math.Min(piCount, pbBytes.Length) - 1
            lsHex.Add(pbBytes(liByte).ToString("X2"))
        Next
        Return String.Join(psSep, lsHex)
    End Function

    Public Function SockConnect(ByVal poClient As System.Net.Sockets.TcpClient, ByVal psHost As String, ByVal psPort As String,
                                ByRef psErrMsg As String, ByVal piTimeOutSec As Integer) As Boolean
        On Error GoTo ErrorHandler
        SockConnect = False
        Dim loWait As IAsyncResult = poClient.BeginConnect(psHost, CInt(psPort), Nothing, Nothing)
        If Not loWait.AsyncWaitHandle.WaitOne(piTimeOutSec * 1000) Then
            psErrMsg = "Connect TimeOut:" & psHost & ":" & psPort
            poClient.Close()
            Exit Function
        End If
        poClient.EndConnect(loWait)
        SockConnect = True
        Exit Function
ErrorHandler:
        psErrMsg = Err.Description
    End Function

    ''' <summary>
    ''' Sends psCmd and a line end and reads the reply into psReply: with psWaitEnd = "Y" until the
    ''' line end or the close of the other side, else the first part that arrives.
    ''' </summary>
    Public Function SockSendRecv(ByVal poStream As System.Net.Sockets.NetworkStream, ByVal psCmd As String, ByRef psReply As String,
                                 ByVal psWaitEnd As String, ByVal piTimeOutSec As Integer) As Boolean
        On Error GoTo ErrorHandler
        SockSendRecv = False
        Dim lbBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(psCmd & vbCrLf)
        Dim lbBuffer(1023) As Byte
        Dim liRead As Integer
        Dim lsReply As String = ""

        poStream.WriteTimeout = piTimeOutSec * 1000
        poStream.ReadTimeout = piTimeOutSec * 1000
        poStream.Write(lbBytes, 0, lbBytes.Length)
        Do
            liRead = poStream.Read(lbBuffer, 0, lbBuffer.Length)
            If liRead <= 0 Then Exit Do
            lsReply = lsReply & System.Text.Encoding.UTF8.GetString(lbBuffer, 0, liRead)
        Loop While psWaitEnd = "Y" And InStr(lsReply, vbLf) = 0
        psReply = lsReply.TrimEnd(vbCr, vbLf)
        SockSendRecv = True
        Exit Function
ErrorHandler:
        psReply = Err.Description
    End Function

    ''' <summary>
    ''' Opens a serial port by its name, as Windows' CreateFile does; reads wait at most
    ''' piTimeOutMs. Baud, parity and data bits belong to the line, which a port here keeps.
    ''' </summary>
    Public Function PortOpen(ByVal psPort As String, ByRef phPort As IntPtr, ByVal piBaud As Integer, ByVal piParity As Integer,
                             ByVal piTimeOutMs As Integer, Optional ByVal piDataBits As Integer = 8) As Boolean
        Dim liFd As Integer = sys_open(psPort, O_RDWR Or O_NOCTTY, 0)
        If liFd < 0 Then
            WriteLog("PortOpen " & psPort & " errno " & Marshal.GetLastWin32Error())
            Return False
        End If
        phPort = New IntPtr(liFd)
        moPortTimeOut(phPort) = piTimeOutMs
        Return True
    End Function

    ''' <summary>Writes the text as bytes, one a character (Chr(250) is the byte 250).</summary>
    Public Function PortPut(ByVal phPort As IntPtr, ByVal psData As String) As Boolean
        Dim lbBytes(Len(psData) - 1) As Byte
        For liChar As Integer = 0 To Len(psData) - 1
            lbBytes(liChar) = CByte(AscW(psData.Chars(liChar)) And &HFF)
        Next
        If lbBytes.Length = 0 Then Return True
        Return sys_write(phPort.ToInt32, lbBytes, New IntPtr(lbBytes.Length)).ToInt64 = lbBytes.Length
    End Function

    ''' <summary>Reads up to piCount bytes, waiting no longer than the port's time-out.</summary>
    Public Function PortRead(ByVal phPort As IntPtr, ByRef pbBuffer() As Byte, ByVal piCount As Integer, ByRef piRead As Integer) As Boolean
        Dim loPoll As PollFd
        Dim lbPart(piCount - 1) As Byte
        Dim liGot As Long
        Dim ldEnd As Date = Now.AddMilliseconds(moPortTimeOut(phPort))

        piRead = 0
        Do While piRead < piCount
            loPoll.fd = phPort.ToInt32
            loPoll.events = POLLIN
            loPoll.revents = 0
            Dim liWait As Integer = CInt(Math.Max(0, (ldEnd - Now).TotalMilliseconds))
            If sys_poll(loPoll, New UIntPtr(1), liWait) <= 0 Then Exit Do
            liGot = sys_read(phPort.ToInt32, lbPart, New IntPtr(piCount - piRead)).ToInt64
            If liGot <= 0 Then Exit Do
            Array.Copy(lbPart, 0, pbBuffer, piRead, CInt(liGot))
            piRead += CInt(liGot)
        Loop
        Return True
    End Function

    ''' <summary>Closes a port that PortOpen or EscP_Open opened; any other handle (as 0, never opened) is left alone.</summary>
    Public Function PortClose(ByVal phPort As IntPtr) As Boolean
        If Not moPortTimeOut.Remove(phPort) Then Return False
        Return sys_close(phPort.ToInt32) = 0
    End Function

    ''' <summary>Opens the printer of that name for raw bytes (the printer's device or file).</summary>
    Public Function EscP_Open(ByVal psPrinter As String, ByRef phPrinter As IntPtr) As Boolean
        Dim liFd As Integer = sys_open(psPrinter, O_WRONLY Or O_CREAT Or O_APPEND Or O_NOCTTY, &H1A4)
        If liFd < 0 Then Return False
        phPrinter = New IntPtr(liFd)
        moPortTimeOut(phPrinter) = 0
        Return True
    End Function

    Public Function EscP_Text(ByVal phPrinter As IntPtr, ByVal psText As String) As Boolean
        Return PortPut(phPrinter, psText)
    End Function

    Public Function EscP_Close(ByVal phPrinter As IntPtr) As Boolean
        Return PortClose(phPrinter)
    End Function
End Module
