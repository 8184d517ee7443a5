' Event data carrying one monitor log entry.
Namespace Monitoring

    Public NotInheritable Class MonitorLogEventArgs
        Inherits EventArgs
        Public Property Time As Date
        Public Property Level As MonitorLogLevel
        ''' <summary>
        ''' Starts empty rather than Nothing.
        ''' </summary>
        Public Property Message As String = ""
    End Class

End Namespace
