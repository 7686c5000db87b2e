''' <summary>
''' Drives the form's back-channel timer tick and its manual write button with a plugged hub. Each
''' test checks three places: the packets written to the hub output file, the sent flags left in the
''' store, and the text in the right-hand box. A pending entry becomes 22 bytes: 0A, the network ID
''' shifted left four bits, the device ID, 08, a zero, the command and seven parameters, the entry's
''' 1-based line number, and the network ID.
''' </summary>
Public Class BackChannelTests
    Inherits FormTest

    ''' <summary>
    ''' Plugging in before Show lets the form connect at start. The time command sent then is
    ''' cleared from the box and the output file, so only back-channel sends are counted.
    ''' </summary>
    Public Sub New()
        Plug()
        Form.Show()
        Form.TxtTxData.Clear()
        IO.File.Delete(HubFile & ".out")
    End Sub

    <Fact>
    Public Sub PendingEntriesGoOutOneATickAndAreMarkedSent()
        IO.File.WriteAllText(StoreFile, "3,7,9,9,9,9,9,9,9,1" & vbLf & "4,7,1,2,3,4,5,6,7,0" & vbLf & "5,9,0,0,0,0,0,0,255,0" & vbLf)
        Raise("bwdChannelDataTimer_Tick")
        Raise("bwdChannelDataTimer_Tick")
        Dim packets As String() = {"00 0A 50 04 08 00 07 01 02 03 04 05 06 07 02 05 00 00 00 00 00 00",
                                   "00 0A 50 05 08 00 09 00 00 00 00 00 00 FF 03 05 00 00 00 00 00 00"}
        Assert.Equal(packets, Written())
        Assert.Equal({"3,7,9,9,9,9,9,9,9,1", "4,7,1,2,3,4,5,6,7,1", "5,9,0,0,0,0,0,0,255,1"}, IO.File.ReadAllLines(StoreFile))
        Assert.Matches("^Data Sent to HUB\r\n" & packets(0) & " Pass" & ShownTime & "\r\nData Sent to HUB\r\n" & packets(1) & " Pass" & ShownTime & "\r\n$", Form.TxtTxData.Text)
    End Sub

    <Fact>
    Public Sub TimeSyncEntryIsSentWithTheCurrentTime()
        IO.File.WriteAllText(StoreFile, "2,6,1,1,1,1,1,1,1,0" & vbLf)
        Raise("bwdChannelDataTimer_Tick")
        ' Command 6 goes out with its seven parameter bytes replaced by the running clock's time,
        ' while 01 is still the entry's line number.
        Assert.Matches("^00 0A 50 02 08 00 06 \d\d 55 90 15 12 26 02 01 05 00 00 00 00 00 00$", Assert.Single(Written()))
    End Sub

    <Fact>
    Public Sub ManualWriteSendsTheNextEntry()
        IO.File.WriteAllText(StoreFile, "4,7,1,2,3,4,5,6,7,0" & vbLf)
        Raise("Button1_Click")
        Assert.Equal({"00 0A 50 04 08 00 07 01 02 03 04 05 06 07 01 05 00 00 00 00 00 00"}, Written())
    End Sub

    <Fact>
    Public Sub NextEntryWaitsForTheHubsAcknowledgement()
        SetSetting("HubAckWaitInterval", "500")
        IO.File.WriteAllText(StoreFile, "4,7,1,2,3,4,5,6,7,0" & vbLf & "4,7,1,2,3,4,5,6,7,0" & vbLf)
        Raise("bwdChannelDataTimer_Tick")
        Raise("bwdChannelDataTimer_Tick")
        ' The 500 ms wait lives in a shared field, so the second tick still falls inside it and
        ' gets zero bytes, shown as No BCD Data.
        Assert.Single(Written())
        Assert.Matches("No BCD Data" & ShownTime & "\r\n$", Form.TxtTxData.Text)
        Threading.Thread.Sleep(600)
        Raise("Button1_Click")
        Assert.Equal(2, Written().Length)
    End Sub

    <Fact>
    Public Sub EmptyStoreGivesNoBCDData()
        Raise("bwdChannelDataTimer_Tick")
        Assert.Matches("^No BCD Data" & ShownTime & "\r\n$", Form.TxtTxData.Text)
        Assert.Empty(Written())
    End Sub

    <Fact>
    Public Sub NothingIsSentBetweenMultiplesOfBcdInterval()
        IO.File.WriteAllText(StoreFile, "4,7,1,2,3,4,5,6,7,0" & vbLf)
        SetSetting("bcdInterval", "60000")
        Raise("bwdChannelDataTimer_Tick")
        ' With a 60-second interval this tick falls between multiples, so it neither writes to the
        ' hub nor adds text.
        Assert.Equal("", Form.TxtTxData.Text)
        Assert.Empty(Written())
    End Sub

    <Fact>
    Public Sub BoxesAreTrimmedPast25000Characters()
        Form.TxtTxData.Text = New String("x"c, 25001)
        Form.TxtRxData.Text = New String("x"c, 25001)
        Raise("bwdChannelDataTimer_Tick")
        Assert.Equal(15001, Form.TxtRxData.TextLength)
        ' Each box over 25000 characters keeps its last 15001. The tick then appends one No BCD
        ' Data line with the time to the right-hand box.
        Assert.Equal(15001 + ("No BCD Data12/15/2026 10:55:00" & vbCrLf).Length, Form.TxtTxData.TextLength)
    End Sub

    <Fact>
    Public Sub MissingStoreIsLoggedWithTheException()
        IO.File.Delete(StoreFile)
        Dim log As String = Logged(Sub() Raise("bwdChannelDataTimer_Tick"))
        ' ReadAllLines throws on the absent store, and the exception is logged at Critical level
        ' in LogException's format.
        Assert.Contains("Critical USB Reader: Exception in writing BCD: System.IO.FileNotFoundException", log)
        Assert.Empty(Written())
    End Sub

End Class
