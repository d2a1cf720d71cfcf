' Probes a controller over an NCDComponent by sending two-byte commands that begin with 0xFE and
' reading single reply bytes. Discover_Baud_Rate and Test_For_Configuration_Mode both rely on the
' FE 21 command sent by Test_2WAY_RAW, where a reply of 0x55 or 0x56 means the controller
' answered. 0x56 means the controller is ready to save and 0x55 means it is in runtime mode.
' Test_Compatibility uses FE F6 instead and reads a four-byte identity reply. The caller opens the
' port first; only Test_For_Configuration_Mode checks IsOpen.
Imports System.Threading
Imports System.Windows.Forms
Partial Public Class CaltaDex
    Public Class DeviceInitialization

        ''' <summary>
        ''' Tries the current baud rate, then 57600, then 9600. At each rate it sends FE 21 twice
        ''' and judges only the second reply. The component is left at the rate that answered, or at
        ''' 9600 when none did, in which case result keeps its default of False.
        ''' </summary>
        Public Shared Function Discover_Baud_Rate(ByRef _aldavo As NCD.NCDComponent) As Boolean
            Dim result As Boolean
            Dim found As Boolean = False
            Dim data As Integer = 0

            'No need to get device model, user has it.
            data = Test_2WAY_RAW(_aldavo)
            data = Test_2WAY_RAW(_aldavo)
            If data = &H55 Or data = &H56 Then
                found = True
                result = found
             Else
                'Try 57600 Baud Rate
                _aldavo.BaudRate = 57600
                data = Test_2WAY_RAW(_aldavo)
                data = Test_2WAY_RAW(_aldavo)
                If data = &H55 Or data = &H56 Then
                    found = True
                    result = found
                Else
                    'try 9600
                    _aldavo.BaudRate = 9600
                    'No need to get device model, user has it.
                    data = Test_2WAY_RAW(_aldavo)
                    data = Test_2WAY_RAW(_aldavo)
                    If data = &H55 Or data = &H56 Then
                        found = True
                        result = found
                    End If
                End If
            End If

            Return result
        End Function
        ''' <summary>
        ''' Purges, sends FE F6 with 1 ms gaps, waits 10 ms, then reads four bytes. Only the first
        ''' byte decides the result; id, major and minor are read but never checked. A rejected code
        ''' shows a message box before False is returned.
        ''' </summary>
        Public Shared Function Test_Compatibility(ByRef _aldavo As NCD.NCDComponent) As Boolean
            Dim result As Boolean = False
            Dim code As Integer
            Dim id As Integer
            Dim major As Integer
            Dim minor As Integer
            _aldavo.Purge()
            System.Threading.Thread.Sleep(10)
            'Test Com Port
            'Message 1
            CaltaDex.WriteBytes(_aldavo, 1, &HFE, &HF6)
            Thread.Sleep(10)

            code = _aldavo.ReadByte()
            id = _aldavo.ReadByte()
            major = _aldavo.ReadByte()
            minor = _aldavo.ReadByte()
            
            ' Accepts six controller codes, 0x40 through 0x45: 0x43 passes and 0x46 fails.
            If code >= &H40 And code <= &H45 Then
                result = True
            Else
                MsgBox("This software is not designed to work with the controller you are using.")
            End If

            Return result
        End Function
        ''' <summary>
        ''' Purge discards earlier input, so the byte read is taken as the reply to this FE 21 and
        ''' not to an older command.
        ''' </summary>
        Public Shared Function Test_2WAY_RAW(ByRef _aldavo As NCD.NCDComponent) As Integer
            _aldavo.Purge()
            'Message 1
            CaltaDex.WriteBytes(_aldavo, 1, &HFE, &H21)
            Dim data As Integer = _aldavo.ReadByte()
            Return data
        End Function
        Public Shared Function Test_For_Configuration_Mode(ByRef _aldavo As NCD.NCDComponent) As Boolean
            Dim result As Boolean = False
            Dim status As Integer
            Dim i As Integer = 0
            If _aldavo.IsOpen = False Then
                Return False
            End If
            ' Makes up to four sends. Any reply other than 0x55 or 0x56 increments i and retries
            ' while i is below 4, and either known reply ends the loop at once. Example: three
            ' unknown replies followed by 0x56 on the fourth send give True; a fourth unknown
            ' reply gives up.
            Do
                _aldavo.Purge()
                CaltaDex.WriteBytes(_aldavo, 1, &HFE, &H21)

                status = _aldavo.ReadByte()
                Debug.Print("Result of Communications " + status.ToString())

                If Not status = &H55 Then
                    If Not status = &H56 Then
                        i = i + 1
                        If (i < 4) Then
                            Continue Do
                        End If

                    End If
                End If
                Exit Do
            Loop
            ' Only 0x56 returns True. 0x55 and an unknown reply both return False after a message
            ' box, each with its own text.
            If status = &H55 Then
                MsgBox("Cannot Save.  Controller is in Runtime Mode and Must be Set to Program Mode.  Move PGM/RUN Jumpter to PGM positon and Try Again.")
                result = False
                Return result
            ElseIf status = &H56 Then
                Debug.Print("Controller is ready for this program.")
                result = True
                Return result
            Else
                MsgBox("Unable to Communicate with Controller.")
                result = False
                Return result
            End If


        End Function
        Public Shared Function SerialPortDialog()


        End Function

        Public Shared Function ZigBee_S1Dialog()

        End Function
        Public Shared Function ZB_S2Dialog()

        End Function
        Public Shared Function XSC_Dialog()

        End Function
        Public Shared Function DM_Dialog()

        End Function
    End Class

End Class
