' Test helpers: the DevUnit42 stand-in with a flash file of its own, and runs of the program's
' default TOOL instance, shown, on a thread of its own (there is one default form per thread).
Friend NotInheritable Class Board
    Implements IDisposable

    Public ReadOnly FlashPath As String = NewTempPath(".flash")
    Private ReadOnly boardProcess As Process
    Private ReadOnly lines As New List(Of String)

    ' Starts the board on /dev/ttyUSB0 (a USB V2 unit when usbv2), its 8 MiB flash filled with fill;
    ' faults are its --silent and --split options.
    Sub New(Optional usbv2 As Boolean = False, Optional fill As Byte = &HFF, Optional faults As String = "")
        Dim flash(8388607) As Byte
        For i = 0 To flash.Length - 1
            flash(i) = fill
        Next
        File.WriteAllBytes(FlashPath, flash)
        Dim start As New ProcessStartInfo("mono", "DevUnit42.exe --flash " & FlashPath & If(usbv2, " --usbv2", "") & " " & faults) With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        boardProcess = Process.Start(start)
        AddHandler boardProcess.OutputDataReceived, Sub(sender, e)
                                                   SyncLock lines
                                                       If e.Data IsNot Nothing Then lines.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        boardProcess.BeginOutputReadLine()
        ' Its first line tells that its link is there.
        Assert.True(WaitFor(Function(line) line.StartsWith("DevUnit42")), "the board did not start")
    End Sub

    ' The lines the board printed, one for each command it received.
    Function Received() As String()
        SyncLock lines
            Return lines.Skip(1).ToArray()
        End SyncLock
    End Function

    ' Waits up to 5 s for a printed line that matches.
    Function WaitFor(match As Func(Of String, Boolean)) As Boolean
        For i = 1 To 100
            SyncLock lines
                If lines.Any(match) Then Return True
            End SyncLock
            Threading.Thread.Sleep(50)
        Next
        Return False
    End Function

    Function Flash(address As Integer, count As Integer) As Byte()
        Using stream As New FileStream(FlashPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim data(count - 1) As Byte
            stream.Seek(address, SeekOrigin.Begin)
            ReDim Preserve data(stream.Read(data, 0, count) - 1)
            Return data
        End Using
    End Function

    ' Closing its standard input ends the board, which removes its link.
    Sub Dispose() Implements IDisposable.Dispose
        boardProcess.StandardInput.Close()
        boardProcess.WaitForExit(10000)
        File.Delete(FlashPath)
    End Sub
End Class

Friend Module Bench
    Function NewTempPath(extension As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & extension)
    End Function

    ' Runs job as a new start of the program would: against the default TOOL of a new thread,
    ' shown, with USB V2 framing off. A timer closes each message box and file dialog the job opens
    ' (a closed dialog answers Cancel); returns their texts.
    Function Run(job As Action(Of TOOL)) As List(Of String)
        Comandi_UART.versione_USBV2 = False
        Dim messages As New List(Of String)
        Dim failure As Exception = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Dim tool = Global.OnBoard.My.MyProject.Forms.TOOL
                Dim dialogs As New List(Of Form)
                Dim closer As New Timer With {.Interval = 100}
                AddHandler closer.Tick, Sub() CloseDialogs(dialogs, messages)
                Try
                    tool.Show()
                    closer.Start()
                    job(tool)
                Catch ex As Exception
                    failure = ex
                Finally
                    ' Disposed here, on their thread: their finalizers fail once it has ended.
                    closer.Dispose()
                    dialogs.ForEach(Sub(dialog) dialog.Dispose())
                    tool.Dispose()
                End Try
            End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.IsBackground = True
        thread.Start()
        Assert.True(thread.Join(120000), "the job did not end")
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Return messages
    End Function

    Private Sub CloseDialogs(dialogs As List(Of Form), messages As List(Of String))
        For Each dialog In Application.OpenForms.OfType(Of Form)().Where(Function(f) TypeOf f IsNot TOOL).ToList()
            dialogs.Add(dialog)
            ' Mono's message box keeps its text in this field.
            Dim text = dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            messages.Add(If(text Is Nothing, dialog.Text, text.GetValue(dialog)))
            dialog.Close()
        Next
    End Sub

    ' Lets the form handle its events for a while (Timer1 sets the buttons every 100 ms).
    Sub Pump(milliseconds As Integer)
        Dim until = Now.AddMilliseconds(milliseconds)
        Do While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Sub Connect(tool As TOOL)
        tool.ButtonConnetti.PerformClick()
        Pump(300)
    End Sub

    ' Shows a hidden service button, then presses it.
    Sub Press(button As Button)
        button.Visible = True
        button.PerformClick()
    End Sub
End Module
