Imports System.Text

Public Class ProXRDeviceInfo
    Public Mac As String
    Public IP As String
    Public Port As Integer = 2101
    Public DeviceInfo As String
    Public FirmwareVersion As String = "1.0"

    Public Shared Function ValidMacAddress(ByVal mac As String) As Boolean
        Return True
    End Function

    Public Function GetDescription() As String()
        Return {IP, Mac, DeviceInfo, FirmwareVersion}
    End Function

    ''' <summary>
    ''' Devices are matched by MAC alone, so one that changes IP or port still counts as the same
    ''' device.
    ''' </summary>
    Public Function IsSameDevice(info As ProXRDeviceInfo) As Boolean
        Return Mac = info.Mac
    End Function
    ''' <summary>
    ''' Expects comma-separated text. With five or six fields the order is IP, MAC, port,
    ''' description, firmware, a sixth field is ignored, and True is returned once all are read
    ''' (a port that is not a number gives False). Any other count needs at least five
    ''' fields and returns True only when the fifth is "---"; fewer fields throw inside the Try and
    ''' give False.
    ''' </summary>
    Public Function Parse(ByVal data As Byte()) As Boolean
        Dim Result As Boolean = False
        Dim sData As String = Encoding.UTF8.GetString(data, 0, data.Length)
        Dim Sinfo As String() = sData.Split(",")

        If Sinfo.Length = 5 Then
            Try
                Me.IP = Sinfo(0)
                Me.Port = Integer.Parse(Sinfo(2))
                Me.Mac = Sinfo(1)
                Me.DeviceInfo = Sinfo(3)
                Me.FirmwareVersion = Sinfo(4)
                Result = True
            Catch
                Result = False
            End Try
        ElseIf Sinfo.Length = 6 Then
            Try
                Me.IP = Sinfo(0)
                Me.Port = Integer.Parse(Sinfo(2))
                Me.Mac = Sinfo(1)
                Me.DeviceInfo = Sinfo(3)
                Me.FirmwareVersion = Sinfo(4)
                Result = True
            Catch
                Result = False
            End Try
        Else
            Try
                Me.IP = Sinfo(0)
                If Sinfo(0).Contains(":") Then
                    Me.Port = Integer.Parse(Sinfo(0).Split(":")(1))
                End If

                Me.Mac = Sinfo(1)
                Me.DeviceInfo = Sinfo(2)
                Me.FirmwareVersion = Sinfo(3)

                If Sinfo(4) = "---" Then
                    Result = True
                End If
            Catch
                Result = False
            End Try
        End If
        Return Result
    End Function
    Public Overloads Function ToString() As String
        Dim ans As String
        ans = IP & "," & Mac & "," & DeviceInfo & "," & FirmwareVersion
        Return ans
    End Function
End Class
