' Plain stand-in for the relay controller (a device). It listens on TCP 127.0.0.1, prints a line
' for each command it handles and answers from what it holds: relay states, a 256-byte EEPROM image
' (16 blocks of 16 bytes), an extended block store, a controller memory and memory-like I2C devices.
' While it announces, it sends itself once a second to 127.0.0.1 only, on the UDP ports that the
' connection dialog listens to.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Controller
    Public ReadOnly Relays(255) As Boolean
    Public ReadOnly Eeprom(255) As Byte
    ''' <summary>Extended block n is bytes n*16 to n*16+15.</summary>
    Public ReadOnly ExtendedBlocks(65536 * 16 - 1) As Byte
    Public ReadOnly Memory(65535) As Byte
    ''' <summary>Per I2C port and address, the bytes last written to the device.</summary>
    Public ReadOnly I2CDevices As New Dictionary(Of Integer, Byte())
    ''' <summary>Decides the answer to FE 21: 0x56 in program mode, 0x55 in run mode.</summary>
    Public ProgramMode As Boolean
    ''' <summary>The FE F6 answer: controller code, id, firmware major and minor.</summary>
    Public Identity As Byte() = {&H40, 1, 4, 2}
    Private ReadOnly Mac As String = "020000000001"
    Private ReadOnly WiflyMac As Byte() = {2, 0, 0, 0, 0, 2}
    Public Port As Integer

    Private listener As TcpListener
    Private running As Boolean
    Private ReadOnly clients As New List(Of TcpClient)

    ''' <summary>Port 0 takes a free port, which Port then gives.</summary>
    Public Sub New(ByVal port As Integer, ByVal programMode As Boolean)
        Me.Port = port
        Me.ProgramMode = programMode
    End Sub

    Public Sub Start(ByVal announce As Boolean)
        listener = New TcpListener(IPAddress.Loopback, Port)
        listener.Start()
        Port = CType(listener.LocalEndpoint, IPEndPoint).Port
        running = True
        StartThread(AddressOf AcceptClients)
        If announce Then StartThread(AddressOf AnnounceEverySecond)
    End Sub

    ''' <summary>Stops listening and drops the open connections, as a controller that goes away.</summary>
    Public Sub [Stop]()
        running = False
        listener.Stop()
        SyncLock clients
            clients.ForEach(Sub(client) client.Close())
        End SyncLock
    End Sub

    Private Shared Sub StartThread(ByVal work As ThreadStart)
        Dim worker As New Thread(work)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub AcceptClients()
        Try
            While running
                Dim client As TcpClient = listener.AcceptTcpClient()
                SyncLock clients
                    clients.Add(client)
                End SyncLock
                StartThread(Sub() Serve(client))
            End While
        Catch ex As SocketException
        End Try
    End Sub

    ''' <summary>
    ''' Reads one command after another, byte by byte; an API frame (AA n payload checksum) carries a
    ''' command and gets its reply framed the same way.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Try
                While running
                    Dim first As Integer = stream.ReadByte()
                    If first = -1 Then Exit While
                    Dim reply As Byte()
                    If first = &HAA Then
                        Dim payload As Byte() = ReadBytes(stream, ReadOne(stream))
                        If ReadOne(stream) <> Sum(New Byte() {&HAA, payload.Length}.Concat(payload)) Then
                            Log("API frame with a wrong checksum, dropped")
                            Continue While
                        End If
                        Dim input As New MemoryStream(payload)
                        reply = Handle(ReadOne(input), input)
                        If reply IsNot Nothing Then
                            Dim framed As Byte() = New Byte() {&HAA, reply.Length}.Concat(reply).ToArray()
                            reply = framed.Concat({Sum(framed)}).ToArray()
                        End If
                    Else
                        reply = Handle(first, stream)
                    End If
                    If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
                End While
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
            End Try
        End Using
    End Sub

    Private Function Handle(ByVal first As Integer, ByVal input As Stream) As Byte()
        SyncLock Me
            Select Case first
                Case &HFE
                    Return HandleFE(ReadOne(input), input)
                Case 0
                    Return HandleBlock(ReadOne(input), input)
                Case &HBC
                    Return HandleI2C(input)
                Case &H7E
                    Return HandleRadioFrame(input)
            End Select
            Log(String.Format("unknown command {0:X2}, ignored", first))
            Return Nothing
        End SyncLock
    End Function

    Private Function HandleFE(ByVal command As Integer, ByVal input As Stream) As Byte()
        Select Case command
            Case &H21
                Log("FE 21: " & If(ProgramMode, "program mode", "run mode"))
                Return {If(ProgramMode, &H56, &H55)}
            Case &HF6
                Log("FE F6: controller identity")
                Return Identity
            Case &H6C, &H64
                Dim relay As Integer = ReadOne(input)
                Relays(relay) = (command = &H6C)
                Log("relay " & relay & If(Relays(relay), " on", " off"))
                Return {&H55}
            Case &H38
                Dim address As Integer = ReadOne(input) * 256 + ReadOne(input)
                Dim data As Byte() = ReadRest(input)
                For i As Integer = 0 To data.Length - 1
                    Memory((address + i) Mod Memory.Length) = data(i)
                Next
                Log("FE 38: " & data.Length & " bytes stored at " & address)
                Return {&H55}
            Case &H37
                Dim address As Integer = ReadOne(input) * 256 + ReadOne(input)
                Dim count As Integer = ReadOne(input)
                Log("FE 37: " & count & " bytes read from " & address)
                Return Enumerable.Range(address, count).Select(Function(a) Memory(a Mod Memory.Length)).ToArray()
        End Select
        Log(String.Format("unknown command FE {0:X2}, ignored", command))
        Return Nothing
    End Function

    ''' <summary>
    ''' 00 01 / 00 02: EEPROM image blocks; 00 03 / 00 04: extended blocks (number low byte first).
    ''' A read answers 16 bytes and their sum; a write is stored only when its checksum matches.
    ''' </summary>
    Private Function HandleBlock(ByVal command As Integer, ByVal input As Stream) As Byte()
        Dim store As Byte() = If(command <= 2, Eeprom, ExtendedBlocks)
        Dim block As Integer = ReadOne(input)
        If command >= 3 Then block += ReadOne(input) * 256
        Dim name As String = If(command <= 2, "EEPROM block ", "extended block ") & block
        Select Case command
            Case 1, 3
                Log("00 0" & command & ": " & name & " read")
                Dim data(15) As Byte
                Array.Copy(store, block * 16, data, 0, 16)
                Return data.Concat({Sum(data)}).ToArray()
            Case 2, 4
                Dim data As Byte() = ReadBytes(input, 16)
                If ReadOne(input) <> Sum(data) Then
                    Log("00 0" & command & ": " & name & " not stored, wrong checksum")
                    Return {0}
                End If
                Array.Copy(data, 0, store, block * 16, 16)
                Log("00 0" & command & ": " & name & " stored")
                Return {&H55}
        End Select
        Log(String.Format("unknown command 00 {0:X2}, ignored", command))
        Return Nothing
    End Function

    ''' <summary>
    ''' BC port count addr data... rx: an even address writes the count-1 data bytes to the device,
    ''' an odd one reads rx bytes from it; a device never written does not acknowledge.
    ''' </summary>
    Private Function HandleI2C(ByVal input As Stream) As Byte()
        Dim port As Integer = ReadOne(input)
        Dim count As Integer = ReadOne(input)
        Dim address As Integer = ReadOne(input)
        Dim data As Byte() = ReadBytes(input, count - 1)
        Dim rx As Integer = ReadOne(input)
        Dim key As Integer = port * 256 + (address >> 1)
        If address Mod 2 = 0 Then
            I2CDevices(key) = data
            Log("I2C: " & data.Length & " bytes written to device " & (address >> 1) & " on port " & port)
            Return {&H55}
        End If
        If Not I2CDevices.ContainsKey(key) Then
            Log("I2C: device " & (address >> 1) & " on port " & port & " does not acknowledge")
            Return {&HBC, &H5A, &HA5, &H43}
        End If
        Log("I2C: " & rx & " bytes read from device " & (address >> 1) & " on port " & port)
        Return I2CDevices(key).Concat(New Byte(rx - 1) {}).Take(rx).ToArray()
    End Function

    ''' <summary>
    ''' 7E length frame checksum: a transmit request (type 0x10) is answered with a receive frame
    ''' (type 0x90) from the same address with the same data, as if the remote node echoed it.
    ''' </summary>
    Private Function HandleRadioFrame(ByVal input As Stream) As Byte()
        Dim length As Integer = ReadOne(input) * 256 + ReadOne(input)
        Dim frame As Byte() = ReadBytes(input, length)
        ReadOne(input)
        If length < 14 OrElse frame(0) <> &H10 Then
            Log("radio frame of another type, ignored")
            Return Nothing
        End If
        Dim received As Byte() = New Byte() {&H90}.Concat(frame.Skip(2).Take(8)).Concat({&HFF, &HFE, 0}).Concat(frame.Skip(14)).ToArray()
        Log("radio: " & (length - 14) & " bytes sent and echoed")
        Return New Byte() {&H7E, received.Length >> 8, received.Length And &HFF}.Concat(received).Concat({CByte(&HFF - Sum(received))}).ToArray()
    End Function

    Private Shared Function Sum(ByVal data As IEnumerable(Of Byte)) As Byte
        Return data.Sum(Function(b) CInt(b)) Mod 256
    End Function

    Private Shared Function ReadOne(ByVal input As Stream) As Byte
        Dim b As Integer = input.ReadByte()
        If b = -1 Then Throw New EndOfStreamException()
        Return b
    End Function

    Private Shared Function ReadBytes(ByVal input As Stream, ByVal count As Integer) As Byte()
        Return Enumerable.Range(0, System.Math.Max(count, 0)).Select(Function(i) ReadOne(input)).ToArray()
    End Function

    Private Shared Function ReadRest(ByVal input As Stream) As Byte()
        Return ReadBytes(input, CInt(input.Length - input.Position))
    End Function

    Private Sub Log(ByVal line As String)
        Console.WriteLine("[stand-in " & Port & "] " & line)
    End Sub

    ''' <summary>
    ''' Once a second, to 127.0.0.1 only: the network module's text to UDP 13000 and the WiFly
    ''' module's 120-byte packet to UDP 55555.
    ''' </summary>
    Private Sub AnnounceEverySecond()
        ' ProXRDeviceInfo.Parse reads five or six fields as IP, MAC, port, ...; the "IP:port" form
        ' that ends in "---" is read when there are more, hence the two empty fields after it.
        Dim text As Byte() = Encoding.ASCII.GetBytes("127.0.0.1:" & Port & "," & Mac & ",Relay Controller Stand-In,1.0,---,,")
        Dim wifly(119) As Byte
        wifly(8) = Port >> 8
        wifly(9) = Port And &HFF
        Encoding.ASCII.GetBytes("1.0".PadRight(26)).CopyTo(wifly, 32)
        Encoding.ASCII.GetBytes("WiFly Stand-In".PadRight(32)).CopyTo(wifly, 60)
        WiflyMac.CopyTo(wifly, 110)
        Using sender As New UdpClient()
            While running
                sender.Send(text, text.Length, "127.0.0.1", 13000)
                sender.Send(wifly, wifly.Length, "127.0.0.1", 55555)
                Thread.Sleep(1000)
            End While
        End Using
    End Sub
End Class
