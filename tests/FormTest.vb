<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts with the hub stand-in unplugged, an empty back-channel store and App.config's
''' settings, but for a back-channel send at every second and no wait for the hub's
''' acknowledgement. The clock runs from 10:55 on Tuesday 15 December 2026 (tests.runsettings).
''' Each test ends disconnected from the library.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected Const HubFile As String = "hub.txt"
    Protected Const StoreFile As String = "BackChannelData.txt"
    Protected Const ShownTime As String = "12/15/2026 10:55:\d\d"
    Protected Const TimePacket As String = "00 0A 50 0F 00 00 06 \d\d 55 90 15 12 26 02 00 05 00 00 00 00 00 00"
    Protected ReadOnly Form As New USBReader

    Protected Sub New()
        IO.File.Delete(HubFile)
        IO.File.Delete(HubFile & ".out")
        IO.File.WriteAllText(StoreFile, "")
        GetType(WPT_BackChannelDataComponent.BackChannelDataFormatter).GetField("nextEntryTime", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, DateTime.MinValue)
        IO.File.Copy("WPTUSBReader.exe.config", AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, True)
        SetSetting("bcdInterval", "1000")
        SetSetting("HubAckWaitInterval", "0")
    End Sub

    Protected Sub SetSetting(ByVal key As String, ByVal value As String)
        Dim config = Configuration.ConfigurationManager.OpenExeConfiguration(Configuration.ConfigurationUserLevel.None)
        config.AppSettings.Settings(key).Value = value
        config.Save()
        ' Mono reads the settings once and ignores RefreshSection: a new configuration system reads them again.
        Dim configSystem = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        configSystem.SetValue(Nothing, Activator.CreateInstance(configSystem.GetValue(Nothing).GetType(), True))
    End Sub

    Protected Sub Plug()
        IO.File.WriteAllText(HubFile, "")
    End Sub

    ''' <summary>Appends one input report to the hub file.</summary>
    Protected Sub Feed(ByVal report As String)
        IO.File.AppendAllText(HubFile, report & vbLf)
    End Sub

    ''' <summary>What the program wrote to the hub, one line a report.</summary>
    Protected Function Written() As String()
        Return If(IO.File.Exists(HubFile & ".out"), IO.File.ReadAllLines(HubFile & ".out"), New String() {})
    End Function

    ''' <summary>Calls one of the form's own event handlers, as its timer or button does.</summary>
    Protected Sub Raise(ByVal handler As String)
        GetType(USBReader).GetMethod(handler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Form, {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>What the program logs while the action runs.</summary>
    Protected Function Logged(ByVal action As Action) As String
        Dim log As New IO.StringWriter
        Dim listener As New TextWriterTraceListener(log)
        Trace.Listeners.Add(listener)
        Try
            action()
        Finally
            Trace.Listeners.Remove(listener)
        End Try
        Return log.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        DisconnectFromHID()
        Form.Dispose()
    End Sub

End Class
