' Builds command frames for a device bootloader on an RS-485 bus, checks incoming frames, and runs
' a firmware update as a loop of steps keyed by command ID. Each PacketData* builder turns string
' arguments into a payload that starts with its command byte. AssembleCommandData wraps that
' payload with addresses from m_config, a length field and a checksum at index 6. UpgradeProcess
' does the following for each step: it fetches the step's Cmdconfig node, registers it in the
' transmitter's m_ReceiveQueue, sends the frame, waits, and reads byte 8 of each reply to choose
' the next step. The locals searchbaud, jumpbaud, setsearch, success and isResend carry state from
' one step to the next, along with the m_config addresses and the node's CmdSendCount.
Imports Newtonsoft.Json
Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    Sub New()
        m_config = New PELRETIA_Bootloaderconfig
        m_flowdic = New Dictionary(Of String, List(Of (Integer, Cmdconfig)))()
        UpdateUIqueue = New Queue(Of (Control As Control, Text As RuningLogConfig, StrLineNumber As Integer))
    End Sub
    Public _dataHeadLength As UInt16 = 15
    Public _dataCRCLength As UInt16 = 2
    Public _fixedHead As Byte() = {&HAA, &H55}
    Public _fixeSystemId As Byte() = {&H54, &H33, &H53, &H41}
    Public _fixeRoomInfo As Byte() = {&HFF, &HFF, &HFF, &HFF}
    ''' <summary>
    ''' Chooses the reply wait for a node. A null node gives 0. After more than one send, a positive
    ''' CmdSendInterval takes over. For example, CmdSendCount 2 with interval 300 gives 300, while
    ''' CmdSendCount 1 gives CmdReceiveTimeout.
    ''' </summary>
    Private Function GetWorkflowReceiveTimeoutMs(runnode As Cmdconfig) As Integer
        If IsNothing(runnode) Then
            Return 0
        End If
        If runnode.CmdSendCount > 1 AndAlso runnode.CmdSendInterval > 0 Then
            Return runnode.CmdSendInterval
        End If
        Return runnode.CmdReceiveTimeout
    End Function
    ''' <summary>
    ''' A null node counts as already timed out. Otherwise the wait from GetWorkflowReceiveTimeoutMs
    ''' is added to CmdSendTime as milliseconds and compared with the local clock.
    ''' </summary>
    Private Function IsWorkflowReceiveTimeout(runnode As Cmdconfig) As Boolean
        If IsNothing(runnode) Then
            Return True
        End If
        Return runnode.CmdSendTime.AddMilliseconds(GetWorkflowReceiveTimeoutMs(runnode)) < Now
    End Function
    ''' <summary>
    ''' Search payload: &amp;HC0, then the bytes IntToByteHB makes from args(0), then those from
    ''' args(1).
    ''' </summary>
    Public Overrides Function PacketDataSearchCommand(ParamArray args() As String) As Byte()

        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC0
        ' CType from String to UInt16 throws on text that is not numeric or lies outside 0 to
        ' 65535, so both arguments must be plain numbers.
        Dim year As Byte() = DataProcessing.IntToByteHB(CType(args(0), UInt16))
        Dim month As Byte() = DataProcessing.IntToByteHB(CType(args(1), UInt16))
        packet.Add(commandID)
        packet.AddRange(year)
        packet.AddRange(month)


        Return packet.ToArray
    End Function
    Public Overrides Function PacketDataSkipCommand(ParamArray args() As String) As Byte()
        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC1
        Dim type As Byte = CType(args(0), Byte)
        packet.Add(commandID)
        packet.Add(type)
        Return packet.ToArray
    End Function
    ''' <summary>
    ''' Parameter payload: &amp;HC2, args(0) divided by 100, then args(1), each passed through
    ''' IntToByteHB.
    ''' </summary>
    Public Overrides Function PacketDataSetUpParameters(ParamArray args() As String) As Byte()
        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC2
        ' The "/" operator gives a Double, and CType to UInt16 rounds it half to even. So "115200"
        ' becomes 1152, "9600" becomes 96, and "250" becomes 2 rather than 3.
        Dim packetuplen As Byte() = DataProcessing.IntToByteHB(CType(CType(args(0), Integer) / 100, UInt16))
        Dim waittime As Byte() = DataProcessing.IntToByteHB(CType(args(1), UInt16))
        packet.Add(commandID)
        packet.AddRange(packetuplen)
        packet.AddRange(waittime)
        Return packet.ToArray
    End Function
    ''' <summary>
    ''' Flash write payload: &amp;HC3, the address, the data length, then the data. The length is
    ''' counted from the decoded bytes, not from the hex text, so "0A0B" gives a length of 2.
    ''' </summary>
    Public Overrides Function PacketDataWriteFlashData(ParamArray args() As String) As Byte()
        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC3
        Dim writeaddr As Byte() = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim writedata As Byte() = DataProcessing.HexStringToByteArray(CType(args(1), String))
        Dim datalen As Byte() = DataProcessing.IntToByteHB(CType(writedata.Length, UInt16))
        packet.Add(commandID)
        packet.AddRange(writeaddr)
        packet.AddRange(datalen)
        packet.AddRange(writedata)
        Return packet.ToArray
    End Function
    ''' <summary>
    ''' Flash read payload: &amp;HC4, the start address from IntToByteHxxB, then the read length
    ''' from IntToByteLB.
    ''' </summary>
    Public Overrides Function PacketDataReadingFlashData(ParamArray args() As String) As Byte()
        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC4
        Dim readstartaddr As Byte() = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim readlen As Byte() = DataProcessing.IntToByteLB(CType(args(1), UInt16))
        packet.Add(commandID)

        packet.AddRange(readstartaddr)
        packet.AddRange(readlen)

        Return packet.ToArray
    End Function
    ''' <summary>
    ''' Erase payload: &amp;HC5, one page byte, the address, then a fixed field built from 0. Only
    ''' args(0) and args(1) are read, even when a caller passes more.
    ''' </summary>
    Public Overrides Function PacketDataEraseFlashData(ParamArray args() As String) As Byte()
        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC5
        ' The Integer is narrowed to a single Byte on assignment, so the page value must fit in 0
        ' to 255.
        Dim erasepage As Byte = CType(args(0), Integer)
        Dim eraseaddr As Byte() = DataProcessing.IntToByteHxxB(CType(args(1), Integer))
        Dim erasedata As Byte() = DataProcessing.IntToByteLB(CType(0, UInt16))

        packet.Add(commandID)
        packet.Add(erasepage)
        packet.AddRange(eraseaddr)
        packet.AddRange(erasedata)
        Return packet.ToArray
    End Function
    ''' <summary>
    ''' EEPROM write puts the length after the data, which is the reverse of the flash write. The
    ''' length uses IntToByteLB, and the text goes through GetBytesFromStr rather than hex decoding.
    ''' </summary>
    Public Overrides Function PacketDataWriteEEPROMData(ParamArray args() As String) As Byte()
        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC6
        Dim writeaddr As Byte() = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim writedata As Byte() = DataProcessing.GetBytesFromStr(args(1))
        Dim datalen As Byte() = DataProcessing.IntToByteLB(CType(writedata.Length, UInt16))
        packet.Add(commandID)
        packet.AddRange(writeaddr)
        packet.AddRange(writedata)
        packet.AddRange(datalen)

        Return packet.ToArray
    End Function
    ''' <summary>
    ''' EEPROM read has the same layout as the flash read, with command &amp;HC7.
    ''' </summary>
    Public Overrides Function PacketDataReadingEEPROMData(ParamArray args() As String) As Byte()


        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC7
        Dim readstartaddr As Byte() = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim readlen As Byte() = DataProcessing.IntToByteLB(CType(args(1), UInt16))
        packet.Add(commandID)
        packet.AddRange(readstartaddr)
        packet.AddRange(readlen)

        Return packet.ToArray
    End Function
    ''' <summary>
    ''' EEPROM erase reuses the read layout, address then length, with command &amp;HC8.
    ''' </summary>
    Public Overrides Function PacketDataEraseEEPROMData(ParamArray args() As String) As Byte()

        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC8
        Dim readstartaddr As Byte() = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim readlen As Byte() = DataProcessing.IntToByteLB(CType(args(1), UInt16))
        packet.Add(commandID)
        packet.AddRange(readstartaddr)
        packet.AddRange(readlen)

        Return packet.ToArray
    End Function
    ''' <summary>
    ''' Verify payload: &amp;HC9, start address, end address, block length, then one IntToByteHB
    ''' value for each integer in the JSON array in args(3). UpgradeProcess fills these from
    ''' SendFileconig and CheckCommand.
    ''' </summary>
    Public Overrides Function PacketDataCheckCommand(ParamArray args() As String) As Byte()

        Dim packet As New List(Of Byte)
        Dim commandID As Byte = &HC9
        Dim startAddress As Byte() = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim endAddress As Byte() = DataProcessing.IntToByteHxxB(CType(args(1), Integer))
        Dim blockLength As Byte() = DataProcessing.IntToByteHB(CType(args(2), UInt16))
        ' The argument must be a JSON array of integers such as "[1,2]". An empty array "[]" adds
        ' nothing after the block length.
        Dim items = JsonConvert.DeserializeObject(Of List(Of Integer))(args(3))
        packet.Add(commandID)
        packet.AddRange(startAddress)
        packet.AddRange(endAddress)
        packet.AddRange(blockLength)

        For Each item In items
            packet.AddRange(DataProcessing.IntToByteHB(item))
        Next
        Return packet.ToArray
    End Function
    ''' <summary>
    ''' Frame order is MyAddress, ReceiverType, DeviceType, ReceiverAddress, length, a checksum
    ''' slot, then the payload. The checksum is written into index 6 after the sum is taken.
    ''' </summary>
    Public Overrides Function AssembleCommandData(command As Integer, ParamArray args() As String) As Byte()
        Dim My_485BusCommandFormat As New List(Of Byte)
        ' This runs before ReceiverType is read further down, so the frame carries the receiver
        ' type set by this call, with the second argument always False here.
        m_config.SetReceiverType(m_config.SingleSwitch, False, GetSN, "")
        Dim specificData As Byte() '这块不是我要写的
        Select Case command
            Case &HC9 '校验
                specificData = PacketDataCheckCommand(args)
            Case &HC1 '跳转命令
                specificData = PacketDataSkipCommand(args)
            Case &HC2 '设置参数
                specificData = PacketDataSetUpParameters(args)
            Case &HC3 '写Flash
                specificData = PacketDataWriteFlashData(args)
            Case &HC4 '读Flash
                specificData = PacketDataReadingFlashData(args)
            Case &HC5 '擦除flash
                specificData = PacketDataEraseFlashData(args)
            Case &HC6 ' 写eeprom
                specificData = PacketDataWriteEEPROMData(args)
            Case &HC7 ' 读eeprom
                specificData = PacketDataReadingEEPROMData(args)
            Case &HC8 ' 擦除eeprom
                specificData = PacketDataEraseEEPROMData(args)
            Case &HC0  '搜索设备
                specificData = PacketDataSearchCommand(args)
            ' An unsupported command ID yields Nothing, and no frame is built.
            Case Else
                Return Nothing
        End Select
        My_485BusCommandFormat.Add(m_config.MyAddress)
        My_485BusCommandFormat.Add(m_config.ReceiverType)
        My_485BusCommandFormat.Add(m_config.DeviceType)
        My_485BusCommandFormat.Add(m_config.ReceiverAddress)
        ' The +7 counts the four address and type bytes, two length bytes and the slot at index 6.
        ' This assumes IntToByteHB yields two bytes. A jump payload of 2 bytes gives a length of
        ' 9, which equals the whole frame size that CheckData compares against.
        My_485BusCommandFormat.AddRange(DataProcessing.IntToByteHB(CUShort(specificData.Length + 7)))
        My_485BusCommandFormat.Add(&H0) '分包
        My_485BusCommandFormat.AddRange(specificData)
        ' The slot still holds 0 when the sum is taken, so the checksum never includes itself. The
        ' resend path in UpgradeProcess zeroes index 6 again before summing for the same reason.
        Dim checksum = DataProcessing.SumAndMod(My_485BusCommandFormat.ToArray)
        My_485BusCommandFormat(6) = checksum
        Return My_485BusCommandFormat.ToArray
    End Function


    ''' <summary>
    ''' Same frame as AssembleCommandData, except SetReceiverType1 is called with
    ''' m_config.ResendSwitch instead of a fixed False.
    ''' </summary>
    Public Function AssembleCommandData1(command As Integer, ParamArray args() As String) As Byte()
        Dim My_485BusCommandFormat As New List(Of Byte)
        m_config.SetReceiverType1(m_config.SingleSwitch, m_config.ResendSwitch, GetSN, "")
        Dim specificData As Byte() '这块不是我要写的
        Select Case command
            Case &HC9 '校验
                specificData = PacketDataCheckCommand(args)
            Case &HC1 '跳转命令
                specificData = PacketDataSkipCommand(args)
            Case &HC2 '设置参数
                specificData = PacketDataSetUpParameters(args)
            Case &HC3 '写Flash
                specificData = PacketDataWriteFlashData(args)
            Case &HC4 '读Flash
                specificData = PacketDataReadingFlashData(args)
            Case &HC5 '擦除flash
                specificData = PacketDataEraseFlashData(args)
            Case &HC6 ' 写eeprom
                specificData = PacketDataWriteEEPROMData(args)
            Case &HC7 ' 读eeprom
                specificData = PacketDataReadingEEPROMData(args)
            Case &HC8 ' 擦除eeprom
                specificData = PacketDataEraseEEPROMData(args)
            Case &HC0  '搜索设备
                specificData = PacketDataSearchCommand(args)
            Case Else
                Return Nothing
        End Select
        My_485BusCommandFormat.Add(m_config.MyAddress)
        My_485BusCommandFormat.Add(m_config.ReceiverType)
        My_485BusCommandFormat.Add(m_config.DeviceType)
        My_485BusCommandFormat.Add(m_config.ReceiverAddress)
        My_485BusCommandFormat.AddRange(DataProcessing.IntToByteHB(CUShort(specificData.Length + 7)))
        My_485BusCommandFormat.Add(&H0) '分包
        My_485BusCommandFormat.AddRange(specificData)
        Dim checksum = DataProcessing.SumAndMod(My_485BusCommandFormat.ToArray)
        My_485BusCommandFormat(6) = checksum
        Return My_485BusCommandFormat.ToArray
    End Function


    Public Overrides Sub SetProtocolParam(ParamArray args() As String)
        m_config.SetProtocolParam(args)
    End Sub
    ''' <summary>
    ''' Accepts a frame only if its size matches the length bytes and all bytes, checksum included,
    ''' sum to a multiple of 256. Frames shorter than 6 bytes throw on the index.
    ''' </summary>
    Public Overrides Function CheckData(data() As Byte) As Boolean
        ' data(5) is weighted by 256. For example, data(4)=9 and data(5)=0 give 9, and
        ' data(4)=2 and data(5)=1 give 258.
        Dim len = data(5) * 256 + data(4)
        If data.Length <> len Then
            Return False
        End If
        Dim checkSum As Integer
        For index = 0 To data.Length - 1
            checkSum = checkSum + data(index)
            checkSum = checkSum And &HFF
        Next
        ' The running sum is kept to 8 bits, then inverted, so only a sum of 0 passes. For
        ' example, bytes totalling &H37 plus a checksum of &HC9 give &H100, which becomes 0, and
        ' its inverse is &HFF.
        checkSum = (Not checkSum) And &HFF

        If Not (checkSum = &HFF) Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Runs the update state machine in this order: &amp;HC0 handshake, then &amp;HC2 or &amp;HC1,
    ''' another handshake, &amp;HC5 erase, &amp;HC3 data packets, &amp;HC9 verify, and a final
    ''' &amp;HC1 jump. Any failure sets step -1, which leaves the loop. Only the empty-workflow case
    ''' returns text; reaching the end gives the String default, Nothing.
    ''' </summary>
    Public Overrides Function UpgradeProcess(g_Cmdconfig As List(Of (Integer, Cmdconfig)), ParamArray args() As Object) As String   '升级流程
        Dim processstep As Integer = 0

        ' args must be, in order, the log box, the sender address, the receiver address, the
        ' current baud, the upgrade baud, the button, and the device type. They are cast without
        ' checks.
        Dim richtextbox As Windows.Forms.RichTextBox = args(0)
        Dim tmptrans As SerialController = m_Transmitter

        ' The loop runs only while this flag stays True. The end of this method clears it.
        m_config.SearchEquipmentProcessSwitch = True

        Dim myrunnode As Cmdconfig
        Dim mysenddata As Byte()
        Dim [single] As Integer = args(1)
        Dim resend As Integer = args(2)
        Dim currentBaudRate As Integer = args(3)
        Dim upgradeBaudRate As Integer = args(4)
        Dim Clickbutton As Windows.Forms.Button = args(5)
        m_config.MyAddress = CType([single], Byte)
        m_config.ReceiverAddress = CType(resend, Byte)
        m_config.DeviceType = CType(args(6), Byte)
        m_config.SingleSwitch = False
        m_config.SingleSwitch = False
        Dim tmpsendfile As SendFileconig
        ' The first handshake probes at 2400 baud. After a successful &HC2 step, searchbaud
        ' becomes upgradeBaudRate and setsearch routes the next handshake to erase.
        Dim searchbaud = 2400
        Dim jumpbaud = 0
        Dim setsearch As Boolean = False

        ' A null or empty workflow is logged and reported, and no frame is sent.
        If IsNothing(g_Cmdconfig) OrElse g_Cmdconfig.Count = 0 Then
            AddQueue(richtextbox, New RuningLogConfig("升级流程为空,升级失败!", Color.Black), 1)

            Return "升级流程为空,升级失败!"
        End If
        processstep = &HC0
        Dim success As Boolean = False
        Dim isResend As Boolean = False
        While m_config.SearchEquipmentProcessSwitch
            If g_Cmdconfig.Count = 0 Then
                Exit While
            End If
            ' Fetched at the top of every pass, so the node always matches processstep as it was
            ' when the pass began.
            myrunnode = GetSendNode(processstep, g_Cmdconfig)
            Select Case processstep
                Case &HC0
                    ' Each node allows sends while its CmdSendCount stays below 3. A reply that
                    ' moves to another step jumps back to the While and skips the increment.
                    If myrunnode.CmdSendCount < 3 Then
                        ' Clearing the queue and adding only this node, with its receive status
                        ' reset, ties the replies that arrive next to this node.
                        tmptrans.m_ReceiveQueue.Clear()
                        tmptrans.m_ReceiveQueue.Add(myrunnode)
                        myrunnode.setCmdReceiveStatus(False)
                        AddQueue(richtextbox, New RuningLogConfig($"设置发送器波特率为{searchbaud}!", Color.Black), 1)
                        tmptrans.SetBaudRate(searchbaud, 1)
                        mysenddata = AssembleCommandData(&HC0, New String() {myrunnode.CmdArgs(0), myrunnode.CmdArgs(1)})
                        myrunnode.CmdSendData = mysenddata
                        AddQueue(richtextbox, New RuningLogConfig($"发送搜索命令!:{DataProcessing.ByteToString2(mysenddata)}", Color.Black), 1)
                        myrunnode.CmdReceiveData.Clear()
                        g_SerialControllerSendData(richtextbox, tmptrans, myrunnode, 1)
                        ' Waits CmdReceiveTimeout × 500 ms at each of the two baud rates. A
                        ' timeout of 2 gives 1000 ms per rate.
                        DataProcessing.Delay(myrunnode.CmdReceiveTimeout * 500)
                        If myrunnode.CmdReceiveStatus Then
                            For Each item In myrunnode.CmdReceiveData
                                ' In a reply, byte 8 = 1 leads to the parameter step &HC2, and 2
                                ' leads to the jump step &HC1. Once setsearch is True, both lead
                                ' to erase instead.
                                If item.Item2(8) = 1 Then
                                    processstep = &HC2
                                    If setsearch Then
                                        processstep = &HC5
                                    End If
                                    ' Continue While leaves the For Each and restarts the outer
                                    ' loop with the new step.
                                    Continue While
                                ElseIf item.Item2(8) = 2 Then
                                    processstep = &HC1
                                    jumpbaud = searchbaud
                                    If setsearch Then
                                        processstep = &HC5
                                    End If
                                    Continue While
                                End If

                            Next
                        End If
                        ' If the probe at searchbaud got no matching reply, the same frame is sent
                        ' again at the caller's current baud.
                        AddQueue(richtextbox, New RuningLogConfig($"设置发送器波特率为{currentBaudRate}!", Color.Black), 1)
                        tmptrans.SetBaudRate(currentBaudRate, 1)
                        AddQueue(richtextbox, New RuningLogConfig($"发送搜索命令!{DataProcessing.ByteToString2(mysenddata)}", Color.Black), 1)
                        myrunnode.CmdReceiveData.Clear()
                        g_SerialControllerSendData(richtextbox, tmptrans, myrunnode, 1)
                        DataProcessing.Delay(myrunnode.CmdReceiveTimeout * 500)
                        If myrunnode.CmdReceiveStatus Then
                            For Each item In myrunnode.CmdReceiveData
                                If item.Item2(8) = 1 Then
                                    processstep = &HC2
                                    If setsearch Then
                                        processstep = &HC5
                                    End If
                                    Continue While
                                ElseIf item.Item2(8) = 2 Then
                                    processstep = &HC1
                                    ' jumpbaud is set to the rate that answered, so the &HC1
                                    ' step switches the port to that rate.
                                    jumpbaud = currentBaudRate
                                    If setsearch Then
                                        processstep = &HC5
                                    End If
                                    Continue While
                                End If

                            Next
                        End If
                        ' A whole attempt, covering both rates, counts as one send.
                        myrunnode.CmdSendCount += 1
                        Continue While
                    End If
                    ' Reached once three attempts have failed.
                    AddQueue(richtextbox, New RuningLogConfig("升级设备握手失败!", Color.Red), 1)
                    processstep = (-1)
                    Continue While

                ' Jump step: switches the port to jumpbaud and sends &HC1 with CmdArgs(0). It
                ' waits CmdReceiveTimeout × 1000 ms.
                Case &HC1
                    If myrunnode.CmdSendCount < 3 Then
                        tmptrans.m_ReceiveQueue.Clear()
                        tmptrans.m_ReceiveQueue.Add(myrunnode)
                        myrunnode.setCmdReceiveStatus(False)
                        AddQueue(richtextbox, New RuningLogConfig($"设置发送器波特率为{jumpbaud}!", Color.Black), 1)
                        tmptrans.SetBaudRate(jumpbaud, 1)
                        mysenddata = AssembleCommandData(processstep, New String() {myrunnode.CmdArgs(0)})
                        myrunnode.CmdSendData = mysenddata
                        AddQueue(richtextbox, New RuningLogConfig($"发送跳转命令!{DataProcessing.ByteToString2(mysenddata)}", Color.Black), 1)
                        myrunnode.CmdReceiveData.Clear()
                        g_SerialControllerSendData(richtextbox, tmptrans, myrunnode, 1)
                        DataProcessing.Delay(myrunnode.CmdReceiveTimeout * 1000)
                        If myrunnode.CmdReceiveStatus Then
                            For Each item In myrunnode.CmdReceiveData
                                ' A reply with byte 8 = 0 returns to the handshake. After a
                                ' successful verify, success is True, so the same reply ends the
                                ' run with step -1.
                                If item.Item2(8) = 0 Then
                                    AddQueue(richtextbox, New RuningLogConfig("设置跳转命令成功!", Color.Black), 1)
                                    AddQueue(richtextbox, New RuningLogConfig("开始重新握手!", Color.Black), 1)
                                    processstep = &HC0
                                    If success Then
                                        processstep = (-1)
                                    End If
                                    Continue While
                                End If

                            Next
                        End If
                        myrunnode.CmdSendCount += 1
                        Continue While
                    End If
                    AddQueue(richtextbox, New RuningLogConfig("设备跳转失败!", Color.Red), 1)
                    processstep = (-1)
                    Continue While

                ' Parameter step: sends &HC2 at the current port rate. setsearch is cleared first,
                ' so a failure here does not leave erase routing active.
                Case &HC2
                    setsearch = False
                    If myrunnode.CmdSendCount < 3 Then
                        tmptrans.m_ReceiveQueue.Clear()
                        tmptrans.m_ReceiveQueue.Add(myrunnode)
                        myrunnode.setCmdReceiveStatus(False)
                        ' The frame takes its values from CmdArgs(0) and (1). upgradeBaudRate is
                        ' only logged here.
                        mysenddata = AssembleCommandData(processstep, New String() {myrunnode.CmdArgs(0), myrunnode.CmdArgs(1)})
                        myrunnode.CmdSendData = mysenddata
                        AddQueue(richtextbox, New RuningLogConfig($"设置升级波特率为{upgradeBaudRate}!", Color.Black), 1)
                        AddQueue(richtextbox, New RuningLogConfig($"发送设置升级波特率命令{DataProcessing.ByteToString2(mysenddata)}!", Color.Black), 1)

                        myrunnode.CmdReceiveData.Clear()
                        g_SerialControllerSendData(richtextbox, tmptrans, myrunnode, 1)
                        DataProcessing.Delay(myrunnode.CmdReceiveTimeout * 1000)
                        If myrunnode.CmdReceiveStatus Then
                            For Each item In myrunnode.CmdReceiveData
                                If item.Item2(8) = 0 Then
                                    AddQueue(richtextbox, New RuningLogConfig("设置升级波特率命令成功!", Color.Black), 1)
                                    AddQueue(richtextbox, New RuningLogConfig("开始重新握手!", Color.Black), 1)
                                    processstep = &HC0
                                    setsearch = True
                                    ' The next handshake probes at upgradeBaudRate first.
                                    searchbaud = upgradeBaudRate
                                    Continue While
                                End If
                            Next

                        End If
                        myrunnode.CmdSendCount += 1
                        Continue While
                    End If
                    AddQueue(richtextbox, New RuningLogConfig("设置升级波特率跳转失败!", Color.Red), 1)
                    processstep = -1
                    Continue While



                ' Sends every entry of Sendlist in order. item.Item1 is the address and item.Item2
                ' holds the bytes.
                Case &HC3 ' 写Flash数据
                    tmpsendfile = CType(myrunnode.CmdArgs(0), SendFileconig)
                    If IsNothing(tmpsendfile) OrElse tmpsendfile.IsFileAnalysis = False Then
                        AddQueue(richtextbox, New RuningLogConfig("文件数据异常!", Color.Red), 1)
                        processstep = (-1)
                        Continue While
                    End If
                    For i As Integer = 0 To tmpsendfile.Sendlist.Count - 1
                        Dim item = tmpsendfile.Sendlist(i)
                        tmptrans.m_ReceiveQueue.Clear()
                        tmptrans.m_ReceiveQueue.Add(myrunnode)
                        myrunnode.setCmdReceiveStatus(False)
                        ' The bytes become hex text here, and PacketDataWriteFlashData decodes
                        ' them back.
                        mysenddata = AssembleCommandData(processstep, New String() {item.Item1, DataProcessing.ByteArrayToHexString(item.Item2.ToArray)})
                        ' A resend reuses the previous frame in CmdSendData and drops mysenddata.
                        ' It clears the checksum slot, sets bit 6 of byte 1, then recomputes the
                        ' checksum.
                        If isResend Then
                            myrunnode.CmdSendData(6) = 0
                            ' "<<" binds tighter than "Or", so &H40 is ORed in. For example, &H05
                            ' becomes &H45.
                            myrunnode.CmdSendData(1) = myrunnode.CmdSendData(1) Or 1 << 6
                            Dim tmpdata = DataProcessing.SumAndMod(myrunnode.CmdSendData.ToArray())
                            myrunnode.CmdSendData(6) = tmpdata
                            AddQueue(richtextbox, New RuningLogConfig($"开始第{myrunnode.CmdSendCount}重发升级数据包【" & i.ToString() & "】!", Color.Blue), 1)
                        Else
                            myrunnode.CmdSendData = mysenddata
                        End If
                        myrunnode.CmdReceiveData.Clear()
                        g_SerialControllerSendData(richtextbox, tmptrans, myrunnode, 1)
                        ' The loop polls every 100 ms. CmdReceiveTimeout is compared as seconds
                        ' here, against CmdSendTime set by the send.
                        Dim tmpspan = Now - myrunnode.CmdSendTime
                        While tmpspan.TotalSeconds < myrunnode.CmdReceiveTimeout
                            If myrunnode.CmdReceiveStatus Then
                                Exit While
                            End If
                            DataProcessing.Delay(100)
                            tmpspan = Now - myrunnode.CmdSendTime
                        End While
                        If myrunnode.CmdReceiveStatus Then
                            For Each item2 In myrunnode.CmdReceiveData
                                If item2.Item2(8) = 0 Then
                                    AddQueue(richtextbox, New RuningLogConfig($"发送升级数据包成功【" & i.ToString() & "】!", Color.Blue), 1)
                                    isResend = False
                                    myrunnode.CmdSendCount = 0
                                    Exit For
                                End If
                                ' Any reply whose byte 8 is not 0 ends the run. Continue While
                                ' also abandons the rest of the packet list.
                                AddQueue(richtextbox, New RuningLogConfig($"发送升级数据包失败【" & i.ToString() & "】!", Color.Red), 1)
                                processstep = -1
                                Continue While
                            Next

                        Else
                            AddQueue(richtextbox, New RuningLogConfig($"发送升级数据包超时【" & i.ToString() & "】!", Color.Red), 1)
                            ' CmdSendCount is reset after a packet succeeds, so each packet
                            ' gets its own three retries.
                            If myrunnode.CmdSendCount < 3 Then
                                myrunnode.CmdSendCount += 1
                                ' Stepping i back makes the For's Next send the same packet again.
                                i = i - 1
                                isResend = True
                            Else
                                processstep = -1
                                Continue While
                            End If
                        End If
                    Next
                    AddQueue(richtextbox, New RuningLogConfig($"升级数据包发送完成，开始校验!", Color.Black), 1)
                    ' 201 is &HC9, the verify step.
                    processstep = 201

                    Continue While
                ' Erase step: sends CmdArgs(0) to (2) and moves to data packets on a reply with
                ' byte 8 = 0.
                Case &HC5 ' 擦除flash

                    If myrunnode.CmdSendCount < 3 Then
                        tmptrans.m_ReceiveQueue.Clear()
                        tmptrans.m_ReceiveQueue.Add(myrunnode)
                        myrunnode.setCmdReceiveStatus(False)
                        mysenddata = AssembleCommandData(processstep, New String() {myrunnode.CmdArgs(0), myrunnode.CmdArgs(1), myrunnode.CmdArgs(2)})
                        myrunnode.CmdSendData = mysenddata
                        AddQueue(richtextbox, New RuningLogConfig($"开始擦除Flash数据。起始地址{myrunnode.CmdArgs(1)}-长度：{myrunnode.CmdArgs(2)}!", Color.Black), 1)
                        AddQueue(richtextbox, New RuningLogConfig($"开始发送擦除Flash数据命令。{DataProcessing.ByteToString2(mysenddata)}!", Color.Black), 1)
                        myrunnode.CmdReceiveData.Clear()
                        g_SerialControllerSendData(richtextbox, tmptrans, myrunnode, 1)
                        DataProcessing.Delay(myrunnode.CmdReceiveTimeout * 1000)
                        If myrunnode.CmdReceiveStatus Then
                            For Each item2 In myrunnode.CmdReceiveData
                                If item2.Item2(8) = 0 Then
                                    AddQueue(richtextbox, New RuningLogConfig("擦除Flash数据命令成功!", Color.Black), 1)
                                    processstep = &HC3
                                    Continue While
                                End If

                            Next
                        End If
                        myrunnode.CmdSendCount += 1
                        Continue While
                    End If
                    AddQueue(richtextbox, New RuningLogConfig("擦除Flash数据失败!", Color.Red), 1)
                    processstep = (-1)
                    Continue While

                ' Verify step: rebuilds the check values from the file that CmdArgs(0) holds, via
                ' CheckCommand, and sends its addresses and block length.
                Case &HC9 ' 校验

                    If myrunnode.CmdSendCount < 3 Then
                        tmptrans.m_ReceiveQueue.Clear()
                        tmptrans.m_ReceiveQueue.Add(myrunnode)
                        myrunnode.setCmdReceiveStatus(False)
                        tmpsendfile = CType(myrunnode.CmdArgs(0), SendFileconig)
                        success = False
                        Dim checkitems = CheckCommand(tmpsendfile)
                        mysenddata = AssembleCommandData(processstep, New String() {tmpsendfile.SendAddr, tmpsendfile.EndAddr, tmpsendfile.BlockLength, JsonConvert.SerializeObject(checkitems)})
                        AddQueue(richtextbox, New RuningLogConfig($"发送升级校验命令{DataProcessing.ByteToString2(mysenddata)}!", Color.Black), 1)
                        myrunnode.CmdSendData = mysenddata
                        g_SerialControllerSendData(richtextbox, tmptrans, myrunnode, 1)
                        DataProcessing.Delay(myrunnode.CmdReceiveTimeout * 1000)
                        If myrunnode.CmdReceiveStatus Then
                            For Each item In myrunnode.CmdReceiveData
                                If item.Item2(8) = 0 Then
                                    AddQueue(richtextbox, New RuningLogConfig("校验命令发送成功!", Color.Black), 1)

                                    success = True

                                    ' Switches to the &HC1 node and sets its argument to 2. With
                                    ' success True, that jump's acknowledgement ends the run.
                                    myrunnode = GetSendNode(&HC1, g_Cmdconfig)
                                    myrunnode.CmdArgs(0) = 2
                                    processstep = &HC1
                                    jumpbaud = upgradeBaudRate
                                    Continue While
                                End If

                            Next

                        End If
                        ' There is no Continue While here, so control falls out of the Select and
                        ' the loop retries &HC9 on the next pass.
                        myrunnode.CmdSendCount += 1
                    Else
                        AddQueue(richtextbox, New RuningLogConfig("校验命令发送失败!", Color.Red), 1)
                        processstep = (-1)
                    End If
                ' These IDs leave processstep unchanged, so the loop comes back to this case for
                ' as long as SearchEquipmentProcessSwitch stays True.
                Case 0, 1, &HC4, &HC6, &HC7, &HC8
                    Continue While
                ' Step -1 and any unknown ID end the loop.
                Case Else
                    Exit While
            End Select

        End While
        AddQueue(richtextbox, New RuningLogConfig("升级流程结束!", Color.Black), 1)
        ' If the flag is still True here, this method clears it and resets the button. If the flag
        ' was already cleared, the button is left as it is.
        If m_config.SearchEquipmentProcessSwitch Then
            m_config.SearchEquipmentProcessSwitch = False
            ResetButton(Clickbutton)
        End If

    End Function
End Class
