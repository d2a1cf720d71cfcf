' Replacement of the outside NCD component library: the machine's serial ports for the port list.
Public Class SerialDeviceInfo
    Public PortName As String
    ''' <summary>The name that the port list shows.</summary>
    Public FriendName As String
End Class

Public Class ListPorts
    ''' <summary>The machine's serial ports, in order of name.</summary>
    Public Shared Function EnumPorts() As SerialDeviceInfo()
        Dim names As String() = System.IO.Ports.SerialPort.GetPortNames()
        Array.Sort(names)
        Return Array.ConvertAll(names, Function(name) New SerialDeviceInfo With {.PortName = name, .FriendName = name})
    End Function
End Class
