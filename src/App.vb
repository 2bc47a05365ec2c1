' Supplies shared read-only facts about the running program (startup folder, assembly name,
' version, title, executable write time, whether another copy runs) plus an exception carrying a
' reason message; UpdateDate and PrevInstance build on Path and EXEName.
Imports System.IO
Imports System.Diagnostics

Class App
    Public Shared ReadOnly Property Path() As String
        Get
            Return System.Windows.Forms.Application.StartupPath
        End Get
    End Property
    Public Shared ReadOnly Property EXEName() As String
        Get
            Return My.Application.Info.AssemblyName
        End Get
    End Property
    Public Shared ReadOnly Property Version() As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    Public Shared ReadOnly Property Title() As String
        Get
            Return My.Application.Info.Title
        End Get
    End Property
    Public Shared ReadOnly Property UpdateDate() As String
        Get
            ' The path is the startup folder plus the assembly name plus ".exe", so folder X and
            ' name Y give X\Y.exe.
            Dim filePath As String = App.Path + "\" + App.EXEName + ".exe"
            Dim info As New System.IO.FileInfo(filePath)
            ' The 24-hour, zero-padded pattern makes these strings sort chronologically.
            Return Format(info.LastWriteTime, "yyyy-MM-dd HH:mm:ss")
        End Get
    End Property
    Public Shared ReadOnly Property PrevInstance() As Boolean
        Get
            Dim Cp() As Process
            Cp = Process.GetProcessesByName(App.EXEName)
            ' The current process is itself among the matches, so more than one means another
            ' process shares the name.
            If Cp.Length > 1 Then Return True
            Return False
        End Get
    End Property
End Class
Class CommException : Inherits ApplicationException
    Public Sub New(ByVal Reason As String)
        MyBase.New(Reason)
    End Sub
End Class
