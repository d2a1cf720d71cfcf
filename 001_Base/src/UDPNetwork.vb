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
    ''' Closing the socket ends the bind or the blocked receive, and with it the thread.
    ''' </summary>
    Public Function [Stop]() As Boolean
        If ListenSocket IsNot Nothing Then ListenSocket.Close()
        mThread = Nothing
        Return True
    End Function

    Private Sub ListenThread()
        Dim rcvData As Byte() = New [Byte](1023) {}
        Try
            ' A port already bound ends only the listening; the dialog goes on without it.
            ListenSocket.Bind(New IPEndPoint(IPAddress.Any, 13000))
            While True
                Dim endPoint As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim recv As Integer = ListenSocket.ReceiveFrom(rcvData, endPoint)
                Dim bTmp As Byte() = New [Byte](recv - 1) {}
                Array.Copy(rcvData, bTmp, recv)

                If OnGetIpAndMac IsNot Nothing Then
                    Dim info As New ProXRDeviceInfo()
                    info.Parse(bTmp)
                    OnGetIpAndMac(info)
                End If
            End While
        Catch ex As Exception
            Debug.WriteLine("UDPNetwork stopped: " & ex.Message)
        End Try
    End Sub
End Class
