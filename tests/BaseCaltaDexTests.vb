Imports CaltaDex = Base.CaltaDex

''' <summary>Base's CaltaDex routines against the controller stand-in.</summary>
Public Class BaseCaltaDexTests
    Inherits ControllerFixture

    <Test>
    Public Sub ApiFrameIsWrittenAndItsReplyRead()
        ' SetStringFormat decides how the transmit and receive strings print bytes: 0 gives
        ' decimals, 1 gives 0x-prefixed hex, as the two asserted strings show.
        CaltaDex.SetStringFormat(0)
        CaltaDex.WriteBytesAPI(ncd, True, &HFE, &H21)
        Assert.AreEqual("170 2 254 33 203 ", CaltaDex.GetLastTransmitString())
        CaltaDex.SetStringFormat(1)
        Assert.AreEqual(New Byte() {&H56}, CaltaDex.ReadBytesAPI(ncd, True, 1))
        Assert.AreEqual("0xAA 0x01 0x56 0x01 ", CaltaDex.GetLastReceivingString())
    End Sub

    <Test>
    Public Sub ReplyOfUnknownLengthIsReadInApiAndRawMode()
        CaltaDex.WriteBytesAPI(ncd, True, &HFE, &HF6)
        ' The caller gives no length, so the result carries the count first: 4, then the four
        ' bytes.
        Assert.AreEqual(New Byte() {4, &H40, 1, 4, 2}, CaltaDex.ReadUnknownNumberOfBytesAPI(ncd, True))
        CaltaDex.WriteBytes(ncd, 0, &HFE, &HF6)
        ' Read with False after the raw write, the same five bytes come back, again with the count
        ' first.
        Assert.AreEqual(New Byte() {4, &H40, 1, 4, 2}, CaltaDex.ReadUnknownNumberOfBytesAPI(ncd, False))
    End Sub

    <Test>
    Public Sub FramesWithWrongHeaderLengthOrChecksumAreRejected()
        ' 0x55 where the 0xAA header belongs is refused.
        Assert.IsNull(CaltaDex.ReadBytesAPI(ScriptedPeer(&H55), True, 1))
        ' The checksum here is right, 170+2+85+86 = 343 mod 256 = 0x57, so only the length 2
        ' against the one byte asked for is wrong.
        Assert.IsNull(CaltaDex.ReadBytesAPI(ScriptedPeer(&HAA, 2, &H55, &H56, &H57), True, 1))
        ' A right checksum for AA 01 55 would be 170+1+85 = 256 mod 256 = 0, so 0x12 is refused;
        ' ReadByteAPI reports it as -1, the array readers as Nothing.
        Assert.AreEqual(-1, CaltaDex.ReadByteAPI(ScriptedPeer(&HAA, 1, &H55, &H12), True))
        Assert.IsNull(CaltaDex.ReadUnknownNumberOfBytesAPI(ScriptedPeer(&HAA, 1, &H55, &H12), True))
        ' In raw mode one byte where two were asked for also gives Nothing.
        Assert.IsNull(CaltaDex.ReadBytesAPI(ScriptedPeer(&H55), False, 2))
        ' The radio frame reader takes 0x7E as its header, not 0xAA.
        Assert.IsNull(CaltaDex.Read_Digi_900HP_APIFrame(ScriptedPeer(&HAA, 0, 1)))
        ' Length 1 and the payload 0x90 are there, but the checksum byte after them is missing.
        Assert.IsNull(CaltaDex.Read_Digi_900HP_APIFrame(ScriptedPeer(&H7E, 0, 1, &H90)))
    End Sub

    <Test>
    Public Sub ControllerMemoryIsStoredAndReadBack()
        Assert.AreEqual(New Byte() {&H55}, CaltaDex.StoreExtendedEEPROMonCPU(ncd, &H123, 7, 8, 9))
        Assert.AreEqual(7, controller.Memory(&H123))
        ' FE 37 with the same address and a count of 3 gives the bytes back in order.
        Assert.AreEqual(New Byte() {7, 8, 9}, CaltaDex.ReadExtendedEEPROMonCPU(ncd, &H123, 3))
    End Sub

    <Test>
    Public Sub StoringControllerMemoryWithoutAReplySaysSo()
        Dim silent As NCD.NCDComponent = ScriptedPeer()
        Dim result As Object = Nothing
        ' With no reply the store returns Nothing and shows one message, which asks for a firmware
        ' update.
        Dim messages As List(Of String) = MessagesOf(Sub() result = CaltaDex.StoreExtendedEEPROMonCPU(silent, 0, 1))
        Assert.IsNull(result)
        StringAssert.StartsWith("Firmware Update Required", messages.Single())
    End Sub

    <Test>
    Public Sub FusionBlockIsSavedAndLoaded()
        ' The values run from 250 to 265, so ten of them do not fit in a byte.
        Dim block As Integer() = Enumerable.Range(250, 16).ToArray()
        CaltaDex.Fusion.SaveTLEEBlock(ncd, 300, block)
        Threading.Thread.Sleep(100)
        Dim loaded As Byte() = CType(CaltaDex.Fusion.LoadTLEEBlock(ncd, 300), Byte())
        ' Those are stored as 255: the expected block is 250 to 255 followed by ten bytes of 255.
        Dim expected As Byte() = block.Select(Function(v) CByte(System.Math.Min(v, 255))).ToArray()
        Assert.AreEqual(expected, loaded.Take(16).ToArray())
        Assert.AreEqual(expected(0), controller.ExtendedBlocks(300 * 16))
        ' Where nothing answers, the load gives 0xFF for each of the 16 bytes.
        Assert.AreEqual(Enumerable.Repeat(CByte(&HFF), 16).ToArray(), CType(CaltaDex.Fusion.LoadTLEEBlock(ScriptedPeer(), 300), Byte()).Take(16).ToArray())
    End Sub

    <Test>
    Public Sub ControllerIsFoundAndChecked()
        Assert.IsTrue(CaltaDex.DeviceInitialization.Discover_Baud_Rate(ncd))
        Assert.IsTrue(CaltaDex.DeviceInitialization.Test_Compatibility(ncd))
        Assert.AreEqual(&H56, CaltaDex.DeviceInitialization.Test_2WAY_RAW(ncd))
        Dim silent As NCD.NCDComponent = ScriptedPeer()
        Assert.IsFalse(CaltaDex.DeviceInitialization.Discover_Baud_Rate(silent))
        ' A search that finds nothing leaves the baud rate at 9600.
        Assert.AreEqual(9600, silent.BaudRate)
    End Sub

    <Test>
    Public Sub AnotherControllerIsNotCompatible()
        ' The first identity byte, the controller code, changes from 0x40 to 0x50, which
        ' Test_Compatibility refuses with one message.
        controller.Identity = {&H50, 1, 4, 2}
        Dim result As Boolean = True
        Dim messages As List(Of String) = MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_Compatibility(ncd))
        Assert.IsFalse(result)
        Assert.AreEqual("This software is not designed to work with the controller you are using.", messages.Single())
    End Sub

    <Test>
    Public Sub ConfigurationModeIsTold()
        Dim result As Boolean
        ' In program mode the check passes without any message.
        Assert.IsEmpty(MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(ncd)))
        Assert.IsTrue(result)
        controller.ProgramMode = False
        StringAssert.StartsWith("Cannot Save.  Controller is in Runtime Mode", MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(ncd)).Single())
        Assert.IsFalse(result)
        Dim silent As NCD.NCDComponent = ScriptedPeer()
        ' No answer at all gives a message different from the run-mode one.
        Assert.AreEqual("Unable to Communicate with Controller.", MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(silent)).Single())
        Assert.IsFalse(result)
    End Sub
End Class

''' <summary>Base's EEPROM image files and transfers.</summary>
Public Class BaseEepromTests
    Inherits ControllerFixture

    ''' <summary>
    ''' Each byte holds 255 minus its place, so byte 0 is 255, byte 240 is 15 and byte 255 is 0; no
    ''' 16-byte block is all zero.
    ''' </summary>
    Private Shared Function Image() As CaltaDex.EEPROMIO
        Dim io As New CaltaDex.EEPROMIO()
        io.EEPROM = Enumerable.Range(0, 256).Select(Function(v) CByte(255 - v)).ToArray()
        Return io
    End Function

    <Test>
    Public Sub ImageFileIsSavedAndLoaded()
        Dim io As CaltaDex.EEPROMIO = Image()
        Dim path As String = System.IO.Path.GetTempFileName()
        io.SaveFile(path, io.EEPROM)
        Assert.AreEqual(io.EEPROM, New CaltaDex.EEPROMIO().LoadFile(path))
        Dim bytes As Byte() = System.IO.File.ReadAllBytes(path)
        ' One changed byte in the saved file makes LoadFile throw instead of returning the altered
        ' image.
        bytes(20) += 1
        System.IO.File.WriteAllBytes(path, bytes)
        Assert.AreEqual("Corrupt NCD File", Assert.Throws(Of Exception)(Sub() io.LoadFile(path)).Message)
    End Sub

    <Test>
    Public Sub ImageIsSavedAndLoadedBesideTheProgram()
        ' SaveFileQuite and LoadFileQuite use EEPROM.ncd in the program's folder, which here is
        ' the test directory.
        Image().SaveFileQuite()
        Assert.IsTrue(System.IO.File.Exists(System.IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "EEPROM.ncd")))
        Dim loaded As New CaltaDex.EEPROMIO()
        loaded.LoadFileQuite()
        Assert.AreEqual(Image().EEPROM, loaded.EEPROM)
    End Sub

    <Test>
    Public Sub ImageIsSavedAndLoadedThroughTheFileDialogs()
        Dim io As CaltaDex.EEPROMIO = Image()
        System.IO.File.Delete(System.IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "EEPROM.NCD"))
        ' The save dialog is answered by clicking its Save button, after which SaveDialog returns
        ' True.
        AnswerWindow(Of Form)(Sub() Assert.IsTrue(io.SaveDialog()), Sub(dialog) ButtonOf(dialog, "Save").PerformClick())
        Dim other As String = System.IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "image.bin")
        ' image.bin holds Block(1), so the loaded image shows whether this file was the one
        ' opened.
        io.SaveFile(other, Block(1))
        Dim listed As String() = Nothing
        AnswerWindow(Of Form)(Sub() Assert.IsTrue(io.LoadDialog()),
                              Sub(dialog)
                                  Dim combos As ComboBox() = dialog.Controls.OfType(Of ComboBox)().ToArray()
                                  Dim files As ListView = dialog.Controls.OfType(Of ListView)().Single()
                                  ' Index 1 of the file-type box, whose text starts with NCD, is
                                  ' chosen so that image.bin is listed.
                                  combos.First(Function(c) c.Text.StartsWith("NCD")).SelectedIndex = 1
                                  WhenReady(Function() True,
                                            Sub()
                                                ' The listed names are taken before the name box,
                                                ' whose text starts with EEPROM, is set to image.bin
                                                ' and Open is clicked.
                                                listed = files.Items.Cast(Of ListViewItem)().Select(Function(item) item.Text).ToArray()
                                                combos.First(Function(c) c.Text.StartsWith("EEPROM")).Text = "image.bin"
                                                ButtonOf(dialog, "Open").PerformClick()
                                            End Sub)
                              End Sub)
        CollectionAssert.Contains(listed, "image.bin")
        Assert.AreEqual(Block(1), io.EEPROM)
    End Sub

    Private Shared Function ButtonOf(ByVal dialog As Form, ByVal text As String) As Button
        Return dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = text)
    End Function

    <Test>
    Public Sub ImageBlocksAreWrittenAndReadBack()
        Dim io As CaltaDex.EEPROMIO = Image()
        ' Blocks 1 and 2 cover bytes 16 to 47 of the image and block 15 covers bytes 240 to 255;
        ' only block 15 goes through the protected write.
        Assert.IsTrue(io.To_Chip(ncd, 1))
        Assert.IsTrue(io.To_ChipFast(ncd, 2))
        Assert.IsTrue(io.To_Chip_PROTECTED(ncd, 15))
        Assert.AreEqual(io.EEPROM.Skip(16).Take(32).ToArray(), controller.Eeprom.Skip(16).Take(32).ToArray())
        Dim read As New CaltaDex.EEPROMIO()
        Assert.IsTrue(read.From_Chip(ncd, 1))
        Assert.IsTrue(read.From_ChipFast(ncd, 2))
        Assert.IsTrue(read.From_Chip(ncd, 15))
        Assert.AreEqual(io.EEPROM.Skip(16).Take(32).ToArray(), read.EEPROM.Skip(16).Take(32).ToArray())
        Assert.AreEqual(io.EEPROM.Skip(240).ToArray(), read.EEPROM.Skip(240).ToArray())
        ' WriteBlock and ReadBlock are shared and take or return the 16 bytes directly, with no
        ' image.
        Assert.IsTrue(CaltaDex.EEPROMIO.WriteBlock(ncd, 3, Block(7)))
        Assert.AreEqual(Block(7), CaltaDex.EEPROMIO.ReadBlock(ncd, 3))
    End Sub

    <Test>
    Public Sub Block15IsOnlyStoredByTheProtectedWrite()
        Dim io As CaltaDex.EEPROMIO = Image()
        Assert.IsTrue(io.To_Chip(ncd, 15))
        Assert.IsTrue(io.To_ChipFast(ncd, 15))
        Assert.AreEqual(0, controller.Eeprom(240))
        ' The protected writes refuse block 14 and accept block 15, which then matches the image.
        Assert.IsFalse(io.To_Chip_PROTECTED(ncd, 14))
        Assert.IsFalse(io.To_Chip_ProtectedFast(ncd, 14))
        Assert.IsTrue(io.To_Chip_ProtectedFast(ncd, 15))
        Assert.AreEqual(io.EEPROM.Skip(240).ToArray(), controller.Eeprom.Skip(240).ToArray())
    End Sub

    <Test>
    Public Sub ExtendedBlocksAreWrittenAndReadBack()
        Assert.IsTrue(CaltaDex.EEPROMIO.To_EEPROM_Chip(ncd, 300, Block(1)))
        Assert.IsTrue(CaltaDex.EEPROMIO.To_EEPROM_ChipFast(ncd, 301, Block(2)))
        Assert.AreEqual(Block(1), CaltaDex.EEPROMIO.From_EEPROM_Chip(ncd, 300))
        Assert.AreEqual(Block(2), CaltaDex.EEPROMIO.From_EEPROM_ChipFast(ncd, 301))
        ' Block 301 starts at 301*16 = 4816.
        Assert.AreEqual(Block(2), controller.ExtendedBlocks.Skip(301 * 16).Take(16).ToArray())
    End Sub

    <Test>
    Public Sub BlockWithAWrongChecksumIsReadAgain()
        Dim io As New CaltaDex.EEPROMIO()
        ' From_Chip and From_EEPROM_Chip both end with Block(5) from the same script, while
        ' ReadBlock given it returns Nothing.
        Assert.IsTrue(io.From_Chip(ScriptedPeer(BadThenGood()), 0))
        Assert.AreEqual(Block(5), io.EEPROM.Take(16).ToArray())
        Assert.AreEqual(Block(5), CaltaDex.EEPROMIO.From_EEPROM_Chip(ScriptedPeer(BadThenGood()), 0))
        Assert.IsNull(CaltaDex.EEPROMIO.ReadBlock(ScriptedPeer(BadThenGood()), 0))
        ' Three bytes are too few for 16 data bytes and their sum, so both extended reads give
        ' Nothing.
        Assert.IsNull(CaltaDex.EEPROMIO.From_EEPROM_Chip(ScriptedPeer(1, 2, 3), 0))
        Assert.IsNull(CaltaDex.EEPROMIO.From_EEPROM_ChipFast(ScriptedPeer(1, 2, 3), 0))
    End Sub

    <Test>
    Public Sub WriteWithoutAcknowledgementFails()
        Dim silent As NCD.NCDComponent = ScriptedPeer()
        ' Without the 0x55 acknowledgement each write returns False.
        Assert.IsFalse(Image().To_Chip(silent, 1))
        Assert.IsFalse(CaltaDex.EEPROMIO.WriteBlock(silent, 1, Block(1)))
        Assert.IsFalse(CaltaDex.EEPROMIO.To_EEPROM_ChipFast(silent, 1, Block(1)))
    End Sub
