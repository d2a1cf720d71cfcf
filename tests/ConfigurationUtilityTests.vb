Imports CaltaDex = ConfigurationUtility.CaltaDex

''' <summary>ConfigurationUtility's CaltaDex against the controller stand-in.</summary>
Public Class ConfigurationUtilityTests
    Inherits ControllerFixture

    Private Shared Function Image() As CaltaDex.EEPROMIO
        ' Holds 256 bytes, each its index XOR 0x5A, so every byte differs from its index. For
        ' example, byte 16 is 0x4A and byte 240 is 0xAA, neither zero.
        Dim io As New CaltaDex.EEPROMIO()
        io.EEPROM = Enumerable.Range(0, 256).Select(Function(v) CByte(v Xor &H5A)).ToArray()
        Return io
    End Function

    <Test>
    Public Sub ControllerIsFoundAndChecked()
        Assert.IsTrue(CaltaDex.DeviceInitialization.Discover_Baud_Rate(ncd))
        Assert.IsTrue(CaltaDex.DeviceInitialization.Test_Compatibility(ncd))
        Assert.AreEqual(&H56, CaltaDex.DeviceInitialization.Test_2WAY_RAW(ncd))
        ' A peer that sends nothing makes baud discovery fail and leaves the component at 9600.
        Dim silent As NCD.NCDComponent = ScriptedPeer()
        Assert.IsFalse(CaltaDex.DeviceInitialization.Discover_Baud_Rate(silent))
        Assert.AreEqual(9600, silent.BaudRate)
        ' Any other identity makes the compatibility test refuse. MessagesOf closes the message
        ' box it shows so the call can return, and result starts True so that the False below must
        ' come from the call.
        controller.Identity = {&H46, 1, 4, 2}
        Dim result As Boolean = True
        Assert.AreEqual("This software is not designed to work with the controller you are using.", MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_Compatibility(ncd)).Single())
        Assert.IsFalse(result)
    End Sub

    <Test>
    Public Sub ConfigurationModeIsTold()
        Dim result As Boolean
        ' In configuration mode the check returns True without showing any message box.
        Assert.IsEmpty(MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(ncd)))
        Assert.IsTrue(result)
        controller.ProgramMode = False
        StringAssert.StartsWith("Cannot Save.  Controller is in Runtime Mode", MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(ncd)).Single())
        Assert.IsFalse(result)
        ' The silent peer never answers, which yields a different message from the runtime-mode
        ' one.
        Dim silent As NCD.NCDComponent = ScriptedPeer()
        Assert.AreEqual("Unable to Communicate with Controller.", MessagesOf(Sub() result = CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(silent)).Single())
        Assert.IsFalse(result)
        ncd.Dispose()
        Assert.IsFalse(CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(ncd))
    End Sub

    <Test>
    Public Sub ImageFileIsSavedAndLoaded()
        Dim io As CaltaDex.EEPROMIO = Image()
        Dim path As String = System.IO.Path.GetTempFileName()
        io.SaveFile(path, io.EEPROM)
        Assert.AreEqual(io.EEPROM, New CaltaDex.EEPROMIO().LoadFile(path))
        Dim bytes As Byte() = System.IO.File.ReadAllBytes(path)
        ' Changing one stored byte, here the last, is enough for LoadFile to refuse the file with
        ' an Exception whose message is Corrupt ALDAVO File.
        bytes(bytes.Length - 1) += 1
        System.IO.File.WriteAllBytes(path, bytes)
        Assert.AreEqual("Corrupt ALDAVO File", Assert.Throws(Of Exception)(Sub() io.LoadFile(path)).Message)
    End Sub

    <Test>
    Public Sub ImageIsSavedAndLoadedBesideTheProgram()
        ' SaveFileQuite and LoadFileQuite take no path. The file lands as EEPROM.aldavo in the
        ' test directory, and the second call reads it from there.
        Image().SaveFileQuite()
        Assert.IsTrue(System.IO.File.Exists(System.IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "EEPROM.aldavo")))
        Dim loaded As New CaltaDex.EEPROMIO()
        loaded.LoadFileQuite()
        Assert.AreEqual(Image().EEPROM, loaded.EEPROM)
    End Sub

    <Test>
    Public Sub ImageIsSavedAndLoadedThroughTheFileDialogs()
        ' Removes any file of that name from earlier runs, so the save dialog starts without one.
        System.IO.File.Delete(System.IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "EEPROM.ALDAVO"))
        Dim filters As New List(Of String)
        ' The file dialog is answered as a plain Form. The combo box starting ALDAVO holds the
        ' filter, which is recorded for both dialogs, and the one starting EEPROM holds the file
        ' name. The Save or Open button confirms.
        Dim answer As Action(Of Form) = Sub(dialog)
                                            Dim combos As ComboBox() = dialog.Controls.OfType(Of ComboBox)().ToArray()
                                            filters.Add(combos.First(Function(c) c.Text.StartsWith("ALDAVO")).Text)
                                            combos.First(Function(c) c.Text.StartsWith("EEPROM")).Text = "EEPROM.ALDAVO"
                                            dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
                                        End Sub
        ' The assert runs inside the action, so it checks the value returned once the answer has
        ' confirmed the dialog.
        AnswerWindow(Of Form)(Sub() Assert.IsTrue(Image().SaveDialog()), answer)
        Dim loaded As New CaltaDex.EEPROMIO()
        AnswerWindow(Of Form)(Sub() Assert.IsTrue(loaded.LoadDialog()), answer)
        Assert.AreEqual(Image().EEPROM, loaded.EEPROM)
        Assert.AreEqual({"ALDAVO EEPROM FILES(*.aldavo)", "ALDAVO EEPROM FILES(*.aldavo)"}, filters.ToArray())
    End Sub

    <Test>
    Public Sub ImageBlocksAreWrittenOverTheNetworkAndReadBack()
        ' Block n covers bytes 16n to 16n+15 of the image. To_Chip on block 15 reports True, yet
        ' the controller's byte 240 stays 0 instead of the image's 0xAA. Only To_Chip_PROTECTED
        ' writes that block, and it refuses block 14.
        Dim io As CaltaDex.EEPROMIO = Image()
        Assert.IsTrue(io.To_Chip(ncd, 1))
        Assert.IsTrue(io.To_Chip(ncd, 15))
        Assert.AreEqual(0, controller.Eeprom(240))
        Assert.IsFalse(io.To_Chip_PROTECTED(ncd, 14))
        Assert.IsTrue(io.To_Chip_PROTECTED(ncd, 15))
        Dim read As New CaltaDex.EEPROMIO()
        Assert.IsTrue(read.From_Chip(ncd, 1))
        Assert.IsTrue(read.From_Chip(ncd, 15))
        ' Block 1 is bytes 16 to 31 and block 15 is the last 16 bytes; both read back equal to
        ' what was written.
        Assert.AreEqual(io.EEPROM.Skip(16).Take(16).ToArray(), read.EEPROM.Skip(16).Take(16).ToArray())
        Assert.AreEqual(io.EEPROM.Skip(240).ToArray(), read.EEPROM.Skip(240).ToArray())
        ' The shared WriteBlock and ReadBlock work on a given 16-byte array, here values 7 to 22
        ' in block 3, without an image.
        Assert.IsTrue(CaltaDex.EEPROMIO.WriteBlock(ncd, 3, Block(7)))
        Assert.AreEqual(Block(7), CaltaDex.EEPROMIO.ReadBlock(ncd, 3))
    End Sub

    ''' <summary>The serial branches pace each byte; the component reports a COM port over its open connection.</summary>
    <Test>
    Public Sub ImageBlocksAreWrittenOnTheSerialBranch()
        ' With UsingComPort set, the calls take their serial branches over the same network
        ' connection. Block 2 lands at offset 32 and block 4 at 4×16 = 64.
        ncd.UsingComPort = True
        Dim io As CaltaDex.EEPROMIO = Image()
        Assert.IsTrue(io.To_Chip(ncd, 2))
        Assert.IsTrue(CaltaDex.EEPROMIO.WriteBlock(ncd, 4, Block(9)))
        Assert.AreEqual(io.EEPROM.Skip(32).Take(16).ToArray(), controller.Eeprom.Skip(32).Take(16).ToArray())
        Assert.AreEqual(Block(9), controller.Eeprom.Skip(64).Take(16).ToArray())
    End Sub

    <Test>
    Public Sub ExtendedBlockIsWrittenAndReadBack()
        Assert.IsTrue(CaltaDex.EEPROMIO.To_EEPROM_Chip(ncd, 300, Block(1)))
        Assert.AreEqual(Block(1), CaltaDex.EEPROMIO.From_EEPROM_Chip(ncd, 300))
        Assert.AreEqual(Block(1), controller.ExtendedBlocks.Skip(300 * 16).Take(16).ToArray())
    End Sub

    <Test>
    Public Sub BlockWithAWrongChecksumIsReadAgain()
        ' Block(5) is bytes 5 to 20, which sum to 200, so the good checksum byte is 200 and the
        ' bad one 201. From_Chip and From_EEPROM_Chip reject the first copy and take the second.
        ' ReadBlock returns Nothing on the same script, and three stray bytes also give Nothing.
        Dim io As New CaltaDex.EEPROMIO()
        Assert.IsTrue(io.From_Chip(ScriptedPeer(BadThenGood()), 0))
        Assert.AreEqual(Block(5), io.EEPROM.Take(16).ToArray())
        Assert.AreEqual(Block(5), CaltaDex.EEPROMIO.From_EEPROM_Chip(ScriptedPeer(BadThenGood()), 0))
        Assert.IsNull(CaltaDex.EEPROMIO.ReadBlock(ScriptedPeer(BadThenGood()), 0))
        Assert.IsNull(CaltaDex.EEPROMIO.From_EEPROM_Chip(ScriptedPeer(1, 2, 3), 0))
    End Sub

    <Test>
    Public Sub WriteWithoutAcknowledgementFails()
        ' The peer stays silent, so no acknowledgement arrives and both writes report False.
        Dim silent As NCD.NCDComponent = ScriptedPeer()
        Assert.IsFalse(Image().To_Chip(silent, 1))
        Assert.IsFalse(CaltaDex.EEPROMIO.To_EEPROM_Chip(silent, 1, Block(1)))
    End Sub

    <Test>
    Public Sub BitsBcdAndStringsAreConverted()
        ' Worked values: 0x0A with bit 1 cleared is 0x08, and SetBitEnum with Off sets bit 0,
        ' turning 8 into 9.
        Assert.AreEqual(&H12, CaltaDex.Math.GetMSB(&H1234))
        Assert.AreEqual(&H34, CaltaDex.Math.GetLSB(&H1234))
        Assert.AreEqual(&H8, CaltaDex.Math.SetBit(&HA, 1, 0))
        Assert.AreEqual(&H9, CaltaDex.Math.SetBitEnum(&H8, 0, CaltaDex.Math.enumBitValue.Off))
        Assert.AreEqual(&H8000, CaltaDex.Math.SetBit16(0, 15, 1))
        Assert.AreEqual(1, CaltaDex.Math.GetBit(&H8, 3))
        Assert.AreEqual(1, CaltaDex.Math.GetBit16(&H8000, 15))
        ' A bit value other than 0 or 1 throws ArgumentOutOfRangeException.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() CaltaDex.Math.SetBit(1, 0, 2))
        ' DecToBinaryString writes bit 0 leftmost, so 1 gives 10000000. BinaryStringToDec reads
        ' the leftmost digit as bit 7, so the same text gives 128.
        Assert.AreEqual("10000000", CaltaDex.Math.DecToBinaryString(1))
        Assert.AreEqual(128, CaltaDex.Math.BinaryStringToDec("10000000"))
        Assert.AreEqual("1F", CaltaDex.Math.DecToHexString(31))
        Assert.AreEqual(31, CaltaDex.Math.HexStringToDec("1F"))
        ' BCD keeps one decimal digit per nibble, so 42 becomes 0x42. The value 160 needs three
        ' digits, more than a byte holds, and throws OverflowException.
        Assert.AreEqual(&H42, CaltaDex.Math.ConvertToBCD(42))
        Assert.AreEqual(42, CaltaDex.Math.ConvertFromBCD(&H42))
        Assert.Throws(Of OverflowException)(Sub() CaltaDex.Math.ConvertToBCD(160))
    End Sub
End Class
