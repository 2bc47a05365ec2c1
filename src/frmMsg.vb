''' <summary>
''' Shows a message in one reusable window, either non-modally or as a modal dialog whose Boolean
''' result depends on whether the OK button is offered. The timed entry points reset miTick, set
''' miWaitTime and start a one-second Timer1, whose tick handler hides the form once the limit is
''' passed; hiding also ends a pending ShowDialog. Sure and the string-flag ShowMsg stop the timer
''' instead and wait for a click.
''' </summary>
Public Class frmMsg
    ''' <summary>
    ''' Seconds to wait before auto-hiding, compared against miTick, the count of ticks so far.
    ''' </summary>
    Dim miWaitTime As Integer = 0
    Dim miTick As Integer = 0
    Public Sub New()

        ' 此為設計工具所需的呼叫。
        InitializeComponent()

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定。

    End Sub

    Sub ShowGO(ByVal psMsg As String, Optional psTitle As String = "", Optional piWaitTime As Integer = 7)

        On Error GoTo ErrorPoint
        Dim sSql As String = ""
        Dim sPar As String = ""

        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗", "")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = False

        miTick = 0
        miWaitTime = piWaitTime
        Timer1.Interval = 1000
        Timer1.Enabled = True

        ' Show rather than ShowDialog, so the caller continues at once while the timer dismisses
        ' the window.
        Me.Show()

CloseObj:
        On Error Resume Next
        Exit Sub

ErrorPoint:
        Call ErrorProc("ShowGO")
        Resume CloseObj
        Resume Next


    End Sub
    Function Sure(ByVal psMsg As String, Optional psTitle As String = "", Optional psOKButtonText As String = "", Optional psCancelButtonText As String = "") As Boolean
        If Me.Visible Then Me.Hide()
        ' Stops any auto-hide left running by ShowGO or ShowMsg, so the confirmation waits for a
        ' button.
        Timer1.Enabled = False
        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗", "")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = True
        If psOKButtonText = "" Then
            cmdOK.Text = _T("確定", "")
        Else
            cmdOK.Text = psOKButtonText
        End If
        If psCancelButtonText = "" Then
            cmdExit.Text = _T("取消", "")
        Else
            cmdExit.Text = psCancelButtonText
        End If
        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    Function ShowMsg(ByVal psMsg As String, Optional psTitle As String = "", Optional pbReturn As Boolean = False) As Boolean
        On Error GoTo Err_Comm
        Dim sSql As String = ""
        Dim sPar As String = ""
        ShowMsg = False

        ' ShowDialog throws if the form is already visible, for example while an earlier ShowGO is
        ' still on screen.
        If Me.Visible Then Me.Hide()


        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗", "")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Visible = pbReturn

        miTick = 0
        ' Fixed limit: the form hides on the 21st tick, about 21 seconds, and that counts as not
        ' OK.
        miWaitTime = 20
        Timer1.Interval = 1000
        Timer1.Enabled = True

        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Timer1.Enabled = False
            Return True
        Else
            Timer1.Enabled = False
            ' Without an OK button any close returns True; with pbReturn True only OK gives True,
            ' and a timeout gives False.
            If pbReturn = False Then
                Return True
            Else
                Return False
            End If
        End If
        ShowMsg = True

Exit_Comm:
        On Error Resume Next
        Timer1.Enabled = False
        Exit Function
Err_Comm:
        Call ErrorSave("ShowMsg", sSql)
        Resume Exit_Comm
        Resume Next
        Return ShowMsg

    End Function
    Function ShowMsg(ByVal psMsg As String, ByVal piTimeOut As Integer, Optional ByVal pbMustWait As Boolean = False) As Boolean

        On Error GoTo ErrorPoint
        Dim sSql As String = ""
        Dim sPar As String = ""
        ShowMsg = False
        If Me.Visible Then Me.Hide()
        '顯示檢查查核的結果
        txtMsg.Text = psMsg
        cmdOK.Visible = False
        miTick = 0
        miWaitTime = piTimeOut
        Timer1.Interval = 1000
        Timer1.Enabled = True
        ' Removing cmdExit is undone at CloseObj, so later calls on the same instance show it
        ' again.
        If pbMustWait Then
            cmdExit.Visible = False
        End If
        Me.ShowDialog()
        ShowMsg = True

CloseObj:
        On Error Resume Next
        cmdExit.Visible = True
        Timer1.Enabled = False
        Exit Function

ErrorPoint:
        Call ErrorProc("ShowMsg")
        Resume CloseObj
        Resume Next
        Return ShowMsg
    End Function
    Public Function ShowMsg(ByVal psMsg As String, ByVal psTitle As String, ByVal psReturn As String) As Boolean
        If Me.Visible Then Me.Hide()
        Timer1.Enabled = False
        txtMsg.Text = psMsg
        Me.Text = psTitle
        ' UCase makes the flag case-insensitive: "y" or "Y" shows OK and returns True only on OK;
        ' any other string hides OK and every close returns True.
        If UCase(psReturn) = "Y" Then
            cmdOK.Visible = True
        Else
            cmdOK.Visible = False
        End If
        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            If UCase(psReturn) = "Y" Then
                Return False
            Else
                Return True
            End If
        End If
    End Function
    Private Sub frmMsg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        On Error Resume Next
        Me.TopMost = True

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click

        On Error Resume Next

        ' Hiding a form shown by ShowDialog ends the modal call, which callers treat as a non-OK
        ' result.
        Me.Hide()

    End Sub
    Private Sub txtMsg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMsg.Click

        On Error Resume Next
        cmdExit.Focus()
        ' When there is no OK button, clicking the text dismisses the message, like the exit
        ' button.
        If cmdOK.Visible = False Then
            Me.Hide()
        End If


    End Sub

    Private Sub txtMsg_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtMsg.TextChanged

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        On Error Resume Next
        miTick = miTick + 1
        ' Strictly greater: with miWaitTime 7 the form hides on the eighth tick, about eight
        ' seconds after display; with 0 it hides on the first tick.
        If miTick > miWaitTime Then
            Timer1.Enabled = False
            Me.Hide()
        End If
    End Sub
End Class
