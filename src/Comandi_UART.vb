' Drives a board over a serial line with text commands. Each public command builds an ASCII header
' such as "START_SYNC F_WRITE ..." and pads it with zero bytes to a fixed length, sometimes
' followed by a binary payload. The frame goes out through send_uart232, and most commands then
' wait in receive_uart232 for an "OK" or "KO" marker. All traffic uses the single port object
' TOOL.SerialPort1, which open_uart232 must configure and open first and close_uart232 releases.
' The public flag versione_USBV2 switches every command except CPU_info and FLASH_read to the
' "START_SYNC2" prefix with a 64-byte header, and makes send_uart232 send in 64-byte chunks.
Imports System.IO.Ports

Module Comandi_UART
    ''' <summary>
    ''' Timing state shared by receive_uart232 and send_uart232; both overwrite start_time, so the
    ''' two must not run at the same time.
    ''' </summary>
    Private start_time As DateTime
    Private stop_time As DateTime
    Private elapsed_time As TimeSpan

    ''' <summary>
    ''' Read on every command call, so it must be set before sending; False gives 128-byte headers
    ''' sent in one write, True gives 64-byte headers sent in chunks.
    ''' </summary>
    Public versione_USBV2 As Boolean
    ''' <summary>
    ''' In milliseconds: used for the port read and write timeouts and for the per-chunk wait in
    ''' send_uart232.
    ''' </summary>
    Private Const TIMEOUT_232 As UShort = 800
    Private Const TIMEOUT_232s As UShort = 5

    Private Const BUFFERTX232 As UShort = 4096
    Private Const BUFFERRX232 As UShort = 4096
    Private Const BUFFERCMD As UShort = 128

    ''' <summary>
    ''' Folds one byte into a 16-bit CRC, bit 0 first: each step XORs the low CRC bit with the data
    ''' bit, shifts the CRC right by one and, when that XOR is 1, XORs in &amp;H8420. Example:
    ''' CRC16(0, 1) is &amp;H8420 after bit 0, shifts down to &amp;H0421 by bit 5, bit 6 turns it
    ''' into &amp;H8630 and bit 7 leaves &amp;H4318.
    ''' </summary>
    Function CRC16(ByVal crc As Integer, ByVal d As Byte) As Integer
        Dim Parity As Integer
        Dim i As Byte
        Dim MY_POLY As Integer
        MY_POLY = &H8420
        For i = 0 To 7
            Parity = crc And 1
            Parity = Parity Xor IIf((d And (2 ^ i)), 1, 0)
            crc = (crc And &HFFFF) \ 2
            If Parity Then crc = crc Xor MY_POLY
        Next i
        CRC16 = crc
    End Function
    ''' <summary>
    ''' Result of every command: errore is the pass/fail flag, message holds "OK", "KO", "Timeout",
    ''' an exception text or reply text, and numbytereceived counts received bytes without the
    ''' two-byte marker.
    ''' </summary>
    Structure RET_ETHERNET
        Public errore As Boolean
        Public message As String
        Public numbytereceived As Integer
    End Structure
    ''' <summary>
    ''' Unlike the versioned commands, this always uses the "START_SYNC" prefix and a 64-byte
    ''' header, and the reply, waited for with timeout 1, must fit in the 48-byte buffer_in.
    ''' </summary>
    Public Function CPU_info() As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(BUFFERTX232 - 1) As Byte
        Dim buffer_in(47) As Byte
        Dim CMD_Internal As String
        CMD_Internal = "F_INFO"
        Comando_S1 = "START_SYNC " & CMD_Internal
        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        ' Array.Resize zero-fills the header up to the fixed frame length, or cuts a longer text,
        ' so the board always gets a frame of known size.
        System.Array.Resize(buffer_out, 64)
        CPU_info = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If CPU_info.errore Then
            Exit Function
        End If

        CPU_info = receive_uart232(buffer_in, 1)
        If CPU_info.errore Then
            Exit Function
        End If
        ' On success the whole 48-byte buffer becomes the message, so it holds the reply including
        ' its "OK" marker and any trailing zero characters, not just "OK".
        CPU_info.message = System.Text.ASCIIEncoding.ASCII.GetString(buffer_in)
    End Function
    ''' <summary>
    ''' Sends the close command only and waits for no reply, so success means only that the bytes
    ''' were written.
    ''' </summary>
    Public Function CPU_closed() As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(BUFFERTX232 - 1) As Byte
        Dim buffer_in(1) As Byte
        Dim CMD_Internal As String
        Dim NumBytesToSend As Integer = BUFFERCMD

        CMD_Internal = "F_CLOSED"
        ' Version 1 frames are 128 bytes (BUFFERCMD) with the "START_SYNC" prefix, version 2
        ' frames are 64 bytes with "START_SYNC2"; the same choice repeats in every versioned
        ' command below.
        If versione_USBV2 = False Then
            Comando_S1 = "START_SYNC " & CMD_Internal
            NumBytesToSend = BUFFERCMD
        Else
            Comando_S1 = "START_SYNC2 " & CMD_Internal
            NumBytesToSend = 64
        End If
        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        System.Array.Resize(buffer_out, NumBytesToSend)
        CPU_closed = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If CPU_closed.errore Then
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' The reply, waited for with timeout 1, goes into a 2-byte buffer, so only the bare "OK" or
    ''' "KO" marker fits.
    ''' </summary>
    Public Function CPU_reboot() As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(BUFFERTX232 - 1) As Byte
        Dim buffer_in(1) As Byte
        Dim CMD_Internal As String
        Dim NumBytesToSend As Integer = BUFFERCMD
        CMD_Internal = "F_REBOOT"
        If versione_USBV2 = False Then

            Comando_S1 = "START_SYNC " & CMD_Internal
            NumBytesToSend = BUFFERCMD
        Else
            Comando_S1 = "START_SYNC2 " & CMD_Internal
            NumBytesToSend = 64
        End If

        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        System.Array.Resize(buffer_out, NumBytesToSend)
        CPU_reboot = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If CPU_reboot.errore Then
            Exit Function
        End If

        CPU_reboot = receive_uart232(buffer_in, 1)
        If CPU_reboot.errore Then
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Hex converts indirizzo to a number and writes it in hex, so "4096" appears as "1000" in the
    ''' header; a non-numeric string throws here, outside any Try, to the caller. The reply gets
    ''' timeout 5.
    ''' </summary>
    Public Function FLASH_Erase_4K(indirizzo As String) As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(BUFFERTX232 - 1) As Byte
        Dim buffer_in(1) As Byte
        Dim CMD_Internal As String
        Dim NumBytesToSend As Integer = BUFFERCMD
        CMD_Internal = "F_ERASE_4K"
        If versione_USBV2 = False Then
            Comando_S1 = "START_SYNC " & CMD_Internal & " " & Hex(indirizzo)
            NumBytesToSend = BUFFERCMD
        Else
            Comando_S1 = "START_SYNC2 " & CMD_Internal & " " & Hex(indirizzo)
            NumBytesToSend = 64
        End If
        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        System.Array.Resize(buffer_out, NumBytesToSend)
        FLASH_Erase_4K = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If FLASH_Erase_4K.errore Then
            Exit Function
        End If

        FLASH_Erase_4K = receive_uart232(buffer_in, 5)
        If FLASH_Erase_4K.errore Then
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Same frame, address conversion and reply wait as FLASH_Erase_4K; only the command word
    ''' differs.
    ''' </summary>
    Public Function FLASH_Erase_64K(indirizzo As String) As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(BUFFERTX232 - 1) As Byte
        Dim buffer_in(1) As Byte
        Dim CMD_Internal As String
        Dim NumBytesToSend As Integer = BUFFERCMD
        CMD_Internal = "F_ERASE_64K"
        If versione_USBV2 = False Then
            Comando_S1 = "START_SYNC " & CMD_Internal & " " & Hex(indirizzo)
            NumBytesToSend = BUFFERCMD
        Else
            Comando_S1 = "START_SYNC2 " & CMD_Internal & " " & Hex(indirizzo)
            NumBytesToSend = 64

        End If
        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        System.Array.Resize(buffer_out, NumBytesToSend)
        FLASH_Erase_64K = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If FLASH_Erase_64K.errore Then
            Exit Function
        End If

        FLASH_Erase_64K = receive_uart232(buffer_in, 5)
        If FLASH_Erase_64K.errore Then
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' The frame is the padded header followed by the whole of buffer; the header carries address,
    ''' dimensione and a CRC over the first dimensione bytes, all in hex. dimensione must not exceed
    ''' buffer.Length, and the full frame must stay under 65536 bytes for CUShort.
    ''' </summary>
    Public Function FLASH_Write(indirizzo As String, buffer As Byte(), dimensione As UShort) As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(buffer.Length + BUFFERCMD - 1) As Byte
        Dim buffer_in(1) As Byte
        Dim CRC As UShort
        Dim i As Integer
        Dim tempbytecrc As UInt16
        Dim CMD_Internal As String
        Dim NumBytesToSend As Integer = BUFFERCMD
        CRC = 0
        CMD_Internal = "F_WRITE"
        ' Each data byte is XORed with the low byte of its index before entering CRC16, so the CRC
        ' depends on position: byte &H01 at index 0 goes in as &H01 and gives &H4318, while at
        ' index 1 it goes in as &H00. With dimensione 0 the loop is skipped and CRC stays 0.
        For i = 0 To dimensione - 1
            tempbytecrc = i And &HFF
            CRC = CRC16(CRC, buffer(i) Xor tempbytecrc)
        Next
        If versione_USBV2 = False Then
            Comando_S1 = "START_SYNC " & CMD_Internal & " " & Hex(indirizzo) & " " & Hex(dimensione) & " " & Hex(CRC)
            NumBytesToSend = BUFFERCMD
        Else
            Comando_S1 = "START_SYNC2 " & CMD_Internal & " " & Hex(indirizzo) & " " & Hex(dimensione) & " " & Hex(CRC)
            NumBytesToSend = 64
        End If

        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        System.Array.Resize(buffer_out, NumBytesToSend)

        ' Grows the frame by the payload length and copies the payload right after the fixed
        ' header, at offset 128 or 64; all of buffer is sent whatever dimensione says.
        System.Array.Resize(buffer_out, buffer_out.Length + buffer.Length)
        System.Array.Copy(buffer, 0, buffer_out, NumBytesToSend, buffer.Length)
        FLASH_Write = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If FLASH_Write.errore Then
            Exit Function
        End If

        FLASH_Write = receive_uart232(buffer_in, 5)
        If FLASH_Write.errore Then
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Builds the same header, CRC and payload frame as FLASH_Write with the "F_TRASFER" word, but
    ''' only sends it and waits for no reply.
    ''' </summary>
    Public Function TEST_Trasfer(indirizzo As String, buffer As Byte(), dimensione As UShort) As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(buffer.Length + BUFFERCMD - 1) As Byte
        Dim buffer_in(1) As Byte
        Dim CRC As UShort
        Dim i As Integer
        Dim tempbytecrc As UInt16
        Dim CMD_Internal As String
        Dim NumBytesToSend As Integer = BUFFERCMD
        CRC = 0
        CMD_Internal = "F_TRASFER"
        For i = 0 To dimensione - 1
            tempbytecrc = i And &HFF
            CRC = CRC16(CRC, buffer(i) Xor tempbytecrc)
        Next
        If versione_USBV2 = False Then
            Comando_S1 = "START_SYNC " & CMD_Internal & " " & Hex(indirizzo) & " " & Hex(dimensione) & " " & Hex(CRC)
            NumBytesToSend = BUFFERCMD
        Else
            Comando_S1 = "START_SYNC2 " & CMD_Internal & " " & Hex(indirizzo) & " " & Hex(dimensione) & " " & Hex(CRC)
            NumBytesToSend = 64
        End If
        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        System.Array.Resize(buffer_out, NumBytesToSend)
        System.Array.Resize(buffer_out, buffer_out.Length + buffer.Length)
        System.Array.Copy(buffer, 0, buffer_out, NumBytesToSend, buffer.Length)
        TEST_Trasfer = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If TEST_Trasfer.errore Then
            Exit Function
        End If

    End Function


    ''' <summary>
    ''' Always uses the "START_SYNC" prefix and a 48-byte header. The receive call waits, with
    ''' timeout 5, until at least dimensione + 2 bytes are buffered: for dimensione 256 it waits for
    ''' 258.
    ''' </summary>
    Public Function FLASH_read(indirizzo As String, ByRef buffer As Byte(), dimensione As Integer) As RET_ETHERNET
        'CARICO COMANDO DA INVIARE ALLA SCHEDA
        Dim Comando_S1 As String
        Dim buffer_out(4099) As Byte
        Dim buffer_in(4099) As Byte
        Dim CMD_Internal As String
        CMD_Internal = "F_READ"
        Comando_S1 = "START_SYNC " & CMD_Internal & " " & Hex(indirizzo) & " " & Hex(dimensione)
        buffer_out = System.Text.ASCIIEncoding.ASCII.GetBytes(Comando_S1)
        System.Array.Resize(buffer_out, 48)
        FLASH_read = send_uart232(buffer_out, CUShort(buffer_out.Length))
        If FLASH_read.errore Then
            Exit Function
        End If

        FLASH_read = receive_uart232(buffer_in, 5, dimensione + 2)
        If FLASH_read.errore Then

            Exit Function
        End If

        ' The first two received bytes are skipped; the caller's buffer must hold dimensione
        ' bytes, and dimensione must be at most 4096 so the copy stays inside the 4100-byte
        ' buffer_in.
        System.Array.Copy(buffer_in, 2, buffer, 0, dimensione)
    End Function


