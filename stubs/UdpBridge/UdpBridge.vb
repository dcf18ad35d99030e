' STAND-IN, not part of the tool: plays the network bridge between the tool and an RS-485 bus.
' It listens for UDP on 127.0.0.1 at the given port and answers the frames the tool's
' DevNetworkCommunication sends: AA 55, the frame length (two bytes, low first), the system ID
' 54 33 53 41, a command byte, a frame number (two bytes), four room bytes, the payload and a CRC16
' of all that, low byte first. Payload {1, port} asks the bridge's mode, {2, port, baud index,
' duration, mode} sets it, and in pass-through mode (2) {3, port, timeout, bus frame} hands the
' bus frame to the devices of BusDevice.vb. Host replies carry command &H70 and {kind, result};
' each device reply comes back as command &H71 with {port, 0} before the device's frame.
' Usage: UdpBridge.exe <port> <type:address[:id[:version]]> [more devices ...]
Imports System.Net
Imports System.Net.Sockets

Module UdpBridge
    ''' <summary>1 while the bridge works as a host, 2 while it passes frames through to the bus.</summary>
    Private mode As Byte = 1

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: UdpBridge.exe <port> <type:address[:id[:version]]> ...")
            Return 2
        End If
        Dim bus As New Bus()
        bus.Devices.AddRange(args.Skip(1).Select(AddressOf BusDevice.Parse))
        Using socket As New UdpClient(New IPEndPoint(IPAddress.Loopback, CInt(args(0))))
            Console.WriteLine($"bridging {bus.Devices.Count} device(s) on 127.0.0.1:{args(0)}")
            Do
                Dim tool As IPEndPoint = Nothing
                Dim datagram = socket.Receive(tool)
                Dim index = 0
                Do While index + 17 <= datagram.Length AndAlso datagram(index) = &HAA AndAlso datagram(index + 1) = &H55
                    Dim length = datagram(index + 2) + datagram(index + 3) * 256
                    If length < 17 OrElse index + length > datagram.Length Then Exit Do
                    Dim frame = datagram.Skip(index).Take(length).ToArray()
                    index += length
                    If BusDevice.Crc16(frame.Take(length - 2).ToArray()) <> frame(length - 2) + frame(length - 1) * 256 Then Continue Do
                    Console.WriteLine("RX " & BitConverter.ToString(frame))
                    Dim payload = frame.Skip(15).Take(length - 17).ToArray()
                    Select Case payload(0)
                        Case 1
                            Reply(socket, tool, &H70, {1, mode})
                        Case 2
                            mode = payload(payload.Length - 1)
                            Reply(socket, tool, &H70, {2, 0})
                        Case 3
                            If mode <> 2 Then Continue Do
                            For Each answer In bus.Feed(payload.Skip(3))
                                Reply(socket, tool, &H71, New Byte() {payload(1), 0}.Concat(answer).ToArray())
                            Next
                    End Select
                Loop
            Loop
        End Using
    End Function

    Private Sub Reply(socket As UdpClient, tool As IPEndPoint, command As Byte, body As Byte())
        Dim frame As New List(Of Byte) From {&HAA, &H55, 0, 0, &H54, &H33, &H53, &H41, command, 1, 0, &HFF, &HFF, &HFF, &HFF}
        frame.AddRange(body)
        frame(2) = CByte((frame.Count + 2) And &HFF)
        frame(3) = CByte((frame.Count + 2) >> 8)
        Dim crc = BusDevice.Crc16(frame.ToArray())
        frame.Add(CByte(crc And &HFF))
        frame.Add(CByte(crc >> 8))
        Console.WriteLine("TX " & BitConverter.ToString(frame.ToArray()))
        socket.Send(frame.ToArray(), frame.Count, tool)
    End Sub
End Module
