' Starts the gateway device stand-in (see Device.vb) from the command line:
'   GatewayDevice.exe LINK [--mode 1|2] [--version 1|2] [--sn 11CHARS] [--bootloader]
' LINK is the path the program's end of the line is linked at; run the program with COM1=LINK.
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: GatewayDevice.exe LINK [--mode 1|2] [--version 1|2] [--sn 11CHARS] [--bootloader]")
            Return 2
        End If
        Dim device As New Device()
        For i As Integer = 1 To args.Length - 1
            Select Case args(i)
                Case "--mode" : i += 1 : device.Mode = CByte(args(i))
                Case "--version" : i += 1 : device.Version = CByte(args(i))
                Case "--sn" : i += 1 : device.SerialNumber = args(i)
                Case "--bootloader" : device.Bootloader = True
            End Select
        Next
        device.Start(args(0))
        Console.WriteLine("device stand-in answering at " & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

End Module
