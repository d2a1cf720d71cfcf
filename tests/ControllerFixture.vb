Imports System.Net
Imports System.Net.Sockets
Imports ControllerStandIn

''' <summary>
''' Each test gets its own controller stand-in on a free port and a component opened to it; a
''' scripted peer sends fixed bytes, for the replies that a controller never gives.
''' </summary>
<Apartment(Threading.ApartmentState.STA)>
Public MustInherit Class ControllerFixture
    Protected controller As Controller
    Protected ncd As NCD.NCDComponent
    Private ReadOnly peers As New List(Of TcpListener)
    Private ReadOnly accepted As New Concurrent.ConcurrentBag(Of TcpClient)

    <SetUp>
    Public Sub StartController()
        controller = New Controller(0, True)
        controller.Start(False)
        ncd = Connect(controller.Port)
    End Sub

    <TearDown>
    Public Sub StopController()
        ncd.Dispose()
        controller.Stop()
        peers.ForEach(Sub(peer) peer.Stop())
        For Each client As TcpClient In accepted
            client.Close()
        Next
    End Sub

    Protected Shared Function Connect(ByVal port As Integer) As NCD.NCDComponent
        Dim component As New NCD.NCDComponent With {.UsingComPort = False, .IPAddress = "127.0.0.1", .Port = port, .ReadTimeOut = 100}
        component.OpenPort()
        Return component
    End Function

    Protected Shared Function Block(ByVal first As Integer) As Byte()
        Return Enumerable.Range(first, 16).Select(Function(v) CByte(v)).ToArray()
    End Function

    ''' <summary>A block whose checksum byte is off by one, then the same block with its own.</summary>
    Protected Shared Function BadThenGood() As Byte()
        Dim good As Byte() = Block(5).Concat({CByte(Block(5).Sum(Function(b) CInt(b)) Mod 256)}).ToArray()
        Dim bad As Byte() = good.ToArray()
        bad(16) += 1
        Return bad.Concat(good).ToArray()
    End Function

    ''' <summary>A component opened to a peer that sends these bytes once connected, then stays silent.</summary>
    Protected Function ScriptedPeer(ParamArray replies As Byte()) As NCD.NCDComponent
        Dim peer As New TcpListener(IPAddress.Loopback, 0)
        peer.Start()
        peers.Add(peer)
        peer.BeginAcceptTcpClient(Sub(result)
                                      Dim client As TcpClient = peer.EndAcceptTcpClient(result)
                                      accepted.Add(client)
                                      client.GetStream().Write(replies, 0, replies.Length)
                                  End Sub, Nothing)
        Dim component As NCD.NCDComponent = Connect(CType(peer.LocalEndpoint, IPEndPoint).Port)
        Threading.Thread.Sleep(100)
        Return component
    End Function
End Class
