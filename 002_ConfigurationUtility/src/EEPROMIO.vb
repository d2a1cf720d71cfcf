' Keeps a 256-byte EEPROM image of sixteen 16-byte blocks and moves it between disk files and the
' controller. Files hold an Int32 type, an Int32 length, the bytes and an Int32 sum of the bytes;
' loading verifies that sum and replaces the EEPROM array. Device transfers start with 00 and a
' sub-command: 01 reads a block, 02 writes a one-byte block number, 03 and 04 read and write with
' a two-byte block id. Sixteen data bytes and a checksum follow, the checksum being the low byte
' of their sum, and writes wait for a 0x55 acknowledge. The instance methods To_Chip,
' To_Chip_PROTECTED and From_Chip work on the shared EEPROM field at offset block * 16. The Shared
' methods take or return their own 16-byte buffers.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Partial Public Class CaltaDex
    Public Class EEPROMIO
        ''' <summary>
        ''' Pairs of description and mask separated by |, shared by the save and open dialogs.
        ''' </summary>
        Private Const Filter As String = "ALDAVO EEPROM FILES(*.aldavo)|*.aldavo|All Files(*.*)|*.*"
        Private Const DefaultFilename As String = "EEPROM.aldavo"
        ''' <summary>
        ''' Byte n of block b sits at index b * 16 + n, so block 15 occupies 240 to 255. LoadFile
        ''' can replace the array with one of whatever length the file declares.
        ''' </summary>
        Public EEPROM As Byte()
        Public Sub New()
            ' Upper bound 255 gives 256 zero-filled bytes.
            ReDim EEPROM(255)

        End Sub

        ''' <summary>
        ''' Cancelling returns False. A write failure is not reported as False; it throws out of
        ''' SaveFile.
        ''' </summary>
        Public Function SaveDialog() As Boolean
            Dim result As Boolean = False
            Dim fileDialog As New SaveFileDialog()
            fileDialog.InitialDirectory = GetDefaultALDAVOFileFolder()
            fileDialog.Filter = Filter
            fileDialog.FileName = "EEPROM.ALDAVO"
            If fileDialog.ShowDialog() = DialogResult.OK Then
                SaveFile(fileDialog.FileName, EEPROM)
                result = True


            Else
                result = False
            End If

            Return result
        End Function
        ''' <summary>
        ''' Saves without prompting to EEPROM.aldavo in the executable's folder, replacing any file
        ''' already there.
        ''' </summary>
        Public Sub SaveFileQuite()
            Dim filename As String = GetDefaultALDAVOFilePath()
            SaveFile(filename, EEPROM)

        End Sub
        ''' <summary>
        ''' BinaryWriter writes little-endian, giving Int32 type 1, Int32 length, the raw bytes,
        ''' then the Int32 checksum. For the 256-byte image the file is 4 + 4 + 256 + 4 = 268 bytes.
        ''' </summary>
        Public Sub SaveFile(ByVal filename As String, ByVal data As Byte())
            Try
                Using writer As New BinaryWriter(File.Open(filename, FileMode.Create))
                    Dim headerType As Integer = 1
                    Dim headerLen As Integer = data.Length
                    Dim headerOffset As Integer = 0

                    writer.Write(headerType)
                    writer.Write(headerLen)
                    writer.Write(data, headerOffset, headerLen)
                    ' The file checksum is the full Integer sum, not reduced to a byte: 256 bytes
                    ' of 0xFF store 65280.
                    Dim checksum As Integer = GetCheckSum(data)
                    writer.Write(checksum)
                    writer.Flush()
                    writer.Close()
                End Using
                ' Prints the EEPROM field rather than data, so saving some other array still dumps
                ' the current image.
                DumpEEPROM()

            Catch ex As Exception
                ' Any open or write error is replaced by this generic exception without the
                ' original attached.
                Throw New Exception("Write aldavo file failure")
            End Try

        End Sub
        ''' <summary>
        ''' If LoadFile throws, the assignment never runs and EEPROM keeps its previous contents.
        ''' </summary>
        Public Sub LoadFileQuite()
            Dim filename As String = GetDefaultALDAVOFilePath()
            Me.EEPROM = LoadFile(filename)
        End Sub
        ''' <summary>
        ''' Any failure, including a checksum mismatch, surfaces as "Corrupt ALDAVO File".
        ''' </summary>
        Public Function LoadFile(ByVal filename As String) As Byte()
            Dim d As Byte() = Nothing
            Try

                Using reader As New BinaryReader(File.Open(filename, FileMode.Open))
                    ' The type field is read only to move past it; its value is not checked.
                    Dim headerType As Integer = reader.ReadInt32()
                    Dim headerLen As Integer = reader.ReadInt32()
                    ' ReadBytes returns a shorter array when the file ends early, and the
                    ' ReadInt32 after it then throws; a negative length throws at once. Both end
                    ' in the catch below.
                    d = reader.ReadBytes(headerLen)
                    Dim checkSum As Integer = reader.ReadInt32()
                    If checkSum <> GetCheckSum(d) Then
                        Throw New Exception("Corrupt ALDAVO File")
                    End If
                    reader.Close()
                End Using
            Catch ex As Exception
                Throw New Exception("Corrupt ALDAVO File")
            End Try
            Return d
        End Function
        ''' <summary>
        ''' EEPROM is replaced only when LoadFile succeeds. Cancelling returns False, and an
        ''' unreadable file throws instead of returning.
        ''' </summary>
        Public Function LoadDialog() As Boolean
            Dim fileDialog As New OpenFileDialog()
            Dim result As Boolean = False
            fileDialog.InitialDirectory = GetDefaultALDAVOFileFolder()
            fileDialog.FileName = DefaultFilename
            fileDialog.Filter = Filter
            If fileDialog.ShowDialog() = DialogResult.OK Then
                EEPROM = LoadFile(fileDialog.FileName)
                result = True


            Else
                result = False
            End If

            Return result
        End Function
        ''' <summary>
        ''' Writes debug output only: two hex digits per byte and sixteen bytes per line, so row r
        ''' shows block r.
        ''' </summary>
        Public Sub DumpEEPROM()
            Debug.Print("begin dump")
            Dim x As Integer = 0
            For x = 0 To EEPROM.Length - 1
                Debug.Write(Math.DecToHexString(EEPROM(x)) + " ")
                ' True after the last byte of each 16-byte row, at x = 15, 31, 47 and so on.
                If x Mod 16 = 15 Then
                    Debug.WriteLine("")
                End If

            Next
            Debug.Print("end dump")
        End Sub
        ''' <summary>
        ''' The folder of the executing assembly's main module. It is the start folder for both
        ''' dialogs and holds the file for the quiet save and load.
        ''' </summary>
        Private Function GetDefaultALDAVOFileFolder() As String
            Dim exeAssy As Reflection.Assembly
            exeAssy = System.Reflection.Assembly.GetExecutingAssembly()
            Dim folder As String = Path.GetDirectoryName(exeAssy.ManifestModule.FullyQualifiedName)
            Return folder

        End Function
        Private Function GetDefaultALDAVOFilePath()
            Return GetDefaultALDAVOFileFolder() & "\EEPROM.aldavo"
        End Function
        ''' <summary>
        ''' Plain Integer sum used by the file format. The device checksums instead keep only the
        ''' low byte (sum And &amp;HFF).
        ''' </summary>
        Private Function GetCheckSum(ByVal a As Byte()) As Integer
            Dim result As Integer = 0
            Dim i As Integer = 0
            For i = 0 To a.Length - 1
                result += a(i)
            Next
            Return result
        End Function
        ''' <summary>
        ''' Writes image block _block using 00 02, the block number, sixteen data bytes and a
        ''' checksum, and reports True once the device acknowledges with 0x55. Block 15 is never
        ''' sent and always reports True. Any block above 15 indexes past the 256-byte image and
        ''' throws out of the method.
        ''' </summary>
        Public Function To_Chip(ByRef _aldavo As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim result As Boolean
            Dim retryCounter As Integer = 0
            Dim ackresult As Integer

            Do
                result = False
                Dim i As Integer
                If _aldavo.IsOpen = False Then
                    Debug.Print("Port is not opened")
                    Return result
                End If
                'You can't store anything in block 15, read only!
                If _block = 15 Then
                    Debug.Print("Block 15 Cannot be Stored by this Function...Quietyly Emulating Storage of this block...")
                    result = True
                    Return result
                End If

                ' Clears pending input so the acknowledge read below belongs to this write.
                _aldavo.Purge()
                ' On a COM port the header goes out with 2 ms gaps and each data byte is followed
                ' by a 10 ms DELA. Otherwise all 20 bytes go in one call with 3 ms gaps, followed
                ' by a one-second wait before the acknowledge is read.
                If _aldavo.UsingComPort Then
                    'Special code for Com Ports because of the FT2232 device.
                    WriteBytes(_aldavo, 2, &H0, &H2, _block)
                    DELA()
                    Dim sum As Integer = 0
                    Dim index As Integer = 0
                    For index = 0 To 15
                        _aldavo.WriteByte(EEPROM(index + _block * 16))
                        DELA()
                        sum += EEPROM(index + _block * 16)
                    Next
                    ' Only the low byte is kept: sixteen bytes of 0x20 sum to 0x200, which is sent
                    ' as 0x00.
                    sum = sum And &HFF
                    _aldavo.WriteByte(sum)
                Else
                    Dim sum As Integer = 0
                    ' Twenty bytes: 00 and 02, the block number at index 2, data at 3 to 18, and
                    ' the checksum at 19.
                    Dim data(19) As Byte
                    data(0) = &H0
                    data(1) = &H2
                    data(2) = _block

                    For i = 0 To 15
                        data(i + 3) = EEPROM(i + _block * 16)
                        sum += EEPROM(i + _block * 16)
                    Next
                    sum = sum And &HFF
                    data(19) = sum
                    WriteBytes(_aldavo, 3, data)
                    Thread.Sleep(1000)
                End If

                ' Reads one acknowledge byte per attempt. Anything but 0x55 counts a retry, and
                ' the fourth failed send exits with False.
                ackresult = _aldavo.ReadByte()
                If ackresult = &H55 Then
                    result = True
                Else
                    retryCounter += 1
                    Debug.Print("retry " + retryCounter.ToString())
                    If retryCounter < 4 Then
                        Continue Do
                    End If

                End If
                Exit Do
            Loop
            Return result

        End Function
        ''' <summary>
        ''' Uses command 00 04 with a 16-bit block id sent low byte first; block 300 goes out as
        ''' 0x2C, 0x01. Converting throws OverflowException for ids outside 0 to 65535. blockData
        ''' needs at least 16 bytes.
        ''' </summary>
        Public Shared Function To_EEPROM_Chip(ByRef _aldavo As NCD.NCDComponent, ByVal _blockId As Integer, ByVal blockData As Byte()) As Boolean
            Dim result As Boolean
            Dim retryCounter As Integer = 0
            Dim ackresult As Integer

            Do
                result = False
                If _aldavo.IsOpen = False Then
                    Debug.Print("Port is not opened")
                    Return result
                End If
                ' Unlike To_Chip there is no Purge before the header, so bytes left over in the
                ' input can be taken as the acknowledge.
                WriteBytes(_aldavo, 2, &H0, &H4, Math.GetLSB(_blockId), Math.GetMSB(_blockId))
                DELA()
                Dim sum As Integer = 0
                Dim index As Integer = 0
                ' Only blockData(0) to blockData(15) are sent, each followed by a 10 ms DELA, and
                ' the last byte sent is the low byte of their sum.
                For index = 0 To 15
                    _aldavo.WriteByte(blockData(index))
                    DELA()
                    sum += blockData(index)
                Next
                sum = sum And &HFF
                _aldavo.WriteByte(sum)

                ' Same acknowledge rule as To_Chip: four sends at most before returning False.
                ackresult = _aldavo.ReadByte()
                If ackresult = &H55 Then
                    result = True
                Else
                    retryCounter += 1
                    If retryCounter < 4 Then
                        Continue Do
                    End If
                End If
                Exit Do
            Loop
            Return result
        End Function
        ''' <summary>
        ''' Sends 00 03 with the block id low byte first, then reads 16 bytes and a checksum byte,
        ''' with at most 10 attempts. Returns Nothing when every attempt fails its checksum or its
        ''' reading.
        ''' </summary>
        Public Shared Function From_EEPROM_Chip(ByRef _aldavo As NCD.NCDComponent, _
                                       ByVal _blockNo As UInt16) As Byte()
            Dim result As Byte()
            Dim check As Byte
            Dim retryer As Integer = 0
            Dim count As Integer = 0
            ' A fresh 16-byte buffer for each call.
            ReDim result(15)
            Do
                If _aldavo.IsOpen = False Then
                    Debug.Print("Port is not opened")
                    Return Nothing
                End If
                ' A checksum mismatch or a communication error sets result to Nothing, so it is
                ' reallocated before the next attempt reads into it.
                If result Is Nothing Then
                    ReDim result(15)
                End If
                Try
                    ' There is no Purge before the request, unlike To_Chip and WriteBlock.
                    WriteBytes(_aldavo, 2, &H0, &H3, Math.GetLSB(_blockNo), Math.GetMSB(_blockNo))

                    Dim sum As Integer = 0
                    Dim i As Integer = 0
                    For i = 0 To 15
                        ' ReadByte's Integer result is converted to Byte here, so a value outside
                        ' 0 to 255 throws and is handled as a communication error.
                        result(i) = _aldavo.ReadByte()
                        sum += result(i)
                    Next
                    sum = sum And &HFF
                    check = _aldavo.ReadByte()
                    If check = sum Then
                        Debug.Print("CORRECT")
                        retryer = 0
                    Else
                        Debug.Print("ERROR: CHECKSUM")
                        result = Nothing
                        retryer = 1
                    End If

                Catch ex As Exception
                    Debug.Print("Communication Error.")
                    result = Nothing
                    retryer = 2
                End Try
                ' A retryer of 1 means a checksum mismatch and 2 means an exception; both count
                ' alike. A success resets retryer to 0 and leaves the loop with the filled buffer.
                If Not retryer = 0 Then
                    Debug.Print("RETRY ERROR")
                    count = count + 1
                    If count < 10 Then
                        Continue Do
                    End If
                End If
                Exit Do
            Loop
            Return result
        End Function

        ''' <summary>
        ''' Block 15 counterpart of To_Chip: it writes image bytes 240 to 255 with 00 02 0F, rejects
        ''' every other block with False, and has no Purge or COM-port branch. Each data byte is
        ''' followed by a 10 ms DELA, and up to four sends are made.
        ''' </summary>
        Public Function To_Chip_PROTECTED(ByRef _aldavo As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim result As Boolean
            Dim retryCounter As Integer = 0
            Dim ackresult As Integer

            Do
                result = False
                Dim i As Integer

                If _aldavo.IsOpen = False Then
                    Debug.Print("Port is not opened")
                    Return result
                End If
                If Not (_block = 15) Then
                    Debug.Print("This Function Only Works for Block 15")
                    result = False
                    Return result
                End If
                WriteBytes(_aldavo, 2, &H0, &H2, &HF)
                Dim sum As Integer = 0
                For i = 0 To 15
                    _aldavo.WriteByte(EEPROM(i + _block * 16))
                    DELA()
                    sum += EEPROM(i + _block * 16)
                Next
                sum = sum And &HFF
                _aldavo.WriteByte(sum)

                ackresult = _aldavo.ReadByte()
                If ackresult = &H55 Then
                    result = True
                Else
                    retryCounter += 1
                    If retryCounter < 4 Then
                        Continue Do
                    End If
                End If
                Exit Do
            Loop
            Return result
        End Function
        ''' <summary>
        ''' Reads one block straight into the image at block * 16 using 00 01, a 20 ms wait and 30
        ''' ms between bytes, with up to ten attempts. A failed attempt leaves the bytes it already
        ''' stored in EEPROM, so False can come with a partly overwritten block. A block above 15
        ''' throws inside the Try and is retried ten times before False is returned.
        ''' </summary>
        Public Function From_Chip(ByRef _aldavo As NCD.NCDComponent, ByRef _block As Byte) As Boolean
            Dim result As Boolean = False
            Dim retrycounter As Integer = 0
            Dim retry As Integer

            Do
                retry = 0
                If _aldavo.IsOpen = False Then
                    Debug.Print("Port is not opened")
                    Return result
                End If
                Try
                    WriteBytes(_aldavo, 2, &H0, &H1, _block)
                    Thread.Sleep(20)
                    Dim sum As Integer = 0
                    Dim i As Integer
                    For i = 0 To 15
                        EEPROM(i + _block * 16) = _aldavo.ReadByte()
                        sum += EEPROM(i + _block * 16)
                        Thread.Sleep(30)
                    Next
                    sum = sum And &HFF
                    Dim check As Byte = _aldavo.ReadByte()
                    ' The byte received is compared with the low byte of the sum computed over the
                    ' sixteen stored bytes.
                    If check = sum Then
                        Debug.Print("CORRECT" + _block.ToString())
                        result = True
                        retry = 0
                    Else
                        Debug.Print("ERROR: CHECKSUM")
                        retry = 1
                    End If
                Catch x As Exception
                    Debug.Print("Communication Error.")
                    retry = 2
                End Try
                If Not retry = 0 Then
                    Debug.Print("RETRY ERROR")
                    retrycounter += 1
                    If retrycounter < 10 Then
                        Continue Do
                    End If
                End If
                Exit Do
            Loop
            Return result
        End Function
        ''' <summary>
        ''' Single-attempt Shared form of the block read. It returns a new 16-byte array, or Nothing
        ''' when the port is closed, the checksum differs or any exception occurs. It waits one DELA
        ''' after the command and does not purge first.
        ''' </summary>
        Public Shared Function ReadBlock(ByRef _aldavo As NCD.NCDComponent, ByRef _block As Byte) As Byte()
            Dim result(15) As Byte
            If _aldavo.IsOpen = False Then
                Debug.Print("Port is not opened")
                Return Nothing
            End If
            Try
                WriteBytes(_aldavo, 2, &H0, &H1, _block)
                DELA()
                Dim sum As Integer = 0
                Dim i As Integer
                For i = 0 To 15
                    result(i) = _aldavo.ReadByte()
                    sum += result(i)
                Next
                sum = sum And &HFF
                Dim check As Byte = _aldavo.ReadByte()
                If check = sum Then
                    Debug.Print("CORRECT" + _block.ToString())
                    Return result
                Else
                    Debug.Print("ERROR: CHECKSUM")
                    result = Nothing
                    Return result
                End If
            Catch x As Exception
                Debug.Print("Communication Error.")
                result = Nothing
                Return result
            End Try
        End Function
        ''' <summary>
        ''' A single attempt with no retry. Converting throws OverflowException for block ids outside
        ''' 0 to 255.
        ''' </summary>
        Public Shared Function WriteBlock(ByRef _aldavo As NCD.NCDComponent, ByVal _blockId As Integer, ByVal blockData As Byte()) As Boolean
            Dim result As Boolean = False
            If _aldavo.IsOpen = False Then
                Debug.Print("Port is not opened")
                Return result
            End If
            _aldavo.Purge()
            ' The block id becomes the single third header byte, as in To_Chip.
            WriteBytes(_aldavo, 2, &H0, &H2, _blockId)
            ' A COM port gets byte-by-byte writes with 10 ms pauses. Otherwise blockData is handed
            ' to the component in one WriteBytes call, and the checksum is computed over its first
            ' sixteen bytes.
            If _aldavo.UsingComPort Then
                'Special code for Com Ports because of the FT2232 device.
                Dim sum As Integer = 0
                Dim index As Integer = 0
                For index = 0 To 15
                    _aldavo.WriteByte(blockData(index))
                    DELA()
                    sum += blockData(index)
                Next
                sum = sum And &HFF
                _aldavo.WriteByte(sum)
            Else
                Dim sum As Integer = 0
                _aldavo.WriteBytes(blockData)
                Dim index As Integer = 0
                For index = 0 To 15
                    sum += blockData(index)
                Next
                sum = sum And &HFF
                _aldavo.WriteByte(sum)
            End If

            ' A single acknowledge read: 0x55 gives True and anything else gives False, with no
            ' retry here.
            Dim ackresult As Integer = _aldavo.ReadByte()
            If ackresult = &H55 Then
                result = True
            Else
                result = False
            End If
            Return result

        End Function
        ''' <summary>
        ''' The fixed 10 ms pause used after headers and between data bytes in the block transfers.
        ''' </summary>
        Public Shared Sub DELA()
            System.Threading.Thread.Sleep(10)
        End Sub
    End Class

End Class
