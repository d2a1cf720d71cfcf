' Replacement of the outside NCD component library: the connection to a controller, over a serial
' port or TCP, with only the members that the project calls.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets

Public Class NCDComponent
    Inherits Component

    Private rate As Integer = 115200
    ''' <summary>Setting it changes the rate of an open serial port too.</summary>
    Public Property BaudRate As Integer
        Get
            Return rate
        End Get
        Set(ByVal value As Integer)
            rate = value
            If serial IsNot Nothing Then serial.BaudRate = value
        End Set
    End Property

    Public Property IPAddress As String = "127.0.0.1"
    Public Property IsTwoWay As Boolean = True
    Public Property Port As Integer = 2101
    Public Property PortName As String = "COM1"
    ''' <summary>How long ReadByte waits for a byte, in milliseconds.</summary>
    Public Property ReadTimeOut As Integer = 100
    Public Property UsingComPort As Boolean

    Private serial As SerialPort
    Private client As TcpClient
    Private writePace As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal container As IContainer)
        container.Add(Me)
    End Sub

    ''' <summary>
    ''' UsingComPort chooses what OpenPort opens; reads and writes go to the connection that is open.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            Return (serial IsNot Nothing AndAlso serial.IsOpen) OrElse (client IsNot Nothing AndAlso client.Connected)
        End Get
    End Property

    ''' <summary>
    ''' Opens the serial port or the TCP connection that the properties name. A port that cannot be
    ''' opened leaves IsOpen False.
    ''' </summary>
    Public Sub OpenPort()
        ClosePort()
        Try
            If UsingComPort Then
                serial = New SerialPort(PortName, rate)
                serial.Open()
            Else
                client = New TcpClient()
                client.NoDelay = True
                client.Connect(IPAddress, Port)
            End If
        Catch ex As Exception
            Debug.Print("OpenPort: " & ex.Message)
            ClosePort()
        End Try
    End Sub

    Private Sub ClosePort()
        If serial IsNot Nothing Then serial.Close()
        If client IsNot Nothing Then client.Close()
        serial = Nothing
        client = Nothing
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then ClosePort()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>Over TCP, the pause in milliseconds between the bytes of one write (0: none).</summary>
    Public Sub SetTcpWritePace(ByVal pace As Integer)
        writePace = pace
    End Sub

    Public Sub WriteByte(ByVal b As Byte)
        WriteBytes(New Byte() {b})
    End Sub

    ''' <summary>
    ''' Sends at once; nothing is sent while the port is closed. A write that fails closes the port.
    ''' </summary>
    Public Sub WriteBytes(ByVal data As Byte())
        If Not IsOpen Then Return
        Try
            If serial IsNot Nothing Then
                serial.Write(data, 0, data.Length)
            ElseIf writePace = 0 Then
                client.GetStream().Write(data, 0, data.Length)
            Else
                For Each b As Byte In data
                    client.GetStream().WriteByte(b)
                    System.Threading.Thread.Sleep(writePace)
                Next
            End If
        Catch ex As Exception
            Debug.Print("WriteBytes: " & ex.Message)
            ClosePort()
        End Try
    End Sub

    ''' <summary>The next byte received, or -1 when none comes within ReadTimeOut.</summary>
    Public Function ReadByte() As Integer
        Try
            If serial IsNot Nothing Then
                serial.ReadTimeout = ReadTimeOut
                Return serial.ReadByte()
            End If
            If client.Client.Poll(ReadTimeOut * 1000, SelectMode.SelectRead) Then Return client.GetStream().ReadByte()
        Catch ex As Exception
            Debug.Print("ReadByte: " & ex.Message)
        End Try
        Return -1
    End Function

    ''' <summary>Drops what was received and not read yet.</summary>
    Public Sub Purge()
        If Not IsOpen Then Return
        If serial IsNot Nothing Then
            serial.DiscardInBuffer()
        Else
            Dim buffer(1023) As Byte
            While client.Available > 0
                client.GetStream().Read(buffer, 0, System.Math.Min(buffer.Length, client.Available))
            End While
        End If
    End Sub

    ''' <summary>Waits until what was written is sent.</summary>
    Public Sub Flush()
        If Not IsOpen Then Return
        If serial IsNot Nothing Then
            While serial.BytesToWrite > 0
                System.Threading.Thread.Sleep(1)
            End While
        Else
            client.GetStream().Flush()
        End If
    End Sub

    Public Sub Sleep(ByVal milliseconds As Integer)
        System.Threading.Thread.Sleep(milliseconds)
    End Sub

    Private Shared ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LastSetting.ini")
        End Get
    End Property

    ''' <summary>Reads the settings file beside the program; with none, the values stay as they are.</summary>
    Public Sub LoadLastSetting()
        If Not File.Exists(SettingsFile) Then Return
        For Each line As String In File.ReadAllLines(SettingsFile)
            Dim parts As String() = line.Split(New Char() {"="c}, 2)
            If parts.Length < 2 Then Continue For
            Dim value As String = parts(1).Trim()
            Select Case parts(0).Trim()
                Case "BaudRate" : BaudRate = Integer.Parse(value)
                Case "IPAddress" : IPAddress = value
                Case "IsTwoWay" : IsTwoWay = Boolean.Parse(value)
                Case "Port" : Port = Integer.Parse(value)
                Case "PortName" : PortName = value
                Case "ReadTimeOut" : ReadTimeOut = Integer.Parse(value)
                Case "UsingComPort" : UsingComPort = Boolean.Parse(value)
            End Select
        Next
    End Sub

    Public Sub SaveLastSetting()
        File.WriteAllLines(SettingsFile, New String() {
            "BaudRate=" & BaudRate, "IPAddress=" & IPAddress, "IsTwoWay=" & IsTwoWay, "Port=" & Port,
            "PortName=" & PortName, "ReadTimeOut=" & ReadTimeOut, "UsingComPort=" & UsingComPort})
    End Sub
End Class
