Namespace Global.IXROTIX.CommonComponent

    ''' <summary>
    ''' Writes one line a call through System.Diagnostics.Trace; App.config sends those lines to
    ''' USBReader.log.
    ''' </summary>
    Public Class LogUtility

        ''' <summary>
        ''' Each member's name is written into the log line through ToString, so renaming one
        ''' changes what log readers and test matches such as "Critical USB Reader" see.
        ''' </summary>
        Public Enum LogLevel
            Trace
            Information
            [Error]
            Critical
        End Enum

        Public Shared Sub LogMessage(ByVal source As String, ByVal message As String, ByVal level As LogLevel)
            System.Diagnostics.Trace.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & level.ToString() & " " & source & ": " & message)
        End Sub

        Public Shared Sub LogException(ByVal source As String, ByVal message As String, ByVal level As LogLevel, ByVal ex As Exception)
            ' The exception text follows the message after ": " and begins with the exception's
            ' type name, giving lines like "Critical USB Reader: Exception in writing BCD:
            ' System.IO.FileNotFoundException".
            LogMessage(source, message & ": " & ex.ToString(), level)
        End Sub

    End Class

End Namespace
