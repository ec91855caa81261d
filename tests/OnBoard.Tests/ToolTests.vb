<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One test a job of the TOOL form, run as the program joins itself, against the DevUnit42 stand-in.
Public Class ToolTests
    ''' <summary>
    ''' Flash addresses the tests check; they match the hex addresses the board prints, so F_WRITE
    ''' 5C0000 is a firmware page and F_WRITE 1000 is the marker write.
    ''' </summary>
    Const FIRMWARE_ADDRESS As Integer = &H5C0000
    Const MARKER_ADDRESS As Integer = &H1000
    Const IMAGE_ADDRESS As Integer = &H2D0000
    Const SERVICE_ADDRESS As Integer = &H670000
    ''' <summary>
    ''' 576 pages of 4096 bytes make &amp;H240000 bytes, so the firmware area runs from &amp;H5C0000
    ''' to &amp;H800000, the end of the board's 8 MiB flash.
    ''' </summary>
    Const FIRMWARE_PAGES As Integer = 36 * 16
    Const PAGE As Integer = 4096

    Private Shared Function RandomBytes(length As Integer) As Byte()
        Dim data(length - 1) As Byte
        ' Seeding with the length makes the bytes depend only on the length, so a failing test
        ' sees the same data on every run.
        Dim random As New Random(length)
        random.NextBytes(data)
        Return data
    End Function

    ''' <summary>
    ''' The file gets a new GUID name in the temp folder, so tests never share a firmware file.
    ''' </summary>
    Private Shared Function NewFile(data As Byte()) As String
        Dim file = NewTempPath(".bin")
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    ''' <summary>
    ''' A blank bitmap saved as JPEG; only its size and format matter to the image jobs.
    ''' </summary>
    Private Shared Function NewPicture(width As Integer, height As Integer) As String
        Dim file = NewTempPath(".jpg")
        Using picture As New Bitmap(width, height)
            picture.Save(file, Imaging.ImageFormat.Jpeg)
        End Using
        Return file
    End Function

    <Fact>
    Sub Start_ShowsVersionTitleNonameFilesAndRedPort()
        ' No board runs here, so this checks the form's state as shown, before any Connect.
        Run(Sub(tool)
                Pump(300)
                Assert.Equal("ONBOARD - Versione 1.0.0.0", tool.Text)
                Assert.Equal("Noname", tool.Label1.Text)
                Assert.Equal("Noname", tool.Label2.Text)
                Assert.Equal("", tool.lblporta.Text)
                Assert.Equal(Color.Red, tool.lblporta.BackColor)
                Assert.True(tool.ButtonConnetti.Enabled)
                Assert.False(tool.ButtonUpgradeFirmware.Enabled)
            End Sub)
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Sub Connetti_KeepsTheBoardPortPastTheDeadConsole(usbv2 As Boolean)
        Using board As New Board(usbv2)
            Run(Sub(tool)
                    Connect(tool)
                    Assert.Equal("/dev/ttyUSB0", tool.lblporta.Text)
                    Assert.Equal(Color.Green, tool.lblporta.BackColor)
                    Assert.Equal("Login", tool.StatusComando.Text)
                    ' Run sets versione_USBV2 to False first, so a True here can only come from
                    ' Connect finding the board's USBV2 answer.
                    Assert.Equal(usbv2, Comandi_UART.versione_USBV2)
                    Assert.True(tool.ButtonUpgradeFirmware.Enabled)
                End Sub)
        End Using
    End Sub

    <Fact>
    Sub Connetti_AnswerInTwoPieces_StillFindsTheBoard()
        ' The board sends its F_INFO answer "DevUnit42 OK" as "DevUni" and then, 50 ms later, "t42
        ' OK" (12 characters split at 12 \ 2 = 6).
        Using board As New Board(faults:="--split F_INFO")
            Run(Sub(tool)
                    Connect(tool)
                    Assert.Equal("/dev/ttyUSB0", tool.lblporta.Text)
                End Sub)
        End Using
    End Sub

    <Fact>
    Sub Connetti_WithoutBoard_KeepsNoPortAndReportsFailure()
        ' With no board process the /dev/ttyUSB0 link is absent, since each board removes it when
        ' its standard input closes.
        Dim messages = Run(Sub(tool)
                               Connect(tool)
                               Assert.Equal("", tool.lblporta.Text)
                           End Sub)
        Assert.Equal({"Communication Failure"}, messages)
    End Sub

    <Fact>
    Sub Disconnetti_SendsClosedAndClearsThePort()
        Using board As New Board()
            Run(Sub(tool)
                    Connect(tool)
                    tool.ButtonDisconnetti.PerformClick()
                    Pump(300)
                    Assert.Equal("", tool.lblporta.Text)
                    Assert.False(tool.ButtonDisconnetti.Enabled)
                End Sub)
            ' Board output arrives asynchronously, so the test waits for the line after Run has
            ' ended rather than reading Received once.
            Assert.True(board.WaitFor(Function(line) line = "F_CLOSED"))
        End Using
    End Sub

    <Fact>
    Sub FilePickers_Cancel_EmptiesTheirLabels()
        Using board As New Board()
            Dim dialogs = Run(Sub(tool)
                                  Connect(tool)
                                  tool.Button_ScegliFile.PerformClick()
                                  tool.Load_image.PerformClick()
                                  Assert.Equal("", tool.Label1.Text)
                                  Assert.Equal("", tool.Label2.Text)
                              End Sub)
            ' Each picker opens one file dialog; the Run timer closes both, and a closed dialog
            ' answers Cancel.
            Assert.Equal(2, dialogs.Count)
        End Using
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Sub UpgradeFirmware_WritesZeroFilledPagesThenMarkerAndReboots(usbv2 As Boolean)
        ' 10000 bytes fill two pages and 1808 bytes of a third, so three pages are sent and the
        ' rest of the third must be zeros.
        Dim firmware = RandomBytes(10000)
        Using board As New Board(usbv2)
            Run(Sub(tool)
                    Connect(tool)
                    tool.Label1.Text = NewFile(firmware)
                    tool.ButtonUpgradeFirmware.PerformClick()
                    Assert.Equal("", tool.lblporta.Text)
                End Sub)
            Dim written = board.Flash(FIRMWARE_ADDRESS, 3 * PAGE + 1)
            Assert.Equal(firmware, written.Take(firmware.Length))
            Assert.True(written.Skip(firmware.Length).Take(3 * PAGE - firmware.Length).All(Function(b) b = 0))
            ' The byte after the third page keeps the 0xFF fill the board was started with,
            ' showing that no fourth page was written.
            Assert.Equal(&HFF, written(3 * PAGE))
            Assert.Equal(New Byte() {&HB4, &HC3, &H48, &HAF, 0}, board.Flash(MARKER_ADDRESS, 5))
            Assert.Contains("F_REBOOT -> OK", board.Received())
        End Using
    End Sub

    <Fact>
    Sub UpgradeFirmware_WritesPast256PagesAndStopsAtTheAreaEnd()
        ' One page more than the area holds: 577 pages.
        Dim firmware = RandomBytes((FIRMWARE_PAGES + 1) * PAGE)
        Using board As New Board()
            Run(Sub(tool)
                    Connect(tool)
                    tool.Label1.Text = NewFile(firmware)
                    tool.ButtonUpgradeFirmware.PerformClick()
                End Sub)
            Assert.Equal(firmware.Take(FIRMWARE_PAGES * PAGE), board.Flash(FIRMWARE_ADDRESS, FIRMWARE_PAGES * PAGE))
            ' 577 F_WRITE lines are the 576 area pages plus the marker write at 1000, so the 577th
            ' file page is never sent.
            Assert.Equal(FIRMWARE_PAGES + 1, board.Received().Count(Function(line) line.StartsWith("F_WRITE")))
        End Using
    End Sub

    <Fact>
    Sub UpgradeFirmware_UnansweredMarker_ReportsItAndDoesNotReboot()
        ' The marker write goes unanswered while every firmware page is answered, so only the
        ' marker step can fail.
        Using board As New Board(faults:="--silent ""F_WRITE 1000""")
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   tool.Label1.Text = NewFile(RandomBytes(100))
                                   tool.ButtonUpgradeFirmware.PerformClick()
                               End Sub)
            Assert.Equal({"Timeout"}, messages)
            Assert.DoesNotContain("F_REBOOT -> OK", board.Received())
        End Using
    End Sub

    ' Upgrade Firmware, Write Image and TEST give a page five tries, then stop with the error.
    <Theory>
    <InlineData("ButtonUpgradeFirmware", "F_WRITE 5C0000")>
    <InlineData("Download_Image", "F_WRITE 2D0000")>
    <InlineData("Button5", "F_WRITE 2D0000")>
    Sub WriteJobs_PageUnansweredFiveTimes_StopWithTheError(button As String, page As String)
        ' Every F_WRITE whose request starts with this page's address goes unanswered, so each
        ' retry is printed and counted.
        Using board As New Board(faults:="--silent """ & page & """")
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   tool.Label1.Text = NewFile(RandomBytes(100))
                                   ' Both labels are set, so whichever source the pressed button
                                   ' uses is present: Download_Image writes the picture and
                                   ' Button5 the Label1 file, each at 2D0000.
                                   tool.Label2.Text = NewPicture(48, 27)
                                   ' Panel1.Controls finds the button by its name; Press shows it
                                   ' first, since some of these are hidden service buttons.
                                   Press(tool.Panel1.Controls(button))
                               End Sub)
            Assert.Equal({"Timeout"}, messages)
            Assert.Equal(5, board.Received().Count(Function(line) line.StartsWith("F_WRITE")))
        End Using
    End Sub

    <Fact>
    Sub UpgradeFirmware_MissingFile_ReportsItAndSendsNothing()
        Using board As New Board()
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   ' A new GUID path that is never created.
                                   tool.Label1.Text = NewTempPath(".bin")
                                   tool.ButtonUpgradeFirmware.PerformClick()
                               End Sub)
            Assert.Equal({"File does not exist!!"}, messages)
            ' Only the F_INFO from Connect reaches the board, so no write starts.
            Assert.Equal({"F_INFO -> DevUnit42 OK"}, board.Received())
        End Using
    End Sub

    <Fact>
    Sub WriteImage_WritesLengthThenJpeg()
        Using board As New Board()
            Run(Sub(tool)
                    Connect(tool)
                    tool.Label2.Text = NewPicture(48, 27)
                    tool.Download_Image.PerformClick()
                End Sub)
            ' The first four bytes at the image address hold the JPEG length, read back with
            ' BitConverter in the host's byte order.
            Dim length = BitConverter.ToInt32(board.Flash(IMAGE_ADDRESS, 4), 0)
            Using picture = Image.FromStream(New MemoryStream(board.Flash(IMAGE_ADDRESS + 4, length)))
                Assert.Equal(Imaging.ImageFormat.Jpeg.Guid, picture.RawFormat.Guid)
                Assert.Equal(New Size(48, 27), picture.Size)
            End Using
            ' test.jpg in the working folder must not be left behind by a successful write.
            Assert.False(File.Exists("test.jpg"))
        End Using
    End Sub

    <Fact>
    Sub WriteImage_LargerThan480x272_ReportsItAndWritesNothing()
        Using board As New Board()
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   ' 481 is one pixel wider than the 480x272 limit.
                                   tool.Label2.Text = NewPicture(481, 272)
                                   tool.Download_Image.PerformClick()
                               End Sub)
            ' Deleted before the asserts, so a failure here cannot leave test.jpg for the check in
            ' WriteImage_WritesLengthThenJpeg.
            File.Delete("test.jpg")
            Assert.Equal({"File does not exist!!"}, messages)
            Assert.Equal({"F_INFO -> DevUnit42 OK"}, board.Received())
        End Using
    End Sub

    ' Erase Image, and the hidden Erase 4K and Erase 64K.
    <Theory>
    <InlineData("Erase_Image", IMAGE_ADDRESS, 6 * 65536)>
    <InlineData("Invia", SERVICE_ADDRESS, PAGE)>
    <InlineData("Button1", SERVICE_ADDRESS, 25 * 65536)>
    Sub EraseButtons_BlankTheirRangeOnly(button As String, address As Integer, size As Integer)
        ' A zero fill makes erased bytes (0xFF) stand out from untouched ones.
        Using board As New Board(fill:=0)
            Run(Sub(tool)
                    Connect(tool)
                    Press(tool.Panel1.Controls(button))
                End Sub)
            Assert.True(board.Flash(address, size).All(Function(b) b = &HFF))
            Assert.Equal(0, board.Flash(address - 1, 1)(0))
            ' For Button1 the range ends at &H800000, the end of the flash, so Flash returns an
            ' empty array there and this check holds trivially.
            Assert.DoesNotContain(CByte(&HFF), board.Flash(address + size, 1))
        End Using
    End Sub

    ' The sector the board leaves unanswered ends the erase with an error, in both framings.
    <Theory, InlineData(False), InlineData(True)>
    Sub EraseImage_UnansweredSector_StopsThereWithAnError(usbv2 As Boolean)
        ' 2E0000 is the second of the six 64K image sectors, so only the first sector gets erased
        ' before the job stops.
        Using board As New Board(usbv2, fill:=0, faults:="--silent ""F_ERASE_64K 2E0000""")
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   tool.Erase_Image.PerformClick()
                               End Sub)
            Assert.Single(messages)
            Assert.True(board.Flash(IMAGE_ADDRESS, 65536).All(Function(b) b = &HFF))
            ' The remaining five sectors keep their zero fill: no sector after the unanswered one
            ' is erased.
            Assert.True(board.Flash(IMAGE_ADDRESS + 65536, 5 * 65536).All(Function(b) b = 0))
        End Using
    End Sub

    <Fact>
    Sub Write_Stores255PatternPagesAndReportsFine()
        Using board As New Board()
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   Press(tool.Ricevi)
                               End Sub)
            Assert.StartsWith("Fine ", messages.Single())
            Dim written = board.Flash(SERVICE_ADDRESS, 255 * PAGE + 1)
            ' Byte i of the 255 pages must equal i Mod 256, for example 0 at index 256 and 255 at
            ' index 511.
            Assert.True(written.Take(255 * PAGE).Select(Function(b, i) b = i Mod 256).All(Function(same) same))
            ' The byte after page 255 keeps its 0xFF fill, so exactly 255 pages were written.
            Assert.Equal(&HFF, written(255 * PAGE))
        End Using
    End Sub

    <Fact>
    Sub Reboot_SendsReboot()
        Using board As New Board()
            Run(Sub(tool)
                    Connect(tool)
                    Press(tool.Button2)
                End Sub)
            Assert.Contains("F_REBOOT -> OK", board.Received())
        End Using
    End Sub

    <Fact>
    Sub ReadInfo_ShowsTheBoardAnswer()
        Using board As New Board()
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   Press(tool.Button3)
                               End Sub)
            ' The board answers F_INFO with "DevUnit42 OK" when not in USB V2 mode, and the shown
            ' message begins with that text.
            Assert.StartsWith("DevUnit42 OK", messages.Single())
        End Using
    End Sub

    ' The pattern check wants byte i at index i of the 48 bytes read.

    <Fact>
    Sub Read_Reads48BytesAtZeroAndReportsThePatternMismatch()
        Using board As New Board()
            Dim messages = Run(Sub(tool)
                                   Connect(tool)
                                   Press(tool.Button4)
                               End Sub)
            ' 30 is hex for 48: a read of 48 bytes at address 0, which the board answers with "OK"
            ' and 48 bytes of its 0xFF fill.
            Assert.Contains("F_READ 0 30", board.Received())
            Assert.Equal({"OK"}, messages)
        End Using
    End Sub

    <Fact>
    Sub Test_WritesLabel1FileLengthFirstIntoTheImageArea()
        Dim data = RandomBytes(5000)
        Using board As New Board()
            Run(Sub(tool)
                    Connect(tool)
                    tool.Label1.Text = NewFile(data)
                    Press(tool.Button5)
                End Sub)
            ' 5000 written as a four-byte length comes first, then the file's bytes from
            ' IMAGE_ADDRESS + 4.
            Assert.Equal(BitConverter.GetBytes(data.Length), board.Flash(IMAGE_ADDRESS, 4))
            Assert.Equal(data, board.Flash(IMAGE_ADDRESS + 4, data.Length))
        End Using
    End Sub

    <Fact>
    Sub TestTrasfer_SendsDataTheBoardChecksAgainstItsCrc()
        Using board As New Board()
            Run(Sub(tool)
                    Connect(tool)
                    ' Calls Comandi_UART directly on the port Connect found, with the form's own
                    ' port assumed closed.
                    Comandi_UART.open_uart232(tool.lblporta.Text)
                    Comandi_UART.TEST_Trasfer(IMAGE_ADDRESS, RandomBytes(PAGE), PAGE)
                    Comandi_UART.close_uart232()
                End Sub)
            ' The board computes its CRC over the data and adds CRC OK or CRC KO to the printed
            ' header; 1000 is hex for the 4096-byte length, and F_TRASFER writes nothing to flash.
            Assert.True(board.WaitFor(Function(line) line.StartsWith("F_TRASFER 2D0000 1000 ") And line.EndsWith(" CRC OK")))
        End Using
    End Sub
End Class
