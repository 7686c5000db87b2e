''' <summary>
''' Calls the form's public members directly: the clear button, the hex formatting and printing
''' helpers, data processing and the receive queue.
''' </summary>
Public Class PublicCallTests
    Inherits FormTest

    <Fact>
    Public Sub ClearBCDDataButtonClearsTheRightBox()
        Plug()
        Form.Show()
        Form.btnClearBCD.PerformClick()
        Assert.Equal("", Form.TxtTxData.Text)
    End Sub

    <Fact>
    Public Sub BuffersAreShownAsHex()
        Dim buffer As Byte() = {0, &HA, &HFF}
        ' The converter skips index 0, so {00, 0A, FF} with count 2 gives "0A FF ". The print
        ' helper writes all three bytes.
        Assert.Equal("0A FF ", Form.ConvertRxBufferToString(buffer, 2))
        Form.PrintBufferToTxData(buffer, 2)
        Form.PrintStringToTxData("|")
        ' The receive buffer is 32 bytes long, so ProcessData shows 31 zeros, then 1F.
        Form.RxBuffer(31) = &H1F
        Form.ProcessData()
        Assert.Equal("00 0A FF |", Form.TxtTxData.Text)
        Assert.Matches("^Received Data from HUB-" & ShownTime & "\r\n(00 ){31}1F " & ShownTime & "\r\n$", Form.TxtRxData.Text)
    End Sub

    <Fact>
    Public Sub QueueGivesBackWhatWasEnqueuedInOrder()
        Form.Enqueue("first")
        Form.Enqueue("second")
        Assert.Equal("first", Form.DeQueue().rawdata)
        Assert.Equal("12/15/2026 10:55", Form.DeQueue().createdTime.ToString("MM/dd/yyyy HH:mm"))
        ' An empty queue returns an entry with no raw data and writes Pass to the left-hand box.
        Assert.Null(Form.DeQueue().rawdata)
        Assert.Matches("Pass" & ShownTime & "\r\n$", Form.TxtRxData.Text)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The enqueue time must keep the same date even when the culture puts the day first.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            Form.Enqueue("day first")
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(New Date(2026, 12, 15), Form.DeQueue().createdTime.Date)
    End Sub

End Class