#Region "Comandi UART"
    'Inizializza connessione con la seriale RS232 connessa a TTL-232R-3V3 USB-TTL con convertitore
    'https://assets.ftdichip.com/Support/Documents/DataSheets/Cables/DS_TTL-232R_CABLES.pdf
    Public Function open_uart232(porta As String) As Integer
        ' Configures the shared TOOL.SerialPort1 through a local alias: 1846153 baud, 8 data bits,
        ' even parity, one stop bit, no handshake, DTR and RTS raised, 800 ms timeouts, 4224-byte
        ' write and 8448-byte read buffers. Clearing myPort only drops the alias; the settings
        ' stay on the port.
        Dim myPort As System.IO.Ports.SerialPort
        myPort = TOOL.SerialPort1
        myPort.PortName = porta
        myPort.BaudRate = 1846153
        myPort.ReadTimeout = TIMEOUT_232
        myPort.WriteTimeout = TIMEOUT_232
        myPort.WriteBufferSize = BUFFERTX232 + BUFFERCMD
        myPort.ReadBufferSize = 1024 * 8 + 256
        myPort.DataBits = 8
        myPort.Parity = System.IO.Ports.Parity.Even
        myPort.StopBits = System.IO.Ports.StopBits.One
        myPort.Handshake = System.IO.Ports.Handshake.None
        myPort.DtrEnable = True
        myPort.RtsEnable = True
        myPort = Nothing
        ' A failed open is only written to the console; the caller learns of it from the return
        ' value.
        Try
            TOOL.SerialPort1.Open()
            ' Bytes already waiting from before the open are dropped, so the first marker search
            ' in receive_uart232 sees only new data.
            TOOL.SerialPort1.DiscardInBuffer()
        Catch ex As Exception
            System.Console.Write("errore Apertura porta")
        End Try
        ' Set whether or not the open succeeded; close_uart232 clears the flag again.
        TOOL.start_time = Now()
        TOOL.start_time_bool = True

        ' IsOpen is a Boolean converted to Integer, so an open port returns -1 and a closed one 0.
        open_uart232 = TOOL.SerialPort1.IsOpen

    End Function
    ''' <summary>
    ''' Lowers DTR and RTS before closing, undoing what open_uart232 raised.
    ''' </summary>
    Public Sub close_uart232()
        TOOL.SerialPort1.DtrEnable = False
        TOOL.SerialPort1.RtsEnable = False
        TOOL.start_time_bool = False
        TOOL.SerialPort1.Close()


    End Sub
    ''' <summary>
    ''' Collects a reply into bytes1 until "OK" is present without any "KO", or until the timeout in
    ''' seconds passes. A dimensione of -1 lets any byte end each poll; a positive value makes the
    ''' poll wait for that many buffered bytes. errore starts True, so every path that doesn't end
    ''' on OK reports failure.
    ''' </summary>
    Public Function receive_uart232(ByRef bytes1() As Byte, timeout As UInteger, Optional dimensione As Integer = -1) As RET_ETHERNET
        receive_uart232.errore = True
        Try
            ' Read in existing data, and see if the data is expected data

            start_time = Now()
            Dim OKpos As Integer
            Dim KOpos As Integer

            Do
                Dim byte_in_buffer As Integer = 0
                Dim byte_in_buffer_last As Integer = 0
                Do
                    stop_time = Now()
                    elapsed_time = stop_time.Subtract(start_time)
                    If elapsed_time.Seconds > timeout Then
                        Exit Do
                    End If
                    byte_in_buffer = TOOL.SerialPort1.BytesToRead()
                    If byte_in_buffer_last <> byte_in_buffer Then
                        System.Diagnostics.Debug.Print("BytesToRead " + Trim(CStr(byte_in_buffer)))
                    End If
                    byte_in_buffer_last = byte_in_buffer
                Loop Until byte_in_buffer > 0 And dimensione = -1 Or byte_in_buffer >= dimensione And dimensione > 0

                If byte_in_buffer > 0 Then
                    ' Each read goes after the bytes already received, so a reply that comes in
                    ' pieces stays whole. Read throws if bytes1 is shorter than the bytes received,
                    ' which ends up in the Catch below as an error.
                    TOOL.SerialPort1.Read(bytes1, receive_uart232.numbytereceived, byte_in_buffer)
                End If
                ' The running count is also the offset for the next read.
                receive_uart232.numbytereceived += byte_in_buffer

                ' The whole buffer, including earlier reads and unused zero space, is searched as
                ' ASCII; InStr gives a 1-based position, or 0 when absent.
                OKpos = InStr(System.Text.ASCIIEncoding.ASCII.GetString(bytes1), "OK")
                KOpos = InStr(System.Text.ASCIIEncoding.ASCII.GetString(bytes1), "KO")

                stop_time = Now()
                elapsed_time = stop_time.Subtract(start_time)
                If elapsed_time.Seconds > timeout Then
                    Exit Do
                End If
            Loop Until OKpos > 0 And KOpos = 0
            ' KO takes precedence when both markers are present.
            If KOpos > 0 Then
                receive_uart232.errore = True
                receive_uart232.message = "KO"
                receive_uart232.numbytereceived -= 2

            ElseIf OKpos > 0 Then
                ' Subtracting 2 removes the marker from the count, so a bare "OK" leaves 0 and
                ' FLASH_read's 258 bytes leave 256.
                receive_uart232.errore = False
                receive_uart232.message = "OK"
                receive_uart232.numbytereceived -= 2
            Else
                ' No marker came before the timeout.
                receive_uart232.message = "Timeout"
            End If

        Catch ex As Exception
            ' Any port exception resets the count to 0 and passes its text on as the message.
            receive_uart232.errore = True
            receive_uart232.message = ex.Message
            receive_uart232.numbytereceived = 0
        End Try

    End Function
    ''' <summary>
    ''' Sends the first size bytes of bytes1; numbytereceived is never set here and stays 0.
    ''' </summary>
    Public Function send_uart232(ByRef bytes1() As Byte, size As UInt16) As RET_ETHERNET
        Dim u As Integer = 0
        Dim k As Integer = 0

        Dim buf(1096) As Byte
        Dim BytesToRead As Integer = 0

        Try

            If versione_USBV2 = False Then
                TOOL.SerialPort1.Write(bytes1, 0, size)
                send_uart232.errore = False
                send_uart232.message = ""
            Else
                ' Version 2 sends 64-byte chunks, and after each one waits up to 800 ms for bytes
                ' from the board, then reads k bytes back to pace the transfer. A 4160-byte
                ' FLASH_Write frame becomes 65 chunks of 64; a 70-byte frame becomes 64 then 6.
                For u = 0 To size - 1 Step 64
                    k = IIf(size - u > 64, 64, size - u)
                    TOOL.SerialPort1.Write(bytes1, u, k)
                    BytesToRead = 0
                    start_time = Now()
                    ' BytesToRead only grows, so the wait ends at the first nonzero count or at
                    ' the 800 ms limit, whichever comes first.
                    Do While BytesToRead = 0 And Now().Subtract(start_time).TotalMilliseconds < TIMEOUT_232
                        BytesToRead += TOOL.SerialPort1.BytesToRead()
                    Loop
                    ' The bytes read back here are discarded; only the pacing matters. If none
                    ' came, Read throws TimeoutException after ReadTimeout, an error below.
                    TOOL.SerialPort1.Read(buf, 0, k)
                Next
                send_uart232.errore = False
                send_uart232.message = ""
            End If
        Catch ex As Exception
            send_uart232.errore = True
            send_uart232.message = ex.Message
        End Try
    End Function
#End Region
End Module
