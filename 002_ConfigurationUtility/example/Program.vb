Imports ConfigurationUtility

''' <summary>
''' Example.exe ADDRESS PORT FILE: connects to the controller, checks that it is in program mode,
''' reads its 16 EEPROM blocks, saves the image to FILE and loads it back, then writes block 1 back.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim controller As New NCD.NCDComponent With {.UsingComPort = False, .IPAddress = args(0), .Port = Integer.Parse(args(1))}
        controller.OpenPort()
        Console.WriteLine("Connected to " & args(0) & ":" & args(1) & ": " & controller.IsOpen)
        If Not CaltaDex.DeviceInitialization.Test_For_Configuration_Mode(controller) Then Return 1
        Console.WriteLine("Program mode: ready")

        Dim image As New CaltaDex.EEPROMIO()
        For block As Byte = 0 To 15
            Dim read As Boolean = image.From_Chip(controller, block)
            Console.WriteLine("Block " & block.ToString("D2") & " read " & read & ": " & BitConverter.ToString(image.EEPROM, block * 16, 16))
        Next

        image.SaveFile(args(2), image.EEPROM)
        Console.WriteLine("Saved to " & args(2))
        image.EEPROM = image.LoadFile(args(2))
        Console.WriteLine("Loaded " & image.EEPROM.Length & " bytes from " & args(2))

        Console.WriteLine("Block 01 written: " & image.To_Chip(controller, 1))
        controller.Dispose()
        Return 0
    End Function
End Module
