' Tests how the Handler reports errors and messages through boxes, the status bar, its history,
' log files, the event log and the registry. Box tests run the call inside BoxesShownDuring, which
' watches the open forms from a timer that ticks in the box's modal loop and returns a short
' description of each box. AllControls supplies the nested controls it inspects. Log tests point
' the Handler at a temporary file, read it after the call and delete it.
Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports ICS_DX_Controls
Imports Microsoft.Win32
Imports Xunit

Public Class ReportingTests

    ''' <summary>
    ''' Runs the call and describes each box that opened meanwhile (a WinForms timer ticks in the box's modal
    ''' loop): its buttons, a disabled one marked with "-", then its icon. A box still open after a second is
    ''' closed, so a wrong box cannot hang the test.
    ''' </summary>
    Private Shared Function BoxesShownDuring(action As Action) As List(Of String)
        Dim boxes As New List(Of String)
        Dim frmSeen As Form = Nothing
        Dim dtSeen As Date
        ' A WinForms timer ticks only while messages are pumped, here by a box's modal loop. A
        ' call that opens no box therefore yields an empty list.
        Using tmr As New Timer With {.Interval = 50}
            AddHandler tmr.Tick,
                Sub()
                    For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                        ' Comparing with the last form seen describes each box once, on the first
                        ' tick after it opens, and resets dtSeen to start its one-second limit.
                        If frm IsNot frmSeen Then
                            frmSeen = frm
                            dtSeen = Now
                            ' A box with Yes, a disabled No and a question icon reads "Yes
                            ' -No|Question". Single requires exactly one PictureBox, whose
                            ' AccessibleName carries the icon name.
                            boxes.Add(String.Join(" ", AllControls(frm).OfType(Of SimpleButton).Select(Function(b) If(b.Enabled, "", "-") & b.Text)) &
                                      "|" & AllControls(frm).OfType(Of PictureBox).Single().AccessibleName)
                        ElseIf Now > dtSeen.AddSeconds(1) Then
                            frm.Close()
                        End If
                    Next
                End Sub
            tmr.Start()
            action()
        End Using
        Return boxes
    End Function

    ''' <summary>
    ''' Walks the control tree depth first, yielding each control before its children.
    ''' </summary>
    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each ctl As Control In parent.Controls
            Yield ctl
            For Each child As Control In AllControls(ctl)
                Yield child
            Next
        Next
    End Function

    ''' <summary>
    ''' Throwing gives the exception a stack trace, and the log is expected to name this method with
    ''' its class and parameters.
    ''' </summary>
    Private Sub ThrowAndReport(hdl As Handler, sMessage As String)
        Try
            Throw New InvalidOperationException(sMessage)
        Catch ex As Exception
            hdl.Err_Handler("ThrowAndReport", ex)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorsGoToTheLogFileInFileLoggingMode()
        Dim sLogFile As String = Path.GetTempFileName()
        Dim hdl As New Handler("Test", False, bWriteToLogFile:=True, sErrorLogFileName:=sLogFile, sApplicationVersion:="2.0") With {.UserID = 5}
        ' File logging mode reports without opening a box.
        Assert.Empty(BoxesShownDuring(Sub() ThrowAndReport(hdl, "Disk full")))
        Dim sLog As String = File.ReadAllText(sLogFile)
        File.Delete(sLogFile)
        Assert.Contains("ReportingTests.ThrowAndReport(hdl,sMessage) ", sLog)
        Assert.Contains("Version 2.0" & vbCrLf & "System.InvalidOperationException: Disk full", sLog)
        Assert.Contains("UserID:5", sLog)
        ' GetMessageHistory returns the history and empties it, so the second call gets an empty
        ' string.
        Assert.StartsWith(vbCrLf & "Disk full (Line: ", hdl.GetMessageHistory)
        Assert.Equal("", hdl.GetMessageHistory)
    End Sub

    Private Sub SaveOrder(hdl As Handler, iOrderID As Integer)
        ' Only "SaveOrder" is passed, and the log is expected to name this calling method with its
        ' parameters.
        hdl.Err_HandlerCSharp("SaveOrder", New Exception("Order locked"))
    End Sub

    <Fact>
    Public Sub ErrHandlerCSharpExpandsItsCallersName()
        Dim sLogFile As String = Path.GetTempFileName()
        SaveOrder(New Handler("Test", False, bWriteToLogFile:=True, sErrorLogFileName:=sLogFile), 1)
        Dim sLog As String = File.ReadAllText(sLogFile)
        File.Delete(sLogFile)
        Assert.Contains("ReportingTests.SaveOrder(hdl,iOrderID) ", sLog)
    End Sub

    <Fact>
    Public Sub TestingModeThrowsAndSuppressedMessagesOnlyRecord()
        Dim hdl As New Handler("Test", False) With {.TestingMode = True}
        Dim ex As New ArgumentException("bad")
        ' In testing mode Err_Handler rethrows the same exception object. The string overload
        ' throws exactly Exception, because Assert.Throws rejects subclasses.
        Assert.Same(ex, Assert.Throws(Of ArgumentException)(Sub() hdl.Err_Handler("Source", ex)))
        Assert.Throws(Of Exception)(Sub() hdl.Err_Handler("Source", "plain"))

        hdl = New Handler("Test", False) With {.SuppressMessages = True}
        Assert.Empty(BoxesShownDuring(Sub() hdl.Err_Handler("Source", New Exception("one"))))
        hdl.Err_Handler("Source", New Exception("two"))
        ' Line numbers may be negative, so the pattern allows a minus sign.
        Assert.Matches("^\r\none \(Line: -?\d+\)\r\ntwo \(Line: -?\d+\)$", hdl.GetMessageHistory)
    End Sub

    <Fact>
    Public Sub ErrorBoxShowsTheMessage()
        Dim hdl As New Handler("Test", True)
        Assert.Equal({"OK|" & MessageBoxIcon.Error.ToString}, BoxesShownDuring(Sub() hdl.Err_Handler("Save", New Exception("Timeout"))))
    End Sub

    <Fact>
    Public Sub MLMessageWithoutDatabaseWritesTheNotice()
        Dim sLogFile As String = Path.GetTempFileName()
        Dim hdl As New Handler("Test", False, bWriteToLogFile:=True, sErrorLogFileName:=sLogFile)
        hdl.MLMsg_Handler("SAVED", MsgBoxStyle.Information)
        Dim sLog As String = File.ReadAllText(sLogFile)
        File.Delete(sLogFile)
        ' Without a database object the message cannot be looked up, so a notice under the source
        ' Internal_MLMsg_Handler goes to the log file instead.
        Assert.Contains("Internal_MLMsg_Handler" & vbCrLf & "Database object has not been set", sLog)
    End Sub

    <Fact>
    Public Sub PlainErrorWithoutDatabaseGoesToTheEventLog()
        Dim hdl As New Handler("Test", False) With {.SuppressMessages = True}
        ' The GUID sets this entry apart from older ones in the shared Application log.
        Dim sText As String = "No database " & Guid.NewGuid.ToString
        hdl.Err_Handler("Startup", sText)
        Dim entries = New EventLog("Application").Entries.Cast(Of EventLogEntry)
        Assert.Contains(entries, Function(e) e.Source = "ICS" AndAlso e.Message.StartsWith("Startup" & vbCrLf) AndAlso e.Message.EndsWith(sText))
        Assert.StartsWith(vbCrLf & sText & " (Line: ", hdl.GetMessageHistory)

        ' An event log that cannot be written (here a store below a plain file) still lets the message through.
        Dim sEventLogType As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE")
        Dim sFile As String = Path.GetTempFileName()
        ' MONO_EVENTLOG_TYPE selects Mono's event log store. The Finally restores the previous
        ' value so later tests use the normal store.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & sFile & "/events")
        Try
            hdl.Err_Handler("Startup", "No event log")
        Finally
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", sEventLogType)
            File.Delete(sFile)
        End Try
        Assert.StartsWith(vbCrLf & "No event log (Line: ", hdl.GetMessageHistory)
    End Sub

    <Fact>
    Public Sub CleanerTimerClearsTheStatusBarOnTheUIThread()
        Dim hdl As New Handler("Test", False, iCleanerInterval:=100) With {.MessageHolderDevExpress = New BarStaticItem}
        hdl.Msg_Handler("Saved")
        ' Half a second without pumping leaves the caption untouched, because the clearing runs on
        ' the UI thread. The DoEvents loop then lets it run and empties the caption.
        Threading.Thread.Sleep(500)
        Assert.Equal("Saved", hdl.MessageHolderDevExpress.Caption)
        For i As Integer = 1 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Next
        Assert.Equal("", hdl.MessageHolderDevExpress.Caption)
    End Sub

    <Fact>
    Public Sub HistoryRingKeepsTheLastTwentyOldestFirst()
        Dim hdl As New Handler("Test", False) With {.MessageHolderDevExpress = New BarStaticItem, .MsgHistoryHolderDevExpress = New ICS_DX_Memobox}
        ' Twenty-one messages into a history of 20 drop m1, leaving m2 to m21, oldest first.
        For i As Integer = 1 To 21
            hdl.ShowMsgOnStatusBar("m" & i)
        Next
        Dim sLines() As String = hdl.MsgHistoryHolderDevExpress.Text.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Each line's text is whatever follows its last " : ".
        Assert.Equal(Enumerable.Range(2, 20).Select(Function(i) "m" & i), sLines.Select(Function(s) s.Substring(s.LastIndexOf(" : ") + 3)))
    End Sub

    <Fact>
    Public Sub StylesGiveTheirButtonsAndIcons()
        Dim hdl As New Handler("Test", False)
        ' Critical maps to the Error icon, and a style without an icon flag shows none.
        Dim cases = {(MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation, "Yes No Cancel", MessageBoxIcon.Exclamation),
                     (MsgBoxStyle.RetryCancel Or MsgBoxStyle.Critical, "Retry Cancel", MessageBoxIcon.Error),
                     (MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "OK Cancel", MessageBoxIcon.Question),
                     (MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Information, "Abort Retry Ignore", MessageBoxIcon.Information),
                     (MsgBoxStyle.YesNo, "Yes No", MessageBoxIcon.None),
                     (MsgBoxStyle.OkOnly, "OK", MessageBoxIcon.None)}
        For Each c In cases
            Assert.Equal({c.Item2 & "|" & c.Item3.ToString},
                         BoxesShownDuring(Sub() hdl.ShowXtraMessageBox("Text", c.Item1, autoCloseDelayInMilliseconds:=400)))
        Next
    End Sub

    <Fact>
    Public Sub DisabledButtonIsDisabledOnTheShownBox()
        Dim hdl As New Handler("Test", False)
        Dim mbResult As MsgBoxResult
        ' No is shown disabled, and the auto-closed box answers Yes.
        Assert.Equal({"Yes -No|" & MessageBoxIcon.Question.ToString},
                     BoxesShownDuring(Sub() mbResult = hdl.ShowXtraMessageBox("Text", MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
                                                                              autoCloseDelayInMilliseconds:=400, disableButton:=DialogResult.No)))
        Assert.Equal(MsgBoxResult.Yes, mbResult)
    End Sub

    <Fact>
    Public Sub RegistryValuesRoundTrip()
        Dim hdl As New Handler("Test", False) With {.SuppressMessages = True}
        Dim sKey As String = "Software\CentralHandlerLibraryTests\" & Guid.NewGuid.ToString
        Try
            ' An integer is read back in its string form, and a missing key reads as an empty
            ' string. The GUID keeps runs apart, and the Finally removes the key.
            Assert.True(hdl.Registry.WriteToRegistry(RegistryHive.CurrentUser, sKey, "Name", "value"))
            Assert.True(hdl.Registry.WriteToRegistry(RegistryHive.CurrentUser, sKey, "Count", 42))
            Assert.Equal("value", hdl.Registry.RegValue(RegistryHive.CurrentUser, sKey, "Name"))
            Assert.Equal("42", hdl.Registry.RegValue(RegistryHive.CurrentUser, sKey, "Count"))
            Assert.Equal("", hdl.Registry.RegValue(RegistryHive.CurrentUser, sKey & "\Missing", "Name"))
        Finally
            Registry.CurrentUser.DeleteSubKeyTree(sKey)
        End Try
    End Sub

    <Fact>
    Public Sub LanguageFormatsAreKeyedUpperCase()
        ' A plain case-sensitive Hashtable is assigned, yet writes under "date" and "DATE" share
        ' one entry and "Date" finds it, so Formats is expected to fold keys to upper case. The
        ' Handler reads the same language object.
        Dim lang As New clsLanguage With {.Formats = New Hashtable, .CurrentLanguageID = 4, .RTL = True}
        Dim hdl As New Handler("Test", False) With {.Language = lang}
        lang.Formats("date") = "dd/MM/yyyy"
        lang.Formats("DATE") = "yyyy-MM-dd"
        Assert.Equal("yyyy-MM-dd", lang.Formats("Date"))
        Assert.Equal(1, lang.Formats.Count)
        Assert.Equal(4, hdl.Language.CurrentLanguageID)
        Assert.True(hdl.Language.RTL)
    End Sub

End Class
