' Helpers for a controller reached through a connection object: framing and unframing API packets,
' reading and writing 16-byte memory blocks with checksums and retries, probing baud rate and
' controller mode, I2C transactions through the controller, radio API frames, and bit and byte
' arithmetic. Most block transfers follow one pattern: send a short command, flush, then send or
' read 16 data bytes plus a checksum byte equal to the low byte of their sum, with a reply of 0x55
' meaning a write was stored. WriteBytesAPI and ReadBytesAPI wrap payloads in an AA, length,
' payload, checksum frame, and most higher-level calls go through them. They and the other frame
' readers overwrite shared trace strings (LastSendString, LastRecString), formatted according to
' SetStringFormat. EEPROMIO keeps a 256-byte image that its file methods load and save and its
' instance chip methods fill or send block by block, while Math's GetLSB and GetMSB split the
' 16-bit block numbers and addresses used throughout.
Imports System.IO

Imports System.Threading
Imports System.Windows.Forms

Public Class CaltaDex

    ''' <summary>
    ''' Version comparison and clamping helpers; each Limit function pins the value into its range
    ''' and leaves in-range values unchanged, e.g. Limit_10BIT(1500) gives 1023 and Limit_10BIT(-3)
    ''' gives 0.
    ''' </summary>
    Public Class Safe

        ''' <summary>
        ''' Packs each version pair as large*256 + small so that one integer comparison orders them:
        ''' required 1.5 becomes 261 and current 1.4 becomes 260, so the check fails and, when
        ''' DialogBox is True, a message box names both versions. Equal versions pass. A small part
        ''' above 255 spills into the large part.
        ''' </summary>
        Public Shared Function FusionFirmwareVersionCheck(ByVal RequiredFirmwareVersionLarge As Integer, ByVal RequiredFirmwareVersionSmall As Integer, ByVal CurrentFirmwareVersionLarge As Integer, ByVal CurrentFirmwareVersionSmall As Integer, ByVal DialogBox As Boolean)
            FusionFirmwareVersionCheck = False

            Dim Required_Version As Integer = 0
            Dim Current_Version As Integer = 0
            Required_Version = (RequiredFirmwareVersionLarge * 256) + RequiredFirmwareVersionSmall
            Current_Version = (CurrentFirmwareVersionLarge * 256) + CurrentFirmwareVersionSmall

            If Current_Version >= Required_Version Then
                FusionFirmwareVersionCheck = True
            Else
                If (DialogBox = True) Then
                    ' Str puts a leading space before non-negative numbers, so version 1.5 appears
                    ' in the text as "4. 1. 5".
                    MsgBox("Fusion Firmware Version 4." & Str(RequiredFirmwareVersionLarge) & "." & Str(RequiredFirmwareVersionSmall) & " or Later is Required to Set Counter Events, Please Contact NCD Support to Arrange for a Firmware Upgrade.  Your Fusion Controller is Using Firmware Version 4." & Str(CurrentFirmwareVersionLarge) & "." & Str(CurrentFirmwareVersionSmall) & ".")
                End If
            End If
            Return FusionFirmwareVersionCheck
        End Function


        Public Shared Function Limit_8BIT(ByVal Value As Integer)
            If (Value > 255) Then Value = 255
            If (Value < 0) Then Value = 0
            Return Value
        End Function

        Public Shared Function Limit_10BIT(ByVal Value As Integer)
            If (Value > 1023) Then Value = 1023
            If (Value < 0) Then Value = 0
            Return Value
        End Function

        Public Shared Function Limit_12BIT(ByVal Value As Integer)
            If (Value > 4095) Then Value = 4095
            If (Value < 0) Then Value = 0
            Return Value
        End Function

        Public Shared Function Limit_16BIT(ByVal Value As Integer)
            If (Value > 65535) Then Value = 65535
            If (Value < 0) Then Value = 0
            Return Value
        End Function
        ''' <summary>
        ''' The upper limit is applied first, so if LowerLimit exceeds UpperLimit the result is
        ''' LowerLimit: value 5, lower 10, upper 3 becomes 3 and then 10.
        ''' </summary>
        Public Shared Function Limit_Value(ByVal Value As Integer, ByVal LowerLimit As Integer, ByVal UpperLimit As Integer)
            If (Value > UpperLimit) Then Value = UpperLimit
            If (Value < LowerLimit) Then Value = LowerLimit
            Return Value
        End Function

    End Class

    ''' <summary>
    ''' Extended block transfers inside API frames: a block is addressed by a 16-bit ID sent low
    ''' byte first and carries 16 data bytes plus a checksum byte.
    ''' </summary>
    Public Class Fusion
        Public Const CON_BlockCount As Integer = 64

        Public Const CON_AllConfiguration As Integer = 0
        Public Const CON_DeviceConfiguration = 1
        Public Const CON_ProxrRelayMap = 2
        Public Const CON_Taralist = 3
        Public Const CON_ReactorStandard = 4
        Public Const CON_ReactorTLEE = 5
        Public Const CON_RemoteAccess = 6

        'Maximum Data SIZE that can be stored on the Fusion
        Public Const MAX_DATA_SIZE As Integer = &H8100


        ''' <summary>
        ''' Sends the 16 bytes of F to extended block _BlockID as the payload 00 04 LSB MSB, data,
        ''' checksum, all in one API frame; no acknowledgement is read here. F must hold at least 16
        ''' elements, and only the first 16 are sent.
        ''' </summary>
        Public Shared Sub SaveTLEEBlock(ByRef _ncd As NCD.NCDComponent, ByVal _BlockID As Integer, ByVal F As System.Array)
            Debug.Print("SaveTLEEBlock: " & _BlockID.ToString)

            Dim CheckSum As Integer = 0
            Dim iX As Integer = 0

            ' Clamps in place, so the caller's array changes too, because an array is a reference
            ' even when passed ByVal; 300 becomes 255 and -5 becomes 0, keeping every value a
            ' valid Byte for WriteBytesAPI.
            For iX = 0 To 15
                If F(iX) < 0 Then F(iX) = 0
                If F(iX) > 255 Then F(iX) = 255
            Next

            CheckSum = 0
            For iX = 0 To 15
                CheckSum += F(iX)
            Next
            ' Low byte of the sum: sixteen bytes of 0x20 add up to 0x200, giving a checksum of
            ' 0x00.
            CheckSum = CheckSum And &HFF


            ' GetLSB and GetMSB take UInt16, so _BlockID must be 0 to 65535; block 0x0102 goes out
            ' as 02 01.
            CaltaDex.WriteBytesAPI(_ncd, True, &H0, &H4, Math.GetLSB(_BlockID), Math.GetMSB(_BlockID), F(0), F(1), F(2), F(3), F(4), F(5), F(6), F(7), F(8), F(9), F(10), F(11), F(12), F(13), F(14), F(15), CheckSum)
            Debug.Print("END SaveTLEEBlock")
        End Sub

        ''' <summary>
        ''' Requests extended block _BlockID and returns a 17-element array holding 16 data bytes
        ''' and the received checksum. When the reply is missing or its checksum does not match, an
        ''' array is still returned with the 16 data positions set to 0xFF, so a failed load looks
        ''' like a block of all 0xFF.
        ''' </summary>
        Public Shared Function LoadTLEEBlock(ByRef _ncd As NCD.NCDComponent, ByVal _BlockID As Integer)
            Debug.Print("LoadTLEEBlock: " & _BlockID.ToString)
            Dim Block_Data As System.Array
            Dim CheckSum As Integer = 0
            Dim iX As Integer = 0

            ' The request payload 00 03 LSB MSB goes out in an API frame; ReadBytesAPI then
            ' accepts only a framed reply of exactly 17 bytes and returns Nothing for anything
            ' else.
            CaltaDex.WriteBytesAPI(_ncd, True, 0, 3, Math.GetLSB(_BlockID), Math.GetMSB(_BlockID))
            Block_Data = CaltaDex.ReadBytesAPI(_ncd, True, 17)
            If Block_Data IsNot Nothing Then
                If Block_Data.Length < 16 Then
                    Debug.Print(Block_Data.Length)
                End If
                For iX = 0 To 15
                    CheckSum += Block_Data(iX)
                Next
                CheckSum = CheckSum And &HFF

                ' Element 16 is the checksum sent by the controller; it must equal the low byte of
                ' the sum of elements 0 to 15.
                If CheckSum = Block_Data(16) Then
                    Debug.Print("Block Loaded")
                    Return Block_Data
                Else
                    Debug.Print("--------------> CKSUM ERROR: " & Block_Data(16) & " " & CheckSum)
                End If
            End If

            If Block_Data Is Nothing Then
                ' New Byte(16) has 17 elements (upper bound 16), the same shape as a successful
                ' reply.
                Block_Data = New Byte(16) {}
            End If
            ' After a checksum mismatch the received array is reused, so element 16 keeps the
            ' received checksum while the data positions are overwritten.
            For iX = 0 To 15
                Block_Data(iX) = &HFF
            Next

            Debug.Print("ERROR: LoadTLEEBlock")
            Return Block_Data
        End Function
    End Class

    ''' <summary>
    ''' Connection probing before configuration work: baud-rate discovery, a controller-type check
    ''' and a program/runtime mode check, all built on short FE-prefixed requests and one-byte or
    ''' four-byte replies.
    ''' </summary>
    Class DeviceInitialization

        'Try to connect at different baud rates if connection fails
        Public Shared Function Discover_Baud_Rate(ByRef _ncd As NCD.NCDComponent) As Boolean
            ' Tries the current baud rate, then 57600, then 9600, stopping at the first rate whose
            ' status reply is 0x55 or 0x56. Each rate is probed twice, and only the second reply
            ' is kept because the first is overwritten. If every rate fails the result is False
            ' and BaudRate is left at 9600.
            Dim Result As Boolean
            Dim Status As Integer = 0
            Status = Test_2WAY_RAW(_ncd)
            Status = Test_2WAY_RAW(_ncd)
            If (Status = &H55) Or (Status = &H56) Then
                Result = True
            Else
                ' BaudRate is changed on the connection object itself, so the new rate stays in
                ' effect for every later call.
                _ncd.BaudRate = 57600
                Status = Test_2WAY_RAW(_ncd)
                Status = Test_2WAY_RAW(_ncd)
                If (Status = &H55) Or (Status = &H56) Then
                    Result = True
                Else
                    _ncd.BaudRate = 9600
                    Status = Test_2WAY_RAW(_ncd)
                    Status = Test_2WAY_RAW(_ncd)
                    If (Status = &H55) Or (Status = &H56) Then
                        Result = True
                    End If
                End If
            End If

            Return Result
        End Function
        'check the existing firmware version
        Public Shared Function Test_Compatibility(ByRef _ncd As NCD.NCDComponent) As Boolean
            ' Sends FE F6 with a 1 ms gap after each byte, then reads four reply bytes; only the
            ' first is checked, and a value from 0x40 through 0x45 counts as compatible. Any other
            ' value shows a message box and returns False.
            Dim Result As Boolean = False
            _ncd.Purge()
            ' The pauses after purging and after flushing come before the four blocking reads,
            ' giving the reply time to arrive.
            System.Threading.Thread.Sleep(10)
            CaltaDex.WriteBytes(_ncd, 1, &HFE, &HF6)
            _ncd.SetTcpWritePace(1)
            _ncd.Flush()
            System.Threading.Thread.Sleep(10)
            Dim Code As Integer = _ncd.ReadByte()
            Dim Id As Integer = _ncd.ReadByte()
            Dim Major As Integer = _ncd.ReadByte()
            Dim Minor As Integer = _ncd.ReadByte()
            If Code >= &H40 And Code <= &H45 Then
                Result = True
            Else
                MsgBox("This software is not designed to work with the controller you are using.")
            End If
            Return Result
        End Function
        'Test Communication with the device and see if in the device is in conf mode
        Public Shared Function Test_2WAY_RAW(ByRef _ncd As NCD.NCDComponent) As Integer
            ' Sends FE 21 and returns the single reply byte, a status byte: 0x55 means runtime mode
            ' and 0x56 means program mode, as Test_For_Configuration_Mode reports.
            _ncd.Purge()
            CaltaDex.WriteBytes(_ncd, 1, &HFE, &H21)
            _ncd.SetTcpWritePace(1)
            _ncd.Flush()
            Dim Status As Integer = _ncd.ReadByte()
            Return Status
        End Function

        ''' <summary>
        ''' Polls the FE 21 status until it reads 0x55 or 0x56, then reports: 0x55 shows the
        ''' runtime-mode message and returns False, 0x56 returns True, and anything else shows a
        ''' communication message and returns False. A closed port returns False with no message.
        ''' </summary>
        Public Shared Function Test_For_Configuration_Mode(ByRef _ncd As NCD.NCDComponent) As Boolean
            Dim Result As Boolean = False
            Dim Retry As Integer = 0
            If (_ncd.IsOpen = False) Then
                Return False
            End If
            Dim Status As Integer
            While 1
                _ncd.Purge()
                CaltaDex.WriteBytes(_ncd, 1, &HFE, &H21)
                _ncd.SetTcpWritePace(1)
                _ncd.Flush()
                Status = _ncd.ReadByte()
                Debug.Print("Result of Communications " + Status.ToString)
                If (Status = &H55) Or (Status = &H56) Then
                    Exit While
                End If
                ' Retry counts failed polls, and the fourth failure ends the loop, so at most four
                ' requests are sent.
                Retry += 1
                If (Retry >= 4) Then
                    Exit While
                End If
            End While

            If (Status = &H55) Then
                MsgBox("Cannot Save.  Controller is in Runtime Mode and Must be Set to Program Mode.  Move PGM/RUN Jumpter to PGM positon and Try Again.")
                Result = False
                Return Result
            End If

            If (Status = &H56) Then
                Debug.Print("Controller is ready for this program.")
                Result = True
                Return Result
            Else
                MsgBox("Unable to Communicate with Controller.")
                Result = False
                Return Result
            End If
        End Function

    End Class

    ''' <summary>
    ''' Holds a 256-byte image as 16 blocks of 16 bytes and moves it between disk files and the
    ''' controller. Block n occupies bytes n*16 to n*16+15, so block 15 is bytes 240-255; To_Chip
    ''' and To_ChipFast skip it, and only the PROTECTED variants write it. The Shared methods work
    ''' on caller arrays and 16-bit extended block IDs instead of this image.
    ''' </summary>
    Public Class EEPROMIO

        Const Filter As String = "NCD EEPROM FILES(*.ncd)|*.ncd|All Files(*.*)|*.*"
        Const DefaultFilename As String = "EEPROM.ncd"

        ''' <summary>
        ''' EEPROM(255) declares 256 bytes; loading a file replaces the array with one whose length
        ''' comes from the file.
        ''' </summary>
        Public EEPROM(255) As Byte

        ''' <summary>
        ''' Opens in the executable's folder; OK writes the current image and returns True, while
        ''' Cancel returns False and writes nothing.
        ''' </summary>
        Public Function SaveDialog() As Boolean
            Dim ra As Boolean = False
            Dim sf As New SaveFileDialog
            sf.InitialDirectory = GetDefaultNCDFileFolder()
            sf.Filter = Filter
            sf.FileName = "EEPROM.NCD"

            If sf.ShowDialog() = Windows.Forms.DialogResult.OK Then
                SaveFile(sf.FileName, EEPROM)
                ra = True
            Else
                ra = False
            End If

            Return ra

        End Function
        ''' <summary>
        ''' Writes the image to EEPROM.ncd beside the executable without asking.
        ''' </summary>
        Public Sub SaveFileQuite()
            Dim F As String = GetDefaultNCDFilePath()
            SaveFile(F, EEPROM)
        End Sub
        ''' <summary>
        ''' The file holds little-endian Int32 values from BinaryWriter: version 1, the byte count,
        ''' then the bytes, then their full sum, not reduced to one byte. A 256-byte image of all
        ''' 0xFF stores 65280. FileMode.Create overwrites an existing file. Any failure reaches the
        ''' caller as a new exception reading "Write ncd file failure", without the original inside
        ''' it.
        ''' </summary>
        Public Sub SaveFile(ByVal filename As String, ByVal data() As Byte)
            Try
                Using bw As New BinaryWriter(File.Open(filename, FileMode.Create))

                    'write the Major Version
                    Dim Version As Integer = &H1
                    'write the Length of the Data
                    Dim Length As Integer = data.Length
                    'Write a CheckSum
                    Dim CheckSum As Integer = 0

                    bw.Write(Version)

                    bw.Write(Length)
                    bw.Write(data, 0, Length)

                    CheckSum = GetCheckSum(data)
                    bw.Write(CheckSum)

                    bw.Flush()
                    bw.Close()
                End Using
                ' Dumps the EEPROM field rather than data; the two are the same array when called
                ' from SaveDialog or SaveFileQuite.
                DumpEEPROM()
            Catch ex As Exception
                Throw New Exception("Write ncd file failure")
            End Try
        End Sub


        ''' <summary>
        ''' A missing or damaged file raises "Corrupt NCD File" from LoadFile before the assignment,
        ''' so EEPROM keeps its old contents.
        ''' </summary>
        Public Sub LoadFileQuite()
            Dim F As String = GetDefaultNCDFilePath()
            EEPROM = LoadFile(F)

        End Sub

        ''' <summary>
        ''' Reads the layout written by SaveFile and returns the stored bytes; the version is read
        ''' but not compared. A checksum mismatch, a missing file or a file too short for its Int32
        ''' fields all end up as one new exception reading "Corrupt NCD File".
        ''' </summary>
        Public Function LoadFile(ByVal filename As String) As Byte()
            Dim v_data As Byte() = Nothing
            Try
                Using br As New BinaryReader(File.Open(filename, FileMode.Open))

                    Dim Version As Integer = br.ReadInt32
                    Dim Length As Integer = br.ReadInt32
                    v_data = br.ReadBytes(Length)
                    Dim CheckSum As Integer = br.ReadInt32

                    ' GetCheckSum gives the unmasked sum, which is the value SaveFile stored.
                    If (CheckSum <> GetCheckSum(v_data)) Then
                        Throw New Exception("Corrupt NCD File")
                    End If

                    br.Close()
                End Using
            Catch ex As Exception
                Throw New Exception("Corrupt NCD File")
            End Try
            Return v_data
        End Function
        ''' <summary>
        ''' OK replaces the image with the chosen file's bytes and returns True; an unreadable file
        ''' throws out of this method instead of returning False, so True means the load succeeded.
        ''' </summary>
        Public Function LoadDialog() As Boolean
            Dim ra As Boolean = False
            Dim lf As New OpenFileDialog
            lf.InitialDirectory = GetDefaultNCDFileFolder()
            lf.FileName = DefaultFilename
            lf.Filter = Filter

            If lf.ShowDialog() = Windows.Forms.DialogResult.OK Then
                EEPROM = LoadFile(lf.FileName)
                ra = True
            Else
                ra = False
            End If
            Return ra

        End Function

        ''' <summary>
        ''' Prints the image as hex to the debug output with 16 bytes per line, so row n shows block
        ''' n.
        ''' </summary>
        Public Sub DumpEEPROM()
            Debug.Print("begin dump")
            Dim i As Integer = 0
            For i = 0 To EEPROM.Length - 1
                Debug.Write(Math.DecToHexString(EEPROM(i)) & " ")
                If i Mod 16 = 15 Then Debug.WriteLine("")
            Next
            Debug.Print("end dump")
        End Sub

        ''' <summary>
        ''' The folder of the running executable's manifest module; the dialogs start here, and the
        ''' quiet load and save use EEPROM.ncd in it.
        ''' </summary>
        Private Function GetDefaultNCDFileFolder() As String
            Dim a As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
            Dim f As String = Path.GetDirectoryName(a.ManifestModule.FullyQualifiedName)

            Return f
        End Function
        Private Function GetDefaultNCDFilePath()
            Return GetDefaultNCDFileFolder() + "\EEPROM.ncd"
        End Function

        ''' <summary>
        ''' Plain Integer sum that is not masked to 8 bits; 256 bytes can add up to at most 65280,
        ''' well inside Integer range.
        ''' </summary>
        Private Function GetCheckSum(ByVal a() As Byte) As Integer
            Dim i As Integer = 0
            Dim cs As Integer = 0

            For i = 0 To a.Length - 1
                cs = cs + a(i)
            Next

            Return cs
        End Function

        ''' <summary>
        ''' Writes block _block of the image using the command 00 02 block, then 16 data bytes with
        ''' 10 ms gaps, then their one-byte checksum; a reply of 0x55 means stored. Up to four
        ''' attempts are made. A closed port returns False, and block 15 returns True with nothing
        ''' sent. _block*16+15 must stay inside EEPROM.
        ''' </summary>
        Public Function To_Chip(ByRef _ncd As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim Done As Boolean = False
            Dim retry As Integer = 0

            While 1
                Done = False

                Dim readByte As Integer
                Dim i As Integer
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Done
                End If
                If (_block = 15) Then
                    Debug.Print("Block 15 Cannot be Stored by this Function...Quietyly Emulating Storage of this block...")
                    Done = True
                    Return Done
                End If

                _ncd.Purge()
                ' WriteBytes sleeps 2 ms after each command byte, and DELA then waits a further 10
                ' ms before the data.
                CaltaDex.WriteBytes(_ncd, &H2, &H0, &H2, _block)
                _ncd.SetTcpWritePace(2)
                _ncd.Flush()
                DELA()
                Dim _checksum As Integer = 0

                For i = 0 To 15
                    _ncd.WriteByte(EEPROM((i + (_block * 16))))
                    DELA()
                    _checksum += EEPROM(i + (_block * 16))
                Next
                ' Low byte of the data sum: bytes adding up to 0x3A7 give a checksum of 0xA7.
                _checksum = _checksum And &HFF
                _ncd.WriteByte(_checksum)
                readByte = _ncd.ReadByte()
                ' Only 0x55 counts as success; any other reply value is a failed attempt.
                If readByte = &H55 Then
                    Done = True
                Else
                    ' retry reaches 4 on the fourth failure and falls through to Exit While with
                    ' Done False, so four attempts are made in total.
                    retry += 1
                    Debug.Print("retry " + retry.ToString)
                    If (retry < 4) Then
                        Continue While
                    End If
                End If
                Exit While
            End While


            Return Done
        End Function

        ''' <summary>
        ''' Same exchange as To_Chip but without the pauses: the command goes out in one WriteBytes
        ''' call and the 16 data bytes are written back to back.
        ''' </summary>
        Public Function To_ChipFast(ByRef _ncd As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim Done As Boolean = False
            Dim retry As Integer = 0

            While 1
                Done = False

                Dim readByte As Integer
                Dim i As Integer
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Done
                End If
                If (_block = 15) Then
                    Debug.Print("Block 15 Cannot be Stored by this Function...Quietyly Emulating Storage of this block...")
                    Done = True
                    Return Done
                End If

                _ncd.Purge()
                _ncd.WriteBytes(New Byte() {&H0, &H2, _block})
                _ncd.Flush()


                Dim _checksum As Integer = 0

                For i = 0 To 15
                    _ncd.WriteByte(EEPROM((i + (_block * 16))))
                    _checksum += EEPROM(i + (_block * 16))
                Next
                _checksum = _checksum And &HFF
                _ncd.WriteByte(_checksum)
                readByte = _ncd.ReadByte()
                If readByte = &H55 Then
                    Done = True
                Else
                    retry += 1
                    Debug.Print("retry " + retry.ToString)
                    If (retry < 4) Then
                        Continue While
                    End If
                End If
                Exit While
            End While


            Return Done
        End Function

        ''' <summary>
        ''' Writes blockData(0..15) to extended block _blockId with the command 00 04 LSB MSB, sent
        ''' byte by byte with pauses as in To_Chip, and waits for 0x55; up to four attempts. It does
        ''' not touch the EEPROM image, and unlike To_Chip it sends no Purge first.
        ''' </summary>
        Public Shared Function To_EEPROM_Chip(ByRef _ncd As NCD.NCDComponent, ByVal _blockId As Integer, ByVal blockData() As Byte) As Boolean
            Dim Done As Boolean = False
            Dim retry As Integer = 0

            While 1
                Done = False

                Dim readByte As Integer
                Dim i As Integer
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Done
                End If

                ' The block number goes out low byte first: block 300 (0x012C) is sent as 2C 01.
                CaltaDex.WriteBytes(_ncd, &H2, &H0, &H4, Math.GetLSB(_blockId), Math.GetMSB(_blockId))
                _ncd.SetTcpWritePace(2)
                _ncd.Flush()
                DELA()
                Dim _checksum As Integer = 0

                For i = 0 To 15
                    _ncd.WriteByte(blockData(i))
                    DELA()
                    _checksum += blockData(i)
                Next
                _checksum = _checksum And &HFF
                _ncd.WriteByte(_checksum)
                readByte = _ncd.ReadByte()
                If readByte = &H55 Then
                    Done = True
                Else
                    retry += 1
                    If (retry < 4) Then
                        Continue While
                    End If
                End If
                Exit While
            End While
            Return Done
        End Function
        ''' <summary>
        ''' Same extended write, but the 21-byte payload (00 04 LSB MSB, 16 data bytes, data
        ''' checksum) goes out as one API frame, and the 0x55 reply must also arrive framed. A
        ''' missing or malformed reply comes back from ReadByteAPI as -1 and counts as a failed
        ''' attempt.
        ''' </summary>
        Public Shared Function To_EEPROM_ChipFast(ByRef _ncd As NCD.NCDComponent, ByVal _blockId As Integer, ByVal blockData() As Byte) As Boolean
            Dim Done As Boolean = False
            Dim retry As Integer = 0

            While 1
                Done = False

                Dim readByte As Integer
                Dim i As Integer
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Done
                End If

                Dim l As New ArrayList
                l.Add(&H0)
                l.Add(&H4)
                l.Add(Math.GetLSB(_blockId))
                l.Add(Math.GetMSB(_blockId))
                Dim _checksum As Integer = 0

                For i = 0 To 15
                    l.Add(blockData(i))
                    _checksum += blockData(i)
                Next
                _checksum = _checksum And &HFF
                l.Add(_checksum)

                ' WriteBytesAPI takes Byte(), so the ArrayList's mixed boxed Integer and Byte
                ' items are converted to Byte one by one here.
                Dim d(l.Count - 1) As Byte

                For i = 0 To l.Count - 1
                    d(i) = l(i)
                Next
                ' The frame adds its own checksum over AA, the length 21 and the payload, on top
                ' of the block checksum already inside the payload.
                CaltaDex.WriteBytesAPI(_ncd, True, d)
                _ncd.SetTcpWritePace(0)
                _ncd.Flush()
                readByte = CaltaDex.ReadByteAPI(_ncd, True)
                If readByte = &H55 Then
                    Done = True
                Else
                    Debug.Print(readByte.ToString)
                    retry += 1
                    Debug.Print("retry save to eeprom " & retry)
                    If (retry < 4) Then
                        Continue While
                    End If
                End If
                Exit While
            End While
            Return Done
        End Function
        ''' <summary>
        ''' Writes image block 15 (bytes 240-255) with the command 00 02 0F, using the same checksum
        ''' and 0x55 acknowledgement; any other block number returns False with nothing sent. Up to
        ''' four attempts, with no Purge before the command.
        ''' </summary>
        Public Function To_Chip_PROTECTED(ByRef _ncd As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim Done As Boolean = False
            Dim retry As Integer = 0

            While 1
                Done = False

                Dim readByte As Integer
                Dim i As Integer
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Done
                End If
                If Not (_block = 15) Then
                    Debug.Print("This Function Only Works for Block 15")
                    Done = False
                    Return Done
                End If


                CaltaDex.WriteBytes(_ncd, &H2, &H0, &H2, &HF)
                _ncd.SetTcpWritePace(2)
                _ncd.Flush()
                Dim _checksum As Integer = 0

                For i = 0 To 15
                    _ncd.WriteByte(EEPROM((i + (_block * 16))))
                    DELA()
                    _checksum += EEPROM(i + (_block * 16))
                Next
                _checksum = _checksum And &HFF
                _ncd.WriteByte(_checksum)
                readByte = _ncd.ReadByte()
                If readByte = &H55 Then
                    Done = True
                Else
                    retry += 1
                    If (retry < 4) Then
                        Continue While
                    End If
                End If
                Exit While
            End While


            Return Done
        End Function


        ''' <summary>
        ''' Fast block-15 write: there are no pauses, but a Flush after every data byte sends each
        ''' one out on its own.
        ''' </summary>
        Public Function To_Chip_ProtectedFast(ByRef _ncd As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim Done As Boolean = False
            Dim retry As Integer = 0

            While 1
                Done = False

                Dim readByte As Integer
                Dim i As Integer
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Done
                End If
                If Not (_block = 15) Then
                    Debug.Print("This Function Only Works for Block 15")
                    Done = False
                    Return Done
                End If


                _ncd.WriteBytes(New Byte() {&H0, &H2, &HF})
                _ncd.SetTcpWritePace(0)
                _ncd.Flush()
                Dim _checksum As Integer = 0

                For i = 0 To 15
                    _ncd.WriteByte(EEPROM((i + (_block * 16))))
                    _ncd.Flush()
                    _checksum += EEPROM(i + (_block * 16))
                Next
                _checksum = _checksum And &HFF
                _ncd.WriteByte(_checksum)
                _ncd.Flush()
                readByte = _ncd.ReadByte()
                If readByte = &H55 Then
                    Done = True
                Else
                    retry += 1
                    If (retry < 4) Then
                        Continue While
                    End If
                End If
                Exit While
            End While


            Return Done
        End Function

        ''' <summary>
        ''' Reads controller block _block into the image with the command 00 01 block, waiting 50 ms
        ''' before the reply and 30 ms between data bytes, then compares the received checksum with
        ''' the low byte of the data sum. Up to ten attempts are made, and an exception during an
        ''' attempt counts as a failure. Bytes go straight into EEPROM, so a failed attempt leaves
        ''' whatever arrived in the image.
        ''' </summary>
        Public Function From_Chip(ByRef _ncd As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim Result As Boolean = False
            Dim retryIfError As Integer = 0

            While 1

                Dim retry As Integer = 0
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Result
                End If
                Try
                    'send read command
                    'set delay 
                    _ncd.SetTcpWritePace(2)
                    CaltaDex.WriteBytes(_ncd, &H2, &H0, &H1, _block)
                    _ncd.Flush()
                    System.Threading.Thread.Sleep(50)

                    Dim i As Integer
                    Dim _checksum As Integer = 0
                    Dim receivedCheckSum As Byte

                    For i = 0 To 15
                        EEPROM((i + (_block * 16))) = _ncd.ReadByte()
                        _checksum += EEPROM((i + (_block * 16)))
                        System.Threading.Thread.Sleep(30)
                    Next
                    _checksum = _checksum And &HFF

                    receivedCheckSum = _ncd.ReadByte()
                    If receivedCheckSum = _checksum Then
                        Debug.Print("CORRECT" + _block.ToString)
                        Result = True
                        retry = 0
                    Else
                        Debug.Print("ERROR: CHECKSUM")
                        ' retry 1 marks a checksum failure and 2 a communication error; both are
                        ' handled the same way below.
                        retry = 1
                    End If

                Catch ex As Exception
                    Debug.Print("Communication Error.")
                    retry = 2
                End Try

                If (retry > 0) Then
                    'error occured
                    'print to screen, possibly retry
                    Debug.Print("RETRY ERROR")
                    retryIfError += 1
                    ' retryIfError reaches 10 on the tenth failure, which ends the loop with
                    ' Result False.
                    If (retryIfError < 10) Then
                        Continue While
                    End If
                End If
                Exit While
            End While
            Return Result
        End Function

        ''' <summary>
        ''' Same as From_Chip without the 50 ms and 30 ms waits, and with the three command bytes
        ''' sent in one WriteBytes call.
        ''' </summary>
        Public Function From_ChipFast(ByRef _ncd As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim Result As Boolean = False
            Dim retryIfError As Integer = 0

            While 1

                Dim retry As Integer = 0
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Result
                End If
                Try
                    'send read command
                    'set delay 
                    _ncd.SetTcpWritePace(2)
                    _ncd.WriteBytes(New Byte() {&H0, &H1, _block})
                    _ncd.Flush()
                    Dim i As Integer
                    Dim _checksum As Integer = 0
                    Dim receivedCheckSum As Byte

                    For i = 0 To 15
                        EEPROM((i + (_block * 16))) = _ncd.ReadByte()
                        _checksum += EEPROM((i + (_block * 16)))
                    Next
                    _checksum = _checksum And &HFF

                    receivedCheckSum = _ncd.ReadByte()
                    If receivedCheckSum = _checksum Then
                        Debug.Print("CORRECT" + _block.ToString)
                        Result = True
                        retry = 0
                    Else
                        Debug.Print("ERROR: CHECKSUM")
                        retry = 1
                    End If

                Catch ex As Exception
                    Debug.Print("Communication Error.")
                    retry = 2
                End Try

                If (retry > 0) Then
                    'error occured
                    'print to screen, possibly retry
                    Debug.Print("RETRY ERROR")
                    retryIfError += 1
                    If (retryIfError < 10) Then
                        Continue While
                    End If
                End If
                Exit While
            End While
            Return Result
        End Function

        ''' <summary>
        ''' Single-attempt read of block _block into a new 16-byte array that leaves the image
        ''' alone; a closed port, a checksum mismatch or an exception returns Nothing.
        ''' </summary>
        Public Shared Function ReadBlock(ByRef _ncd As NCD.NCDComponent, ByRef _block As Byte) As Byte()
            Dim x(15) As Byte

            If (_ncd.IsOpen = False) Then
                Debug.Print("Port is not opened")
                Return Nothing
            End If
            Try
                'send read command
                'set delay 
                CaltaDex.WriteBytes(_ncd, &H2, &H0, &H1, _block)

                _ncd.SetTcpWritePace(2)
                _ncd.Flush()
                _ncd.SetTcpWritePace(0)
                DELA()
                Dim i As Integer
                Dim _checksum As Integer = 0
                Dim receivedCheckSum As Byte

                For i = 0 To 15
                    x(i) = _ncd.ReadByte()
                    _checksum += x(i)
                Next
                _checksum = _checksum And &HFF

                receivedCheckSum = _ncd.ReadByte()
                If receivedCheckSum = _checksum Then
                    Debug.Print("CORRECT" + _block.ToString)

                Else
                    Debug.Print("ERROR: CHECKSUM")
                    x = Nothing
                End If

            Catch ex As Exception
                Debug.Print("Communication Error.")
                x = Nothing
            End Try

            Return x
        End Function

        ''' <summary>
        ''' Single-attempt write of blockData to block _blockId, which must fit in one byte because
        ''' WriteBytes takes Bytes. Over a COM port the data bytes go out one at a time with 10 ms
        ''' gaps; otherwise the array is sent in one write. Returns True only when the reply is
        ''' 0x55.
        ''' </summary>
        Public Shared Function WriteBlock(ByRef _ncd As NCD.NCDComponent, ByVal _blockId As Integer, ByVal blockData() As Byte) As Boolean
            Dim Result As Boolean = False


            If (_ncd.IsOpen = False) Then
                Debug.Print("Port is not opened")
                Return Result
            End If

            _ncd.Purge()
            CaltaDex.WriteBytes(_ncd, &H2, &H0, &H2, _blockId)
            _ncd.SetTcpWritePace(2)
            _ncd.Flush()

            If (_ncd.UsingComPort) Then
                Dim i As Integer
                Dim _checksum As Integer = 0
                For i = 0 To 15
                    _ncd.WriteByte(blockData(i))
                    DELA()
                    _checksum += blockData(i)
                Next
                _checksum = _checksum And &HFF
                _ncd.WriteByte(_checksum)
            Else
                Dim i As Integer
                Dim _checksum As Integer = 0
                ' The whole array is sent, but the checksum covers only the first 16 bytes, so the
                ' acknowledgement matches only when blockData is exactly 16 long.
                _ncd.WriteBytes(blockData)
                For i = 0 To 15
                    _checksum += blockData(i)
                Next
                _checksum = _checksum And &HFF
                _ncd.WriteByte(_checksum)
            End If


            Dim readByte As Integer
            readByte = _ncd.ReadByte()


            If (readByte = &H55) Then
                Result = True
            Else
                Result = False
            End If

            Return Result
        End Function
        ''' <summary>
        ''' Reads extended block _blockNo (00 03, low byte, high byte) into a new 16-byte array,
        ''' with up to 10 attempts. After a checksum failure or a communication error the array is
        ''' dropped and reallocated on the next attempt, so a final failure returns Nothing.
        ''' </summary>
        Public Shared Function From_EEPROM_Chip(ByRef _ncd As NCD.NCDComponent, ByVal _blockNo As UInt16) As Byte()
            Dim Result As Boolean = False
            Dim retryIfError As Integer = 0
            Dim x(15) As Byte

            While 1

                Dim retry As Integer = 0
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Nothing
                End If
                Try
                    If x Is Nothing Then
                        x = New Byte(15) {}
                    End If
                    'send read command
                    'set delay 
                    CaltaDex.WriteBytes(_ncd, &H2, &H0, &H3, Math.GetLSB(_blockNo), Math.GetMSB(_blockNo))

                    _ncd.SetTcpWritePace(2)
                    _ncd.Flush()

                    Dim i As Integer
                    Dim _checksum As Integer = 0
                    Dim receivedCheckSum As Byte

                    For i = 0 To 15
                        x(i) = _ncd.ReadByte()
                        _checksum += x(i)
                    Next
                    _checksum = _checksum And &HFF

                    receivedCheckSum = _ncd.ReadByte()
                    If receivedCheckSum = _checksum Then
                        Debug.Print("CORRECT")
                        Result = True
                        retry = 0
                    Else
                        Debug.Print("ERROR: CHECKSUM")
                        x = Nothing
                        retry = 1
                    End If

                Catch ex As Exception
                    Debug.Print("Communication Error.")
                    x = Nothing
                    retry = 2
                End Try

                If (retry > 0) Then
                    'error occured
                    'print to screen, possibly retry
                    Debug.Print("RETRY ERROR")
                    retryIfError += 1
                    If (retryIfError < 10) Then
                        Continue While
                    End If
                End If
                Exit While
            End While
            Return x
        End Function

        ''' <summary>
        ''' Same retry logic and result as From_EEPROM_Chip, except that the four command bytes go
        ''' out in one WriteBytes call instead of with 2 ms between them; after ten failures the
        ''' result is Nothing.
        ''' </summary>
        Public Shared Function From_EEPROM_ChipFast(ByRef _ncd As NCD.NCDComponent, ByVal _blockNo As UInt16) As Byte()
            Dim Result As Boolean = False
            Dim retryIfError As Integer = 0
            Dim x(15) As Byte

            While 1

                Dim retry As Integer = 0
                If (_ncd.IsOpen = False) Then
                    Debug.Print("Port is not opened")
                    Return Nothing
                End If
                Try
                    If x Is Nothing Then
                        x = New Byte(15) {}
                    End If
                    'send read command
                    'set delay 
                    _ncd.WriteBytes(New Byte() {&H0, &H3, Math.GetLSB(_blockNo), Math.GetMSB(_blockNo)})

                    _ncd.SetTcpWritePace(2)
                    _ncd.Flush()

                    Dim i As Integer
                    Dim _checksum As Integer = 0
                    Dim receivedCheckSum As Byte

                    For i = 0 To 15
                        x(i) = _ncd.ReadByte()
                        _checksum += x(i)
                    Next
                    _checksum = _checksum And &HFF

                    receivedCheckSum = _ncd.ReadByte()
                    If receivedCheckSum = _checksum Then
                        Debug.Print("CORRECT")
                        Result = True
                        retry = 0
                    Else
                        Debug.Print("ERROR: CHECKSUM")
                        x = Nothing
                        retry = 1
                    End If

                Catch ex As Exception
                    Debug.Print("Communication Error.")
                    x = Nothing
                    retry = 2
                End Try

                If (retry > 0) Then
                    'error occured
                    'print to screen, possibly retry
                    Debug.Print("RETRY ERROR")
                    retryIfError += 1
                    If (retryIfError < 10) Then
                        Continue While
                    End If
                End If
                Exit While
            End While
            Return x
        End Function
        ''' <summary>
        ''' Fixed 10 ms pause used between paced bytes in the block transfers.
        ''' </summary>
        Public Shared Sub DELA()
            System.Threading.Thread.Sleep(10)
        End Sub

    End Class




    ''' <summary>
    ''' Text of the frame sent by the latest WriteBytesAPI call; LastRecString holds the text of the
    ''' latest frame read by ReadBytesAPI, Read_Digi_900HP_APIFrame or ReadUnknownNumberOfBytesAPI.
    ''' Both are Shared, so every connection overwrites the same strings, and a failed read leaves
    ''' only the text gathered before it stopped.
    ''' </summary>
    Shared LastSendString As String
    Shared LastRecString As String

    ''' <summary>
    ''' Writes the data one byte per WriteByte call and sleeps sleep milliseconds after each byte,
    ''' the last one included; with sleep 0 the bytes still go out one at a time.
    ''' </summary>
    Public Shared Sub WriteBytes(ByRef ncdObj As NCD.NCDComponent, ByVal sleep As Integer, ByVal ParamArray data() As Byte)
        Dim i As Integer
        For i = 0 To data.Length - 1
            ncdObj.WriteByte(data(i))
            System.Threading.Thread.Sleep(sleep)
        Next
    End Sub

    ''' <summary>
    ''' 0 selects decimal trace text and any other value selects hex.
    ''' </summary>
    Private Shared StringFormat As Integer = 0
    Public Shared Sub SetStringFormat(ByVal format As Integer)
        StringFormat = format
    End Sub

    ''' <summary>
    ''' The trace strings are replaced by the next send or read, so they must be fetched right after
    ''' the exchange of interest.
    ''' </summary>
    Public Shared Function GetLastTransmitString() As String
        Return LastSendString
    End Function

    Public Shared Function GetLastReceivingString() As String
        Return LastRecString
    End Function


    ''' <summary>
    ''' 170 becomes "170 " in decimal mode and "0xAA " in hex mode; the trailing space separates
    ''' bytes in the trace.
    ''' </summary>
    Private Shared Function GetShowString(ByVal num As Integer) As String
        If (StringFormat = 0) Then
            Return num.ToString + " "
        Else
            Return String.Format("0x{0:X2} ", num)
        End If
    End Function

    ''' <summary>
    ''' Purges the connection, then in API mode sends AA, the payload length, the payload and a
    ''' checksum equal to (0xAA + length + payload sum) mod 256; otherwise it sends the payload
    ''' bare. Payload FE 21 goes out as AA 02 FE 21 CB, because 0xAA+0x02+0xFE+0x21 = 459 and 459
    ''' mod 256 = 203. The result is True on every path.
    ''' </summary>
    Public Shared Function WriteBytesAPI(ByRef ncdObj As NCD.NCDComponent, ByVal UsingAPI As Boolean, ByVal ParamArray data() As Byte) As Boolean
        LastSendString = ""
        ncdObj.Purge()
        If (UsingAPI = True) Then

            ncdObj.SetTcpWritePace(0)
            Dim l As New System.Collections.ArrayList
            l.Add(&HAA)
            LastSendString += GetShowString(&HAA)
            l.Add(data.Length)
            LastSendString += GetShowString(data.Length)
            l.AddRange(data)
            Dim sum As Integer = &HAA + data.Length
            Dim i As Integer
            For i = 0 To data.Length - 1
                sum += data(i)
                LastSendString += GetShowString(data(i))
            Next

            sum = sum Mod &H100
            l.Add(sum)
            LastSendString += GetShowString(sum)

            ' Each list item converts to Byte here, so the payload length must be 255 or less to
            ' fit in the length byte.
            Dim d(l.Count - 1) As Byte
            Debug.Print("API START")
            For i = 0 To l.Count - 1
                d(i) = l(i)
                Debug.Print(d(i).ToString)
            Next
            Debug.Print("API STOP")
            ncdObj.WriteBytes(d)
            ncdObj.Flush()
        Else

            ncdObj.WriteBytes(data)
            ncdObj.Flush()
            For Each d As Integer In data
                LastSendString += GetShowString(d)
            Next
        End If

        Return True

    End Function


    ''' <summary>
    ''' Calls the connection's Sleep(200), then in API mode reads AA, a length that must equal
    ''' bytesCount, the payload, and a checksum worked out as in WriteBytesAPI; a header, length or
    ''' checksum mismatch purges the connection and returns Nothing. A payload read of -1 returns
    ''' Nothing without purging. The result holds exactly bytesCount bytes, without header, length
    ''' or checksum.
    ''' </summary>
    Public Shared Function ReadBytesAPI(ByRef ncdObj As NCD.NCDComponent, ByVal UsingAPI As Boolean, ByVal bytesCount As Integer) As Byte()
        LastRecString = ""


        ncdObj.Sleep(200)
        Dim l As New System.Collections.ArrayList
        If (UsingAPI = True) Then

            Dim sum As Integer = 0
            Dim header As Integer = ncdObj.ReadByte()

            If (header <> &HAA) Then
                ncdObj.Purge()
                Return Nothing
            End If
            LastRecString += GetShowString(&HAA)

            Dim length_ As Integer = ncdObj.ReadByte()
            ' A wrong length is rejected before any payload is read, and the purge drops the rest
            ' of that frame.
            If (length_ <> bytesCount) Then
                ncdObj.Purge()
                Return Nothing
            End If
            LastRecString += GetShowString(length_)

            sum = &HAA + length_

            Dim i As Integer
            For i = 0 To bytesCount - 1
                Dim a As Integer = ncdObj.ReadByte()
                If a = -1 Then Return Nothing
                l.Add(a)
                sum += a
                LastRecString += GetShowString(a)
            Next

            Dim crc As Integer = ncdObj.ReadByte()
            If (crc = -1) Or (crc <> sum Mod &H100) Then
                ncdObj.Purge()
                Return Nothing
            End If

            LastRecString += GetShowString(crc)

        Else

            Dim i As Integer
            For i = 0 To bytesCount - 1
                Dim a As Integer = ncdObj.ReadByte()
                If a = -1 Then Return Nothing
                l.Add(a)
                LastRecString += GetShowString(a)
            Next
        End If

        Dim d(bytesCount - 1) As Byte

        Dim j As Integer
        For j = 0 To bytesCount - 1
            d(j) = l(j)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Reads a frame that starts with 0x7E, followed by a two-byte length (high byte first), that
    ''' many payload bytes, and a checksum equal to 0xFF minus the low byte of the payload sum; the
    ''' length bytes are not summed. A payload sum of 0x1A3 needs checksum 0xFF - 0xA3 = 0x5C. The
    ''' result puts the length in element 0 and the payload in elements 1 onward; a bad start byte
    ''' or checksum purges and returns Nothing.
    ''' </summary>
    Public Shared Function Read_Digi_900HP_APIFrame(ByRef ncdObj As NCD.NCDComponent) As Object
        LastRecString = ""
        Dim l As New System.Collections.ArrayList
        Dim lengthMsb As Integer
        Dim lengthLsb As Integer
        Dim length_ As Integer
        Dim placeHolder As Integer
        Dim header As Integer = ncdObj.ReadByte()

        If (header <> &H7E) Then
            ncdObj.Purge()
            Return Nothing
        End If
        LastRecString += GetShowString(&H7E)

        lengthMsb = ncdObj.ReadByte()
        LastRecString += GetShowString(lengthMsb)
        lengthLsb = ncdObj.ReadByte()
        LastRecString += GetShowString(lengthLsb)
        length_ = lengthMsb * 256 + lengthLsb

        Dim sum As Integer = 0
        ' placeHolder (0) fills list index 0 so that list index i matches payload byte i in the
        ' copy below.
        l.Add(placeHolder)

        Dim i As Integer
        For i = 1 To length_
            Dim a As Integer = ncdObj.ReadByte()
            l.Add(a)
            sum += a
            LastRecString += GetShowString(a)
        Next

        Dim crc As Integer = ncdObj.ReadByte()
        If (crc = -1) Or (crc <> &HFF - (sum Mod &H100)) Then
            ncdObj.Purge()
            Return Nothing
        End If
        LastRecString += GetShowString(crc)

        ' d(length_) has length_+1 elements; element 0 takes the length, which has to fit in a
        ' Byte.
        Dim d(length_) As Byte
        d(0) = length_
        For i = 1 To length_
            d(i) = l(i)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Reads a reply of unknown length. In API mode it takes AA, a one-byte length, that many bytes
    ''' and the same checksum as ReadBytesAPI; without API mode it reads raw bytes until a read
    ''' returns -1 or 256 bytes have arrived. Element 0 of the result holds the byte count, so the
    ''' frame AA 02 12 34 F2 returns {2, 0x12, 0x34}.
    ''' </summary>
    Public Shared Function ReadUnknownNumberOfBytesAPI(ByRef ncdObj As NCD.NCDComponent, ByVal UsingAPI As Boolean) As Byte()
        LastRecString = ""
        Dim l As New System.Collections.ArrayList
        Dim length_ As Integer
        Dim placeHolder As Integer

        If (UsingAPI = True) Then
            Dim header As Integer = ncdObj.ReadByte()
            If (header <> &HAA) Then
                ncdObj.Purge()
                Return Nothing
            End If
            LastRecString += GetShowString(&HAA)

            length_ = ncdObj.ReadByte()
            LastRecString += GetShowString(length_)

            Dim sum As Integer = &HAA + length_
            l.Add(placeHolder)

            Dim i As Integer
            For i = 1 To length_
                Dim a As Integer = ncdObj.ReadByte()
                l.Add(a)
                sum += a
                LastRecString += GetShowString(a)
            Next

            Dim crc As Integer = ncdObj.ReadByte()
            If (crc = -1) Or (crc <> sum Mod &H100) Then
                ncdObj.Purge()
                Return Nothing
            End If
            LastRecString += GetShowString(crc)
        Else
            l.Add(placeHolder)
            Dim i As Integer
            For i = 0 To 255
                Dim a As Integer = ncdObj.ReadByte()
                If a = -1 Then
                    Exit For
                End If
                l.Add(a)
                LastRecString += GetShowString(a)
            Next
            length_ = l.Count - 1
        End If

        Dim d(length_) As Byte
        d(0) = length_
        Dim j As Integer
        For j = 1 To length_
            d(j) = l(j)
        Next
        Return d
    End Function

    ''' <summary>
    ''' Reads a one-byte framed reply through ReadBytesAPI; -1 marks any failure and cannot clash
    ''' with a real byte value, which is 0 to 255.
    ''' </summary>
    Public Shared Function ReadByteAPI(ByRef ncdObj As NCD.NCDComponent, ByVal UsingAPI As Boolean) As Integer
        Dim Result As Integer = -1
        Dim d As Byte() = ReadBytesAPI(ncdObj, UsingAPI, 1)
        If d Is Nothing Then
            Return -1
        End If
        Result = d(0)
        Return Result
    End Function

    ''' <summary>
    ''' Sends FE 38, the start address high byte then low byte, and then Bytes in one API frame, and
    ''' expects a framed one-byte reply; Start 0x0123 gives FE 38 01 23 followed by the data.
    ''' Returns the one-byte reply array as an Object, or Nothing after a firmware message box when
    ''' no valid reply arrives.
    ''' </summary>
    Public Shared Function StoreExtendedEEPROMonCPU(ByRef ncdObj As NCD.NCDComponent, ByVal Start As Integer, ByVal ParamArray Bytes() As Byte) As Object
        Debug.Print("Writing Extended EEPROM DEBUG")
        Dim Result As Object = Nothing
        ' Masking before dividing by 256 gives an exact quotient, so CInt yields the high byte:
        ' 0x1234 gives 0x12. Bits above 15 are dropped.
        Dim MSB As Integer = CInt((Start And &HFF00) / 256)
        Dim LSB As Integer = Start And &HFF
        ' Upper bound Bytes.Length + 3 gives four header bytes plus the data.
        Dim Command(Bytes.Length + 3) As Byte
        Command(0) = &HFE
        Command(1) = &H38
        Command(2) = MSB
        Command(3) = LSB
        Array.Copy(Bytes, 0, Command, 4, Bytes.Length)
        WriteBytesAPI(ncdObj, True, Command)
        Dim Reply As Byte() = ReadBytesAPI(ncdObj, True, 1)
        If Reply IsNot Nothing Then
            Debug.Print(Reply.ToString)
            Result = Reply
        Else
            MsgBox("Firmware Update Required for Fusion Controller: Unable to store extended data (CaltaDex.StoreExtendedEEPROMonCPU")
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Requests Length bytes from address Start with FE 37 MSB LSB Length and returns the framed
    ''' reply's payload, or Nothing when the reply is missing, has a different length or fails its
    ''' checksum. Length is sent as a single byte, so it must be 0 to 255.
    ''' </summary>
    Public Shared Function ReadExtendedEEPROMonCPU(ByRef ncdObj As NCD.NCDComponent, ByVal Start As Integer, ByVal Length As Integer) As Byte()
        Dim MSB As Integer = CInt((Start And &HFF00) / 256)
        Dim LSB As Integer = Start And &HFF
        WriteBytesAPI(ncdObj, True, &HFE, &H37, MSB, LSB, Length)
        Dim Result As Byte() = ReadBytesAPI(ncdObj, True, Length)
        Return Result
    End Function

    ''' <summary>
    ''' Runs I2C transactions through the controller with command byte BC inside an API frame and
    ''' turns the controller's four-byte error reply into text in I2CError.
    ''' </summary>
    Public Class I2C
        ''' <summary>
        ''' Message from the most recent Write or Read; both reset it to empty at the start, and it
        ''' stays empty after a normal reply.
        ''' </summary>
        Private Shared I2CError As String = ""

        ''' <summary>
        ''' Builds BC, the port plus 50, the data count plus 1, the 7-bit Address shifted left with
        ''' bit 0 clear, the data, and a receive count of 0. Port 0, address 0x48 and one data byte
        ''' 0x10 give BC 32 02 90 10 00 before framing. Returns the reply from
        ''' ReadUnknownNumberOfBytesAPI, with its count in element 0, whether or not it is an error
        ''' package, or Nothing when no valid frame arrives.
        ''' </summary>
        Public Shared Function Write(ByRef ncdObj As NCD.NCDComponent, ByVal I2C_Port As Integer, ByVal Address As Integer, ByVal ParamArray TXDAT() As Byte) As Byte()
            Dim Result As Byte() = Nothing
            Dim Port As Integer = I2C_Port + 50
            Dim WriteAddress As Integer = Address * 2
            Dim Count As Integer = TXDAT.Length
            Dim RXCount As Integer = 0
            ' Upper bound Count + 4 gives Count + 5 elements: four header bytes, Count data bytes
            ' and one receive count.
            Dim Command(Count + 4) As Byte
            I2CError = ""
            Command(0) = &HBC
            Command(1) = Port
            Command(2) = Count + 1
            Command(3) = WriteAddress
            Command(Count + 4) = RXCount
            Dim Reply As Byte()
            Dim i As Integer
            For i = 0 To Count - 1
                Command(i + 4) = TXDAT(i)
            Next
            CaltaDex.WriteBytesAPI(ncdObj, True, Command)
            Reply = CaltaDex.ReadUnknownNumberOfBytesAPI(ncdObj, True)
            If Reply IsNot Nothing Then
                ' An error package is the four bytes BC x y 43, and the x y pair picks the
                ' message; an unknown pair keeps the generic "Error Package" text. Testing
                ' Reply(0) = 4 first with AndAlso ensures Reply(1) through Reply(4) exist before
                ' they are read.
                If Reply(0) = 4 AndAlso Reply(1) = &HBC AndAlso Reply(4) = &H43 Then
                    I2CError = "I2C Write - Error Package:"
                    If Reply(2) = &H5A AndAlso Reply(3) = &HA5 Then I2CError = "ERROR: I2C Device Did Not Acknowledge.  Make Sure the Correct I2C Port and Address are Selected.  Make Sure SDA and SCL lines are not reversed."
                    If Reply(2) = &H5B AndAlso Reply(3) = &HA4 Then I2CError = "ERROR: Device took Tool Long to Respond."
                    If Reply(2) = &H5C AndAlso Reply(3) = &HA3 Then I2CError = "ERROR: Count Not Set the Address of the Device."
                End If
                Result = Reply
            Else
                I2CError = "NO DATA RECEIVED"
            End If
            Return Result
        End Function

        ''' <summary>
        ''' Builds the same frame as Write with the read address (Address*2+1), no data bytes and
        ''' RXBytes as the receive count: port 0, address 0x48 and 2 bytes give BC 32 01 91 02. The
        ''' returned array begins with the reply's byte count.
        ''' </summary>
        Public Shared Function Read(ByRef ncdObj As NCD.NCDComponent, ByVal I2C_Port As Integer, ByVal Address As Integer, ByVal RXBytes As Integer) As Byte()
            Dim Result As Byte() = Nothing
            Dim Port As Integer = I2C_Port + 50
            Dim ReadAddress As Integer = Address * 2 + 1
            Dim Count As Integer = 0
            Dim RXCount As Integer = RXBytes
            Dim Command(Count + 4) As Byte
            I2CError = ""
            Command(0) = &HBC
            Command(1) = Port
            Command(2) = Count + 1
            Command(3) = ReadAddress
            Command(Count + 4) = RXCount
            CaltaDex.WriteBytesAPI(ncdObj, True, Command)
            Dim Reply As Byte() = CaltaDex.ReadUnknownNumberOfBytesAPI(ncdObj, True)
            If Reply IsNot Nothing Then
                If Reply(0) = 4 AndAlso Reply(1) = &HBC AndAlso Reply(4) = &H43 Then
                    I2CError = "I2C Read - Error Package:"
                    If Reply(2) = &H5A AndAlso Reply(3) = &HA5 Then I2CError = "ERROR: I2C Device Did Not Acknowledge.  Make Sure the Correct I2C Port and Address are Selected.  Make Sure SDA and SCL lines are not reversed."
                    If Reply(2) = &H5B AndAlso Reply(3) = &HA4 Then I2CError = "ERROR: Device took Tool Long to Respond."
                    If Reply(2) = &H5C AndAlso Reply(3) = &HA3 Then I2CError = "ERROR: Count Not Set the Address of the Device."
                End If
                Result = Reply
            Else
                I2CError = "NO DATA RECEIVED"
            End If
            Return Result
        End Function

        Public Class Device
            ''' <summary>
            ''' Scales a raw ADC reading by a factor chosen by type and resolution and appends the
            ''' unit; resolutions 0, 1 and 2 select successively smaller factors. For "0-5V ADC" at
            ''' resolution 0, raw 2000 gives 2000 × 0.0049 = "9.8000 V". An unknown Resolution
            ''' leaves the factor at 0, giving "0 mA" or "0 V", and a type that does not match one
            ''' of the five strings exactly gives an empty string.
            ''' </summary>
            Public Shared Function RealWorldDisplay(ByVal Raw As Long, ByVal [Type] As String, ByVal Resolution As Integer, ByVal Gain As Integer) As String
                Debug.Print(">>>>>>>>>>>>>>>>>>>>>TYPE:")
                Debug.Print([Type])
                Dim Multiplier As Decimal
                If [Type] = "4-20mA" Then
                    If Resolution = 0 Then Multiplier = 0.0107D
                    If Resolution = 1 Then Multiplier = 0.0027D
                    If Resolution = 2 Then Multiplier = 0.00068D
                    Return (Raw * Multiplier).ToString + " mA"
                ElseIf [Type] = "0-20mA" Then
                    If Resolution = 0 Then Multiplier = 0.0107D
                    If Resolution = 1 Then Multiplier = 0.0027D
                    If Resolution = 2 Then Multiplier = 0.00068D
                    Return (Raw * Multiplier).ToString + " mA"
                ElseIf [Type] = "0-40mA" Then
                    If Resolution = 0 Then Multiplier = 0.0216D
                    If Resolution = 1 Then Multiplier = 0.0054D
                    If Resolution = 2 Then Multiplier = 0.00134D
                    Return (Raw * Multiplier).ToString + " mA"
                ElseIf [Type] = "0-5V ADC" Then
                    If Resolution = 0 Then Multiplier = 0.0049D
                    If Resolution = 1 Then Multiplier = 0.00122D
                    If Resolution = 2 Then Multiplier = 0.00031D
                    Return (Raw * Multiplier).ToString + " V"
                ElseIf [Type] = "0-10V ADC" Then
                    If Resolution = 0 Then Multiplier = 0.0098D
                    If Resolution = 1 Then Multiplier = 0.00244D
                    If Resolution = 2 Then Multiplier = 0.00061D
                    Return (Raw * Multiplier).ToString + " V"
                Else
                    Return ""
                End If
            End Function
        End Class

        Public Class Chip
            Public Class MCP3428
                ''' <summary>
                ''' Builds one configuration byte from the channel bits (0x00, 0x20, 0x40, 0x60),
                ''' 0x10, the resolution bits (0, 4, 8) and the gain bits (0 to 3), then writes it
                ''' as the single I2C data byte. Channel 2, resolution 1 and gain 3 give
                ''' 0x40+0x10+0x04+0x03 = 0x57. Values above range only print errors and send
                ''' nothing, while negative values pass the check but match no If, so their bits
                ''' stay 0.
                ''' </summary>
                Public Shared Sub SetChannelResolutionGain(ByRef ncdObj As NCD.NCDComponent, ByVal Port As Integer, ByVal Address As Integer, ByVal Channel As Integer, ByVal Resolution As Integer, ByVal Gain As Integer)
                    Dim ChannelBits As Integer
                    Dim ResolutionBits As Integer
                    Dim GainBits As Integer
                    If (Channel > 3) OrElse (Resolution > 2) OrElse (Gain > 3) Then
                        Debug.Print("---------------------------------------------------")
                        Debug.Print("ERROR: MCP3428 Invalid Parameters")
                        If (Channel > 3) Then Debug.Print("ERROR: MCP3428 Invalid Channel")
                        If (Resolution > 2) Then Debug.Print("ERROR: MCP3428 Invalid Resolution")
                        If (Gain > 3) Then Debug.Print("ERROR: MCP3428 Invalid Gain")
                        Debug.Print("---------------------------------------------------")
                        Return
                    End If

                    Dim Config As Integer
                    Dim ConversionModeBit As Integer = &H10
                    If Channel = 0 Then ChannelBits = &H0
                    If Channel = 1 Then ChannelBits = &H20
                    If Channel = 2 Then ChannelBits = &H40
                    If Channel = 3 Then ChannelBits = &H60
                    If Resolution = 0 Then ResolutionBits = 0
                    If Resolution = 1 Then ResolutionBits = 4
                    If Resolution = 2 Then ResolutionBits = 8
                    If Gain = 0 Then GainBits = 0
                    If Gain = 1 Then GainBits = 1
                    If Gain = 2 Then GainBits = 2
                    If Gain = 3 Then GainBits = 3
                    Config = ChannelBits + ConversionModeBit + ResolutionBits + GainBits
                    CaltaDex.I2C.Write(ncdObj, Port, Address, Config)
                End Sub

                ''' <summary>
                ''' Passes all arguments straight to SetChannelResolutionGain.
                ''' </summary>
                Public Shared Sub Setup_Channel(ByRef ncdObj As NCD.NCDComponent, ByVal Port As Integer, ByVal Address As Integer, ByVal Channel As Integer, ByVal Resolution As Integer, ByVal Gain As Integer)
                    SetChannelResolutionGain(ncdObj, Port, Address, Channel, Resolution, Gain)
                End Sub

                ''' <summary>
                ''' Reads two bytes from the device and combines them high byte first; at resolution
                ''' 0 only the low four bits of the high byte are kept, so 0x1F 0x40 gives 0x0F40 =
                ''' 3904. Resolution 2 calls the connection's Sleep(66) before reading. Returns the
                ''' value as a Long, or -1 when no reply arrives or it is not exactly two data
                ''' bytes.
                ''' </summary>
                Public Shared Function Read_Channel(ByRef ncdObj As NCD.NCDComponent, ByVal Port As Integer, ByVal Address As Integer, ByVal Channel As Integer, ByVal Resolution As Integer, ByVal Gain As Integer) As Object
                    If (Resolution = 2) Then ncdObj.Sleep(66)
                    Dim Data As Byte() = CaltaDex.I2C.Read(ncdObj, Port, Address, 2)
                    ' Length 3 is the leading count byte plus two data bytes; an I2C error package
                    ' has count 4, so it fails this test.
                    If Data IsNot Nothing AndAlso Data.Length = 3 Then
                        Dim Raw As Long
                        If (Resolution = 0) Then
                            Raw = (Data(1) And 15) * 256 + Data(2)
                        Else
                            Raw = Data(1) * 256 + Data(2)
                        End If
                        Debug.Print(Raw.ToString)
                        Return Raw
                    End If
                    Return -1
                End Function
            End Class
        End Class
    End Class

    Class Wireless
        Class S3B_API
            ''' <summary>
            ''' Builds a transmit frame: 0x7E, a two-byte length (high byte first), type 0x10, frame
            ''' number 0, the Address bytes, FF FE, 0, 0, the data, and a checksum of 0xFF minus the
            ''' low byte of the sum from the type byte onward. The length TXData.Length + 14 matches
            ''' an 8-byte Address: type, frame number, 8 address bytes, 2 reserved bytes, radius and
            ''' options. The bytes are written with no pause, and no reply is read.
            ''' </summary>
            Public Shared Sub Send(ByRef _ncd As NCD.NCDComponent, ByVal Address As System.Array, ByVal TXData As System.Array)
                Dim l As New System.Collections.ArrayList
                Dim msgLength As Integer
                msgLength = TXData.Length + 14

                ' The shift and the mask split the length: 20 data bytes give 34 = 0x0022, sent as
                ' 00 22.
                Dim msb As Byte = msgLength >> 8
                Dim lsb As Byte = msgLength And &HFF

                Debug.Print(msb.ToString)
                Debug.Print(lsb.ToString)
                l.Add(&H7E)               'startByte
                l.Add(msb)               'Message Length MSB
                l.Add(lsb)               'Message Length LSB
                l.Add(&H10)             'API Type 
                l.Add(&H0)              'API Number


                l.AddRange(Address)
                l.Add(&HFF)             'Reserved
                l.Add(&HFE)             'Reserved
                l.Add(&H0)              'Broadcast Radius
                l.Add(&H0)              'No Ack requirements


                l.AddRange(TXData)

                'Calculate checkSum
                Dim checkSum As Integer = 0
                Dim i As Integer
                ' Summing starts at index 3, so 0x7E and the two length bytes are left out; a sum
                ' of 0x1A3 gives a checksum of 0xFF - 0xA3 = 0x5C.
                For i = 3 To l.Count - 1
                    checkSum += l.Item(i)
                Next
                checkSum = (&HFF) - (checkSum Mod &H100)
                l.Add(checkSum)

                Debug.Print(checkSum)


                Dim d(l.Count - 1) As Byte

                For i = 0 To l.Count - 1
                    d(i) = l(i)
                Next

                CaltaDex.WriteBytes(_ncd, 0, d)


            End Sub

            ''' <summary>
            ''' Result of Receive: Addr gets the 8 sender address bytes and Data the payload, and
            ''' both are set only when Valid becomes True.
            ''' </summary>
            Class ZigBeeData
                Public Addr As System.Array
                Public Data As System.Array
                Public Valid As Boolean
            End Class
            ''' <summary>
            ''' Reads one receive frame (type 0x90). Valid stays False on a wrong start byte, any
            ''' other frame type, any read that returns -1 or a checksum that is not 0xFF minus the
            ''' low byte of the frame's sum, and Addr and Data then stay Nothing.
            ''' </summary>
            Public Shared Function Receive(ByRef _ncd As NCD.NCDComponent) As ZigBeeData
                Dim x As New ZigBeeData
                x.Valid = False
                Dim startByte As Integer

                startByte = _ncd.ReadByte()
                If (startByte <> &H7E) Then
                    Return x
                End If

                Dim msb As Integer
                Dim lsb As Integer

                msb = _ncd.ReadByte()
                lsb = _ncd.ReadByte()


                If (msb = -1) Or (lsb = -1) Then
                    Return x
                End If

                Dim msgLength As Integer = msb * &H100 + lsb
                Dim apiType As Integer = _ncd.ReadByte()

                If (apiType <> &H90) Then
                    Return x
                End If

                Dim addressData As New System.Collections.ArrayList

                Dim reserve As Integer
                Dim opt As Integer

                Dim i As Integer
                For i = 1 To 8
                    Dim addressByte As Integer = _ncd.ReadByte()
                    If (addressByte <> -1) Then
                        addressData.Add(addressByte)
                    Else
                        Return x
                    End If
                Next
                reserve = _ncd.ReadByte()
                If (reserve = -1) Then
                    Return x
                End If
                ' The checksum sum starts with the type byte and the first reserved byte; the
                ' second reserved byte, the options, the address and the data are added below,
                ' while the start and length bytes are never included.
                Dim sum As Integer = apiType + reserve
                reserve = _ncd.ReadByte()
                If (reserve = -1) Then
                    Return x
                End If
                opt = _ncd.ReadByte()
                If (opt = -1) Then
                    Return x
                End If
                Dim sampleData As New System.Collections.ArrayList
                ' msgLength covers the type (1), address (8), reserved (2) and options (1) bytes,
                ' so the payload is msgLength - 12 bytes: a length of 0x0014 leaves 8 data bytes.
                For i = 1 To msgLength - 12
                    Dim dataByte As Integer = _ncd.ReadByte()
                    If (dataByte <> -1) Then
                        sampleData.Add(dataByte)
                    Else
                        Return x
                    End If
                Next
                Dim checksum As Integer
                checksum = _ncd.ReadByte()
                sum += reserve + opt + addressData.Cast(Of Integer).Sum() + sampleData.Cast(Of Integer).Sum()
                If (checksum = -1) Or (checksum <> &HFF - (sum Mod &H100)) Then
                    Return x
                End If
                Dim addressData_array(7) As Byte

                For i = 0 To 7
                    addressData_array(i) = addressData(i)
                Next

                Dim sampleData_array(sampleData.Count - 1) As Byte
                For i = 0 To sampleData.Count - 1
                    sampleData_array(i) = sampleData(i)
                Next


                x.Addr = addressData_array
                x.Data = sampleData_array

                x.Valid = True
                Return x
            End Function
        End Class
    End Class

    Public Class Math

        ''' <summary>
        ''' Splits a 16-bit value into its two bytes: 0x0123 gives MSB 0x01 and LSB 0x23. An Integer
        ''' argument outside 0 to 65535 fails its conversion to UInt16.
        ''' </summary>
        Public Shared Function GetMSB(ByVal V As UInt16) As Byte
            Dim Result As Byte = 0
            Result = V >> 8
            Return Result
        End Function

        Public Shared Function GetLSB(ByVal V As UInt16) As Byte
            Dim Result As Byte = 0
            Result = V And &HFF
            Return Result
        End Function

        ''' <summary>
        ''' The enum member's numeric value becomes the bit value passed to SetBit, so it has to be
        ''' 0 or 1.
        ''' </summary>
        Public Shared Function SetBitEnum(ByVal v As Byte, ByVal pos As Byte, ByVal bitValue As enumBitValue) As Byte
            If pos > 7 Then Throw New ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 7")
            Return SetBit(v, pos, bitValue)
        End Function

        ''' <summary>
        ''' Returns 1 if bit pos is set and 0 otherwise, with bit 0 the least significant: v = 0x12
        ''' and pos 4 mask 0x10 and return 1.
        ''' </summary>
        Public Shared Function GetBit(ByVal v As Byte, ByVal pos As Byte) As Byte
            If pos > 7 Then Throw New ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 7")
            Dim Result As Byte = v
            Dim Mask As Byte = 1 << pos
            Result = v And Mask
            If Result > 0 Then Result = 1
            Return Result
        End Function

        ''' <summary>
        ''' pos 15 builds mask 0x8000, which still fits in a UInt16.
        ''' </summary>
        Public Shared Function GetBit16(ByVal v As UInt16, ByVal pos As Byte) As Byte
            If pos > 15 Then Throw New ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 15")
            Dim Result As UInt16 = v
            Dim Mask As UInt16 = 1 << pos
            Result = v And Mask
            If Result > 0 Then Result = 1
            Return Result
        End Function

        ''' <summary>
        ''' Sets bit pos with Or, subtracts the mask to clear it, then adds bitValue shifted into
        ''' place: v = 5 (0000 0101), pos 2 and bitValue 0 give 5 Or 4 = 5, minus 4 = 1. v is ByRef,
        ''' so the caller's variable also receives the result.
        ''' </summary>
        Public Shared Function SetBit(ByRef v As Byte, ByVal pos As Byte, ByVal bitValue As Byte) As Byte
            If pos > 7 Then Throw New ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 7")
            If bitValue > 1 Then Throw New ArgumentOutOfRangeException("Bit Value", bitValue, "Bit Value should range from 0 to 1")
            Dim Result As Byte = v
            Dim Mask As Byte = 1 << pos
            Result = v Or Mask
            Result = Result - Mask
            Mask = bitValue << pos
            Result = Result + Mask
            v = Result
            Return Result
        End Function

        ''' <summary>
        ''' Same set, clear and add steps on 16 bits; CInt makes the shift work on an Integer,
        ''' because shifting a Byte would mask the count to 0-7 and misplace bits 8 to 15.
        ''' </summary>
        Public Shared Function SetBit16(ByRef v As UInt16, ByVal pos As Byte, ByVal bitValue As Byte) As UInt16
            If pos > 15 Then Throw New ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 15")
            If bitValue > 1 Then Throw New ArgumentOutOfRangeException("Bit Value", bitValue, "Bit Value should range from 0 to 1")
            Dim Result As UInt16 = v
            Dim Mask As UInt16 = 1 << pos
            Result = v Or Mask
            Result = Result - Mask
            Mask = CInt(bitValue) << pos
            Result = Result + Mask
            v = Result
            Return Result
        End Function

        ''' <summary>
        ''' Writes bit 0 first: 6 (0000 0110) becomes "01100000", while DecToBinaryStringStandard
        ''' gives "00000110".
        ''' </summary>
        Public Shared Function DecToBinaryString(ByVal V As Byte) As String
            Dim Result As String = String.Empty
            Dim i As Integer = 0
            For i = 0 To 7
                If GetBit(V, i) = 0 Then
                    Result += "0"
                Else
                    Result += "1"
                End If
            Next
            Return Result
        End Function

        Public Shared Function DecToBinaryStringStandard(ByVal V As Byte) As String
            Dim Result As String = String.Empty
            Dim i As Integer = 0
            For i = 7 To 0 Step -1
                If GetBit(V, i) = 0 Then
                    Result += "0"
                Else
                    Result += "1"
                End If
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Convert.ToByte in base 2 rejects characters other than 0 and 1 as well as values above
        ''' 255; "00000110" gives 6, so output from DecToBinaryStringStandard converts back to the
        ''' same value.
        ''' </summary>
        Public Shared Function BinaryStringToDec(ByVal V As String) As Byte
            Return Convert.ToByte(V, 2)
        End Function

        ''' <summary>
        ''' Two upper-case hex digits, zero-padded: 10 gives "0A" and 255 gives "FF".
        ''' </summary>
        Public Shared Function DecToHexString(ByVal V As Byte) As String
            Return V.ToString("X2")
        End Function

        ''' <summary>
        ''' Accepts bare hex digits with no "0x" prefix: "0A" and "a" both give 10, and values above
        ''' FF overflow a Byte.
        ''' </summary>
        Public Shared Function HexStringToDec(ByVal V As String) As Byte
            Return Byte.Parse(V, Globalization.NumberStyles.AllowHexSpecifier)
        End Function

        ''' <summary>
        ''' Packs a decimal 0-99 into two BCD nibbles: 45 becomes 4*16 + 5 = 0x45 (69).
        ''' </summary>
        Public Shared Function ConvertToBCD(ByVal v As Byte) As Byte
            Dim Tens As Byte = System.Math.Floor(v / 10)
            Dim Ones As Byte = v Mod 10
            Return Tens * 16 + Ones
        End Function

        ''' <summary>
        ''' Reverses ConvertToBCD: 0x45 (69) splits into 4 and 5 and gives 45.
        ''' </summary>
        Public Shared Function ConvertFromBCD(ByVal v As Byte) As Byte
            Dim Tens As Byte = System.Math.Floor(v / 16)
            Dim Ones As Byte = v Mod 16
            Return Tens * 10 + Ones
        End Function

        Public Enum enumBitValue As Integer
            [ON] = 0
            Off = 1
        End Enum
    End Class

End Class
