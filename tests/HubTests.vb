''' <summary>
''' Checks the form's link to the hub and what it shows. On Show with the hub plugged in, the form
''' marks itself connected and sends the time command, unless a time-sync flag is off. Later timer
''' ticks notice an unplugged hub and read input reports into the left-hand box.
''' </summary>
Public Class HubTests
    Inherits FormTest

    <Fact>
    Public Sub PluggedHubIsConnectedAndGetsTheTime()
        Plug()
        Form.Show()
        Assert.Equal("Connected", Form.StatusConnected.Text)
        Assert.Equal(Color.YellowGreen, Form.StatusConnected.BackColor)
        ' The box shows only the first 19 bytes of the command before Pass, while the output file
        ' holds all 22.
        Assert.Matches("^Update Time Command Sent To Hub\r\n00 0A 50 0F 00 00 06 \d\d 55 90 15 12 26 02 00 05 00 \r\nPass" & ShownTime & "\r\n$", Form.TxtTxData.Text)
        Assert.Matches("^" & TimePacket & "$", Assert.Single(Written()))
    End Sub

    <Theory>
    <InlineData("TimeSyncFlag")>
    <InlineData("FirstTimeSyncFlag")>
    Public Sub TimeIsNotSentOnPlugWhenAFlagIsOff(ByVal flag As String)
        ' Switching either flag off is enough to stop the time command from being sent on connect.
        SetSetting(flag, "False")
        Plug()
        Form.Show()
        Assert.Equal("Connected", Form.StatusConnected.Text)
        Assert.Empty(Written())
    End Sub

    <Fact>
    Public Sub UnpluggedHubIsNotConnected()
        SetSetting("BCDFlag", "False")
        Plug()
        Form.Show()
        IO.File.Delete(HubFile)
        ' The tick is where the form finds that the hub has gone.
        Raise("bwdChannelDataTimer_Tick")
        Assert.Equal("Not Connected", Form.StatusConnected.Text)
        Assert.Equal(Color.Red, Form.StatusConnected.BackColor)
    End Sub

    <Fact>
    Public Sub HubPluggedLaterIsReadFrom()
        Form.Show()
        Plug()
        Feed("7E")
        Raise("bwdChannelDataTimer_Tick")
        Assert.Equal("Connected", Form.StatusConnected.Text)
        ' A one-byte report is padded with zeros when shown.
        Assert.Contains("7E 00 00", Form.TxtRxData.Text)
    End Sub

    <Fact>
    Public Sub EachReportIsShownInTheLeftBox()
        Plug()
        Form.Show()
        Feed("01 02 03 0A FF")
        Feed("02 AA")
        Raise("bwdChannelDataTimer_Tick")
        ' Every report is padded to 32 bytes: 5 bytes plus 27 zeros, and 2 bytes plus 30 zeros.
        Assert.Matches("^Received Data from HUB-" & ShownTime & "\r\n01 02 03 0A FF (00 ){27}" &
                       "Received Data from HUB-" & ShownTime & "\r\n02 AA (00 ){30}$", Form.TxtRxData.Text)
    End Sub

    <Fact>
    Public Sub TimeIsSentOnTheTimerDuring1055()
        SetSetting("TimeSyncFlag", "False")
        Plug()
        Form.Show()
        Assert.Empty(Written())
        ' The timer sends the time because the running clock is inside the minute the test name
        ' gives.
        Raise("timeSyncTimer_Tick")
        Assert.Matches("^" & TimePacket & "$", Assert.Single(Written()))
        Assert.StartsWith("Update Time Command Sent To Hub", Form.TxtTxData.Text)
    End Sub

End Class
