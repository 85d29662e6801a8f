' Stand-in for the DevExpress WinForms controls (DevExpress is not served here): only the members that
' the library calls. The message box is a real modal WinForms dialog; the bar item is a StatusStrip label.
Imports System.Drawing
Imports System.Windows.Forms

Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum HorzAlignment
        [Default]
        Near
        Center
        Far
    End Enum

End Namespace

Namespace DevExpress.XtraBars

    ''' <summary>
    ''' A status-bar text item that sits on a StatusStrip; Caption is the label's text.
    ''' </summary>
    Public Class BarStaticItem
        Inherits ToolStripStatusLabel

        Public Property AllowHtmlText As DevExpress.Utils.DefaultBoolean

        Public Property Caption As String
            Get
                Return Text
            End Get
            Set(value As String)
                Text = value
            End Set
        End Property

    End Class

End Namespace

Namespace DevExpress.XtraBars.Navigation

    Public Class AccordionControlElement
    End Class

End Namespace

Namespace DevExpress.XtraEditors

    Public Class SimpleButton
        Inherits Button
    End Class

    Public Class AutoCloseOptions
        Public Property Delay As Integer
        Public Property ShowTimerOnDefaultButton As Boolean
    End Class

    Public Class MessageBoxImageOptions
        Public Property MessageBoxIcon As MessageBoxIcon
    End Class

    ''' <summary>
    ''' Raised just before the box is shown. Buttons is keyed by DialogResult; a result the box does not
    ''' have reads as Nothing.
    ''' </summary>
    Public Class XtraMessageShowingArgs
        Inherits EventArgs
        Public ReadOnly Property Buttons As New Hashtable
    End Class

    Public Class XtraMessageBoxArgs
        Public Property AllowHtmlText As DevExpress.Utils.DefaultBoolean
        Public Property Text As String
        Public Property Caption As String
        Public Property Buttons As DialogResult()
        Public Property DoNotShowAgainCheckBoxVisible As Boolean
        Public Property ButtonAlignment As DevExpress.Utils.HorzAlignment
        Public Property AutoCloseOptions As AutoCloseOptions
        Public ReadOnly Property ImageOptions As New MessageBoxImageOptions
        Public Property DefaultButtonIndex As Integer

        Public Event Showing As EventHandler(Of XtraMessageShowingArgs)

        Friend Sub RaiseShowing(e As XtraMessageShowingArgs)
            RaiseEvent Showing(Me, e)
        End Sub
    End Class

    Public Class XtraMessageBox

        Public Shared Function MessageBoxButtonsToDialogResults(buttons As MessageBoxButtons) As DialogResult()
            Select Case buttons
                Case MessageBoxButtons.OKCancel
                    Return {DialogResult.OK, DialogResult.Cancel}
                Case MessageBoxButtons.AbortRetryIgnore
                    Return {DialogResult.Abort, DialogResult.Retry, DialogResult.Ignore}
                Case MessageBoxButtons.YesNoCancel
                    Return {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
                Case MessageBoxButtons.YesNo
                    Return {DialogResult.Yes, DialogResult.No}
                Case MessageBoxButtons.RetryCancel
                    Return {DialogResult.Retry, DialogResult.Cancel}
            End Select
            Return {DialogResult.OK}
        End Function

        Public Shared Function MessageBoxDefaultButtonToInt(defaultButton As MessageBoxDefaultButton) As Integer
            Select Case defaultButton
                Case MessageBoxDefaultButton.Button2
                    Return 1
                Case MessageBoxDefaultButton.Button3
                    Return 2
            End Select
            Return 0
        End Function

        ''' <summary>
        ''' Shows the box modally and returns the DialogResult of the button that closed it; auto close
        ''' answers with the default button's result.
        ''' </summary>
        Public Shared Function Show(args As XtraMessageBoxArgs) As DialogResult
            Using frm As New Form With {.Text = args.Caption, .FormBorderStyle = FormBorderStyle.FixedDialog,
                                        .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False,
                                        .MaximizeBox = False, .ShowInTaskbar = False, .AutoSize = True,
                                        .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(10)}
                Dim icon As Icon = Nothing
                Select Case args.ImageOptions.MessageBoxIcon
                    Case MessageBoxIcon.Error : icon = SystemIcons.Error
                    Case MessageBoxIcon.Question : icon = SystemIcons.Question
                    Case MessageBoxIcon.Exclamation : icon = SystemIcons.Exclamation
                    Case MessageBoxIcon.Information : icon = SystemIcons.Information
                End Select
                Dim picIcon As New PictureBox With {.Image = icon?.ToBitmap, .AccessibleName = args.ImageOptions.MessageBoxIcon.ToString, .Size = New Size(32, 32), .Visible = icon IsNot Nothing}
                Dim lblText As New Label With {.Text = args.Text, .AutoSize = True, .MaximumSize = New Size(500, 0),
                                               .Margin = New Padding(10, 8, 10, 10)}
                Dim chkDoNotShow As New CheckBox With {.Text = "Do not show this message again", .AutoSize = True,
                                                       .Visible = args.DoNotShowAgainCheckBoxVisible}
                Dim pnlButtons As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
                Dim layout As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Dock = DockStyle.Fill}
                layout.Controls.Add(picIcon, 0, 0)
                layout.Controls.Add(lblText, 1, 0)
                layout.Controls.Add(chkDoNotShow, 1, 1)
                layout.Controls.Add(pnlButtons, 0, 2)
                layout.SetColumnSpan(pnlButtons, 2)
                Select Case args.ButtonAlignment
                    Case DevExpress.Utils.HorzAlignment.Near : pnlButtons.Anchor = AnchorStyles.Left
                    Case DevExpress.Utils.HorzAlignment.Far : pnlButtons.Anchor = AnchorStyles.Right
                    Case Else : pnlButtons.Anchor = AnchorStyles.None
                End Select
                frm.Controls.Add(layout)

                Dim showing As New XtraMessageShowingArgs
                Dim btnDefault As SimpleButton = Nothing
                For Each drButton As DialogResult In If(args.Buttons, {DialogResult.OK})
                    Dim btn As New SimpleButton With {.Text = drButton.ToString, .DialogResult = drButton}
                    pnlButtons.Controls.Add(btn)
                    showing.Buttons(drButton) = btn
                    If pnlButtons.Controls.Count - 1 = args.DefaultButtonIndex OrElse btnDefault Is Nothing Then btnDefault = btn
                Next
                frm.AcceptButton = btnDefault
                AddHandler frm.Shown, Sub() btnDefault.Focus()

                Dim tmrClose As Timer = Nothing
                If args.AutoCloseOptions IsNot Nothing AndAlso args.AutoCloseOptions.Delay > 0 Then
                    Dim iLeft As Integer = args.AutoCloseOptions.Delay
                    Dim sDefaultText As String = btnDefault.Text
                    tmrClose = New Timer With {.Interval = Math.Min(iLeft, 1000)}
                    AddHandler tmrClose.Tick,
                        Sub()
                            iLeft -= tmrClose.Interval
                            If iLeft <= 0 Then
                                tmrClose.Stop()
                                frm.DialogResult = btnDefault.DialogResult
                            ElseIf args.AutoCloseOptions.ShowTimerOnDefaultButton Then
                                btnDefault.Text = sDefaultText & " (" & Math.Ceiling(iLeft / 1000) & ")"
                            End If
                        End Sub
                    AddHandler frm.Shown, Sub() tmrClose.Start()
                End If

                args.RaiseShowing(showing)
                Dim drResult As DialogResult = frm.ShowDialog()
                tmrClose?.Dispose()
                Return drResult
            End Using
        End Function

    End Class

End Namespace
