Option Strict Off
Option Explicit On

Module GridFunc

    ''' <summary>
    ''' Lays out the grid's columns from a header such as "品名|OP|>銷售量": one column for each
    ''' "|"-separated part, its caption in the fixed row 0. A caption that starts with ">" is shown
    ''' without it and its column is right-aligned (the numeric columns).
    ''' </summary>
    Public Sub FGSetHeader(ByVal pFG As C1.Win.C1FlexGrid.Classic.C1FlexGridClassic, ByVal psHeader As String)
        On Error GoTo ErrorHandler
        Dim lsCaptions() As String
        Dim lsCaption As String
        Dim liCol As Integer

        lsCaptions = Split(psHeader & "", "|")
        pFG.Cols = UBound(lsCaptions) + 1

        For liCol = 0 To UBound(lsCaptions)
            lsCaption = lsCaptions(liCol)
            If Left(lsCaption, 1) = ">" Then
                lsCaption = Mid(lsCaption, 2)
                pFG.ColAlignment(liCol) = C1.Win.C1FlexGrid.Classic.AlignmentSettings.flexAlignRightCenter
            Else
                pFG.ColAlignment(liCol) = C1.Win.C1FlexGrid.Classic.AlignmentSettings.flexAlignGeneral
            End If
            pFG(0, liCol) = lsCaption
        Next liCol

ExitSub:
        On Error Resume Next
        Exit Sub
ErrorHandler:
        Call bmBase.ErrorProc("FGSetHeader")
        GoTo ExitSub
        Resume Next
    End Sub

End Module
