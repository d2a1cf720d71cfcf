' Stateless Shared helpers for the device and file code. They split a 16-bit value into low and
' high bytes for block ids, read and change single bits in 8- and 16-bit values, and convert bytes
' to and from binary strings, hex strings and BCD. Every bit function checks the position against
' the width of its type and raises ArgumentOutOfRangeException beyond it.
Partial Public Class CaltaDex
    ''' <summary>
    ''' Inside CaltaDex this class hides System.Math, so the framework's Math has to be written out
    ''' as System.Math.
    ''' </summary>
    Public Class Math
        ''' <summary>
        ''' ON is 0 and Off is 1, so SetBitEnum with ON clears the bit and with Off sets it.
        ''' </summary>
        Enum enumBitValue
            [ON] = 0
            Off = 1
        End Enum
        ''' <summary>
        ''' Example: 0xABCD gives 0xAB here and 0xCD from GetLSB.
        ''' </summary>
        Public Shared Function GetMSB(ByVal V As UShort) As Byte
            Dim result As Byte = 0
            result = V >> 8
            Return result
        End Function
        Public Shared Function GetLSB(ByVal V As UShort) As Byte
            Dim result As Byte = 0
            result = V And &HFF
            Return result
        End Function
        ''' <summary>
        ''' v is passed ByVal, so unlike a direct SetBit call the caller's byte is left unchanged
        ''' and only the return value carries the result.
        ''' </summary>
        Public Shared Function SetBitEnum(ByVal v As Byte, _
                                          ByVal pos As Byte, _
                                          ByVal bitValue As enumBitValue) As Byte
            If pos > 7 Then
                Throw New System.ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 7")
            End If
            Return SetBit(v, pos, bitValue)
        End Function
        ''' <summary>
        ''' Returns 1 or 0. Example: v = 0x12 with pos 4 masks with 0x10 and returns 1.
        ''' </summary>
        Public Shared Function GetBit(ByVal v As Byte, ByVal pos As Byte) As Byte
            If pos > 7 Then
                Throw New System.ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 7")
            End If
            Dim result As Byte = v
            Dim tmpPwr As Byte = 1 << pos
            result = v And tmpPwr
            If (result > 0) Then
                result = 1
            End If
            Return result
        End Function
        ''' <summary>
        ''' Same as GetBit for 16-bit values; at pos 15 the mask is 0x8000, which still fits UInt16.
        ''' </summary>
        Public Shared Function GetBit16(ByVal v As UInt16, ByVal pos As Byte) As Byte
            If pos > 15 Then
                Throw New System.ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 15")
            End If
            Dim result As UInt16 = v
            Dim tmpPwr As UInt16 = 1 << pos
            result = v And tmpPwr
            If (result > 0) Then
                result = 1
            End If
            Return result
        End Function
        ''' <summary>
        ''' Clears the bit by forcing it on with Or and subtracting it, then adds bitValue shifted
        ''' into place. v is updated through ByRef as well as returned. Example: v = 0x0F, pos 1,
        ''' bitValue 0 gives 0x0F Or 0x02 = 0x0F, minus 2 = 0x0D, plus 0 = 0x0D.
        ''' </summary>
        Public Shared Function SetBit(ByRef v As Byte, ByVal pos As Byte, ByVal bitValue As Byte) As Byte
            If pos > 7 Then
                Throw New System.ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 7")
            End If
            If bitValue > 1 Then
                Throw New System.ArgumentOutOfRangeException("Bit Value", bitValue, "Bit Value should range from 0 to 1")
            End If
            Dim result As Byte = v
            Dim tmpPwr As Byte = 1 << pos
            'Clears the bit
            result = v Or tmpPwr
            result = result - tmpPwr
            'Sets the bit
            tmpPwr = bitValue << (pos And &H7)
            result = result + tmpPwr
            v = result
            Return result

        End Function
        Public Shared Function SetBit16(ByRef v As UInt16, ByVal pos As Byte, ByVal bitValue As Byte) As UInt16
            If pos > 15 Then
                Throw New System.ArgumentOutOfRangeException("Position", pos, "Position should range from 0 to 15")
            End If
            If bitValue > 1 Then
                Throw New System.ArgumentOutOfRangeException("Bit Value", bitValue, "Bit Value should range from 0 to 1")
            End If
            Dim result As UInt16 = v
            Dim tmpPwr As UInt16 = 1 << pos
            'Clears the bit
            result = v Or tmpPwr
            result = result - tmpPwr
            'Sets the bit
            tmpPwr = CInt(bitValue) << pos
            result = result + tmpPwr
            v = result
            Return result

        End Function


        ''' <summary>
        ''' Builds the string bit 0 first, so the least significant bit is on the left: 6 becomes
        ''' 01100000. Passing that to BinaryStringToDec, which reads the most significant digit
        ''' first, gives 96.
        ''' </summary>
        Public Shared Function DecToBinaryString(ByVal V As Byte) As String
            Dim result As String = String.Empty
            Dim x As Integer = 0
            For x = 0 To 7
                If GetBit(V, x) = 0 Then
                    result += "0"
                Else
                    result += "1"
                End If
            Next
            Return result
        End Function
        Public Shared Function BinaryStringToDec(ByVal V As String) As Byte
            ' Convert.ToByte throws for characters other than 0 and 1 and for values above 255.
            Return Convert.ToByte(V, 2)
        End Function

        Public Shared Function DecToHexString(ByVal V As Byte) As String
            ' X2 pads to two uppercase digits: 10 becomes 0A.
            Return V.ToString("X2")
        End Function

        Public Shared Function HexStringToDec(ByVal V As String) As Byte
            ' AllowHexSpecifier takes bare hex digits with no 0x prefix: FF gives 255, and values
            ' above 255 overflow.
            Return Byte.Parse(V, Globalization.NumberStyles.AllowHexSpecifier)
        End Function

        ''' <summary>
        ''' Puts the tens in the high nibble and the units in the low nibble: 42 gives 0x42 (66).
        ''' Inputs of 160 and above need more than a byte, so the Byte result throws.
        ''' </summary>
        Public Shared Function ConvertToBCD(ByVal v As Byte) As Byte
            Dim msd As Byte = System.Math.Floor(v / 10)
            Dim lsd As Byte = v Mod 10
            Return msd * 16 + lsd
        End Function
        ''' <summary>
        ''' Example: 0x42 gives 42. Nibbles above 9 are not rejected: 0x1A gives 1 * 10 + 10 = 20.
        ''' </summary>
        Public Shared Function ConvertFromBCD(ByVal v As Byte) As Byte
            Dim msd As Byte = System.Math.Floor(v / 16)
            Dim lsd As Byte = v Mod 16
            Return msd * 10 + lsd
        End Function
    End Class

End Class
