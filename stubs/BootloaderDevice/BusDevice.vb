' STAND-IN, not part of the tool: plays bootloader devices on an RS-485 bus for the tool's tests
' and tries. It holds no real firmware; it keeps a flash and an EEPROM image in memory and answers
' each bus frame in the format the tool's SerialController and ParseReceiveData accept:
' address, receiver type, device type, host address, length (low byte first), checksum, command,
' status byte, data. The checksum makes all bytes of a frame sum to &HFF, as DataProcessing.SumAndMod
' does for the tool's own frames.

''' <summary>One device on the bus: its address, type, mode and memory.</summary>
Public Class BusDevice
    Public Address As Byte
    Public DeviceType As Byte
    ''' <summary>1 while in the bootloader, 2 while running the application.</summary>
    Public Mode As Byte = 2
    Public Id As Byte()
    Public Version As String
    Public ReadOnly Flash As New Dictionary(Of Integer, Byte)()
    Public ReadOnly Eeprom As New Dictionary(Of Integer, Byte)()

    ''' <summary>Parses "type:address[:id-hex[:version]]", for example "26:1:DC3262BDC7AC:RCU_V1".</summary>
    Public Shared Function Parse(spec As String) As BusDevice
        Dim parts = spec.Split(":"c)
        Dim device As New BusDevice With {.DeviceType = CByte(parts(0)), .Address = CByte(parts(1))}
        Dim idText = If(parts.Length > 2, parts(2), (device.DeviceType * 256 + device.Address).ToString("X12"))
        device.Id = Enumerable.Range(0, idText.Length \ 2).Select(Function(i) Convert.ToByte(idText.Substring(i * 2, 2), 16)).ToArray()
        device.Version = If(parts.Length > 3, parts(3), "STUB_" & device.DeviceType & "_" & device.Address)
        Return device
    End Function

    ''' <summary>
    ''' A frame is for this device when its type and address match or are broadcast (0 or &amp;HFF).
    ''' A receiver type with the group flag (&amp;H20, the tool's AddressType.OneOctet, set for its
    ''' broadcast searches and the group upgrade) reaches every device of the type at any address.
    ''' </summary>
    Public Function Accepts(frame As Byte()) As Boolean
        Return (frame(2) = DeviceType OrElse frame(2) = 0 OrElse frame(2) = &HFF) AndAlso (frame(3) = Address OrElse frame(3) = &HFF OrElse (frame(1) And &H20) <> 0)
    End Function

    ''' <summary>Carries out one command frame and returns the reply, or Nothing for an unknown command.</summary>
    Public Function Answer(frame As Byte()) As Byte()
        Dim command = frame(7)
        Dim payload = frame.Skip(8).ToArray()
        Dim status As Byte = 0
        Dim data As New List(Of Byte)()
        Select Case command
            Case &HC0 ' search: mode, hardware and software version (0, none), ID, version text
                status = Mode
                data.Add(0) : data.Add(0)
                data.Add(CByte(Id.Length)) : data.AddRange(Id)
                Dim versionBytes = Text.Encoding.ASCII.GetBytes(Version)
                data.Add(CByte(versionBytes.Length)) : data.AddRange(versionBytes)
            Case &HC1 ' jump: 1 enters the bootloader, 2 starts the application
                Mode = If(payload(0) = 1, CByte(1), CByte(2))
            Case &HC2 ' upgrade baud rate / 100 and wait time: a pty has no baud rate to change
            Case &HC3 ' write: address (4 bytes, low first), length (2 bytes, low first), data
                If Mode <> 1 Then
                    status = 1
                Else
                    Dim address = BitConverter.ToInt32(payload, 0)
                    Dim length = BitConverter.ToUInt16(payload, 4)
                    For i = 0 To length - 1
                        Flash(address + i) = payload(6 + i)
                    Next
                End If
            Case &HC4, &HC7 ' read: address (4 bytes, low first), length (2 bytes, high first)
                Dim memory = If(command = &HC4, Flash, Eeprom)
                Dim address = BitConverter.ToInt32(payload, 0)
                Dim length = payload(4) * 256 + payload(5)
                data.AddRange(Read(memory, address, length))
            Case &HC5 ' erase: mode byte, then everything from the address up is cleared
                If Mode <> 1 Then
                    status = 1
                Else
                    Dim address = BitConverter.ToInt32(payload, 1)
                    For Each key In Flash.Keys.Where(Function(k) k >= address).ToList()
                        Flash.Remove(key)
                    Next
                End If
            Case &HC6 ' EEPROM write: address, text bytes, length (2 bytes, high first) at the end
                Dim address = BitConverter.ToInt32(payload, 0)
                Dim length = payload(payload.Length - 2) * 256 + payload(payload.Length - 1)
                For i = 0 To length - 1
                    Eeprom(address + i) = payload(4 + i)
                Next
            Case &HC8 ' EEPROM erase: address, length (2 bytes, high first)
                Dim address = BitConverter.ToInt32(payload, 0)
                For i = 0 To payload(4) * 256 + payload(5) - 1
                    Eeprom.Remove(address + i)
                Next
            Case &HC9 ' verify: start, end, block length, then the CRC16 of each block
                Dim first = BitConverter.ToInt32(payload, 0)
                Dim last = BitConverter.ToInt32(payload, 4)
                Dim block = BitConverter.ToUInt16(payload, 8)
                Dim index = 0
                For start = first To last - 1 Step block
                    Dim expected = If(10 + index * 2 + 1 < payload.Length, BitConverter.ToUInt16(payload, 10 + index * 2), -1)
                    If Crc16(Read(Flash, start, Math.Min(block, last - start))) <> expected Then status = 1
                    index += 1
                Next
            Case Else
                Return Nothing
        End Select
        Dim reply As New List(Of Byte) From {Address, CByte(frame(1) And &HF), DeviceType, frame(0), 0, 0, 0, command, status}
        reply.AddRange(data)
        reply(4) = CByte(reply.Count And &HFF)
        reply(5) = CByte(reply.Count >> 8)
        reply(6) = CByte(&HFF - (reply.Sum(Function(b) CInt(b)) And &HFF))
        Return reply.ToArray()
    End Function

    Private Shared Function Read(memory As Dictionary(Of Integer, Byte), address As Integer, length As Integer) As Byte()
        Return Enumerable.Range(address, length).Select(Function(a) If(memory.ContainsKey(a), memory(a), CByte(&HFF))).ToArray()
    End Function

    ''' <summary>CRC16 with initial value &amp;HFFFF and reflected polynomial &amp;HA001.</summary>
    Public Shared Function Crc16(data As Byte()) As Integer
        Dim crc = &HFFFF
        For Each b In data
            crc = crc Xor b
            For bit = 0 To 7
                crc = If((crc And 1) <> 0, (crc >> 1) Xor &HA001, crc >> 1)
            Next
        Next
        Return crc
    End Function
End Class

''' <summary>
''' The devices on one bus. Feed takes bytes as they arrive and returns the replies to every whole
''' frame found; bytes that start no valid frame are skipped one at a time.
''' </summary>
Public Class Bus
    Public ReadOnly Devices As New List(Of BusDevice)()
    Private ReadOnly pending As New List(Of Byte)()

    Public Function Feed(bytes As IEnumerable(Of Byte)) As List(Of Byte())
        pending.AddRange(bytes)
        Dim replies As New List(Of Byte())()
        Do While pending.Count >= 8
            Dim length = pending(4) + pending(5) * 256
            If length < 8 OrElse length > 8192 Then pending.RemoveAt(0) : Continue Do
            If pending.Count < length Then Exit Do
            Dim frame = pending.GetRange(0, length).ToArray()
            If (frame.Sum(Function(b) CInt(b)) And &HFF) <> &HFF Then pending.RemoveAt(0) : Continue Do
            pending.RemoveRange(0, length)
            Console.WriteLine("RX " & BitConverter.ToString(frame))
            For Each device In Devices.Where(Function(d) d.Accepts(frame))
                Dim reply = device.Answer(frame)
                If reply IsNot Nothing Then replies.Add(reply) : Console.WriteLine("TX " & BitConverter.ToString(reply))
            Next
        Loop
        Return replies
    End Function
End Class
