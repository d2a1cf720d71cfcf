' Sends each byte of data in order with its own WriteByte call, sleeping sleep milliseconds after
' every byte, including the last.
Partial Public Class CaltaDex

    Public Shared Sub WriteBytes(ByRef aldavoObj As NCD.NCDComponent, ByVal sleep As Integer, ByVal ParamArray data As Byte())
        Dim x As Integer
        For x = 0 To data.Length - 1
            aldavoObj.WriteByte(data(x))
            System.Threading.Thread.Sleep(sleep)
        Next
    End Sub
End Class
