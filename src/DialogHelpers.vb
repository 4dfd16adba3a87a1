Imports System.Drawing
Imports System.Windows.Forms

Public Module DialogHelpers
    ''' <summary>
    ''' Makes a fixed-size dialog centred on its parent and hidden from the taskbar, sized by client
    ''' area rather than outer size.
    ''' </summary>
    Public Sub StyleDialog(f As Form, title As String, w As Integer, h As Integer)
        f.Text = title : f.FormBorderStyle = FormBorderStyle.FixedDialog : f.StartPosition = FormStartPosition.CenterParent
        f.MaximizeBox = False : f.MinimizeBox = False : f.ShowInTaskbar = False
        f.ClientSize = New Size(w, h) : f.BackColor = Theme.BgPanel : f.ForeColor = Theme.TextMain : f.Font = Theme.FontUI
    End Sub
End Module

''' <summary>
''' Modal dialog that runs work on a background task. The work receives the form so it can call
''' Report and poll Cancelled.
''' </summary>
Public Class ProgressForm
    Inherits Form
    ''' <summary>
    ''' Cancelled is only a flag set by the Cancel button; the work itself must check it to stop.
    ''' Failure is set by Run when the work throws.
    ''' </summary>
    Public Cancelled As Boolean
    Public Failure As Exception

    Private lblTitle, lblSub As Label
    Private bar As ProgressBar
    Private btnCancel As Button

    Public Sub New(title As String)
        DialogHelpers.StyleDialog(Me, "MTGA Deck Vault", 470, 132)
        ' With no control box, Cancel is the only user action, and the dialog closes only when the
        ' work returns.
        Me.ControlBox = False
        lblTitle = Theme.MakeLabel(title, False, Theme.FontBold) : lblTitle.Location = New Point(20, 16)
        lblSub = Theme.MakeLabel("Working...", True) : lblSub.AutoSize = False : lblSub.Size = New Size(430, 20) : lblSub.Location = New Point(20, 42)
        bar = New ProgressBar With {.Style = ProgressBarStyle.Marquee, .MarqueeAnimationSpeed = 30, .Location = New Point(20, 70), .Size = New Size(430, 14)}
        btnCancel = Theme.MakeButton("Cancel", False, 90) : btnCancel.Location = New Point(360, 90)
        ' Cancel does not close the dialog. It sets the flag and disables itself so it cannot be
        ' pressed twice.
        AddHandler btnCancel.Click, Sub()
                                        Cancelled = True
                                        btnCancel.Enabled = False
                                        lblSub.Text = "Cancelling..."
                                    End Sub
        Me.Controls.AddRange(New Control() {lblTitle, lblSub, bar, btnCancel})
    End Sub

    ''' <summary>
    ''' Updates go through UI because Report is called from the worker task. A total of zero or less
    ''' keeps the marquee and changes only the text. A positive total switches to a clamped bar, so
    ''' done 7 of total 20 shows 7/20 and "7 of 20" when msg is empty.
    ''' </summary>
    Public Sub Report(done As Integer, total As Integer, Optional msg As String = "")
        UI(Me, Sub()
                   If total > 0 Then
                       If bar.Style <> ProgressBarStyle.Continuous Then bar.Style = ProgressBarStyle.Continuous
                       bar.Maximum = Math.Max(1, total)
                       bar.Value = Math.Max(0, Math.Min(done, bar.Maximum))
                   End If
                   lblSub.Text = If(msg <> "", msg, done & " of " & total)
               End Sub)
    End Sub

    ''' <summary>
    ''' Returns True only when the work finished without throwing and without Cancel being pressed.
    ''' Failures are logged and shown to the user here.
    ''' </summary>
    Public Shared Function Run(owner As Form, title As String, work As Action(Of ProgressForm)) As Boolean
        Dim pf As New ProgressForm(title)
        ' Work starts on Shown so the dialog is already on screen, and Close cannot run before
        ' ShowDialog has displayed it.
        AddHandler pf.Shown, Sub(s, e)
                                 Task.Run(Sub()
                                              Try
                                                  work(pf)
                                              Catch workEx As Exception
                                                  pf.Failure = workEx
                                              End Try
                                              ' The form is closed whether the work succeeded or
                                              ' threw, which ends ShowDialog.
                                              UI(pf, Sub() pf.Close())
                                          End Sub)
                             End Sub
        pf.ShowDialog(owner)
        ' Failure and Cancelled are read before Dispose.
        Dim ex As Exception = pf.Failure, cancelled As Boolean = pf.Cancelled
        pf.Dispose()
        If ex IsNot Nothing Then
            Program.LogError(ex)
            MessageBox.Show(owner, "Something went wrong:" & vbCrLf & vbCrLf & ex.Message, "MTGA Deck Vault", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        Return Not cancelled
    End Function
End Class
