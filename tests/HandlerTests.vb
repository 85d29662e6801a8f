' Tests of the Handler's message display without a database: plain messages set the status bar
' caption and append to the history, and a self-closing box answers with its default button.
Imports System.Windows.Forms
Imports DevExpress.XtraBars
Imports ICS_DX_Controls
Imports Xunit

Public Class HandlerTests

    <Fact>
    Public Sub InformationMessagesGoToStatusBarAndHistory()
        Dim hdl As New Handler("Test", False)
        hdl.MessageHolderDevExpress = New BarStaticItem
        hdl.MsgHistoryHolderDevExpress = New ICS_DX_Memobox

        hdl.Msg_Handler("first")
        hdl.Msg_Handler("second")

        Assert.Equal("second", hdl.MessageHolderDevExpress.Caption)
        ' Each history line ends with " : " and the message text, and MessageHistory is indexed
        ' from 1.
        Dim sLines() As String = hdl.MsgHistoryHolderDevExpress.Text.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(2, sLines.Length)
        Assert.EndsWith(" : first", sLines(0))
        Assert.EndsWith(" : second", sLines(1))
        Assert.EndsWith(" : first", hdl.MessageHistory(1))
        Assert.EndsWith(" : second", hdl.MessageHistory(2))
    End Sub

    <Fact>
    Public Sub AutoClosedBoxAnswersWithTheDefaultButton()
        Dim hdl As New Handler("Test", False)
        ' DefaultButton2 makes No the default, so the box closing itself after 300 ms returns No.
        Dim mbResult As MsgBoxResult = hdl.ShowXtraMessageBox("Continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2,
                                                              "Test", autoCloseDelayInMilliseconds:=300)
        Assert.Equal(MsgBoxResult.No, mbResult)
    End Sub

End Class
