' Stand-in for the DevUnit42 board, a device that cannot be had here. It serves Comandi_UART's
' frames on a pseudo-terminal linked at a /dev path (SerialPort.GetPortNames lists it), keeps its
' 8 MiB SPI flash in a file, and prints one line for each command it receives. It ends when its
' standard input closes, and removes the link. As a faulty board would, it leaves the commands
' that start with the --silent text unanswered (no USB V2 acknowledgement either), and sends its
' answer to those that start with the --split text in two pieces, 50 ms apart.
' Usage: mono DevUnit42.exe [--usbv2] [--link /dev/ttyUSB0] [--flash FILE] [--silent "F_WRITE 1000"]
'        [--split F_INFO]
Module Board
    Declare Function posix_openpt Lib "libc" (flags As Integer) As Integer
    Declare Function grantpt Lib "libc" (fd As Integer) As Integer
    Declare Function unlockpt Lib "libc" (fd As Integer) As Integer
    Declare Function ptsname Lib "libc" (fd As Integer) As IntPtr
    Declare Function open Lib "libc" (path As String, flags As Integer) As Integer
    Declare Function read Lib "libc" (fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    Declare Function write Lib "libc" (fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    Declare Function ioctl Lib "libc" (fd As Integer, request As UInteger, ByRef value As Integer) As Integer
    Declare Function symlink Lib "libc" (target As String, link As String) As Integer

    Const O_RDWR As Integer = 2
    Const O_NOCTTY As Integer = &H100
    Const FIONREAD As UInteger = &H541B
    Const FLASH_SIZE As Integer = 8388608
    ' A USB V2 host sends its frames in pieces of this size and waits for a byte back after each.
    Const PIECE As Integer = 64
    Const ACK As Byte = 6

    Dim master, slave As Integer
    Dim usbv2 As Boolean
    Dim silent, split As String
    Dim flash As FileStream

    Sub Main(args As String())
        Dim link = "/dev/ttyUSB0"
        Dim flashPath = Path.Combine(Path.GetTempPath(), "DevUnit42.flash")
        For i = 0 To args.Length - 1
            If args(i) = "--usbv2" Then usbv2 = True
            If args(i) = "--link" Then link = args(i + 1)
            If args(i) = "--flash" Then flashPath = args(i + 1)
            If args(i) = "--silent" Then silent = args(i + 1)
            If args(i) = "--split" Then split = args(i + 1)
        Next
        If Not File.Exists(flashPath) Then
            Dim blank(FLASH_SIZE - 1) As Byte
            Fill(blank)
            File.WriteAllBytes(flashPath, blank)
        End If
        flash = New FileStream(flashPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then Throw New IOException("no pseudo-terminal")
        Dim slavePath = Runtime.InteropServices.Marshal.PtrToStringAnsi(ptsname(master))
        ' The board keeps the slave open, so the program's closing the port hangs nothing up.
        slave = open(slavePath, O_RDWR Or O_NOCTTY)
        If symlink(slavePath, link) <> 0 Then Throw New IOException("cannot link " & link)
        Dim watcher As New Thread(Sub()
                                      Console.In.ReadToEnd()
                                      File.Delete(link)
                                      Environment.Exit(0)
                                  End Sub)
        watcher.Start()
        Console.WriteLine("DevUnit42" & If(usbv2, " USBV2", "") & " on " & link & " -> " & slavePath & ", flash " & flashPath)
        Do
            Serve()
        Loop
    End Sub

    ' Reads one frame: a zero-padded ASCII header (48 bytes for F_READ, 64 for F_INFO and
    ' START_SYNC2, else 128), then the data that F_WRITE and F_TRASFER announce; answers it.
    Sub Serve()
        Dim frame(47) As Byte
        ReadExact(frame, 0, 48)
        Dim header = Encoding.ASCII.GetString(frame).Split(ChrW(0))(0)
        Dim words = header.Split(" "c)
        If words.Length < 2 OrElse Not words(0).StartsWith("START_SYNC") Then
            Console.WriteLine("? " & header)
            Return
        End If
        Dim command = words(1)
        Dim request = header.Substring(header.IndexOf(" ") + 1)
        Dim answers = silent Is Nothing OrElse Not request.StartsWith(silent)
        Dim headerSize = If(command = "F_READ", 48, If(words(0) = "START_SYNC" And command <> "F_INFO", 128, 64))
        Dim dataSize = If(command = "F_WRITE" Or command = "F_TRASFER", Convert.ToInt32(words(3), 16), 0)
        Dim total = headerSize + dataSize
        ReDim Preserve frame(total - 1)
        Dim got = 48
        If usbv2 And answers And total = 48 Then Send({ACK})
        Do While got < total
            Dim count = Math.Min(PIECE - got Mod PIECE, total - got)
            ReadExact(frame, got, count)
            got += count
            If usbv2 And answers And (got Mod PIECE = 0 Or got = total) Then Send({ACK})
        Loop
        If usbv2 Then
            ' The host's send loop swallows whatever waits beside its last acknowledgement, so the
            ' answer waits until the host has read it. A byte written to the master reaches the
            ' slave's queue a moment later: it counts as read once seen and gone, or if never seen
            ' within 20 ms.
            Dim waiting As Integer, seen = False, since = Now
            Do While ioctl(slave, FIONREAD, waiting) = 0
                If waiting > 0 Then seen = True
                If seen And waiting = 0 Or Not seen And (Now - since).TotalMilliseconds > 20 Then Exit Do
            Loop
        End If

        If Not answers Then
            Console.WriteLine(request & " -> no answer")
            Return
        End If

        Dim address = If(words.Length > 2, Convert.ToInt32(words(2), 16), 0)
        Dim answer = "OK"
        Select Case command
            Case "F_INFO"
                answer = "DevUnit42 " & If(usbv2, "USBV2 ", "") & "OK"
            Case "F_ERASE_4K"
                EraseFlash(address, 4096)
            Case "F_ERASE_64K"
                EraseFlash(address, 65536)
            Case "F_WRITE", "F_TRASFER"
                Dim crcMatches = Crc(frame, headerSize, dataSize) = Convert.ToInt32(words(4), 16)
                If command = "F_TRASFER" Then
                    answer = Nothing
                    header &= If(crcMatches, " CRC OK", " CRC KO")
                ElseIf crcMatches Then
                    flash.Seek(address, SeekOrigin.Begin)
                    flash.Write(frame, headerSize, dataSize)
                    flash.Flush()
                Else
                    answer = "KO"
                End If
            Case "F_READ"
                Dim length = Convert.ToInt32(words(3), 16)
                Dim data(length + 1) As Byte
                data(0) = Asc("O")
                data(1) = Asc("K")
                flash.Seek(address, SeekOrigin.Begin)
                flash.Read(data, 2, length)
                Send(data)
                answer = Nothing
            Case "F_CLOSED"
                answer = Nothing
        End Select
        Console.WriteLine(header.Substring(header.IndexOf(" ") + 1) & If(answer Is Nothing, "", " -> " & answer))
        If answer IsNot Nothing AndAlso split IsNot Nothing AndAlso request.StartsWith(split) Then
            Send(Encoding.ASCII.GetBytes(answer.Substring(0, answer.Length \ 2)))
            Thread.Sleep(50)
            answer = answer.Substring(answer.Length \ 2)
        End If
        If answer IsNot Nothing Then Send(Encoding.ASCII.GetBytes(answer))
    End Sub

    ' CRC16 with polynomial &H8420, low bit first, over each data byte Xor the low 8 bits of its
    ' index, as the host computes it for F_WRITE and F_TRASFER.
    Function Crc(data As Byte(), start As Integer, count As Integer) As Integer
        Dim value = 0
        For i = 0 To count - 1
            Dim d = data(start + i) Xor (i And &HFF)
            For bit = 0 To 7
                Dim carry = (value Xor (d >> bit)) And 1
                value >>= 1
                If carry = 1 Then value = value Xor &H8420
            Next
        Next
        Return value
    End Function

    Sub EraseFlash(address As Integer, count As Integer)
        Dim blank(count - 1) As Byte
        Fill(blank)
        flash.Seek(address, SeekOrigin.Begin)
        flash.Write(blank, 0, count)
        flash.Flush()
    End Sub

    Sub Fill(data As Byte())
        For i = 0 To data.Length - 1
            data(i) = &HFF
        Next
    End Sub

    Sub ReadExact(frame As Byte(), offset As Integer, count As Integer)
        Dim piece(count - 1) As Byte
        Dim got = 0
        Do While got < count
            Dim n = CInt(read(master, piece, New IntPtr(count - got)))
            If n <= 0 Then Throw New IOException("pseudo-terminal closed")
            Array.Copy(piece, 0, frame, offset + got, n)
            got += n
        Loop
    End Sub

    Sub Send(data As Byte())
        write(master, data, New IntPtr(data.Length))
    End Sub
End Module
