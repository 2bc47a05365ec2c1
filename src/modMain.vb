''' <summary>
''' The start: settings, log, messages, rights and database through InitAP7Prog, then the licence
''' check; the program ends when the licence is refused.
''' </summary>
Public Module modMain
    Public Sub Main()
        Dim lsErrMsg As String = ""

        InitAP7Prog()
        If Not CheckAP7Auth(gsAP7CID, lsErrMsg) Then
            End
        End If
    End Sub
End Module
