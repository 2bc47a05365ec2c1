' Stand-in for the menu/login program that starts AP programs: it makes the database, writes the
' registry keys a started AP program reads and starts AP201.exe.
Public Module IDMENU

    Public Function HandOver(ByVal psUserID As String, ByVal psGrpID As String, ByVal psDBFile As String) As String
        Dim lsDBFile As String = Path.GetFullPath(psDBFile)
        Dim lsCnt As String = "Driver=SQLite3;Database=" & lsDBFile & ";StepAPI=1"

        If Not File.Exists(lsDBFile) Then
            Dim lsExeDir As String = Path.GetDirectoryName(GetType(IDMENU).Assembly.Location)
            Dim lsSql As String = Path.Combine(lsExeDir, "..", "DAT", "AP201.sql")
            Dim laLines() As String = File.ReadAllLines(lsSql)   'before the connection makes the file
            Dim lsStmt As String = ""
            Using loCnt As New OdbcConnection(lsCnt)
                loCnt.Open()
                For Each lsLine As String In laLines
                    If Trim(lsLine) = "" OrElse Trim(lsLine).StartsWith("--") Then Continue For
                    lsStmt &= lsLine & vbLf
                    If RTrim(lsLine).EndsWith(";") Then
                        RunSQL(loCnt, lsStmt)
                        lsStmt = ""
                    End If
                Next
                If Trim(lsStmt) <> "" Then RunSQL(loCnt, lsStmt)
            End Using
        End If

        SaveSetting("SYS", "ID", "IDMENUCNTSTR", lsCnt)
        SaveSetting("SYS", "ID", "APID", "AP")
        SaveSetting("SYS", "ID", "GrpID", psGrpID)
        SaveSetting("SYS", "ID", "UserID", psUserID)
        SaveSetting("ID_KIT", "ADOCntStr", "AP", lsCnt)
        SaveSetting("ID_KIT", "DBPWD", "AP", "")
        SaveSetting("SYS", "AP7", "WorkDir", Path.GetDirectoryName(lsDBFile))
        Return lsCnt
    End Function

    Private Sub RunSQL(ByVal poCnt As OdbcConnection, ByVal psSQL As String)
        Using loCmd As New OdbcCommand(psSQL, poCnt)
            loCmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Usage: IDMENU <user> <group> [database file]")
            Return 2
        End If

        Dim lsExeDir As String = Path.GetDirectoryName(GetType(IDMENU).Assembly.Location)
        Dim lsDBFile As String = Path.Combine(lsExeDir, "..", "DAT", "AP201.db")
        If args.Length > 2 Then lsDBFile = args(2)
        Console.WriteLine(HandOver(args(0), args(1), lsDBFile))

        Dim lsAP As String = Path.Combine(lsExeDir, "AP201.exe")
        Dim loInfo As ProcessStartInfo
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            loInfo = New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName, """" & lsAP & """")
        Else
            loInfo = New ProcessStartInfo(lsAP)
        End If
        loInfo.UseShellExecute = False
        Using loProc As Process = Process.Start(loInfo)
            loProc.WaitForExit()
            Return loProc.ExitCode
        End Using
    End Function

End Module
