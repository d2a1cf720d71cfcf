' Plain stand-in for the relay controller (a device): the console program.
' Arguments: [port, 2101 unless given] [run: run mode, else program mode]
Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 2101)
        Dim controller As New Controller(port, Not args.Contains("run"))
        controller.Start(True)
        Console.WriteLine("Controller stand-in on 127.0.0.1:" & controller.Port & If(controller.ProgramMode, " (program mode)", " (run mode)"))
        System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite)
    End Sub
End Module
