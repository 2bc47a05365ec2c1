' Stand-in for the ComponentOne C1SizerLight component: only the members this project calls.
Option Strict Off
Option Explicit On

Namespace Global.C1.Win.C1Sizer

    ''' <summary>
    ''' Scales a form's controls with the form: once the form is first shown (after the designer
    ''' has added the controls and the runtime has auto-scaled them), its client size and every
    ''' control's bounds and font are noted; on each later Resize every noted control is set to its
    ''' noted bounds and font size times the new/noted client size ratio. Controls added after the
    ''' note are left alone.
    ''' </summary>
    Public Class C1SizerLight
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Private moForm As System.Windows.Forms.Form
        Private mbInit As Boolean
        Private mbBusy As Boolean
        Private moSize As System.Drawing.Size
        Private moBounds As New System.Collections.Generic.Dictionary(Of System.Windows.Forms.Control, System.Drawing.Rectangle)
        Private moFonts As New System.Collections.Generic.Dictionary(Of System.Windows.Forms.Control, System.Drawing.Font)

        Public Sub New()
        End Sub

        Public Sub New(ByVal poContainer As System.ComponentModel.IContainer)
            If poContainer IsNot Nothing Then poContainer.Add(Me)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
            mbInit = True
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            mbInit = False
        End Sub

        Public Sub SetAutoResize(ByVal poForm As System.Windows.Forms.Form, ByVal pbValue As Boolean)
            Unhook()
            If Not pbValue OrElse poForm Is Nothing Then Exit Sub

            moForm = poForm
            AddHandler moForm.Resize, AddressOf Form_Resize
            AddHandler moForm.Shown, AddressOf Form_Shown
            ' The note waits for the first showing: the runtime's own auto-scaling of the form
            ' (AutoScaleMode) happens while it is shown, and must not be scaled a second time.
            If Not mbInit AndAlso moForm.Visible AndAlso moForm.IsHandleCreated Then TakeSnapshot()
        End Sub

        Private Sub Unhook()
            If moForm IsNot Nothing Then
                RemoveHandler moForm.Resize, AddressOf Form_Resize
                RemoveHandler moForm.Shown, AddressOf Form_Shown
            End If
            moForm = Nothing
            moBounds.Clear()
            moFonts.Clear()
        End Sub

        Private Sub TakeSnapshot()
            moSize = moForm.ClientSize
            moBounds.Clear()
            moFonts.Clear()
            NoteControls(moForm)
        End Sub

        Private Sub NoteControls(ByVal poParent As System.Windows.Forms.Control)
            Dim loCtl As System.Windows.Forms.Control
            For Each loCtl In poParent.Controls
                moBounds(loCtl) = loCtl.Bounds
                moFonts(loCtl) = loCtl.Font
                NoteControls(loCtl)
            Next
        End Sub

        Private Sub Form_Shown(ByVal sender As Object, ByVal e As System.EventArgs)
            If moForm IsNot Nothing AndAlso moBounds.Count = 0 Then TakeSnapshot()
        End Sub

        Private Sub Form_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
            If mbInit OrElse mbBusy OrElse moForm Is Nothing Then Exit Sub
            If moForm.WindowState = System.Windows.Forms.FormWindowState.Minimized Then Exit Sub
            If moBounds.Count = 0 OrElse moSize.Width <= 0 OrElse moSize.Height <= 0 Then Exit Sub

            Dim ldX As Double = moForm.ClientSize.Width / moSize.Width
            Dim ldY As Double = moForm.ClientSize.Height / moSize.Height
            mbBusy = True
            moForm.SuspendLayout()
            ScaleControls(moForm, ldX, ldY)
            moForm.ResumeLayout(True)
            mbBusy = False
        End Sub

        Private Sub ScaleControls(ByVal poParent As System.Windows.Forms.Control, ByVal pdX As Double, ByVal pdY As Double)
            Dim loCtl As System.Windows.Forms.Control
            Dim loRect As System.Drawing.Rectangle
            Dim loFont As System.Drawing.Font
            Dim lfSize As Single

            For Each loCtl In poParent.Controls
                If moBounds.TryGetValue(loCtl, loRect) Then
                    loCtl.SuspendLayout()
                    loCtl.Bounds = New System.Drawing.Rectangle(CInt(loRect.X * pdX), CInt(loRect.Y * pdY),
                                                                CInt(loRect.Width * pdX), CInt(loRect.Height * pdY))
                    ' A container control with AutoScaleMode.Font would rescale itself on a font
                    ' change, so only plain controls get the scaled font.
                    loFont = moFonts(loCtl)
                    lfSize = CSng(loFont.Size * System.Math.Min(pdX, pdY))
                    If Not TypeOf loCtl Is System.Windows.Forms.ContainerControl AndAlso lfSize > 0 AndAlso lfSize <> loCtl.Font.Size Then
                        loCtl.Font = New System.Drawing.Font(loFont.FontFamily, lfSize, loFont.Style, loFont.Unit, loFont.GdiCharSet)
                    End If
                    ScaleControls(loCtl, pdX, pdY)
                    loCtl.ResumeLayout(True)
                End If
            Next
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Unhook()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
