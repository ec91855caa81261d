' Drives a device's flash memory over a serial port from a Windows form: it finds the device, then
' erases and writes the firmware region, a logo region and fixed test areas in 4096-byte pages.
' Connect probes the serial ports with open_uart232 and CPU_info and keeps the matching port's
' name in lblporta; the flash and CPU handlers reopen that port by name, issue Comandi_UART
' commands and close it again. Timer1_Tick turns lblporta and SerialPort1 into button states, so
' an empty lblporta means not connected. The firmware and image transfers call
' Application.DoEvents on each step so a Disconnect click can set disconnettiServizio, which they
' poll before jumping to a cleanup that closes the port and records elapsed_time.
Imports System.Drawing.Imaging
Imports OnBoard.Comandi_UART

Public Class TOOL
    ''' <summary>
    ''' Read by every progress label and by the elapsed_time calculation at the end of each
    ''' transfer; Ricevi_Click is the only method in this class that assigns it.
    ''' </summary>
    Public start_time As Date
    Public start_time_bool As Boolean = False
    Public stop_time As Date
    Public elapsed_time As TimeSpan

    ''' <summary>
    ''' Set True by chiudi_connessione and back to False by Connect for each port it opens; the
    ''' erase and write loops read it to stop early.
    ''' </summary>
    Public disconnettiServizio As Boolean
    ''' <summary>
    ''' The 4K step is both the write page size and the address stride between pages; the 64K step
    ''' is the stride between erased sectors.
    ''' </summary>
    Const FLASH_STEP_SETTORE4K As Integer = 4096
    Const FLASH_STEP_SETTORE64K As Integer = 65536

    Const CONFIGURAZIONE_ADRESS_START As Integer = 0
    Const RFVBAT_REG_ADRESS_START As Integer = 4096
    ''' <summary>
    ''' The firmware region starts at 6029312 and runs for 2359296 bytes, ending at 8388608; that is
    ''' 36 sectors of 64K or 576 pages of 4K, which gives num_sector = 36 and the 576-page limit in
    ''' upgrade_firmware.
    ''' </summary>
    Const FIRMWARE_ADRESS_START As Integer = 6029312
    Const FIRMWARE_SIZE As Integer = 2359296

    ''' <summary>
    ''' The logo region is 393216 bytes, which equals 6 × 65536, so erasing six 64K sectors from
    ''' 2949120 clears it up to 3342336.
    ''' </summary>
    Const IMMAGINI_LOGO_ADRESS_START As Integer = 2949120
    Const IMMAGINI_LOGO_SIZE As Integer = 393216
    Const IMMAGINI_LOGO_NUMSECTOR64 As Integer = 6

    ''' <summary>
    ''' Retry counter shared by all three write loops; each loop resets it to 5 per page, and the
    ''' status labels show 5 - num_volte.
    ''' </summary>
    Dim num_volte As Integer = 5
    ''' <summary>
    ''' Sets both the current cursor and the application-wide wait cursor. Each long operation calls
    ''' it with True before its work and with False at the end.
    ''' </summary>
    Public Sub mouse_clessidra(stato As Boolean)
        If stato Then
            Cursor.Current = Cursors.WaitCursor
            Application.UseWaitCursor = True
        Else
            Cursor.Current = Cursors.Default
            Application.UseWaitCursor = False
        End If
    End Sub
    ''' <summary>
    ''' The red, empty lblporta is the disconnected state, which Timer1_Tick turns into disabled
    ''' upgrade buttons; the "Noname" paths fail FileExists until a file is chosen.
    ''' </summary>
    Private Sub TOOL_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = "ONBOARD - " & String.Format("Versione {0}", My.Application.Info.Version.ToString())
        lblporta.Text = ""
        Label1.Text = "Noname"
        Label2.Text = "Noname"
        lblporta.BackColor = Color.Red

    End Sub

    Public Sub chiudi_connessione()
        ' The device is told to close only when no port is open and Connect is disabled, which
        ' follows a successful Connect; the saved port is reopened just to send CPU_closed.
        If SerialPort1.IsOpen = False And ButtonConnetti.Enabled = False Then
            open_uart232(lblporta.Text)
            Comandi_UART.CPU_closed()
            close_uart232()
        End If
        StatusComando.Text = ""
        ' Clearing lblporta makes the next Timer1 tick show the disconnected state, and setting
        ' disconnettiServizio stops a running transfer at its next check.
        lblporta.Text = ""
        disconnettiServizio = True
        StatusComando.BackColor = Color.Transparent
        ToolStripProgressBar1.Value = 0
    End Sub

    Private Sub Disconnect(sender As Object, e As EventArgs) Handles ButtonDisconnetti.Click
        chiudi_connessione()
    End Sub

    Private Sub Connect(sender As Object, e As EventArgs) Handles ButtonConnetti.Click
        Dim Ret_Module As RET_ETHERNET
        Dim trovatoonboard As Boolean = False
        mouse_clessidra(True)
        Try
            ' Each port is opened and asked for CPU_info; only a reply containing "DevUnit42"
            ' marks it as the device. The scan does not stop on a match, so if two ports reply,
            ' the name of the later one is left in lblporta.
            For Each sp As String In My.Computer.Ports.SerialPortNames
                If open_uart232(sp) = -1 Then
                    Ret_Module = Comandi_UART.CPU_info()
                    If InStr(Ret_Module.message, "DevUnit42") Then
                        lblporta.Text = sp
                        ' versione_USBV2 is held outside this class; its value follows the last
                        ' matching reply.
                        If InStr(Ret_Module.message, "USBV2") Then
                            versione_USBV2 = True
                        Else
                            versione_USBV2 = False
                        End If
                        trovatoonboard = True
                        StatusComando.Text = "Login"
                    End If
                    ' The port is closed after every probe, whether or not it matched; later
                    ' handlers reopen it by the name kept in lblporta.
                    close_uart232()
                    StatusComando.BackColor = Color.Transparent
                    ' Cleared here so a Disconnect from an earlier session does not abort the next
                    ' transfer at its first check.
                    disconnettiServizio = False
                End If
            Next
        Catch ex As Exception
            ' Any exception ends the scan of the remaining ports, and closes the port it was
            ' probing. If no device had been found yet, a second failure message follows.
            close_uart232()
            MsgBox("Communication Failure")
        End Try

        If Not trovatoonboard Then
            MsgBox("Communication Failure")
        End If
        mouse_clessidra(False)
    End Sub
    Private Sub Esci_Click(sender As Object, e As EventArgs) Handles Esci.Click
        chiudi_connessione()
        ' Lets pending window messages run before End stops the process.
        Application.DoEvents()
        End
    End Sub
    Private Sub carica_file(sender As Object, e As EventArgs) Handles Button_ScegliFile.Click
        Dim dialog As New OpenFileDialog
        dialog.Filter = "File Upgrade (*.bin)|*.bin"
        If dialog.ShowDialog() = DialogResult.OK Then
            Dim file = My.Computer.FileSystem.GetFileInfo(dialog.FileName)
            ' Label1 holds the full path that upgrade_firmware and TEST read; cancelling clears
            ' it, so both then fail their FileExists check and show a message.
            Label1.Text = file.FullName
            ToolTip1.SetToolTip(Label1, file.DirectoryName)
        Else
            Label1.Text = ""
            ToolTip1.SetToolTip(Label1, "")
        End If
    End Sub
    Private Sub upgrade_firmware(sender As Object, e As EventArgs) Handles ButtonUpgradeFirmware.Click
        Dim i As Integer, conta_pagine As Integer
        Dim ret_eth As RET_ETHERNET
        Dim left_file As Integer = 0, num_blocchi As Integer = 0
        ' Each FLASH_Write call here sends exactly 4096 bytes, so one page is assembled in this
        ' buffer per write.
        Dim buffer(4095) As Byte
        Dim num_sector As Integer = 0
        Dim exist As Boolean = My.Computer.FileSystem.FileExists(Label1.Text)
        If exist Then

            Dim buffer_file As Byte() = My.Computer.FileSystem.ReadAllBytes(Me.Label1.Text)
            left_file = buffer_file.Length
            ' The write loop below walks left_file \ 4096 + 1 pages, at most the 576 of
            ' FIRMWARE_SIZE; num_blocchi is the index of the last.
            num_blocchi = Math.Min(left_file \ FLASH_STEP_SETTORE4K, FIRMWARE_SIZE \ FLASH_STEP_SETTORE4K - 1)
            ' -------------------------------------------------------
            ' num_sector = 36 sector64
            ' -------------------------------------------------------
            num_sector = 36
            ' A 1,000,000-byte file gives 1,000,000 \ 4096 = 244, so the maximum is 36 + 244 = 280,
            ' reached by the last of its 245 pages.
            ToolStripProgressBar1.Maximum = num_sector + num_blocchi
            open_uart232(lblporta.Text)
            mouse_clessidra(True)
            ' ERASE_FLASH
            StatusComando.Text = "Erase Flash"
            StatusComando.BackColor = Color.Yellow
            ' All 36 sectors of the firmware region are erased whatever the file size; i = 35
            ' gives 6029312 + 35 × 65536 = 8323072, the last sector.
            For i = 0 To num_sector - 1

                ' DoEvents lets a Disconnect click run in the middle of the transfer. That click
                ' sets disconnettiServizio, which each step checks before jumping to
                ' Fine_Trasferimento.
                Application.DoEvents()
                ToolStripProgressBar1.Value = i
                ' Elapsed time is measured from start_time, which open_uart232 sets.
                ToolStripStatusLabel4.Text = Format(Date.Now.Subtract(start_time).ToString, "Long Time")
                ' The Double quotient is rounded to Integer; for i = 35 it is 3500 / 36 = 97.2,
                ' shown as 97, so the erase phase never displays 100%.
                Dim num_percento As Integer = (i * 100) / num_sector
                ToolStripStatusLabel2.Text = Trim(i) & "/" & Trim(num_percento) & "%"
                Dim address As Integer = FIRMWARE_ADRESS_START + (i * FLASH_STEP_SETTORE64K)
                ret_eth = FLASH_Erase_64K(address)
                If ret_eth.errore Then
                    StatusComando.BackColor = Color.Red
                    MsgBox(ret_eth.message)
                    GoTo Fine_Trasferimento
                Else
                    If disconnettiServizio Then
                        GoTo Fine_Trasferimento
                    End If
                End If
            Next

            StatusComando.Text = "Write Flash"
            StatusComando.BackColor = Color.Yellow
            conta_pagine = 0
            ' Pages go to consecutive 4K addresses from FIRMWARE_ADRESS_START, counted by
            ' conta_pagine while i walks the byte offset in the file.
            For i = 0 To buffer_file.Length Step 4096

                Application.DoEvents()
                ToolStripProgressBar1.Value = num_sector + conta_pagine
                ToolStripStatusLabel4.Text = Format(Date.Now.Subtract(start_time).ToString, "Long Time")
                Dim num_percento As Integer = (i * 100) / (buffer_file.Length)
                ToolStripStatusLabel2.Text = Trim(4096 * conta_pagine) & "/" & Trim(num_percento) & "% E" & Trim(5 - num_volte)
                Dim address As Integer = FIRMWARE_ADRESS_START + (conta_pagine * FLASH_STEP_SETTORE4K)
                ' Cleared before each copy so a short last page is zero-padded: for a 5000-byte
                ' file the second page gets 904 file bytes followed by 3192 zeros.
                System.Array.Clear(buffer, 0, buffer.Length)
                If (buffer_file.Length - i) < 4096 Then
                    System.Array.Copy(buffer_file, i, buffer, 0, buffer_file.Length - i)
                Else
                    System.Array.Copy(buffer_file, i, buffer, 0, 4096)
                End If
                ' num_volte is a class field shared by every write loop. It is reset here so each
                ' page gets up to 5 attempts, the last of which reports its error. The "E" figure
                ' on the status label is built before this reset, so it shows the failed attempts
                ' of the previous page.
                num_volte = 5
                ' A nonzero num_volte counts as True. Failed attempts one to four each decrement
                ' it; a failure with num_volte = 1, the fifth, shows the message and jumps to
                ' cleanup; a success leaves the Do and the page is counted.
                Do While (num_volte)

                    ret_eth = FLASH_Write(address, buffer, 4096)
                    If ret_eth.errore And num_volte > 1 Then
                        num_volte -= 1
                    ElseIf ret_eth.errore And num_volte = 1 Then
                        StatusComando.BackColor = Color.Red
                        MsgBox(ret_eth.message)
                        GoTo Fine_Trasferimento
                    ElseIf (ret_eth.errore = False) Then
                        Exit Do
                    End If
                    If disconnettiServizio Then
                        GoTo Fine_Trasferimento
                    End If

                Loop
                conta_pagine = conta_pagine + 1
                ' Writing stops at the end of the erased area, after 576 pages (FIRMWARE_SIZE),
                ' and file bytes past that offset are not sent.
                If conta_pagine = FIRMWARE_SIZE \ FLASH_STEP_SETTORE4K Then
                    Exit For
                End If

            Next

            ' This step is reached only when neither loop jumped to Fine_Trasferimento. The 4K
            ' sector at 0 + 4096 = 4096 is erased before the marker is written into it.
            StatusComando.Text = "Set Upgrade"
            StatusComando.BackColor = Color.Yellow
            ' SET UPGRADE
            ret_eth = FLASH_Erase_4K(CONFIGURAZIONE_ADRESS_START + RFVBAT_REG_ADRESS_START)
            ' If this erase fails, the message is shown and the Else is skipped, so control falls
            ' through to Fine_Trasferimento without writing the marker or rebooting.
            If ret_eth.errore Then
                StatusComando.BackColor = Color.Red
                MsgBox(ret_eth.message)
            Else
                If disconnettiServizio Then
                    GoTo Fine_Trasferimento
                End If
                ' Only the first four bytes of the page are set; the other 4092 stay zero from the
                ' Clear.
                System.Array.Clear(buffer, 0, 4096)
                buffer(3) = &HAF
                buffer(2) = &H48
                buffer(1) = &HC3
                buffer(0) = &HB4
                ret_eth = FLASH_Write(CONFIGURAZIONE_ADRESS_START + RFVBAT_REG_ADRESS_START, buffer, 4096)
                If ret_eth.errore Then
                    StatusComando.BackColor = Color.Red
                    MsgBox(ret_eth.message)
                    GoTo Fine_Trasferimento
                End If
                StatusComando.Text = "Reboot"
                StatusComando.BackColor = Color.Green

                ' The reply of CPU_reboot is kept in ret_eth but not examined. Disconnect then
                ' runs chiudi_connessione, which clears lblporta and sets disconnettiServizio, so
                ' the form shows the disconnected state afterwards.
                ret_eth = CPU_reboot()
                Disconnect(sender, e)
            End If
' Every path past the file check ends here, whether it succeeded, failed or was aborted, so the
' bar is set full and the port closed in each case.
Fine_Trasferimento:

            Application.DoEvents()
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Maximum

            close_uart232()
            StatusComando.Text = "End"
            stop_time = Date.Now
            elapsed_time = stop_time.Subtract(start_time)
        Else
            MsgBox("File does not exist!!")
        End If
        mouse_clessidra(False)
    End Sub


    Private Sub Load_image_Click(sender As Object, e As EventArgs) Handles Load_image.Click
        Dim dialog As New OpenFileDialog ' Dichiara una nuova istanza
        dialog.Filter = "File Upgrade (*.jpg)|*.jpg"      ' Scelgo solo le immagini
        If dialog.ShowDialog() = DialogResult.OK Then
            Dim file = My.Computer.FileSystem.GetFileInfo(dialog.FileName)
            Label2.Text = file.FullName
            ToolTip1.SetToolTip(Label2, file.DirectoryName)
        Else
            Label2.Text = ""
            ToolTip1.SetToolTip(Label2, "")
        End If
    End Sub

    Private Sub Download_Image_Click(sender As Object, e As EventArgs) Handles Download_Image.Click
        Dim i As Integer, conta_pagine As Integer
        Dim ret_eth As RET_ETHERNET
        Dim left_file As Integer = 0, num_blocchi As Integer = 0
        Dim buffer(4095) As Byte
        Dim num_sector As Integer = 0
        Dim file As String = Me.Label2.Text
        Dim exist As Boolean = My.Computer.FileSystem.FileExists(file)
        If exist Then
            ' PROVO A VARIARE GRANDEZZA IMMAGINE
            Dim myImage As Image = Image.FromFile(file)
            file = "test.jpg"
            myImage.Save(file, ImageFormat.Jpeg)

            ' Images wider than 480 or taller than 272 pixels are refused with the same message as
            ' a missing file.
            If exist And (myImage.Width <= 480) And (myImage.Height <= 272) Then
                myImage.Dispose()
                Dim buffer_file As Byte() = My.Computer.FileSystem.ReadAllBytes(file)
                Dim buffer_file_length As Byte() = New Byte(buffer_file.Length + 4 - 1) {}
                ' The file length is stored as four bytes, low byte first, ahead of the data. A
                ' 10000-byte file is &H2710, so the first four bytes are 16, 39, 0, 0 and the
                ' array is 10004 bytes long.
                Dim myUInt32 As UInt32 = buffer_file.Length
                buffer_file_length(0) = (myUInt32 And &HFF)
                buffer_file_length(1) = (myUInt32 >> 8 And &HFF)
                buffer_file_length(2) = (myUInt32 >> 16 And &HFF)
                buffer_file_length(3) = (myUInt32 >> 24 And &HFF)


                ' SPOSTO INSERENDO 4 BYTE ALL'INIZIO PER DIRE LUNGHEZZA DATI
                System.Array.Copy(buffer_file, 0, buffer_file_length, 4, buffer_file.Length)
                left_file = buffer_file_length.Length

                ' non devono esserci problemi

                num_blocchi = (left_file / 4096)
                num_sector = IMMAGINI_LOGO_NUMSECTOR64
                ToolStripProgressBar1.Maximum = num_sector + num_blocchi
                open_uart232(lblporta.Text)
                mouse_clessidra(True)
                ' ERASE_FLASH
                StatusComando.Text = "Erase Flash"
                StatusComando.BackColor = Color.Yellow
                ' Six 64K erases cover the whole 393216-byte logo region, from 2949120 up to
                ' 3342336, before any page is written.
                For i = 0 To num_sector - 1

                    Application.DoEvents()
                    ToolStripProgressBar1.Value = i
                    ToolStripStatusLabel4.Text = Format(Date.Now.Subtract(start_time).ToString, "Long Time")
                    Dim num_percento As Integer = (i * 100) / num_sector
                    ToolStripStatusLabel2.Text = Trim(i) & "/" & Trim(num_percento) & "%"
                    Dim address As Integer = IMMAGINI_LOGO_ADRESS_START + (i * FLASH_STEP_SETTORE64K)
                    ret_eth = FLASH_Erase_64K(address)
                    If ret_eth.errore Then
                        StatusComando.BackColor = Color.Red
                        MsgBox(ret_eth.message)
                        GoTo Fine_Trasferimento

                    Else
                        If disconnettiServizio Then
                            GoTo Fine_Trasferimento
                        End If
                    End If
                Next

                StatusComando.Text = "Write Flash"
                StatusComando.BackColor = Color.Yellow
                conta_pagine = 0
                For i = 0 To buffer_file_length.Length Step 4096

                    Application.DoEvents()
                    ToolStripProgressBar1.Value = num_sector + conta_pagine
                    ToolStripStatusLabel4.Text = Format(Date.Now.Subtract(start_time).ToString, "Long Time")
                    Dim num_percento As Integer = (i * 100) / (buffer_file_length.Length)
                    ToolStripStatusLabel2.Text = Trim(4096 * conta_pagine) & "/" & Trim(num_percento) & "% E" & Trim(5 - num_volte)
                    Dim address As Integer = IMMAGINI_LOGO_ADRESS_START + (conta_pagine * FLASH_STEP_SETTORE4K)
                    ' pulisco alla prima
                    System.Array.Clear(buffer, 0, buffer.Length)
                    If (buffer_file_length.Length - i) < 4096 Then  ' siamo alla seconda iterazione
                        System.Array.Copy(buffer_file_length, i, buffer, 0, buffer_file_length.Length - i)
                    Else
                        System.Array.Copy(buffer_file_length, i, buffer, 0, 4096)
                    End If
                    num_volte = 5
                    ' Same five-attempt retry as in upgrade_firmware, sharing the num_volte field.
                    Do While (num_volte)

                        ret_eth = FLASH_Write(address, buffer, 4096)
                        If ret_eth.errore And num_volte > 1 Then
                            num_volte -= 1
                        ElseIf ret_eth.errore And num_volte = 1 Then
                            StatusComando.BackColor = Color.Red

                            MsgBox(ret_eth.message)
                            GoTo Fine_Trasferimento
                        ElseIf (ret_eth.errore = False) Then
                            Exit Do
                        End If
                        If disconnettiServizio Then

                            GoTo Fine_Trasferimento
                        End If

                    Loop
                    conta_pagine = conta_pagine + 1
                    ' Writing stops after 256 pages, that is 256 × 4096 = 1,048,576 bytes, even if
                    ' the buffer is longer.
                    If conta_pagine = 256 Then
                        Exit For
                    End If

                Next
                conta_pagine = 0

                ' The temporary file is deleted here on the normal path and again at
                ' Fine_Trasferimento for the jump paths; the FileExists test keeps the second Kill
                ' from failing when the first has already run.
                If My.Computer.FileSystem.FileExists(file) Then ' si puo togliere perche sta prima
                    Kill(file)
                End If
Fine_Trasferimento:
                If My.Computer.FileSystem.FileExists(file) Then
                    Kill(file)
                End If
                Application.DoEvents()
                ToolStripProgressBar1.Value = ToolStripProgressBar1.Maximum

                close_uart232()
                StatusComando.Text = "End"
                stop_time = Date.Now
                elapsed_time = stop_time.Subtract(start_time)
            Else
                myImage.Dispose()
                MsgBox("File does not exist!!")
            End If
        End If
        mouse_clessidra(False)
    End Sub

    Private Sub Erase_Image_Click(sender As Object, e As EventArgs) Handles Erase_Image.Click
        Dim i As Integer

        Dim ret_eth As RET_ETHERNET
        Dim left_file As Integer = 0, num_blocchi As Integer = 0
        Dim buffer(4095) As Byte
        Dim num_sector As Integer = 0
        left_file = IMMAGINI_LOGO_SIZE

        num_blocchi = (left_file / 4096)
        num_sector = IMMAGINI_LOGO_NUMSECTOR64
        ToolStripProgressBar1.Maximum = num_sector

        open_uart232(lblporta.Text)
        mouse_clessidra(True)
        ' ERASE_FLASH
        StatusComando.Text = "Erase Flash"
        StatusComando.BackColor = Color.Yellow
        ' Unlike the transfer methods, an error or a Disconnect leaves this loop with Exit For,
        ' and the cleanup below still runs.
        For i = 0 To num_sector - 1

            Application.DoEvents()
            ToolStripProgressBar1.Value = i
            ToolStripStatusLabel4.Text = Format(Date.Now.Subtract(start_time).ToString, "Long Time")
            Dim num_percento As Integer = (i * 100) / num_sector
            ToolStripStatusLabel2.Text = Trim(i) & "/" & Trim(num_percento) & "%"
            Dim address As Integer = IMMAGINI_LOGO_ADRESS_START + (i * FLASH_STEP_SETTORE64K)
            ret_eth = FLASH_Erase_64K(address)
            If ret_eth.errore Then
                StatusComando.BackColor = Color.Red
                MsgBox(ret_eth.message)
                Exit For
            Else
                If disconnettiServizio Then
                    Exit For
                End If
            End If
        Next

        Application.DoEvents()
        ToolStripProgressBar1.Value = ToolStripProgressBar1.Maximum
        ' A full bar and "100%" are shown after the loop however it ended.
        ToolStripStatusLabel2.Text = "100%"
        close_uart232()
        StatusComando.Text = "End"
        stop_time = Date.Now
        elapsed_time = stop_time.Subtract(start_time)
        mouse_clessidra(False)
    End Sub
    Private Sub Invia_Click(sender As Object, e As EventArgs) Handles Invia.Click
        open_uart232(lblporta.Text)
        ' Erases one 4K sector at 6750208, which lies 720896 bytes, or 11 sectors of 64K, inside
        ' the firmware region; the reply is not examined.
        FLASH_Erase_4K(6750208)

        close_uart232()

    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim i As Integer
        Dim address As Integer
        open_uart232(lblporta.Text)
        Dim ret_eth As Comandi_UART.RET_ETHERNET
        ToolStripProgressBar1.Maximum = 25
        ' Twenty-five 64K sectors from 6750208 reach 6750208 + 25 × 65536 = 8388608, the end of
        ' the firmware region. An erase error is reported but does not stop the loop; only
        ' disconnettiServizio does.
        For i = 0 To 24
            ToolStripProgressBar1.Value = i
            address = 6750208 + (i * FLASH_STEP_SETTORE64K)
            ret_eth = FLASH_Erase_64K(address)

            If ret_eth.errore Then
                MsgBox(ret_eth.message)
            End If

            If disconnettiServizio Then
                Exit For
            End If

        Next
        close_uart232()
    End Sub

    Private Sub Ricevi_Click(sender As Object, e As EventArgs) Handles Ricevi.Click
        Dim i As Integer
        Dim numpagine As Integer
        Dim buffer(4095) As Byte
        Dim ret_eth As Comandi_UART.RET_ETHERNET
        numpagine = 255
        ' Fills the page with the repeating pattern 0, 1, ..., 255, sixteen times over its 4096
        ' bytes.
        For i = 0 To 4095
            buffer(i) = i Mod 256
        Next
        open_uart232(lblporta.Text)
        ' The elapsed time shown at the end is measured from here.
        start_time = Date.Now
        ToolStripProgressBar1.Maximum = numpagine
        ' Writes 255 pages from 6750208, 255 × 4096 = 1,044,480 bytes; as in Button1_Click, errors
        ' are shown and the loop goes on.
        For i = 0 To numpagine - 1
            ToolStripProgressBar1.Value = i
            Dim address As Integer = 6750208 + (i * FLASH_STEP_SETTORE4K)
            ret_eth = FLASH_Write(address, buffer, 4096)
            If ret_eth.errore Then
                MsgBox(ret_eth.message)
            End If

            If disconnettiServizio Then
                Exit For
            End If
        Next
        close_uart232()
        stop_time = Date.Now
        elapsed_time = stop_time.Subtract(start_time)
        MsgBox("Fine " + Trim(elapsed_time.ToString))
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Dim ret_eth As RET_ETHERNET
        open_uart232(lblporta.Text)

        ' Sends CPU_reboot over the saved port; the reply is not examined.
        ret_eth = CPU_reboot()
        close_uart232()
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim ret_eth As RET_ETHERNET
        open_uart232(lblporta.Text)

        ' Shows the raw CPU_info reply, the same text Connect searches for its device markers.
        ret_eth = CPU_info()
        MsgBox(ret_eth.message)
        close_uart232()
    End Sub
    'READ_ID
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Dim i As Integer
        Dim crc As UInt16
        Dim k As Byte
        Dim ret_eth As RET_ETHERNET
        k = 0
        i = 0
        open_uart232(lblporta.Text)
        Dim new_buffer(259) As Byte
        ' Reads 48 bytes from address 0 into a 260-byte buffer; ret_eth.numbytereceived sets how
        ' many bytes the check below compares.
        ret_eth = FLASH_read(CONFIGURAZIONE_ADRESS_START, new_buffer, 48)
        If ret_eth.errore <> True Then
            ' crc starts at 0, the default of an unassigned UInt16, and each of the first 255
            ' bytes is XORed with its own index before it goes into CRC16.
            For i = 0 To 254
                Dim cod As UInt16 = (i And 255)
                crc = CRC16(crc, new_buffer(i) Xor cod)
            Next
            ' Each received byte must equal its own index, giving the pattern 0, 1, 2 and so on;
            ' the first mismatch shows the read's message and skips to closing the port.
            For i = 0 To ret_eth.numbytereceived - 1
                If new_buffer(i) = i Then
                Else
                    StatusComando.BackColor = Color.Red
                    MsgBox(ret_eth.message)
                    GoTo ErroreRicezioneFile
                End If
            Next
        End If

        ' A failed read skipped the checks above and is reported here.
        If ret_eth.errore Then
            StatusComando.BackColor = Color.Red
            MsgBox(ret_eth.message)
        Else
            If disconnettiServizio Then
                GoTo ErroreRicezioneFile
            End If
        End If
ErroreRicezioneFile:
        close_uart232()

    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick

        ' A non-empty lblporta is taken as connected: Connect is disabled and file selection,
        ' upgrade and Disconnect are enabled; an empty one reverses all four.
        If lblporta.Text <> "" Then
            lblporta.BackColor = Color.Green
            ButtonConnetti.Enabled = False
            Button_ScegliFile.Enabled = True
            ButtonUpgradeFirmware.Enabled = True
            ButtonDisconnetti.Enabled = True
        Else
            lblporta.BackColor = Color.Red
            ButtonConnetti.Enabled = True
            Button_ScegliFile.Enabled = False
            ButtonUpgradeFirmware.Enabled = False
            ButtonDisconnetti.Enabled = False
        End If
        ' Buttons inside Panel1 are enabled only while SerialPort1 is closed and Connect is
        ' disabled, that is, while connected and the port is not open.
        For Each ctrl As Control In Panel1.Controls
            If TypeOf ctrl Is Button Then
                If SerialPort1.IsOpen = True Or ButtonConnetti.Enabled = True Then
                    ctrl.Enabled = False
                Else
                    ctrl.Enabled = True
                End If
            End If
        Next

    End Sub

    Private Sub Panel2_Paint(sender As Object, e As PaintEventArgs) Handles Panel2.Paint

    End Sub


    ''' <summary>
    ''' Repeats the logo transfer of Download_Image_Click with the file named in Label1, sent as it
    ''' is after the same four-byte length prefix, with no image decoding, size check or temporary
    ''' file.
    ''' </summary>
    Private Sub TEST(sender As Object, e As EventArgs) Handles Button5.Click
        Dim i As Integer, conta_pagine As Integer
        Dim ret_eth As RET_ETHERNET
        Dim left_file As Integer = 0, num_blocchi As Integer = 0
        Dim buffer(4095) As Byte
        Dim num_sector As Integer = 0
        Dim exist As Boolean = My.Computer.FileSystem.FileExists(Label1.Text)
        If exist Then

            Dim buffer_file As Byte() = My.Computer.FileSystem.ReadAllBytes(Me.Label1.Text)
            Dim buffer_file_length As Byte() = New Byte(buffer_file.Length + 4 - 1) {}
            Dim myUInt32 As UInt32 = buffer_file.Length
            buffer_file_length(0) = (myUInt32 And &HFF)
            buffer_file_length(1) = (myUInt32 >> 8 And &HFF)
            buffer_file_length(2) = (myUInt32 >> 16 And &HFF)
            buffer_file_length(3) = (myUInt32 >> 24 And &HFF)


            ' SPOSTO INSERENDO 4 BYTE ALL'INIZIO PER DIRE LUNGHEZZA DATI
            System.Array.Copy(buffer_file, 0, buffer_file_length, 4, buffer_file.Length)
            left_file = buffer_file_length.Length

            ' non devono esserci problemi

            num_blocchi = (left_file / 4096)
            num_sector = IMMAGINI_LOGO_NUMSECTOR64
            ToolStripProgressBar1.Maximum = num_sector + num_blocchi
            open_uart232(lblporta.Text)
            mouse_clessidra(True)
            ' ERASE_FLASH
            StatusComando.Text = "Erase Flash"
            StatusComando.BackColor = Color.Yellow
            For i = 0 To num_sector - 1

                Application.DoEvents()
                ToolStripProgressBar1.Value = i
                ToolStripStatusLabel4.Text = Format(Date.Now.Subtract(start_time).ToString, "Long Time")
                Dim num_percento As Integer = (i * 100) / num_sector
                ToolStripStatusLabel2.Text = Trim(i) & "/" & Trim(num_percento) & "%"
                Dim address As Integer = IMMAGINI_LOGO_ADRESS_START + (i * FLASH_STEP_SETTORE64K)
                ret_eth = FLASH_Erase_64K(address)
                If ret_eth.errore Then
                    StatusComando.BackColor = Color.Red
                    MsgBox(ret_eth.message)
                    GoTo Fine_Trasferimento

                Else
                    If disconnettiServizio Then
                        GoTo Fine_Trasferimento
                    End If
                End If
            Next

            StatusComando.Text = "Write Flash"
            StatusComando.BackColor = Color.Yellow
            conta_pagine = 0
            For i = 0 To buffer_file_length.Length Step 4096

                Application.DoEvents()
                ToolStripProgressBar1.Value = num_sector + conta_pagine
                ToolStripStatusLabel4.Text = Format(Date.Now.Subtract(start_time).ToString, "Long Time")
                Dim num_percento As Integer = (i * 100) / (buffer_file_length.Length)
                ToolStripStatusLabel2.Text = Trim(4096 * conta_pagine) & "/" & Trim(num_percento) & "% E" & Trim(5 - num_volte)
                Dim address As Integer = IMMAGINI_LOGO_ADRESS_START + (conta_pagine * FLASH_STEP_SETTORE4K)
                If (buffer_file_length.Length - i) < 4096 Then  ' siamo alla seconda iterazione
                    System.Array.Copy(buffer_file_length, i, buffer, 0, buffer_file_length.Length - i)
                Else
                    System.Array.Copy(buffer_file_length, i, buffer, 0, 4096)
                End If
                num_volte = 5
                Do While (num_volte)

                    ret_eth = FLASH_Write(address, buffer, 4096)
                    If ret_eth.errore And num_volte > 1 Then
                        num_volte -= 1
                    ElseIf ret_eth.errore And num_volte = 1 Then
                        StatusComando.BackColor = Color.Red
                        MsgBox(ret_eth.message)
                        GoTo Fine_Trasferimento
                    ElseIf (ret_eth.errore = False) Then
                        Exit Do
                    End If
                    If disconnettiServizio Then
                        GoTo Fine_Trasferimento
                    End If
                Loop
                conta_pagine = conta_pagine + 1
                ' Same 256-page limit as the image download.
                If conta_pagine = 256 Then
                    Exit For
                End If

            Next

' As in the other transfers, every path after the file check reaches this cleanup.
Fine_Trasferimento:

            Application.DoEvents()
            ToolStripProgressBar1.Value = ToolStripProgressBar1.Maximum

            close_uart232()
            StatusComando.Text = "End"
            stop_time = Date.Now
            elapsed_time = stop_time.Subtract(start_time)
        Else
            MsgBox("File does not exist!!")
        End If
        mouse_clessidra(False)
    End Sub
End Class
