''' <summary>
''' Covers the form's start and end. Showing the form connects to the library and starts two timers;
''' closing is logged. The library's connect and disconnect calls also work while the form runs.
''' </summary>
Public Class StartTests
    Inherits FormTest

    <Fact>
    Public Sub StartConnectsToTheLibraryAndStartsBothTimers()
        Form.Show()
        Assert.True(isConnected)
        Assert.True(Form.bwdChannelDataTimer.Enabled)
        ' The back-channel timer uses the test's bcdInterval of 1000 ms, while the time-sync timer
        ' runs every 60000 ms.
        Assert.Equal(1000, Form.bwdChannelDataTimer.Interval)
        Assert.True(Form.timeSyncTimer.Enabled)
        Assert.Equal(60000, Form.timeSyncTimer.Interval)
    End Sub

    <Fact>
    Public Sub ClosingIsLogged()
        Dim log As String = Logged(Sub()
                                       Form.Show()
                                       Form.Close()
                                   End Sub)
        Assert.Contains("Information USB Reader: Form is closing", log)
        Assert.Contains("Information USB Reader: Form Closed", log)
    End Sub

    <Fact>
    Public Sub ConnectAndDisconnectReachTheHub()
        Plug()
        Form.Show()
        Assert.True(DisconnectFromHID())
        Assert.False(isConnected)
        Raise("bwdChannelDataTimer_Tick")
        Assert.Equal("Not Connected", Form.StatusConnected.Text)
        Assert.True(ConnectToHID(Form))
        Assert.Equal("Connected", Form.StatusConnected.Text)
        ' Connecting again sends the time command again, so the output holds two time packets, one
        ' from Show and one from ConnectToHID.
        Assert.Equal(2, Written().Length)
        Assert.All(Written(), Sub(packet) Assert.Matches(TimePacket, packet))
    End Sub

End Class
