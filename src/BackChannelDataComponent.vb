Namespace Global.WPT_BackChannelDataComponent

    Public Class BwdChannelData
        Public Param1, Param2, Param3, Param4, Param5, Param6, Param7 As Byte
        Public SentStatusFlag As Integer
    End Class

    ''' <summary>
    ''' Hands out the pending entries of the back-channel store (appSettings BCDFile) as 22-byte
    ''' packets for the hub. A line of the store is: device ID, command, Param1 to Param7,
    ''' SentStatusFlag (0 pending, 1 sent), comma-separated.
    ''' </summary>
    Public Class BackChannelDataFormatter

        ''' <summary>
        ''' Shared because the form creates a new formatter for each send.
        ''' </summary>
        Private Shared nextEntryTime As DateTime = DateTime.MinValue

        Public HubAckWaitInterval As Integer
        Public BCDMasterKey As Integer
        Public BCDId As Byte

        Public Function GetNetworkID() As String
            Return Configuration.ConfigurationManager.AppSettings("NetworkID")
        End Function

        ''' <summary>
        ''' Returns the first pending entry as a packet and marks it sent, or 22 zero bytes when
        ''' none is pending or the hub's acknowledgement time for the last entry has not passed.
        ''' </summary>
        Public Function GetBackChannelData() As Byte()
            Dim packet(21) As Byte
            If DateTime.Now < nextEntryTime Then
                Return packet
            End If
            Dim storePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Configuration.ConfigurationManager.AppSettings("BCDFile"))
            Dim lines() As String = IO.File.ReadAllLines(storePath)
            For lineIndex As Integer = 0 To lines.Length - 1
                Dim fields() As String = lines(lineIndex).Split(","c)
                If fields.Length = 10 AndAlso Integer.Parse(fields(9)) = 0 Then
                    Dim networkID As Byte = Byte.Parse(GetNetworkID())
                    BCDMasterKey = lineIndex + 1
                    BCDId = CByte(BCDMasterKey Mod 256)
                    packet(1) = 10
                    packet(2) = networkID << 4
                    packet(3) = Byte.Parse(fields(0))
                    packet(4) = 8
                    For fieldIndex As Integer = 1 To 8
                        packet(5 + fieldIndex) = Byte.Parse(fields(fieldIndex))
                    Next
                    packet(14) = BCDId
                    packet(15) = networkID
                    fields(9) = "1"
                    lines(lineIndex) = String.Join(",", fields)
                    IO.File.WriteAllLines(storePath, lines)
                    nextEntryTime = DateTime.Now.AddMilliseconds(HubAckWaitInterval)
                    Exit For
                End If
            Next
            Return packet
        End Function

    End Class

End Namespace
