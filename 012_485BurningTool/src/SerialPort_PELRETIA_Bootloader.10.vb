' Builds and checks the serial frames of a bootloader protocol and drives a firmware upgrade over
' them. Each PacketData function turns string arguments into a payload whose first byte is a
' command code from &HC0 to &HC9. AssembleCommandData picks the builder by that code and wraps the
' payload in a header with addresses, a length and a check byte. UpgradeProcess is a state machine
' keyed by the same codes: for each step it looks up a Cmdconfig with GetSendNode, registers it
' with the SerialController, sends, waits and reads byte 8 of the replies to choose the next step.
' The steps share m_config, the transmitter's baud rate and the Cmdconfig send counters.
Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    ''' <summary>
    ''' Search payload is code &amp;HC0 followed by the values from args(0) and args(1). CType
    ''' parses each string into a UInt16, so a non-numeric string throws, and a value above 65535
    ''' raises OverflowException before any byte is added.
    ''' </summary>
    Public Overrides Function PacketDataSearchCommand(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC0
        Dim OldBaudRate = DataProcessing.IntToByteHB(CType(args(0), UInt16))
        Dim NewBaudRate = DataProcessing.IntToByteHB(CType(args(1), UInt16))
        data.Add(c)
        data.AddRange(OldBaudRate)
        data.AddRange(NewBaudRate)
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Payload is &amp;HC1 and one byte from args(0). UpgradeProcess passes the node's CmdArgs(0),
    ''' which the check step sets to 2 before the final jump. A string outside 0 to 255 makes CType
    ''' throw.
    ''' </summary>
    Public Overrides Function PacketDataSkipCommand(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC1
        Dim g_index = CType(args(0), Byte)
        data.Add(c)
        data.Add(g_index)
        Return data.ToArray
    End Function
    Public Overrides Function PacketDataSetUpParameters(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC2
        Dim g_HBL = CType(args(0), Integer)
        ' The / operator divides as Double, and CType to UInt16 rounds to the nearest integer with
        ' ties to even. So 9600 gives 96, 115200 gives 1152, and 250 gives 2.5 and then 2. Inputs
        ' of 6553550 and above round to 65536 or more and overflow UInt16.
        Dim HBL = CType(g_HBL / 100, UInt16)
        Dim BaudRate = DataProcessing.IntToByteHB(HBL)
        Dim MaximumPacket = DataProcessing.IntToByteHB(CType(args(1), UInt16))
        data.Add(c)
        data.AddRange(BaudRate)
        data.AddRange(MaximumPacket)
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Write-flash payload is the code, the start address, a byte count, then the data. args(1) is
    ''' hex text decoded by HexStringToByteArray.
    ''' </summary>
    Public Overrides Function PacketDataWriteFlashData(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC3
        Dim StartAddr = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim binData = DataProcessing.HexStringToByteArray(args(1))
        ' The count is taken from the decoded array's length, not from the length of the hex
        ' string.
        Dim length = DataProcessing.IntToByteHB(CType(binData.Length, UInt16))

        data.Add(c)
        data.AddRange(StartAddr)
        data.AddRange(length)
        data.AddRange(binData)
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Read-flash payload is the code, the start address and a length from args(1). The length goes
    ''' through IntToByteLB, while the write and search payloads use IntToByteHB.
    ''' </summary>
    Public Overrides Function PacketDataReadingFlashData(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC4
        Dim StartAddr = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim length = DataProcessing.IntToByteLB(CType(args(1), UInt16))
        data.Add(c)
        data.AddRange(StartAddr)
        data.AddRange(length)
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Erase payload is the code, a one-byte type, the start address and a length, in that order.
    ''' </summary>
    Public Overrides Function PacketDataEraseFlashData(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC5
        ' CInt followed by CType to Byte means args(0) must parse and lie in 0 to 255, so "256"
        ' raises OverflowException.
        Dim type = CType(CInt(args(0)), Byte)
        Dim StartAddr = DataProcessing.IntToByteHxxB(CType(args(1), Integer))
        Dim length = DataProcessing.IntToByteLB(CType(args(2), UInt16))

        data.Add(c)
        data.Add(type)
        data.AddRange(StartAddr)
        data.AddRange(length)
        Return data.ToArray
    End Function
    ''' <summary>
    ''' EEPROM write appends the start address, then the bytes from GetBytesFromStr(args(1)), then
    ''' the length. The length field therefore follows the data here, where PacketDataWriteFlashData
    ''' places it before the data.
    ''' </summary>
    Public Overrides Function PacketDataWriteEEPROMData(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC6
        Dim StartAddr = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim binData = DataProcessing.GetBytesFromStr(args(1))
        Dim length = DataProcessing.IntToByteLB(CType(binData.Length, UInt16))
        data.Add(c)
        data.AddRange(StartAddr)
        data.AddRange(binData)
        data.AddRange(length)
        Return data.ToArray
    End Function
    Public Overrides Function PacketDataReadingEEPROMData(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC7
        Dim StartAddr = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim length = DataProcessing.IntToByteLB(CType(args(1), UInt16))
        data.Add(c)
        data.AddRange(StartAddr)
        data.AddRange(length)
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Same layout as PacketDataReadingEEPROMData and PacketDataReadingFlashData; only the code
    ''' byte differs.
    ''' </summary>
    Public Overrides Function PacketDataEraseEEPROMData(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC8
        Dim StartAddr = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim length = DataProcessing.IntToByteLB(CType(args(1), UInt16))
        data.Add(c)
        data.AddRange(StartAddr)
        data.AddRange(length)
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Check payload is the code, the start and end addresses, the block length, then one
    ''' IntToByteHB field per entry of the JSON list in args(3). UpgradeProcess serialises the
    ''' result of CheckCommand to produce that JSON, so the list crosses the String-only ParamArray
    ''' as text and is parsed back here.
    ''' </summary>
    Public Overrides Function PacketDataCheckCommand(ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        Dim c = &HC9
        Dim StartAddr = DataProcessing.IntToByteHxxB(CType(args(0), Integer))
        Dim EndAddr = DataProcessing.IntToByteHxxB(CType(args(1), Integer))
        Dim blockLength = DataProcessing.IntToByteHB(CType(args(2), UInt16))
        Dim blockMask As List(Of Integer) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Integer))(args(3))
        data.Add(c)
        data.AddRange(StartAddr)
        data.AddRange(EndAddr)
        data.AddRange(blockLength)
        ' A JSON array such as [1,0,1] adds three fields after the block length, and "[]" adds
        ' none.
        For Each item In blockMask
            data.AddRange(DataProcessing.IntToByteHB(item))
        Next
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Wraps a payload into a full frame. Byte 0 is MyAddress, 1 is ReceiverType, 2 is DeviceType,
    ''' 3 is ReceiverAddress, 4 and 5 are the length field, 6 is the check byte, and the payload
    ''' follows. An unknown command code returns Nothing before any header is built, so callers must
    ''' handle a null frame.
    ''' </summary>
    Public Overrides Function AssembleCommandData(ByVal command As Integer, ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        ' Called before the header bytes are read from m_config, so whatever it changes there is
        ' in place when ReceiverType is added. The resend argument here is a fixed False.
        m_config.SetReceiverType(m_config.SingleSwitch, False, GetSN(), "")
        Dim PacketData As Byte()
        Select Case command
            Case &HC9
                PacketData = PacketDataCheckCommand(args)
            Case &HC1
                PacketData = PacketDataSkipCommand(args)
            Case &HC2
                PacketData = PacketDataSetUpParameters(args)
            Case &HC3
                PacketData = PacketDataWriteFlashData(args)
            Case &HC4
                PacketData = PacketDataReadingFlashData(args)
            Case &HC5
                PacketData = PacketDataEraseFlashData(args)
            Case &HC6
                PacketData = PacketDataWriteEEPROMData(args)
            Case &HC7
                PacketData = PacketDataReadingEEPROMData(args)
            Case &HC8
                PacketData = PacketDataEraseEEPROMData(args)
            Case &HC0
                PacketData = PacketDataSearchCommand(args)
            Case Else
                Return Nothing
        End Select
        data.Add(m_config.MyAddress)
        data.Add(m_config.ReceiverType)
        data.Add(m_config.DeviceType)
        data.Add(m_config.ReceiverAddress)
        ' The length counts the payload plus seven header bytes: four address/type bytes, two
        ' length bytes and the check byte. A 5-byte search payload gives a length value of 12.
        data.AddRange(DataProcessing.IntToByteHB(CType(PacketData.Length + 7, UInt16)))
        ' Placeholder for the check byte. Keeping it 0 means the sum below is taken over the frame
        ' with no check value in it; the result then replaces it through index 6.
        data.Add(0)
        data.AddRange(PacketData)
        ' SumAndMod runs over the whole frame, including the zero placeholder. On receipt,
        ' CheckData accepts a frame only when its byte total is a multiple of 256.
        Dim check = DataProcessing.SumAndMod(data.ToArray)
        data(6) = check
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Same command dispatch and frame layout as AssembleCommandData. The only difference is the
    ''' setup call: it uses SetReceiverType1 and passes m_config.ResendSwitch instead of a fixed
    ''' False.
    ''' </summary>
    Public Function AssembleCommandData1(ByVal command As Integer, ParamArray args() As String) As Byte()
        Dim data As New List(Of Byte)
        m_config.SetReceiverType1(m_config.SingleSwitch, m_config.ResendSwitch, GetSN(), "")
        Dim PacketData As Byte()
        Select Case command
            Case &HC9
                PacketData = PacketDataCheckCommand(args)
            Case &HC1
                PacketData = PacketDataSkipCommand(args)
            Case &HC2
                PacketData = PacketDataSetUpParameters(args)
            Case &HC3
                PacketData = PacketDataWriteFlashData(args)
            Case &HC4
                PacketData = PacketDataReadingFlashData(args)
            Case &HC5
                PacketData = PacketDataEraseFlashData(args)
            Case &HC6
                PacketData = PacketDataWriteEEPROMData(args)
            Case &HC7
                PacketData = PacketDataReadingEEPROMData(args)
            Case &HC8
                PacketData = PacketDataEraseEEPROMData(args)
            Case &HC0
                PacketData = PacketDataSearchCommand(args)
            Case Else
                Return Nothing
        End Select
        data.Add(m_config.MyAddress)
        data.Add(m_config.ReceiverType)
        data.Add(m_config.DeviceType)
        data.Add(m_config.ReceiverAddress)
        data.AddRange(DataProcessing.IntToByteHB(CType(PacketData.Length + 7, UInt16)))
        data.Add(0)
        data.AddRange(PacketData)
        Dim check = DataProcessing.SumAndMod(data.ToArray)
        data(6) = check
        Return data.ToArray
    End Function
    ''' <summary>
    ''' Forwards the protocol parameters unchanged to m_config.
    ''' </summary>
    Public Overrides Sub SetProtocolParam(ParamArray args() As String)
        m_config.SetProtocolParam(args)
    End Sub
    ''' <summary>
    ''' Validates a received frame in two steps: the length field must equal the array length, then
    ''' the low byte of the sum of all bytes must be zero.
    ''' </summary>
    Public Overrides Function CheckData(ByVal data As Byte()) As Boolean
        ' The length is read as data(5) * 256 + data(4), so data(4) is the low byte; 0C 00 there
        ' means 12. An array shorter than six bytes throws IndexOutOfRangeException here.
        Dim length As Integer = data(5) * 256 + data(4)
        If data.Length <> length Then
            Return False
        End If
        ' Masking after each addition keeps totalSum within 0 to 255, so the final value equals
        ' the full sum modulo 256.
        Dim totalSum As Integer
        For index = 0 To data.Length - 1
            totalSum = totalSum + data(index)
            totalSum = totalSum And &HFF
        Next
        ' Not followed by And &HFF yields &HFF only when totalSum is 0. A low byte of 0 gives Not
        ' 0 = -1, masked to &HFF, and the frame is accepted; a low byte of 1 gives &HFE and the
        ' frame is rejected.
        totalSum = Not totalSum
        totalSum = totalSum And &HFF
        If totalSum <> &HFF Then
            Return False
        End If
        Return True
    End Function
    ''' <param name="g_Cmdconfig">命令集合</param>
    Public Overrides Function UpgradeProcess(g_Cmdconfig As List(Of (Integer, Cmdconfig)), ParamArray args() As Object) As String
        ' UpgradeProcess reads args(0) as the log RichTextBox, args(1) and args(2) as the source
        ' and destination addresses, args(4) as the upgrade baud rate, args(5) as the Button to
        ' reset and args(6) as the device type. g_workflowtype holds the current command code, and
        ' each pass of the loop runs one step. It returns a message only for an empty command
        ' list; otherwise it returns Nothing and reports progress through the log queue.
        Dim g_workflowtype = 0
        Dim g_richtextbox = CType(args(0), RichTextBox)
        Dim g_transmitter = CType(m_Transmitter, SerialController)
        ' The loop runs while this flag stays True. Clearing it on the shared m_config from
        ' elsewhere stops the upgrade when the While condition is next tested.
        m_config.SearchEquipmentProcessSwitch = True
        Dim Cmdconfig As Cmdconfig
        Dim CmdSendData As Byte()
        Dim srcaddr = CType(args(1), Integer)
        Dim destaddr = CType(args(2), Integer)
        Dim sysbaud = CType(args(3), Integer)
        Dim updatebaud = CType(args(4), Integer)
        Dim btnID = CType(args(5), Button)

        ' Addresses and device type are stored in m_config before any frame is built, because
        ' AssembleCommandData reads the header bytes from there.
        m_config.MyAddress = srcaddr
        m_config.ReceiverAddress = destaddr
        m_config.DeviceType = CType(args(6), Byte)
        m_config.SingleSwitch = False
        m_config.SingleSwitch = False
        Dim sendinfo As SendFileconig
        ' Baud rate for the first handshake. After a successful &HC2 step it is replaced by
        ' updatebaud, so the second handshake starts at the upgrade rate.
        Dim sys_Baud = 2400
        Dim g_HandshakeBaud As Integer
        Dim IsRetransmission = False '是否重复发送，是否重发
        If IsNothing(g_Cmdconfig) OrElse g_Cmdconfig.Count = 0 Then
            Me.AddQueue(g_richtextbox, New RuningLogConfig("升级流程为空,升级失败!", Color.Black), 1)
            Return "升级流程为空,升级失败!"
        End If
        g_workflowtype = &HC0
        ' IsNeedHandle marks that the next &HC3 send repeats the previous packet. IsCheckSuccess
        ' marks that the check passed, so the following &HC1 ends the flow.
        Dim IsNeedHandle = False
        Dim IsCheckSuccess = False
        While m_config.SearchEquipmentProcessSwitch
            If g_Cmdconfig.Count = 0 Then
                Exit While
            End If
            ' Returns the first Cmdconfig keyed by the current code. Its CmdSendCount is the retry
            ' counter for that step, and each step gives up once the counter reaches 3.
            Cmdconfig = Me.GetSendNode(g_workflowtype, g_Cmdconfig)

            Select Case g_workflowtype
                Case &HC0
                    ' Each pass sends the search frame up to twice, first at sys_Baud and then at
                    ' updatebaud, and counts as one attempt. Three unmatched passes end the flow.
                    If Cmdconfig.CmdSendCount < 3 Then
                        ' This Cmdconfig becomes the only entry in the transmitter's receive
                        ' queue, and its receive status is reset before sending. After the wait,
                        ' the step reads back its CmdReceiveStatus and CmdReceiveData.
                        g_transmitter.m_ReceiveQueue.Clear()
                        g_transmitter.m_ReceiveQueue.Add(Cmdconfig)
                        Cmdconfig.setCmdReceiveStatus(False)
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"设置发送器波特率为{sys_Baud}!", Color.Black), 1)
                        g_transmitter.SetBaudRate(sys_Baud, 1)
                        ' The frame is built once per pass; the second attempt below resends the
                        ' same CmdSendData at the other baud rate.
                        CmdSendData = Me.AssembleCommandData(&HC0, CType(Cmdconfig.CmdArgs(0), String), CType(Cmdconfig.CmdArgs(1), String))
                        Cmdconfig.CmdSendData = CmdSendData
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送搜索命令!:{DataProcessing.ByteToString2(CmdSendData)}", Color.Black), 1)
                        Cmdconfig.CmdReceiveData.Clear()
                        Me.g_SerialControllerSendData(g_richtextbox, g_transmitter, Cmdconfig, 1)
                        ' The search step waits CmdReceiveTimeout * 500, half the factor used by
                        ' the other fixed-wait steps.
                        Call DataProcessing.Delay(Cmdconfig.CmdReceiveTimeout * 500)
                        If Cmdconfig.CmdReceiveStatus Then
                            For Each receivedata In Cmdconfig.CmdReceiveData
                                ' Byte 8 of a reply selects the path. A value of 1 leads to the
                                ' parameter step (&HC2) and 2 leads to the jump step (&HC1). Once
                                ' the parameter step has succeeded, IsRetransmission redirects
                                ' both to the flash erase (&HC5). Other values fall through.
                                If receivedata.Item2(8) = 1 Then
                                    g_workflowtype = &HC2
                                    If IsRetransmission Then '第二次高速握手只会跳转到设置流程，所以不会卡流程
                                        g_workflowtype = &HC5
                                    End If
                                    GoTo JMP99
                                ElseIf receivedata.Item2(8) = 2 Then
                                    g_workflowtype = &HC1
                                    g_HandshakeBaud = sys_Baud
                                    If IsRetransmission Then '第二次高速握手只会跳转到设置流程，所以不会卡流程
                                        g_workflowtype = &HC5
                                    End If
                                    GoTo JMP99
                                End If
                            Next
                        End If
                        '第一次的设备参数波特率接收不到，再发一次高速握手，通过新的波特率接收到设备回复，已获取到设备参数
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"设置发送器波特率为{updatebaud}!", Color.Black), 1)
                        ' Reached when the first send got no reply with status 1 or 2; the same
                        ' frame is tried again at the upgrade baud rate.
                        g_transmitter.SetBaudRate(updatebaud, 1)
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送搜索命令!{DataProcessing.ByteToString2(CmdSendData)}", Color.Black), 1)
                        Cmdconfig.CmdReceiveData.Clear()
                        Me.g_SerialControllerSendData(g_richtextbox, g_transmitter, Cmdconfig, 1)
                        Call DataProcessing.Delay(Cmdconfig.CmdReceiveTimeout * 500)
                        If Cmdconfig.CmdReceiveStatus Then
                            For Each receivedata In Cmdconfig.CmdReceiveData
                                If receivedata.Item2(8) = 1 Then
                                    g_workflowtype = &HC2
                                    If IsRetransmission Then '第二次高速握手只会跳转到设置流程，所以不会卡流程
                                        g_workflowtype = &HC5
                                    End If
                                    GoTo JMP99
                                ElseIf receivedata.Item2(8) = 2 Then
                                    g_workflowtype = &HC1
                                    ' Each status 2 path records the handshake rate, and C1 switches
                                    ' the transmitter to g_HandshakeBaud before sending.
                                    g_HandshakeBaud = updatebaud
                                    If IsRetransmission Then '第二次高速握手只会跳转到设置流程，所以不会卡流程
                                        g_workflowtype = &HC5
                                    End If
                                    GoTo JMP99
                                End If
                            Next
                        End If
                        ' Incremented only when neither send matched, since every match jumps to
                        ' JMP99 past this line.
                        Cmdconfig.CmdSendCount += 1
                    Else
                        Me.AddQueue(g_richtextbox, New RuningLogConfig("升级设备握手失败!", Color.Red), 1)
                        ' -1 matches no Case and reaches Case Else, which exits the loop.
                        g_workflowtype = -1
                    End If
                Case &HC1
                    ' Jump step: switches to g_HandshakeBaud, sends one byte from CmdArgs(0) and
                    ' accepts a reply whose byte 8 is 0.
                    If Cmdconfig.CmdSendCount < 3 Then
                        g_transmitter.m_ReceiveQueue.Clear()
                        g_transmitter.m_ReceiveQueue.Add(Cmdconfig)
                        Cmdconfig.setCmdReceiveStatus(False)
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"设置发送器波特率为{g_HandshakeBaud}!", Color.Black), 1)
                        g_transmitter.SetBaudRate(g_HandshakeBaud, 1)
                        CmdSendData = Me.AssembleCommandData(g_workflowtype, CType(Cmdconfig.CmdArgs(0), String))
                        Cmdconfig.CmdSendData = CmdSendData
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送跳转命令!{DataProcessing.ByteToString2(CmdSendData)}", Color.Black), 1)
                        Cmdconfig.CmdReceiveData.Clear()
                        Me.g_SerialControllerSendData(g_richtextbox, g_transmitter, Cmdconfig, 1)
                        Call DataProcessing.Delay(Cmdconfig.CmdReceiveTimeout * 1000)
                        If Cmdconfig.CmdReceiveStatus Then
                            For Each receivedata In Cmdconfig.CmdReceiveData
                                If receivedata.Item2(8) = 0 Then
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig("设置跳转命令成功!", Color.Black), 1)
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig("开始重新握手!", Color.Black), 1)
                                    g_workflowtype = &HC0
                                    ' After a passed check this jump ends the flow; before that, a
                                    ' successful jump sends the loop back to the handshake.
                                    If IsCheckSuccess Then
                                        g_workflowtype = -1
                                    End If
                                    GoTo JMP99
                                End If
                            Next
                        End If
                        Cmdconfig.CmdSendCount += 1
                    Else
                        Me.AddQueue(g_richtextbox, New RuningLogConfig("设备跳转失败!", Color.Red), 1)
                        g_workflowtype = -1
                    End If
                Case &HC2
                    ' IsRetransmission is cleared on entry and set to True only on success. It is
                    ' therefore True after the parameter command has been acknowledged.
                    IsRetransmission = False
                    If Cmdconfig.CmdSendCount < 3 Then
                        g_transmitter.m_ReceiveQueue.Clear()
                        g_transmitter.m_ReceiveQueue.Add(Cmdconfig)
                        Cmdconfig.setCmdReceiveStatus(False)
                        ' CmdArgs(0) goes through the divide-by-100 in PacketDataSetUpParameters.
                        ' This step does not change the transmitter's own rate.
                        CmdSendData = Me.AssembleCommandData(g_workflowtype, CType(Cmdconfig.CmdArgs(0), String), CType(Cmdconfig.CmdArgs(1), String))
                        Cmdconfig.CmdSendData = CmdSendData
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"设置升级波特率为{updatebaud}!", Color.Black), 1)
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送设置升级波特率命令{DataProcessing.ByteToString2(CmdSendData)}!", Color.Black), 1)
                        Cmdconfig.CmdReceiveData.Clear()
                        Me.g_SerialControllerSendData(g_richtextbox, g_transmitter, Cmdconfig, 1)
                        Call DataProcessing.Delay(Cmdconfig.CmdReceiveTimeout * 1000)
                        If Cmdconfig.CmdReceiveStatus Then
                            For Each receivedata In Cmdconfig.CmdReceiveData
                                If receivedata.Item2(8) = 0 Then
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig("设置升级波特率命令成功!", Color.Black), 1)
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig("开始重新握手!", Color.Black), 1)
                                    g_workflowtype = &HC0
                                    IsRetransmission = True
                                    ' From now on the search step starts at updatebaud, and with
                                    ' IsRetransmission set, a successful handshake goes straight
                                    ' to the erase step.
                                    sys_Baud = updatebaud
                                    GoTo JMP99
                                End If
                            Next
                        End If
                        Cmdconfig.CmdSendCount += 1
                    Else
                        Me.AddQueue(g_richtextbox, New RuningLogConfig("设置升级波特率跳转失败!", Color.Red), 1)
                        g_workflowtype = -1
                    End If
                Case &HC3
                    ' Write step: CmdArgs(0) carries the parsed file as a SendFileconig. A missing
                    ' or unanalysed file ends the flow before any packet is sent.
                    sendinfo = CType(Cmdconfig.CmdArgs(0), SendFileconig)
                    If IsNothing(sendinfo) OrElse Not sendinfo.IsFileAnalysis Then
                        Me.AddQueue(g_richtextbox, New RuningLogConfig("文件数据异常!", Color.Red), 1)
                        g_workflowtype = -1
                        GoTo JMP99
                    End If
                    Dim mbytes As (Integer, List(Of Byte))
                    ' Each Sendlist entry pairs an address with the bytes of one packet. Each
                    ' entry is sent as one &HC3 frame, with the bytes passed as hex text through
                    ' the String ParamArray.
                    For index As Integer = 0 To sendinfo.Sendlist.Count - 1
                        mbytes = sendinfo.Sendlist(index)
                        g_transmitter.m_ReceiveQueue.Clear()
                        g_transmitter.m_ReceiveQueue.Add(Cmdconfig)
                        Cmdconfig.setCmdReceiveStatus(False)
                        CmdSendData = Me.AssembleCommandData(g_workflowtype, CStr(mbytes.Item1), DataProcessing.ByteArrayToHexString(mbytes.Item2.ToArray()))

                        ' On a resend the freshly built frame is not used. Because index was
                        ' stepped back, the stored CmdSendData from the timed-out send holds the
                        ' same packet; it gets bit &H40 set in byte 1, the ReceiverType byte, and
                        ' a new check byte.
                        If IsNeedHandle Then
                            ' Byte 6 is zeroed first so the old check value is left out of the new
                            ' sum, matching how AssembleCommandData computes it.
                            Cmdconfig.CmdSendData(6) = 0
                            Cmdconfig.CmdSendData(1) = Cmdconfig.CmdSendData(1) Or &H40
                            Dim check As Byte = DataProcessing.SumAndMod(Cmdconfig.CmdSendData.ToArray())
                            Cmdconfig.CmdSendData(6) = check
                            Me.AddQueue(g_richtextbox, New RuningLogConfig($"开始第{Cmdconfig.CmdSendCount}重发升级数据包【{index.ToString()}】!", Color.Blue), 1)
                        Else
                            Cmdconfig.CmdSendData = CmdSendData
                        End If
                        Cmdconfig.CmdReceiveData.Clear()

                        Me.g_SerialControllerSendData(g_richtextbox, g_transmitter, Cmdconfig, 1)
                        ' Instead of a fixed delay, this step polls every 100 until a reply
                        ' arrives or CmdReceiveTimeout seconds have passed since CmdSendTime, so a
                        ' fast reply ends the wait early.
                        Dim tcnow = Now - Cmdconfig.CmdSendTime
                        While tcnow.TotalSeconds < Cmdconfig.CmdReceiveTimeout
                            If Cmdconfig.CmdReceiveStatus Then
                                Exit While
                            End If
                            Call DataProcessing.Delay(100)
                            tcnow = Now - Cmdconfig.CmdSendTime
                        End While
                        If Cmdconfig.CmdReceiveStatus Then
                            For Each receivedata In Cmdconfig.CmdReceiveData
                                ' Only the first reply decides. Status 0 clears the resend state
                                ' and the retry count and moves to the next packet; any other
                                ' status ends the flow.
                                If receivedata.Item2(8) = 0 Then
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送升级数据包成功【{index.ToString()}】!", Color.Blue), 1)
                                    IsNeedHandle = False
                                    Cmdconfig.CmdSendCount = 0
                                    Exit For
                                Else
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送升级数据包失败【{index.ToString()}】!", Color.Red), 1)
                                    g_workflowtype = -1
                                    GoTo JMP99
                                End If
                            Next
                        Else
                            Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送升级数据包超时【{index.ToString()}】!", Color.Red), 1)
                            '短暂的丢包，重发一包，是否成功，
                            If Cmdconfig.CmdSendCount < 3 Then
                                Cmdconfig.CmdSendCount += 1
                                ' Stepping the loop variable back makes Next repeat the same
                                ' index; if packet 5 times out, the next pass sends packet 5
                                ' again.
                                index -= 1
                                IsNeedHandle = True '是否需要重新设置数据包状态位
                            Else
                                g_workflowtype = -1
                                GoTo JMP99
                            End If
                        End If
                    Next
                    Me.AddQueue(g_richtextbox, New RuningLogConfig("升级数据包发送完成，开始校验!", Color.Black), 1)
                    ' Every packet has been acknowledged, so the flow moves on to the check
                    ' command.
                    g_workflowtype = &HC9 '发送校验命令
                Case &HC4
                Case &HC5
                    ' Erase step: CmdArgs(0) to (2) are the erase type, start address and length.
                    ' A reply with status 0 moves the flow to the write step.
                    If Cmdconfig.CmdSendCount < 3 Then
                        g_transmitter.m_ReceiveQueue.Clear()
                        g_transmitter.m_ReceiveQueue.Add(Cmdconfig)
                        Cmdconfig.setCmdReceiveStatus(False)
                        CmdSendData = Me.AssembleCommandData(g_workflowtype, CType(Cmdconfig.CmdArgs(0), String), CType(Cmdconfig.CmdArgs(1), String), CType(Cmdconfig.CmdArgs(2), String))
                        Cmdconfig.CmdSendData = CmdSendData
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"开始擦除Flash数据。起始地址{Cmdconfig.CmdArgs(1)}-长度：{Cmdconfig.CmdArgs(2)}!", Color.Black), 1)
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"开始发送擦除Flash数据命令。{DataProcessing.ByteToString2(CmdSendData)}!", Color.Black), 1)
                        Cmdconfig.CmdReceiveData.Clear()
                        Me.g_SerialControllerSendData(g_richtextbox, g_transmitter, Cmdconfig, 1)
                        Call DataProcessing.Delay(Cmdconfig.CmdReceiveTimeout * 1000)
                        If Cmdconfig.CmdReceiveStatus Then
                            For Each receivedata In Cmdconfig.CmdReceiveData
                                If receivedata.Item2(8) = 0 Then
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig("擦除Flash数据命令成功!", Color.Black), 1)
                                    g_workflowtype = &HC3
                                    GoTo JMP99
                                End If
                            Next
                        End If
                        Cmdconfig.CmdSendCount += 1
                    Else
                        Me.AddQueue(g_richtextbox, New RuningLogConfig("擦除Flash数据失败!", Color.Red), 1)
                        g_workflowtype = -1
                    End If
                Case &HC6
                Case &HC7
                Case &HC8
                Case &HC9
                    ' Check step: CheckCommand builds a block mask from the file info, and the
                    ' mask is serialised to JSON for PacketDataCheckCommand. A reply with status 0
                    ' counts as a passed check.
                    If Cmdconfig.CmdSendCount < 3 Then
                        g_transmitter.m_ReceiveQueue.Clear()
                        g_transmitter.m_ReceiveQueue.Add(Cmdconfig)
                        Cmdconfig.setCmdReceiveStatus(False)
                        sendinfo = CType(Cmdconfig.CmdArgs(0), SendFileconig)
                        IsCheckSuccess = False
                        Dim blockmask = CheckCommand(sendinfo)
                        CmdSendData = Me.AssembleCommandData(g_workflowtype, sendinfo.SendAddr, sendinfo.EndAddr, sendinfo.BlockLength, Newtonsoft.Json.JsonConvert.SerializeObject(blockmask))
                        Me.AddQueue(g_richtextbox, New RuningLogConfig($"发送升级校验命令{DataProcessing.ByteToString2(CmdSendData)}!", Color.Black), 1)
                        Cmdconfig.CmdSendData = CmdSendData
                        Me.g_SerialControllerSendData(g_richtextbox, g_transmitter, Cmdconfig, 1)
                        Call DataProcessing.Delay(Cmdconfig.CmdReceiveTimeout * 1000)
                        If Cmdconfig.CmdReceiveStatus Then
                            For Each receivedata In Cmdconfig.CmdReceiveData
                                If receivedata.Item2(8) = 0 Then
                                    Me.AddQueue(g_richtextbox, New RuningLogConfig("校验命令发送成功!", Color.Black), 1)
                                    IsCheckSuccess = True
                                    ' On success the jump node is fetched directly and its
                                    ' argument set to 2. The final &HC1 frame therefore carries 2
                                    ' as its only argument byte and is sent at updatebaud.
                                    Cmdconfig = Me.GetSendNode(&HC1, g_Cmdconfig)
                                    Cmdconfig.CmdArgs(0) = 2
                                    g_workflowtype = &HC1
                                    g_HandshakeBaud = updatebaud
                                    GoTo JMP99
                                End If
                            Next
                        End If
                        ' Reached when no reply had status 0; the check is sent at most three
                        ' times in total.
                        Cmdconfig.CmdSendCount += 1
                    Else
                        Me.AddQueue(g_richtextbox, New RuningLogConfig("校验命令发送失败!", Color.Red), 1)
                        g_workflowtype = -1
                    End If
                Case 0

                Case 1

                ' -1, and any code without its own Case, ends the loop here.
                Case Else
                    Exit While
            End Select
JMP99:
        End While
        Me.AddQueue(g_richtextbox, New RuningLogConfig("升级流程结束!", Color.Black), 1)
        ' ResetButton is called only when the loop ended with the flag still set; if the flag was
        ' already cleared elsewhere, this block is skipped.
        If m_config.SearchEquipmentProcessSwitch Then
            m_config.SearchEquipmentProcessSwitch = False
            Me.ResetButton(btnID)
        End If
        ' Both a finished flow and a failed step return Nothing; only the empty-list case returns
        ' a message.
        Return Nothing
    End Function
    ''' <summary>
    ''' Linear lookup of the first entry keyed by the given code. With duplicate keys, later entries
    ''' are never returned, and an absent code gives Nothing.
    ''' </summary>
    Public Function GetSendNode(ByVal g_WorkflowType As Integer, ByVal g_Cmdconfig As List(Of (Integer, Cmdconfig))) As Cmdconfig
        For Each item In g_Cmdconfig
            If item.Item1 = g_WorkflowType Then
                Return item.Item2
            End If
        Next
        Return Nothing
    End Function
End Class