End Class

''' <summary>I2C, radio frames and the helpers.</summary>
Public Class BaseDeviceTests
    Inherits ControllerFixture

    <Test>
    Public Sub I2CDeviceIsWrittenAndRead()
        ' The replies carry their byte count first: 1 and 0x55 for the write, 2 and the two bytes
        ' for the read.
        Assert.AreEqual(New Byte() {1, &H55}, CaltaDex.I2C.Write(ncd, 0, &H68, &HFA, &H10))
        Assert.AreEqual(New Byte() {2, &HFA, &H10}, CaltaDex.I2C.Read(ncd, 0, &H68, 2))
        ' The same bytes FA 10 read as 0x0A10 = 2576 with 0 as the fifth argument, the top four
        ' bits dropped, and as the whole 0xFA10 with 1.
        Assert.AreEqual(2576, CaltaDex.I2C.Chip.MCP3428.Read_Channel(ncd, 0, &H68, 0, 0, 0))
        Assert.AreEqual(&HFA10, CaltaDex.I2C.Chip.MCP3428.Read_Channel(ncd, 0, &H68, 0, 1, 0))
        CaltaDex.I2C.Chip.MCP3428.Setup_Channel(ncd, 0, &H68, 2, 1, 3)
        Assert.AreEqual(New Byte() {&H57}, controller.I2CDevices(50 * 256 + &H68))
        ' SetChannelResolutionGain with 4 in place of 2 leaves the same single byte 0x57.
        CaltaDex.I2C.Chip.MCP3428.SetChannelResolutionGain(ncd, 0, &H68, 4, 1, 3)
        Assert.AreEqual(New Byte() {&H57}, controller.I2CDevices(50 * 256 + &H68))
    End Sub

    <Test>
    Public Sub DeviceNeverWrittenGivesTheErrorPackage()
        ' A device never written answers BC 5A A5 43, here with its count 4 first.
        Assert.AreEqual(New Byte() {4, &HBC, &H5A, &HA5, &H43}, CaltaDex.I2C.Read(ncd, 1, &H20, 2))
        ' Read_Channel turns that answer into -1.
        Assert.AreEqual(-1, CaltaDex.I2C.Chip.MCP3428.Read_Channel(ncd, 1, &H20, 0, 0, 0))
        ' With no reply the write gives Nothing.
        Assert.IsNull(CaltaDex.I2C.Write(ScriptedPeer(), 1, &H20, 1))
    End Sub

    <Test>
    Public Sub ReadingIsShownInItsUnit()
        ' 1000 counts on the 0-5V ADC show as 4.9000 V, with four decimals and the unit.
        Assert.AreEqual("4.9000 V", CaltaDex.I2C.Device.RealWorldDisplay(1000, "0-5V ADC", 0, 0))
        Assert.AreEqual("0.5400 mA", CaltaDex.I2C.Device.RealWorldDisplay(100, "0-40mA", 1, 0))
        ' PT100 gets an empty string.
        Assert.AreEqual("", CaltaDex.I2C.Device.RealWorldDisplay(100, "PT100", 1, 0))
    End Sub

    <Test>
    Public Sub RadioFrameIsSentAndItsEchoReceived()
        Dim address As Byte() = {0, &H13, &HA2, 0, &H41, &H5B, &H2C, &H1D}
        CaltaDex.Wireless.S3B_API.Send(ncd, address, New Byte() {1, 2, 3})
        Dim received As CaltaDex.Wireless.S3B_API.ZigBeeData = CaltaDex.Wireless.S3B_API.Receive(ncd)
        Assert.IsTrue(received.Valid)
        Assert.AreEqual(address, received.Addr)
        Assert.AreEqual(New Byte() {1, 2, 3}, received.Data)
        CaltaDex.Wireless.S3B_API.Send(ncd, address, New Byte() {9})
        Dim frame As Byte() = CaltaDex.Read_Digi_900HP_APIFrame(ncd)
        ' The echo of one data byte is 0x90, 8 address bytes, FF FE 00 and the byte: 1+8+3+1 = 13
        ' bytes, returned after the count 13.
        Assert.AreEqual(New Byte() {13, &H90}.Concat(address).Concat({&HFF, &HFE, 0, 9}).ToArray(), frame)
        ' A 0x10 frame where a receive frame is expected, and without its body, is not Valid.
        Assert.IsFalse(CaltaDex.Wireless.S3B_API.Receive(ScriptedPeer(&H7E, 0, 13, &H10)).Valid)
    End Sub

    <Test>
    Public Sub BitsBcdAndStringsAreConverted()
        Assert.AreEqual(&H12, CaltaDex.Math.GetMSB(&H1234))
        Assert.AreEqual(&H34, CaltaDex.Math.GetLSB(&H1234))
        ' Clearing bit 1 of 0xA (1010) gives 0x8 (1000).
        Assert.AreEqual(&H8, CaltaDex.Math.SetBit(&HA, 1, 0))
        Assert.AreEqual(&H9, CaltaDex.Math.SetBitEnum(&H8, 0, CaltaDex.Math.enumBitValue.Off))
        Assert.AreEqual(&H8000, CaltaDex.Math.SetBit16(0, 15, 1))
        Assert.AreEqual(1, CaltaDex.Math.GetBit(&H8, 3))
        Assert.AreEqual(0, CaltaDex.Math.GetBit16(&H8000, 14))
        ' Bit numbers for the 8-bit calls run from 0 to 7; 8 throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() CaltaDex.Math.GetBit(1, 8))
        ' DecToBinaryString writes the lowest bit first and the Standard form the highest first,
        ' both with eight digits.
        Assert.AreEqual("01100000", CaltaDex.Math.DecToBinaryString(6))
        Assert.AreEqual("00000110", CaltaDex.Math.DecToBinaryStringStandard(6))
        Assert.AreEqual(6, CaltaDex.Math.BinaryStringToDec("110"))
        Assert.AreEqual("1F", CaltaDex.Math.DecToHexString(31))
        Assert.AreEqual(31, CaltaDex.Math.HexStringToDec("1F"))
        ' 42 becomes 0x42, one decimal digit in each four bits.
        Assert.AreEqual(&H42, CaltaDex.Math.ConvertToBCD(42))
        Assert.AreEqual(42, CaltaDex.Math.ConvertFromBCD(&H42))
    End Sub

    <Test>
    Public Sub ValuesAreLimitedAndFirmwareChecked()
        ' Each Limit call clamps into its width: 300 to 255, -5 to 0, 5000 to 4095, 70000 to
        ' 65535.
        Assert.AreEqual(255, CaltaDex.Safe.Limit_8BIT(300))
        Assert.AreEqual(0, CaltaDex.Safe.Limit_10BIT(-5))
        Assert.AreEqual(4095, CaltaDex.Safe.Limit_12BIT(5000))
        Assert.AreEqual(65535, CaltaDex.Safe.Limit_16BIT(70000))
        ' 3 lies below the range 10 to 20 and becomes 10.
        Assert.AreEqual(10, CaltaDex.Safe.Limit_Value(3, 10, 20))
        ' The first version check passes; the second returns False and shows one message.
        Assert.IsTrue(CaltaDex.Safe.FusionFirmwareVersionCheck(2, 10, 3, 0, True))
        Dim result As Boolean = True
        StringAssert.StartsWith("Fusion Firmware Version 4. 3. 0 or Later", MessagesOf(Sub() result = CaltaDex.Safe.FusionFirmwareVersionCheck(3, 0, 2, 255, True)).Single())
        Assert.IsFalse(result)
    End Sub
End Class
