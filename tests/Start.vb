Imports System.Runtime.InteropServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's start as the menu program makes it: a new work folder and database from the
''' schema, the login handed over by the login stand-in, then Sub Main (InitAP7Prog and the
''' licence check).
''' </summary>
Public Module Start
    <DllImport("__Internal")>
    Private Sub mono_runtime_set_main_args(ByVal argc As Integer, ByVal argv() As String)
    End Sub

    Public ReadOnly RepoDir As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Start).Assembly.Location), ".."))
    Public ReadOnly ExeDir As String = Path.Combine(RepoDir, "EXE")
    Private mbReady As Boolean

    ''' <summary>Work folder of the last start; its db is AP201.db, its log LOG\AP201_yyyyMMdd.log.</summary>
    Public WorkDir As String

    ''' <summary>
    ''' Starts the program for the user and group on a new database whose OPDate is psOPDate, after
    ''' running psSQL there (statements split on ";"); pbMain False stops after the hand-over.
    ''' </summary>
    Public Sub Run(Optional ByVal psOPDate As String = "2026/12/15", Optional ByVal psUser As String = "ADMIN",
                   Optional ByVal psGrpID As String = "ADMIN", Optional ByVal pbMain As Boolean = True,
                   Optional ByVal psSQL As String = "")
        If Not mbReady Then
            ' The program is started as EXE/AP201.exe, so App.Path is EXE and ..\DAT its settings.
            mono_runtime_set_main_args(1, New String() {Path.Combine(ExeDir, "AP201.exe")})
            mbReady = True
        End If
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings", False)
        WorkDir = Path.Combine(Path.GetTempPath(), "AP201.Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(WorkDir)
        Dim lsCntStr As String = IDMENU.IDMENU.HandOver(psUser, psGrpID, Path.Combine(WorkDir, "AP201.db"))
        Using loCnt As New System.Data.Odbc.OdbcConnection(lsCntStr)
            loCnt.Open()
            Dim loCmd = loCnt.CreateCommand()
            loCmd.CommandText = "UPDATE xxPARAM SET ParamValue = ? WHERE ParamID = 'OPDate'"
            loCmd.Parameters.Add(New System.Data.Odbc.OdbcParameter("", psOPDate))
            loCmd.ExecuteNonQuery()
            For Each lsSQL As String In Split(psSQL, ";").Where(Function(s) Trim(s) <> "")
                loCmd = loCnt.CreateCommand()
                loCmd.CommandText = lsSQL
                loCmd.ExecuteNonQuery()
            Next
        End Using
        If pbMain Then modMain.Main()
    End Sub

    ''' <summary>The lines of the day's log of the last start.</summary>
    Public Function LogText() As String
        Dim lsFile As String = Path.Combine(WorkDir, "LOG", "AP201_" & Format(Now, "yyyyMMdd") & ".log")
        If Not File.Exists(lsFile) Then Return ""
        Return File.ReadAllText(lsFile)
    End Function

    ''' <summary>Runs SQL on the program's own connection.</summary>
    Public Function Sql(ByVal psSQL As String) As Integer
        Dim liRec As Integer
        goFC.Execute(psSQL, liRec)
        Return liRec
    End Function

    ''' <summary>The first field of the first row, as text.</summary>
    Public Function Scalar(ByVal psSQL As String) As String
        Dim loRS As FitsRS = goFC.Execute(psSQL)
        If loRS.EOF Then Return Nothing
        Return loRS(0)
    End Function
End Module

''' <summary>
''' Answers the program's message forms while it lives: each frmMsg/frmSure that shows is read and
''' closed as its OK button (pbOK) or its exit button closes it.
''' </summary>
Public Class Answer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly mbOK As Boolean
    Private WithEvents moTimer As New System.Windows.Forms.Timer
    Private ReadOnly mcHooked As New HashSet(Of Form)
    Private ReadOnly mcAnswered As New HashSet(Of Form)

    Public Sub New(Optional ByVal pbOK As Boolean = True, Optional ByVal piAfterMs As Integer = 100)
        mbOK = pbOK
        moTimer.Interval = piAfterMs
        moTimer.Start()
    End Sub

    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
        If moTimer Is Nothing Then Exit Sub
        For Each loForm As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not loForm.Visible Or Not loForm.Modal Then Continue For
            Dim loOK As Button, loText As TextBox
            If TypeOf loForm Is frmMsg Then
                loOK = CType(loForm, frmMsg).cmdOK : loText = CType(loForm, frmMsg).txtMsg
            ElseIf TypeOf loForm Is frmSure Then
                loOK = CType(loForm, frmSure).cmdOK : loText = CType(loForm, frmSure).txtMsg
            Else
                Continue For
            End If
            If mcHooked.Add(loForm) Then AddHandler loForm.VisibleChanged, AddressOf Shown
            If mcAnswered.Add(loForm) Then Texts.Add(loText.Text)
            loForm.DialogResult = DialogResult.None
            loForm.DialogResult = If(mbOK And loOK.Visible, DialogResult.OK, DialogResult.Cancel)
        Next
    End Sub

    ''' <summary>A form shown again is a new question.</summary>
    Private Sub Shown(ByVal sender As Object, ByVal e As EventArgs)
        mcAnswered.Remove(sender)
    End Sub

    Public ReadOnly Property All As String
        Get
            Return String.Join(vbLf, Texts)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        moTimer.Stop()
        moTimer.Dispose()
        moTimer = Nothing
        For Each loForm As Form In mcHooked
            RemoveHandler loForm.VisibleChanged, AddressOf Shown
        Next
    End Sub
End Class
