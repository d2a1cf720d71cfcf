Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Receives a discovered device; the listeners call it on their own thread.
''' </summary>
Public Delegate Sub UpdateMessageHandler(ByVal info As ProXRDeviceInfo)

''' <summary>
''' Listens on UDP port 13000 for the text announcements of network modules and hands each one,
''' read with ProXRDeviceInfo.Parse, to OnGetIpAndMac. It only listens and sends nothing.
''' </summary>
Public Class UDPNetwork
    Public OnGetIpAndMac As UpdateMessageHandler
    Private mThread As Thread = Nothing

    Dim ListenSocket As Socket = Nothing

    Public Function Start() As Boolean
        ListenSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        mThread = New Thread(AddressOf ListenThread)
        mThread.IsBackground = True
        mThread.Start()
        Return True
    End Function

    ''' <summary>
    ''' Closing the socket ends the bind or the reading, and with it the thread.
    ''' </summary>
    Public Function [Stop]() As Boolean
        If ListenSocket IsNot Nothing Then ListenSocket.Close()
        mThread = Nothing
        Return True
    End Function

    ''' <summary>
    ''' WiflyDiscovery's StartCommunication reads the datagrams and hands them on. A port already
    ''' bound ends only the listening; the dialog goes on without it.
    ''' </summary>
    Private Sub ListenThread()
        Try
            ListenSocket.Bind(New IPEndPoint(IPAddress.Any, 13000))
            Dim reader As New WiflyDiscovery()
            reader.OnGetIpAndMac = OnGetIpAndMac
            reader.StartCommunication(ListenSocket)
        Catch ex As Exception
            Debug.WriteLine("UDPNetwork stopped: " & ex.Message)
        End Try
    End Sub
End Class
