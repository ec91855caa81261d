Namespace My
    ' The application framework's start: its Sub Main shows the default TOOL instance, the one
    ' Comandi_UART reaches as TOOL.SerialPort1 and TOOL.start_time.
    Partial Friend Class MyApplication
        <Global.System.Diagnostics.DebuggerStepThroughAttribute()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.OnBoard.TOOL
        End Sub
    End Class
End Namespace
