''' <summary>
''' Asks the user a question in a modal dialog and returns a Boolean from the button chosen; unlike
''' frmMsg it starts no timer, so every call waits until the dialog is closed. Button captions are
''' given defaults first, which callers can replace with their own text.
''' </summary>
Public Class frmSure
    Public Sub New()

        InitializeComponent()

    End Sub

    Function Sure(ByVal psMsg As String, Optional psTitle As String = "", Optional psOKButtonText As String = "", Optional psCancelButtonText As String = "") As Boolean
        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗", "")
        Else
            Me.Text = psTitle
        End If
        ' Sure always shows cmdOK, since a ShowMsg call on the same instance may have hidden it.
        cmdOK.Visible = True
        If psOKButtonText = "" Then
            cmdOK.Text = _T("是", "")
        Else
            cmdOK.Text = psOKButtonText
        End If
        If psCancelButtonText = "" Then
            cmdExit.Text = _T("否", "")
        Else
            cmdExit.Text = psCancelButtonText
        End If
        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' pbReturn defaults to True here, the reverse of frmMsg.ShowMsg, so by default only OK returns
    ''' True.
    ''' </summary>
    Function ShowMsg(ByVal psMsg As String, Optional psTitle As String = "", Optional pbReturn As Boolean = True) As Boolean

        txtMsg.Text = psMsg
        If psTitle = "" Then
            Me.Text = _T("訊息視窗", "")
        Else
            Me.Text = psTitle
        End If
        cmdOK.Text = _T("是", "")
        cmdExit.Text = _T("否", "")
        cmdOK.Visible = pbReturn

        If Me.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return True
        Else
            ' Without an OK button the dialog is informational, so any close counts as True.
            If pbReturn = False Then
                Return True
            Else
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' Defaults are set first and replaced only by non-empty titles, so passing "" keeps the
    ''' default caption.
    ''' </summary>
    Public Function ShowMsg(ByVal psMsg As String, ByVal psTitle As String, ByVal psReturn As String, Optional ByVal psButtonOKTitle As String = "", Optional ByVal psButtonCancelTitle As String = "") As Boolean
        txtMsg.Text = psMsg
        Me.Text = psTitle
        ' UCase makes "y" and "Y" equivalent; any other value hides OK and makes every close
        ' return True.
        If UCase(psReturn) = "Y" Then
            cmdOK.Visible = True
        Else
            cmdOK.Visible = False
        End If
        cmdOK.Text = _T("是", "")
        cmdExit.Text = _T("否", "")
        If psButtonOKTitle <> "" Then
            cmdOK.Text = psButtonOKTitle
        End If

        If psButtonCancelTitle <> "" Then
            cmdExit.Text = psButtonCancelTitle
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
    Private Sub frmSure_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

    End Sub

    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click

    End Sub
End Class
