' Runs a Windows Forms window that exchanges fixed-size HID reports with one hub, identified by a
' single vendor and product ID pair. Loading the form connects the HID layer with this form as the
' callback target, then starts two timers. One timer pulls back-channel packets from a formatter
' component and writes them to the hub; the other sends a time-sync packet at set times of day.
' Incoming reports arrive through OnRead, are copied into RxBuffer and shown as hex in the receive
' text box. BufferOut is shared by WriteBwdChannelData, SendTimeToHub and overWriteCurrentTime, so
' the time bytes are patched into whatever packet is current.
Imports IXROTIX.CommonComponent
Imports System.Threading



Public Class USBReader

    ''' <summary>
    ''' Every plug and unplug event is filtered on this pair, and writes address the hub by it
    ''' rather than by a handle.
    ''' </summary>
    Private Const VendorID As Int16 = &H4B4
    Private Const ProductID As Int16 = &H2000

    Private Const BufferInSize As Int16 = 32
    Private Const BufferOutSize As Int16 = 21

    ''' <summary>
    ''' VB array bounds are inclusive, so BufferIn and RxBuffer hold 33 bytes (0 to 32) and
    ''' BufferOut starts with 22 (0 to 21). WriteBwdChannelData later replaces BufferOut with the
    ''' formatter's array, whose length the formatter decides.
    ''' </summary>
    Private BufferIn(BufferInSize) As Byte
    Private BufferOut(BufferOutSize) As Byte

    ''' <summary>
    ''' Only OnPlugged and OnUnplugged set this, and only for the hub. SendTimeToHub builds and
    ''' sends nothing while it is False.
    ''' </summary>
    Private DeviceConnected As Boolean
    Dim NodeData() As Byte
    ''' <summary>
    ''' Holds a copy of the last successful read; the print routines dump its bytes 0 to 31.
    ''' </summary>
    Public RxBuffer(BufferInSize) As Byte

    'hub to host packet indexes
    Public Const HOST_TO_HUB As Byte = &H1
    Public Const HUB_TO_HOST As Byte = &H2
    Public Const HOST_TO_NODE As Byte = &H3
    Public Const NODE_TO_HOST As Byte = &H4


    Public Const CMD_ASSIGN_DEVICE_ID As Byte = &H1
    Public Const CMD_ENTER_BIND_MODE As Byte = &H2
    Public Const CMD_CLR_BCD As Byte = &H3
    Public Const CMD_GET_BCD As Byte = &H4
    Public Const CMD_TIME_OF_DAY As Byte = &H5
    Public Const CMD_GET_NET_PARAMS As Byte = &H6
    Public Const CMD_WRITE_BCD As Byte = &H7
    Public Const CMD_GET_DEVICE_TABLE As Byte = &H8
    Public Const CMD_UNASSIGN_DEVICE_ID As Byte = &H9
    Public Const CMD_UNKNOWN As Byte = &HFF
    Public Const CMD_SET_CONTROL_SET1 As Byte = &H60
    Public Const CMD_SET_CONTROL_SET2 As Byte = &H61
    Public Const CMD_GET_DATA_SET1 As Byte = &H70
    Public Const CMD_GET_DATA_SET2 As Byte = &H71
    Public Const CMD_GET_DATA_SET3 As Byte = &H72


    'Write Packet Common to all commands :
    Public Const PACKET_TYPE As Byte = &H1
    ''' <summary>
    ''' These constants are byte offsets into a report, not values: SendTimeToHub writes the packet
    ''' type at index 1 and the command at index 2. Byte 0 is set to 0 on both write paths.
    ''' </summary>
    Public Const COMMAND As Byte = &H2

    'Read Packet Common to all Responses
    Public Const RESPONSE_TYPE As Byte = &H2
    ''' <summary>
    ''' RESP_RESERVED and RESP_DEVICE_ID share offset 3, as DEVICE_PARAMS and DEVICE_FLAGS do below.
    ''' </summary>
    Public Const RESP_RESERVED As Byte = &H3
    Public Const RESP_DEVICE_ID As Byte = &H3
    Public Const RESP_STATUS As Byte = &H4

    Public Const CMD_SUCCESS As Byte = &H0
    Public Const CMD_FAILURE As Byte = &H1
    Public Const CMD_INVALID As Byte = &H2

    'Current Time command
    Public Const TIME_HOURS As Byte = &H3
    Public Const TIME_MINUTES As Byte = &H4
    Public Const TIME_DATE As Byte = &H5
    Public Const TIME_MONTH As Byte = &H6
    Public Const TIME_DAY As Byte = &H7

    'Get Network Params
    Public Const HUB_BASE_CHANNEL As Byte = &H3
    Public Const HUB_SOP_INDEX As Byte = &H4
    Public Const HUB_CRC_MSB As Byte = &H5
    Public Const HUB_CRC_LSB As Byte = &H6
    Public Const HUB_CH_HOP As Byte = &H7
    Public Const HUB_MID5 As Byte = &H8
    Public Const HUB_MID4 As Byte = &H9
    Public Const HUB_MID3 As Byte = &HA
    Public Const HUB_MID2 As Byte = &HB
    Public Const HUB_MID1 As Byte = &HC
    Public Const HUB_MID0 As Byte = &HD

    'Get Device Table
    Public Const DEVICE_PARAMS As Byte = &H3
    Public Const DEVICE_FLAGS As Byte = &H3
    Public Const DEVICE_ID As Byte = &H4
    Public Const DEVICE_MID5 As Byte = &H5
    Public Const DEVICE_MID4 As Byte = &H6
    Public Const DEVICE_MID3 As Byte = &H7
    Public Const DEVICE_MID2 As Byte = &H8
    Public Const DEVICE_MID1 As Byte = &H9
    Public Const DEVICE_MID0 As Byte = &HA

    Public Const STATUS_ASSIGN_DEVICE_ID As Byte = &HB


    'Back Channel Data
    Public Const BCD_DEVICE_ID As Byte = 3
    Public Const BCD_LENGTH As Byte = 4
    Public Const BCD_PROTOCOL As Byte = 5
    Public Const BCD_PAYLOAD As Byte = 6

    ''''''''''''''''''''''''''''''''''''''''''''
    ''    Hub to Host Packet Structure    ''
    ''''''''''''''''''''''''''''''''''''''''''''

    'NODE TO HOST PACKET Command
    Public Const NODE_DATA_PACKET As Byte = 1
    Public Const NODE_BIND_ACK As Byte = 2
    Public Const NODE_CONNECT_ACK As Byte = 3
    Public Const NODE_BCD_TX_SUCCESS As Byte = 4
    Public Const NODE_BCD_TX_FAILED As Byte = 5

    'NODE TO HOST PACKET DATA

    Public Const SRC_NODE_ID As Byte = 3
    Public Const DATA_LENGTH As Byte = 4
    Public Const NODE_DATA As Byte = 5

    'NODE DATA
    Public Const PKT_TEMPERATURE As Byte = 1
    Public Const PKT_BATTERY_LEVEL As Byte = 2
    Public Const PKT_SETPOINT As Byte = 3
    Public Const PKT_TEMP_ALARM_LIMITS As Byte = 4
    Public Const PKT_SETPOINT_LIMITS As Byte = 5
    Public Const PKT_LOW_BATT_ALARM_LEVEL As Byte = 6
    Public Const PKT_RF_POWER_LEVEL As Byte = 7
    Public Const PKT_LOW_BATT_ALARM As Byte = 8
    Public Const PKT_AMBIENT_TEMP_ALARM As Byte = 9
    Public Const PKT_MOTOR_HIT_LIMITS As Byte = 10
    Public Const PKT_SETPOINT_CHANGED_BY_USER As Byte = 11
    Public Const PKT_DEBUG_LOG_REPORT As Byte = 12
    Public Const PKT_DATA_SET1 As Byte = 13
    Public Const PKT_DATA_SET2 As Byte = 14
    Public Const PKT_DATA_SET3 As Byte = 15
    Public Const PKT_DEFAULT As Byte = 16

    ''' <summary>
    ''' The command at BufferOut(BCD_PAYLOAD): SendTimeToHub writes it, and WriteBwdChannelData tests
    ''' for it.
    ''' </summary>
    Public Const constTimeSyncCommand As Byte = 6
    ''' <summary>
    ''' The packet type that SendTimeToHub writes.
    ''' </summary>
    Public Const constMsgTypeBCD As Byte = 10
    ''' <summary>
    ''' Position of the formatter's BCD ID in a time-sync packet, just after the time bytes at 7 to
    ''' 13.
    ''' </summary>
    Public Const constBCDIdIndex As Integer = 14


    ''' <summary>
    ''' Non-generic queue holding boxed structRawdata values. Enqueue adds to it, and DeQueue
    ''' removes from it, including from the background thread that ExecuteThread starts.
    ''' </summary>
    Public queueFIFO As New Queue
    Public Structure structRawdata
        Dim rawdata As String
        Dim createdTime As Date
    End Structure

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            LogUtility.LogMessage("USB Reader", "Form Closed", LogUtility.LogLevel.Information)
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "Exception in Form Closed", LogUtility.LogLevel.Critical, ex)
        End Try
    End Sub
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            LogUtility.LogMessage("USB Reader", "Form is closing", LogUtility.LogLevel.Information)
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "Exception in Form Closing", LogUtility.LogLevel.Critical, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The HID layer is connected before either timer starts, so timer ticks can find the hub. A
    ''' missing or non-numeric bcdTimerInterval throws here, before either timer starts.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ConnectToHID(Me)
        bwdChannelDataTimer.Interval = Long.Parse(Configuration.ConfigurationManager.AppSettings("bcdTimerInterval").ToString())
        bwdChannelDataTimer.Start()
        timeSyncTimer.Start()
    End Sub

    ''' <summary>
    ''' TimeSyncFlag is read before the device check, so a missing or non-Boolean setting throws on
    ''' every plug event, hub or not. DeviceConnected must be set before SendTimeToHub runs, because
    ''' SendTimeToHub checks it.
    ''' </summary>
    Public Sub OnPlugged(ByVal pHandle As Integer)
        Dim TimeSyncFlag As Boolean = Boolean.Parse(Configuration.ConfigurationManager.AppSettings("TimeSyncFlag").ToString())
        If (hidGetVendorID(pHandle) = VendorID And hidGetProductID(pHandle) = ProductID) Then
            StatusConnected.Text = "Connected"
            StatusConnected.BackColor = Color.YellowGreen
            DeviceConnected = True
            If TimeSyncFlag = True Then
                Call SendTimeToHub()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Devices other than the hub are ignored. Read notification is turned off on the handle looked
    ''' up by vendor and product ID, not on pHandle.
    ''' </summary>
    Public Sub OnUnplugged(ByVal pHandle As Integer)
        If (hidGetVendorID(pHandle) = VendorID And hidGetProductID(pHandle) = ProductID) Then
            hidSetReadNotify(hidGetHandle(VendorID, ProductID), False)
            StatusConnected.Text = "Not Connected"
            StatusConnected.BackColor = Color.Red
            DeviceConnected = False
        End If
    End Sub

    ''' <summary>
    ''' Every device-change event re-enables read notification on the hub's handle, which
    ''' OnUnplugged turned off.
    ''' </summary>
    Public Sub OnChanged()
        hidSetReadNotify(hidGetHandle(VendorID, ProductID), True)
    End Sub

    ''' <summary>
    ''' A failed read copies and logs nothing, and RxBuffer keeps its previous contents. On success
    ''' all 33 bytes, 0 to 32, are copied, but the hex string covers only bytes 1 to 32.
    ''' </summary>
    Public Sub OnRead(ByVal pHandle As Integer)
        Dim readFlag As Boolean
        readFlag = hidRead(pHandle, BufferIn(0))
        If readFlag Then
            Dim cnt As Byte
            For cnt = 0 To BufferInSize
                RxBuffer(cnt) = BufferIn(cnt)
            Next
            LogUtility.LogMessage("USB Reader", "Read Start************************************************************************ ", LogUtility.LogLevel.Trace)
            Dim StrBuffer As String = ConvertRxBufferToString(RxBuffer, BufferInSize)
            LogUtility.LogMessage("USB Reader", "Input Buffer : " & StrBuffer, LogUtility.LogLevel.Trace)
            WriteFwdChannelData(StrBuffer)
            LogUtility.LogMessage("USB Reader", "Read Completed************************************************************************ ", LogUtility.LogLevel.Trace)
        End If
    End Sub

    ''' <summary>
    ''' Formats Buffer(1) through Buffer(Length) inclusive, each as two hex digits and a space; byte
    ''' 0 is never included. For bytes 07 1A FF and Length 2 the result is "1A FF ". Buffer needs at
    ''' least Length + 1 elements or the indexing throws.
    ''' </summary>
    Public Function ConvertRxBufferToString(ByRef Buffer() As Byte, ByVal Length As Byte) As String
        Const ASCLower As Byte = 1
        Dim index As Byte
        Dim resp_str As New Text.StringBuilder
        Dim ex As Exception
        Try
            For index = ASCLower To Length
                resp_str.Append(ByteToHexString(Buffer(index)) & " ")
            Next
        Catch ex
            Throw ex
        End Try
        Return resp_str.ToString()
    End Function

    Public Sub ProcessData()
        Call ProcessNodeToHostResponse()
    End Sub


    ''' <summary>
    ''' Prints a timestamped header, bytes 0 to 31 of RxBuffer (32 of its 33) and a closing
    ''' timestamp line.
    ''' </summary>
    Public Sub ProcessNodeToHostResponse()
        PrintStringToRxData("Received Data from HUB-" & DateAndTime.Now.ToString & vbCrLf)
        PrintBufferToRxData(RxBuffer, 31)
        PrintStringToRxData(DateAndTime.Now.ToString & vbCrLf)

    End Sub

    ''' <summary>
    ''' Writes Length + 1 bytes, Buffer(0) through Buffer(Length). SendTimeToHub passes 16 for 17
    ''' bytes, and WriteBwdChannelData passes BufferOutSize for 22.
    ''' </summary>
    Public Sub PrintBufferToTxData(ByRef Buffer() As Byte, ByVal Length As Byte)
        Const ASCLower As Byte = 0
        Dim index As Byte

        For index = ASCLower To Length
            TxtTxData.AppendText(ByteToHexString(Buffer(index)) & " ")
        Next
    End Sub

    Public Sub PrintStringToTxData(ByVal OutputText As String)

        TxtTxData.AppendText(OutputText)

    End Sub

    Public Sub PrintBufferToRxData(ByRef Buffer() As Byte, ByVal Length As Byte)
        Const ASCLower As Byte = 0
        Dim index As Byte

        For index = ASCLower To Length
            TxtRxData.AppendText(ByteToHexString(Buffer(index)) & " ")
        Next
    End Sub

    Public Sub PrintStringToRxData(ByVal OutputText As String)

        TxtRxData.AppendText(OutputText)

    End Sub

    ''' <summary>
    ''' Replaces BufferOut with the formatter's next packet, after setting the formatter's ack wait
    ''' from HubAckWaitInterval, and zeroes byte 0 of the new array. A zero command byte at
    ''' BCD_PAYLOAD means there is nothing to send, so nothing is written. Any exception is logged
    ''' and not rethrown, including a missing setting or a packet too short for the 22-byte print.
    ''' </summary>
    Private Function WriteBwdChannelData() As Boolean

        Dim ReturnStatus As Boolean
        BufferOut(0) = 0
        Try
            Dim objBackChannelDataFormatter As New WPT_BackChannelDataComponent.BackChannelDataFormatter
            objBackChannelDataFormatter.HubAckWaitInterval = Integer.Parse(Configuration.ConfigurationManager.AppSettings("HubAckWaitInterval").ToString())
            BufferOut = objBackChannelDataFormatter.GetBackChannelData()
            BufferOut(0) = 0
            ' A time-sync command gets its time bytes refreshed with the current time just before
            ' sending.
            If BufferOut(BCD_PAYLOAD) = constTimeSyncCommand Then
                overWriteCurrentTime()
            End If

            If BufferOut(BCD_PAYLOAD) <> 0 Then
                PrintStringToTxData("Data Sent to HUB" & vbCrLf)
                PrintBufferToTxData(BufferOut, BufferOutSize)
                ReturnStatus = hidWriteEx(VendorID, ProductID, BufferOut(0))

                If ReturnStatus = True Then
                    PrintStringToTxData("Pass" & DateAndTime.Now.ToString & vbCrLf)
                    LogUtility.LogMessage("USB Reader", "BCD Sent Successfully", LogUtility.LogLevel.Information)
                Else
                    PrintStringToTxData("Fail" & vbCrLf)
                    LogUtility.LogMessage("USB Reader", "Failed to Sent BCD", LogUtility.LogLevel.Information)
                End If
                ' The logged hex skips byte 0, which is always 0 here.
                LogUtility.LogMessage("USB Reader", "Output Buffer : " & ConvertRxBufferToString(BufferOut, BufferOutSize), LogUtility.LogLevel.Trace)

            Else
                PrintStringToTxData("No BCD Data" & DateAndTime.Now.ToString & vbCrLf)
                LogUtility.LogMessage("USB Reader", "No BCD Data", LogUtility.LogLevel.Information)
            End If
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "Exception in writing BCD", LogUtility.LogLevel.Critical, ex)
        End Try
    End Function


    ''' <summary>
    ''' Shows the read in the receive box as a header and bytes 0 to 31 of RxBuffer, then logs two
    ''' trace messages.
    ''' </summary>
    Private Function WriteFwdChannelData(ByVal strReadBuffer As String) As Boolean

        PrintStringToRxData("Received Data from HUB-" & DateAndTime.Now.ToString & vbCrLf)
        PrintBufferToRxData(RxBuffer, 31)


        LogUtility.LogMessage("USB Reader", "Before DB Call", LogUtility.LogLevel.Trace)

        LogUtility.LogMessage("USB Reader", "After DB Call", LogUtility.LogLevel.Trace)
    End Function

    Private Sub btnClearBCD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearBCD.Click
        TxtTxData.Clear()
    End Sub

    ''' <summary>
    ''' Calls DeQueue five times, so each run removes at most five items. Calls on an empty queue
    ''' just return a default record.
    ''' </summary>
    Private Sub WriteFwdChannelDataFromQueue()
        Dim intCount As Integer

        LogUtility.LogMessage("USB Reader", "Thread Start ************************************", LogUtility.LogLevel.Trace)
        For intCount = 0 To 4
            DeQueue()
        Next
        LogUtility.LogMessage("USB Reader", "Thread End ************************************", LogUtility.LogLevel.Trace)

    End Sub


    ''' <summary>
    ''' Encodes the clock as BCD: each two-digit decimal field is parsed as hex, so 45 seconds
    ''' becomes &amp;H45 = 69. The hour goes through VB's "&amp;H" string prefix and gets bit 7 set:
    ''' 14 o'clock gives &amp;H14 Or &amp;H80 = &amp;H94 = 148. Day of week stays plain, Sunday 0 to
    ''' Saturday 6. Only bytes 0 and 7 to 13 of BufferOut are written, and all others keep what the
    ''' current packet holds.
    ''' </summary>
    Private Sub overWriteCurrentTime()
        Dim tmCurrentTime As DateTime = DateTime.Now
        Dim lngHours, lngYear As Short
        Dim strHoursInHex As String = "&H" & tmCurrentTime.ToString("HH")
        lngHours = strHoursInHex Or &H80
        lngYear = Int16.Parse(tmCurrentTime.ToString("yy"), Globalization.NumberStyles.HexNumber)
        BufferOut(0) = &H0
        BufferOut(7) = Int16.Parse(tmCurrentTime.ToString("ss"), Globalization.NumberStyles.HexNumber)
        BufferOut(8) = Int16.Parse(tmCurrentTime.ToString("mm"), Globalization.NumberStyles.HexNumber)
        BufferOut(9) = lngHours
        BufferOut(10) = Int16.Parse(tmCurrentTime.ToString("dd"), Globalization.NumberStyles.HexNumber)
        BufferOut(11) = Int16.Parse(tmCurrentTime.ToString("MM"), Globalization.NumberStyles.HexNumber)
        BufferOut(12) = lngYear
        BufferOut(13) = tmCurrentTime.DayOfWeek
    End Sub

    ''' <summary>
    ''' Builds a full time-sync packet in BufferOut whenever the hub is connected, but sends it only
    ''' when FirstTimeSyncFlag is True. Otherwise the packet stays in BufferOut until
    ''' WriteBwdChannelData replaces it. The settings and the network ID are read before the
    ''' connection check, so failures there are logged even with no hub.
    ''' </summary>
    Private Sub SendTimeToHub()
        Try
            Dim objBackChannelDataFormatter As New WPT_BackChannelDataComponent.BackChannelDataFormatter
            Dim objBwdChannelData As New WPT_BackChannelDataComponent.BwdChannelData
            Dim lngCurrentHours, lngYear As Short
            Dim FirstTimeSyncFlag As Boolean = Boolean.Parse(Configuration.ConfigurationManager.AppSettings("FirstTimeSyncFlag").ToString())
            Dim networkID As String = objBackChannelDataFormatter.GetNetworkID
            If (DeviceConnected) Then
                Dim tmCurrentTime As DateTime = DateTime.Now
                Dim strHoursInHex As String = "&H" & tmCurrentTime.ToString("HH")
                lngCurrentHours = strHoursInHex Or &H80
                ' This year is parsed as decimal, unlike BufferOut(12), which overWriteCurrentTime
                ' fills BCD-encoded: "15" gives 15 here and &H15 = 21 in the packet.
                lngYear = Int16.Parse(tmCurrentTime.ToString("yy"))
                BufferOut(0) = &H0
                BufferOut(PACKET_TYPE) = constMsgTypeBCD
                ' The network ID is converted to hex, a zero digit is appended, and the result is
                ' parsed as hex, which shifts it four bits left. "5" gives "50", which is &H50 =
                ' 80. "16" gives "100", which is 256, and CByte then throws
                ' OverflowException. Only IDs 0 to 15 fit.
                BufferOut(COMMAND) = CByte(Int16.Parse(Hex(networkID) & "0", System.Globalization.NumberStyles.AllowHexSpecifier))
                BufferOut(BCD_DEVICE_ID) = &HF

                ' overWriteCurrentTime fills only bytes 0 and 7 to 13, so the header and command
                ' written above survive it.
                BufferOut(BCD_PAYLOAD) = constTimeSyncCommand
                overWriteCurrentTime()
                ' Byte.Parse throws for IDs above 255, but the COMMAND line has already thrown for
                ' any ID above 15.
                BufferOut(15) = Byte.Parse(networkID)

                objBwdChannelData.Param1 = tmCurrentTime.Second
                objBwdChannelData.Param2 = tmCurrentTime.Minute
                ' Param3 gets the BCD-encoded hour with bit 7 set, matching BufferOut(9), while
                ' the other time parameters are plain decimal values.
                objBwdChannelData.Param3 = lngCurrentHours
                objBwdChannelData.Param4 = tmCurrentTime.Day
                objBwdChannelData.Param5 = tmCurrentTime.Month
                objBwdChannelData.Param6 = lngYear
                objBwdChannelData.Param7 = tmCurrentTime.DayOfWeek
                objBwdChannelData.SentStatusFlag = 1
                BufferOut(constBCDIdIndex) = objBackChannelDataFormatter.BCDId


                If (FirstTimeSyncFlag) Then
                    PrintStringToTxData("Update Time Command Sent To Hub" & vbCrLf)
                    ' Shows bytes 0 to 16, which take in the BCD ID at 14 and the network ID at
                    ' 15.
                    PrintBufferToTxData(BufferOut, 16)
                    PrintStringToTxData(vbCrLf)

                    If hidWriteEx(VendorID, ProductID, BufferOut(0)) = True Then
                        PrintStringToTxData("Pass" & DateAndTime.Now.ToString & vbCrLf)
                    Else
                        PrintStringToTxData("Fail" & DateAndTime.Now.ToString & vbCrLf)
                    End If
                Else
                    LogUtility.LogMessage("USB Reader", "First Time Sync. Disabled", LogUtility.LogLevel.Information)
                End If
            End If
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "Exception in Time Ticker", LogUtility.LogLevel.Critical, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Manual send: it checks that the hub is present by vendor and product ID, then runs the same
    ''' path as the timer.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If hidIsAvailable(VendorID, ProductID) Then
            WriteBwdChannelData()
        Else
            MsgBox("Hub is not connected")
        End If
    End Sub

    ''' <summary>
    ''' Re-registers all callbacks and reconnects. A False result shows no message; only exceptions
    ''' are reported.
    ''' </summary>
    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        Try
            Dim boolConnected As Boolean = ConnectToHID(Me)
            If boolConnected Then
                MsgBox("Successfully Connected")
            End If
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "Exception in Connect", LogUtility.LogLevel.Critical, ex)
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisconnect.Click
        Dim boolDisconnected As Boolean
        Try
            boolDisconnected = DisconnectFromHID()
            If (boolDisconnected) Then
                MsgBox("Successfully Disconnected")
            End If
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "hidDisconnect", LogUtility.LogLevel.Critical, ex)
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub timeSyncTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timeSyncTimer.Tick
        timeSync()
    End Sub

    ''' <summary>
    ''' Reads every setting on each tick. When BCDFlag is False the tick returns before the
    ''' availability check, so the status label is not updated then.
    ''' </summary>
    Private Sub bwdChannelDataTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bwdChannelDataTimer.Tick
        Try

            Dim TimeSyncFlag As Boolean = Boolean.Parse(Configuration.ConfigurationManager.AppSettings("TimeSyncFlag").ToString())
            Dim BCDFlag As Boolean = Boolean.Parse(Configuration.ConfigurationManager.AppSettings("BCDFlag").ToString())
            Dim BCDInterval As Integer = Integer.Parse(Configuration.ConfigurationManager.AppSettings("bcdInterval").ToString())
            Dim CurrentTime As Integer = DateTime.Now.Second()
            ' bcdInterval is in milliseconds. Dividing with / gives a Double, and assigning it to
            ' Integer rounds to even: 5000 gives 5, 1500 gives 2 and 600 gives 1. Below that, it
            ' is 1 second, as the Mod below needs a divisor other than 0.
            BCDInterval = Math.Max(1, BCDInterval / 1000)
            ' The handle is used only for the report-length diagnostics logged below.
            Dim intHandle As Int32 = hidGetHandle(VendorID, ProductID)
            If BCDFlag = False Then
                Return
            End If
            If hidIsAvailable(VendorID, ProductID) Then
                ' Sends on ticks whose wall-clock second is a multiple of the interval. An
                ' interval of 5 gives seconds 0, 5, ..., 55; 7 gives 0, 7, ..., 56 and then 0
                ' again, a 4-second gap across the minute. Every tick that lands in a matching
                ' second sends, so the send count depends on how often bwdChannelDataTimer ticks.
                If CurrentTime Mod BCDInterval = 0 Then
                    LogUtility.LogMessage("USB Reader", "Before Calling Write", LogUtility.LogLevel.Information)
                    LogUtility.LogMessage("USB Reader", "hidGetItemCount" & hidGetItemCount.ToString(), LogUtility.LogLevel.Information)
                    LogUtility.LogMessage("USB Reader", "hidGetInputReportLength" & hidGetInputReportLength(intHandle).ToString(), LogUtility.LogLevel.Information)
                    LogUtility.LogMessage("USB Reader", "hidGetOutputReportLength" & hidGetOutputReportLength(intHandle).ToString(), LogUtility.LogLevel.Information)
                    WriteBwdChannelData()
                    LogUtility.LogMessage("USB Reader", "After Calling Write", LogUtility.LogLevel.Information)
                    clearTextBox()
                End If
            Else
                ' Only the label is reset here; DeviceConnected keeps its value.
                StatusConnected.Text = "Not Connected"
                StatusConnected.BackColor = Color.Red
            End If
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "Exception in Time Ticker", LogUtility.LogLevel.Critical, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Always returns two uppercase hex digits: 0 gives "00", 10 gives "0A" and 171 gives "AB".
    ''' </summary>
    Private Function ByteToHexString(ByVal InputData As Byte) As String

        If InputData = 0 Then
            ByteToHexString = "00"
        Else
            If InputData < 16 Then
                ByteToHexString = "0" & Hex(InputData)
            Else
                ByteToHexString = Hex(InputData)
            End If
        End If

    End Function
    Private Sub LogError(ByVal strError As String)
        LogUtility.LogMessage("USB Reader", "error:" & strError, LogUtility.LogLevel.Error)
    End Sub
    ''' <summary>
    ''' Sends the time on each tick that falls in minute 55 of hour 10 or 22, so the number of sends
    ''' in that window follows timeSyncTimer's tick rate.
    ''' </summary>
    Private Sub timeSync()
        Dim currentTime As Date = DateAndTime.Now
        If (((currentTime.Hour = 10) Or (DateAndTime.Now.Hour = 22)) And (DateAndTime.Now.Minute = 55)) Then
            Call SendTimeToHub()
        End If

    End Sub
    ''' <summary>
    ''' Caps each text box: past 25,000 characters the oldest 10,000 are dropped, leaving about
    ''' 15,000.
    ''' </summary>
    Private Sub clearTextBox()
        If TxtRxData.TextLength > 1000 * 25 Then
            TxtRxData.Text = TxtRxData.Text.Remove(0, 1000 * 10)
        End If
        If TxtTxData.TextLength > 1000 * 25 Then
            TxtTxData.Text = TxtTxData.Text.Remove(0, 1000 * 10)
        End If
    End Sub

    ''' <summary>
    ''' Stores the raw string with its arrival time, echoes RxBuffer to the receive box, then queues
    ''' the record. Pass is printed after the record is queued, and Fail if any step throws.
    ''' </summary>
    Public Sub Enqueue(ByVal strRawData As String)
        Dim queueRaw As New structRawdata
        Try
            queueRaw.rawdata = strRawData
            ' The time round-trips through a month-first string, written and read with the
            ' invariant culture.
            queueRaw.createdTime = Date.Parse(Date.Now.ToString("MM/dd/yyy HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture)
            PrintStringToRxData("Received Data from HUB-" & DateAndTime.Now.ToString & vbCrLf)
            PrintBufferToRxData(RxBuffer, 31)
            LogUtility.LogMessage("USB Reader", "Before Queue Call", LogUtility.LogLevel.Trace)
            queueFIFO.Enqueue(queueRaw)
            PrintStringToRxData("Pass" & DateAndTime.Now.ToString & vbCrLf)
            LogUtility.LogMessage("USB Reader", "After Queue Call", LogUtility.LogLevel.Trace)
        Catch ex As Exception
            LogUtility.LogException("USB Reader", "Exception in EnQueue", LogUtility.LogLevel.Critical, ex)
            PrintStringToRxData("Fail" & DateAndTime.Now.ToString & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' An empty queue returns a default record whose rawdata is Nothing, and a dequeued Nothing
    ''' item gives the same.
    ''' </summary>
    Public Function DeQueue() As structRawdata
        Dim rawdata As New structRawdata
        Dim dequeueRawdata As Object
        If queueFIFO.Count > 0 Then
            dequeueRawdata = queueFIFO.Dequeue
            If dequeueRawdata Is Nothing Then
                Return New structRawdata
            Else
                Return CType(dequeueRawdata, structRawdata)
            End If
        Else
            Return rawdata
        End If
    End Function
    ''' <summary>
    ''' Starts a thread only when the queue has items. Being a background thread, it does not keep
    ''' the process alive on exit.
    ''' </summary>
    Private Sub ExecuteThread()
        If queueFIFO.Count > 0 Then
            Dim mythread As New Thread(AddressOf WriteFwdChannelDataFromQueue)
            mythread.SetApartmentState(ApartmentState.MTA)
            mythread.IsBackground = True
            mythread.Start()
        End If
    End Sub

End Class
