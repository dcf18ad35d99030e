' Bootloader frames as the serial protocol builds and checks them.
Imports _485_BurningTool

Module ProtocolTests
    Sub ChecksumAndHex()
        Dim protocol As New SerialPort_PELRETIA_Bootloader()
        Dim frame = protocol.AssembleCommandData(&HC0, "2024", "10")
        Check(frame(7) = &HC0, "the search command byte is not at offset 7")
        Check(frame(4) + frame(5) * 256 = frame.Length, "the length field does not give the frame size")
        Check((frame.Sum(Function(b) CInt(b)) And &HFF) = &HFF, "the sent checksum is not the complement of the byte sum")
        ' A reply is accepted when all its bytes, checksum included, sum to 0 modulo 256.
        Dim reply = CType(frame.Clone(), Byte())
        reply(6) = CByte((reply(6) + 1) And &HFF)
        Check(protocol.CheckData(reply), "a reply with a valid checksum is refused")
        reply(9) = CByte(reply(9) Xor 1)
        Check(Not protocol.CheckData(reply), "a changed byte passes the checksum")
        Check(Not protocol.CheckData(frame.Take(frame.Length - 1).ToArray()), "a short frame passes")
    End Sub

    Private replied As Boolean

    Sub WaitsEndOnTheirOwn()
        ' A reply flag set by another thread during the wait ends WaitReply early.
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Using setter As New Threading.Timer(Sub(state) replied = True, Nothing, 200, Threading.Timeout.Infinite)
            DataProcessing.WaitReply(replied, 5000)
        End Using
        Check(watch.ElapsedMilliseconds < 3000, "WaitReply does not see the reply flag set during the wait")
        ' WriteFlash with the upgrade switch on makes one pass over the rows and clears the switch.
        Dim protocol As New SerialPort_PELRETIA_Bootloader()
        protocol.m_config.UpgradeProcessSwitch = True
        Dim writer As New Threading.Thread(Sub() protocol.WriteFlash(New Cmdconfig(), New DataGridView(), New RichTextBox(), 1)) With {.IsBackground = True}
        writer.Start()
        Check(writer.Join(3000), "WriteFlash does not end with the upgrade switch on")
        Check(Not protocol.m_config.UpgradeProcessSwitch, "WriteFlash leaves the upgrade switch on")
    End Sub
End Module
