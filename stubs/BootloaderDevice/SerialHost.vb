' STAND-IN, not part of the tool: serves the bus devices of BusDevice.vb on one end of a socat pty
' pair, so the tool can open the other end as its serial port.
' Usage: BootloaderDevice.exe <pty path> <type:address[:id[:version]]> [more devices ...]
Module SerialHost
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: BootloaderDevice.exe <pty path> <type:address[:id[:version]]> ...")
            Return 2
        End If
        Dim bus As New Bus()
        bus.Devices.AddRange(args.Skip(1).Select(AddressOf BusDevice.Parse))
        Using port As New FileStream(args(0), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Console.WriteLine($"serving {bus.Devices.Count} device(s) on {args(0)}")
            Dim buffer(4095) As Byte
            Do
                Dim count = port.Read(buffer, 0, buffer.Length)
                If count <= 0 Then Threading.Thread.Sleep(10) : Continue Do
                For Each reply In bus.Feed(buffer.Take(count))
                    port.Write(reply, 0, reply.Length)
                    port.Flush()
                Next
            Loop
        End Using
    End Function
End Module
