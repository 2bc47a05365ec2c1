' Stand-in for the e-invoice uploader: writes the next batch of 250 invoice numbers into
' InvNoBENext.txt (GetNext) or InvNextTerm.txt (GetTerm) in the BK3\IP\InvE_Dir folder.
Public Module InvPost

    Public Function Main(ByVal args() As String) As Integer
        Dim lsDir As String, lsMax As String, lsFile As String, lsPrefix As String, lsLine As String
        Dim llNo As Long, liApply As Integer
        Dim laYT() As String

        If args.Length < 2 Then Return Fail("Usage: InvPost GetNext|GetTerm year,term")
        laYT = Split(args(1), ",")
        If laYT.Length <> 2 Then Return Fail("Bad year,term: " & args(1))
        Select Case UCase(args(0))
            Case "GETNEXT" : lsFile = "InvNoBENext.txt"
            Case "GETTERM" : lsFile = "InvNextTerm.txt"
            Case Else : Return Fail("Unknown command: " & args(0))
        End Select

        lsDir = GetSetting("BK3", "IP", "InvE_Dir")
        If lsDir = "" Then Return Fail("BK3\IP\InvE_Dir is not set")
        If Not Directory.Exists(lsDir) Then Return Fail("Folder not found: " & lsDir)

        lsMax = Trim(GetSetting("BK3", "IP", "MaxInvNo"))
        If lsMax = "" AndAlso File.Exists(Path.Combine(lsDir, "InvNoBE.txt")) Then
            Dim laF() As String = Split(File.ReadAllText(Path.Combine(lsDir, "InvNoBE.txt"), System.Text.Encoding.Default).Split(vbLf(0))(0), ",")
            If laF.Length > 1 Then lsMax = Trim(laF(1))
        End If
        If lsMax = "" Then
            lsPrefix = "AA" : llNo = -1   'no current batch: the next one starts at AA00000000
        Else
            lsPrefix = UCase(Left(lsMax, 2)) : llNo = CLng(Val(Mid(lsMax, 3)))
        End If

        liApply = CInt(Val(GetSetting("BK3", "IP", "ApplyNumber"))) + 1
        lsLine = lsPrefix & Format(llNo + 1, "00000000") & "," & lsPrefix & Format(llNo + 250, "00000000") & "," &
            liApply & "," & Trim(laYT(0)) & "," & Trim(laYT(1)) & vbCrLf
        File.WriteAllBytes(Path.Combine(lsDir, lsFile), System.Text.Encoding.Default.GetBytes(lsLine))   'no BOM
        Return 0
    End Function

    Private Function Fail(ByVal psMsg As String) As Integer
        Console.Error.WriteLine("InvPost: " & psMsg)
        Return 1
    End Function

End Module
