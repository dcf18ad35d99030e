' Upgrades devices on a serial bus one at a time by driving a network host through a numbered
' state machine. Each call runs the one step named by Parameterlist.NextAction and leaves the next
' step number behind, so progress happens only across repeated calls. Host-level packets switch
' the host's passthrough baud rate and confirm its mode. Device commands built by
' AssembleCommandData1 are wrapped behind the through port and sent through the same transmitter.
' Parameterlist.CurrentStep selects the command node that GetSendNode returns, and that node
' carries the retry count, send time, reply flag and reply frames shared by a send step and the
' wait step after it. When a device finishes or fails, control returns to step 0, which loads the
' next address and type, and step 70 ends the whole run.
Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader
    ' 旧协议
    Public Overrides Sub NewUpgradeProcess2(Parameterlist As Parameterlist)
        ' The address of the device being upgraded, taken by step 0 from addtypeli; the search steps
        ' address their frames to it.
        Dim deviceAddress As Integer = Me.m_config.ReceiverAddress
        ' Fetched once per call from the current CurrentStep. A step that changes CurrentStep
        ' keeps working on the old node until it returns, and the new node is used from the next
        ' call on.
        Dim Cmd = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        ' CType throws InvalidCastException on every step, step 70 included, unless the
        ' transmitter is a DevNetworkCommunication.
        Dim udp = CType(m_Transmitter, DevNetworkCommunication)
        Dim SendBuff As Byte()
        Dim index As Integer
        Dim SendDataList As List(Of Byte)
        Dim b As Byte()
        ' Step groups: 1–6 reach the device at BootBaudRate; 7–12 repeat the host setup and search
        ' at AppBaudRate; 13–20 send the jump and search again at BootBaudRate; 21–22 set the
        ' upgrade baud rate; 41, 42, 23–26 move the host to that rate and search; 27–28 erase;
        ' 29–30 stream packets; 32–33 verify; 35–38 jump back; 39 moves to the next device; 70
        ' stops.
        Select Case Parameterlist.NextAction

            Case 0
                ' Starts a device. Both switches are cleared and every node's send count, packet
                ' index and reply flag are zeroed, so counters left by the previous device cannot
                ' cut this one short.
                Me.m_config.ResendSwitch = False
                Me.m_config.SingleSwitch = False
                Parameterlist.NextAction = 1
                udp.m_SpecialReceiveFlag = -1
                For Each item In Parameterlist.ProcessList
                    item.Item2.CmdSendCountNow = 0
                    item.Item2.CmdWriteIndex = 0
                    item.Item2.CmdReceiveStatus = False
                Next
                Me.m_config.MyAddress = Parameterlist.StartAddress

                ' addtypeliindx advances only here, right after its pair is read, so each
                ' (address, type) pair is taken once and in list order.
                If Parameterlist.addtypeliindx < Parameterlist.addtypeli.Count Then

                    ' Item1 is the receiver address and Item2 the device type. Both go into
                    ' m_config, where the progress updates in steps 29 and 37 read them back.
                    Me.m_config.ReceiverAddress = Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item1
                    Me.m_config.DeviceType = Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item2
                    Parameterlist.ApplyDeviceFile(Me.m_config.DeviceType, Me.m_config.ReceiverAddress)
                    Parameterlist.addtypeliindx += 1

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级就绪!", Color.White), 1)
                    Exit Sub
                Else
                    ' With an empty addtypeli, or after the last pair, the NextAction of 1 set
                    ' above is replaced by 70 and no device is contacted.
                    Parameterlist.NextAction = 70
                    Exit Sub


                End If
            Case 1 '设置主机透传模式超时！！
                ' Failing to set the host ends the whole run through step 70 rather than moving on
                ' to the next device.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                ' Leaves only this node in the receive queue, so the node polled by the wait step
                ' is the one that gets the reply. The reply flag is cleared before sending so an
                ' earlier answer cannot satisfy the wait in step 2.
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                Cmd.setUDPCommunicationnode()
                index = GetBaudRateIndex(Parameterlist.BootBaudRate)
                ' Every field passes through CByte, which rejects values outside 0–255 with an
                ' OverflowException, so Throughport, TransnDuion and the baud-rate index must each
                ' fit in a byte.
                SendBuff = FillSendDataPacket(New Byte() {2, CByte(Parameterlist.Throughport), CByte(index), CByte(Parameterlist.TransnDuion),
                                                               2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                ' Host packets go out as raw buffers, so the send time is stamped here for the
                ' timeout check in step 2.
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 2

            Case 2
                ' The deadline is CmdReceiveTimeout milliseconds after the stamp. A send at time t
                ' with 500 ms times out on the first call after t + 500 ms.
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 1
                    Cmd.CmdSendCountNow += 1
                    Exit Sub

                End If
                ' A zero reply status keeps NextAction at 2, so the step is polled again on the
                ' next call.
                If Cmd.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                Parameterlist.NextAction = 3
                ' The count is reset so the mode query gets its own retry budget on the same node.
                Cmd.CmdSendCountNow = 0

            Case 3 '查询主机通讯模式超时
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                ' The mode query carries only opcode 1 and the through port.
                SendBuff = FillSendDataPacket(New Byte() {1, CByte(Parameterlist.Throughport)})

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 4

            Case 4
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 3
                    Cmd.CmdSendCountNow += 1
                    Exit Sub

                End If
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                ' Only a reported mode of 2 continues to the search. Any other mode ends the run
                ' at once, without a retry.
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    Parameterlist.NextAction = 5
                    ' Switching to node 192 makes the next step build the search from that node's
                    ' CmdArgs.
                    Parameterlist.CurrentStep = 192
                    Me.m_config.ResendSwitch = False
                    Cmd.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = 70
                End If


            Case 5 '发送搜索命令超时
                ' Giving up on the search at BootBaudRate is not fatal. Step 7 retries the host
                ' setup at AppBaudRate, and with the count reset, node 192 carries those retries.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 7
                    Cmd.CmdSendCountNow = 0
                    Exit Sub
                End If
                Me.m_config.MyAddress = Parameterlist.StartAddress

                Me.m_config.ReceiverAddress = deviceAddress

                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                ' Old reply frames are removed so the scan in step 6 sees only answers to this
                ' search.
                Cmd.CmdReceiveData.Clear()
                Cmd.setCmdReceiveStatus(False)
                SendDataList = New List(Of Byte)
                ' Every device command goes out behind a three-byte prefix of 3, the through port
                ' and NTimeOut. NTimeOut also passes through CByte and must fit in a byte.
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                ' The search command 192 takes the node's first two CmdArgs.
                b = AssembleCommandData1(192, New String() {Cmd.CmdArgs(0), Cmd.CmdArgs(1)})
                SendDataList.AddRange(b)
                ' The framed bytes are stored on the node instead of a local buffer, because the
                ' send call below takes the whole node.
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, b), 1)
                ' Unlike the host steps, this method does not write CmdSendTime for node sends.
                ' The wait in step 6 compares against whatever CmdSendTime the node holds after
                ' this call.
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 6
            Case 6
                ' The search waits in steps 6, 12 and 20 use this CmdReceiveTimeout check, while
                ' the later device steps use IsWorkflowReceiveTimeout.
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 5
                    Cmd.CmdSendCountNow += 1
                    Exit Sub
                End If


                ' Each stored reply frame is scanned, and byte 8 picks the path, so each frame
                ' must be at least nine bytes long. A value of 1 goes straight to setting the
                ' upgrade baud rate on node 194. A value of 2 first sends the jump on node 193.
                ' Any other value keeps the step waiting until the timeout resends.
                If Cmd.CmdReceiveStatus Then

                    For Each item In Cmd.CmdReceiveData
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = 21
                            Me.m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 194
                            Exit Sub
                        ElseIf item.Item2(8) = 2 Then
                            Parameterlist.NextAction = 13
                            Parameterlist.CurrentStep = 193
                            Me.m_config.ResendSwitch = False
                            Exit Sub
                        End If
                    Next

                End If

            Case 7 '设置主机透传模式超时！！
                ' Same host setup as step 1, but at AppBaudRate. Failure here ends the run.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                Cmd.setUDPCommunicationnode()
                index = GetBaudRateIndex(Parameterlist.AppBaudRate)
                SendBuff = FillSendDataPacket(New Byte() {2, CByte(Parameterlist.Throughport), CByte(index), CByte(Parameterlist.TransnDuion),
                                                               2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 8

            Case 8
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 7
                    Cmd.CmdSendCountNow += 1
                    Exit Sub

                End If
                If Cmd.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                Parameterlist.NextAction = 9
                Cmd.CmdSendCountNow = 0
            Case 9 '查询主机通讯模式超时
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendBuff = FillSendDataPacket(New Byte() {1, CByte(Parameterlist.Throughport)})

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 10

            Case 10
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 9
                    Cmd.CmdSendCountNow += 1

                    Exit Sub

                End If
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                ' Same rule as step 4: only mode 2 continues.
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    Parameterlist.NextAction = 11
                    Cmd.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = 192
                    Me.m_config.ResendSwitch = False
                    Cmd.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = 70
                End If


            Case 11 '发送搜索命令超时
                ' The search at AppBaudRate is the last attempt, and exhausting it ends the run
                ' instead of trying another rate.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Cmd.CmdSendCountNow = 0
                    Exit Sub
                End If
                Me.m_config.MyAddress = Parameterlist.StartAddress

                Me.m_config.ReceiverAddress = deviceAddress

                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.CmdReceiveData.Clear()
                Cmd.setCmdReceiveStatus(False)
                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                b = AssembleCommandData1(192, New String() {Cmd.CmdArgs(0), Cmd.CmdArgs(1)})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, b), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 12
            Case 12
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 11
                    Cmd.CmdSendCountNow += 1

                    Exit Sub
                End If


                If Cmd.CmdReceiveStatus Then

                    For Each item In Cmd.CmdReceiveData
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = 21
                            Me.m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 194
                            Exit Sub
                        ElseIf item.Item2(8) = 2 Then
                            Parameterlist.NextAction = 13
                            Parameterlist.CurrentStep = 193
                            Me.m_config.ResendSwitch = False
                            Exit Sub
                        End If
                    Next
                End If
            Case 13 '跳转失败或跳转超时！！
                ' Failing the jump ends the whole run, not just this device.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 192
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("跳转失败或跳转超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                ' CurrentStep is 193 here and doubles as the command code. The single argument 1,
                ' converted to the string "1", marks the jump sent before erasing, while step 36
                ' sends 2 after verification.
                b = AssembleCommandData1(Parameterlist.CurrentStep, New String() {1})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", DataProcessing.ByteToString2(b)), Color.Black), 1)
                Cmd.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 14
            Case 14
                ' Device-level waits ask IsWorkflowReceiveTimeout about the node instead of using
                ' the stamp check of the host steps.
                If IsWorkflowReceiveTimeout(Cmd) Then
                    Parameterlist.NextAction = 13

                    Cmd.CmdSendCountNow += 1
                    Exit Sub
                End If


                ' Only byte 8 = 0 accepts the jump. A reply with any other value counts as a
                ' failed attempt and resends.
                If Cmd.CmdReceiveStatus Then

                    For Each item In Cmd.CmdReceiveData
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = 15
                            Parameterlist.CurrentStep = 192
                            Me.m_config.ResendSwitch = False
                            Exit Sub
                        End If

                    Next
                    Parameterlist.NextAction = 13
                    Cmd.CmdSendCountNow += 1
                End If

            Case 15 '设置主机透传模式超时！！
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                Cmd.setUDPCommunicationnode()
                ' After the jump, the host is set back to BootBaudRate so the device is searched
                ' again at that rate in steps 17–20.
                index = GetBaudRateIndex(Parameterlist.BootBaudRate)
                SendBuff = FillSendDataPacket(New Byte() {2, CByte(Parameterlist.Throughport), CByte(index), CByte(Parameterlist.TransnDuion),
                                                               2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 16

            Case 16
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 15
                    Cmd.CmdSendCountNow += 1
                    Exit Sub

                End If
                If Cmd.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                Parameterlist.NextAction = 17
                Cmd.CmdSendCountNow = 0

            Case 17 '查询主机通讯模式超时
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendBuff = FillSendDataPacket(New Byte() {1, CByte(Parameterlist.Throughport)})

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 18

            Case 18
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 17
                    Cmd.CmdSendCountNow += 1
                    Exit Sub

                End If
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    Parameterlist.NextAction = 19
                    Cmd.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = 192
                    Me.m_config.ResendSwitch = False
                    Cmd.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = 70
                End If


            Case 19 ' 发送搜索命令超时
                ' Exhausting the search after the jump ends the whole run.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Cmd.CmdSendCountNow = 0
                    Exit Sub
                End If
                Me.m_config.MyAddress = Parameterlist.StartAddress

                Me.m_config.ReceiverAddress = deviceAddress

                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                Cmd.CmdReceiveData.Clear()

                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                b = AssembleCommandData1(192, New String() {Cmd.CmdArgs(0), Cmd.CmdArgs(1)})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, b), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 20
            Case 20
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 19
                    Cmd.CmdSendCountNow += 1

                    Exit Sub
                End If
                If Cmd.CmdReceiveStatus Then

                    For Each item In Cmd.CmdReceiveData
                        ' Here byte 8 = 1 goes to step 21, which sends the set-upgrade-baud
                        ' command on node 194.
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = 21
                            Me.m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 194
                            Exit Sub

                        ElseIf item.Item2(8) = 2 Then
                            ' A reply of 2 leaves NextAction at 20, so the step keeps waiting
                            ' until the timeout resends the search.
                            Exit Sub
                        End If
                    Next

                End If
            Case 21
                ' Failing to set the upgrade baud rate goes to step 39, which abandons only this
                ' device. The run then continues with the next pair from step 0.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Me.m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 197
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置升级波特率为{0}失败或超时!", Parameterlist.UpgradeBaudRate), Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                ' Command 194 takes the node's first two CmdArgs. The host is moved to
                ' UpgradeBaudRate in step 41 only after the device acknowledges this command.
                b = AssembleCommandData1(194, New String() {Cmd.CmdArgs(0), Cmd.CmdArgs(1)})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置升级波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送设置升级波特率命令{0}!", DataProcessing.ByteToString2(b)), Color.Black), 1)
                Cmd.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 22
            Case 22
                If IsWorkflowReceiveTimeout(Cmd) Then
                    Parameterlist.NextAction = 21
                    Cmd.CmdSendCountNow += 1

                    Exit Sub
                End If

                If Cmd.CmdReceiveStatus Then
                    For Each item In Cmd.CmdReceiveData
                        ' Byte 8 = 0 acknowledges the command. Any other reply costs one attempt
                        ' and resends.
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = 41
                            Me.m_config.ResendSwitch = False
                            ' Node 197 is selected here, so the host setup in steps 41, 42, 23 and
                            ' 24 runs on the erase node's counters.
                            Parameterlist.CurrentStep = 197
                            Exit Sub
                        End If
                    Next


                    Parameterlist.NextAction = 21
                    Cmd.CmdSendCountNow += 1
                End If
            Case 41
                ' Step numbers are not sequential here: 41 and 42 set the host to UpgradeBaudRate,
                ' and the flow then continues at 23.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                Cmd.setUDPCommunicationnode()
                index = GetBaudRateIndex(Parameterlist.UpgradeBaudRate)
                SendBuff = FillSendDataPacket(New Byte() {2, CByte(Parameterlist.Throughport), CByte(index), CByte(Parameterlist.TransnDuion),
                                                               2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 42

            Case 42
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 41
                    Cmd.CmdSendCountNow += 1
                    Exit Sub

                End If
                If Cmd.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                Parameterlist.NextAction = 23
                Cmd.CmdSendCountNow = 0

            Case 23 '查询主机通讯模式超时
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendBuff = FillSendDataPacket(New Byte() {1, CByte(Parameterlist.Throughport)})

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter,
                                           SendBuff, 1)
                Cmd.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 24

            Case 24
                If Cmd.CmdSendTime.AddMilliseconds(Cmd.CmdReceiveTimeout) < Now Then
                    '发送超时重发指令
                    Parameterlist.NextAction = 23
                    Cmd.CmdSendCountNow += 1
                    Exit Sub

                End If
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then Exit Sub
                ' Mode 2 leads to one more search at the new rate, so the device must answer at
                ' the upgrade rate before anything is erased.
                If Cmd.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    Parameterlist.NextAction = 25
                    Parameterlist.CurrentStep = 192
                    Me.m_config.ResendSwitch = False
                    Cmd.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = 70
                End If


            Case 25 '发送搜索命令超时
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    ' Exhausting the search at the upgrade rate ends the whole run.
                    Parameterlist.NextAction = 70
                    Cmd.CmdSendCountNow = 0
                    Exit Sub
                End If
                Me.m_config.MyAddress = Parameterlist.StartAddress

                Me.m_config.ReceiverAddress = deviceAddress

                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                Cmd.CmdReceiveData.Clear()
                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                b = AssembleCommandData1(192, New String() {Cmd.CmdArgs(0), Cmd.CmdArgs(1)})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, b), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 26
            Case 26
                If IsWorkflowReceiveTimeout(Cmd) Then
                    Parameterlist.NextAction = 25
                    Cmd.CmdSendCountNow += 1
                    Exit Sub
                End If
                ' Only byte 8 = 1 proceeds to the erase. Any other reply resends the search
                ' without raising the count, so only timeouts use up the retries.
                If Cmd.CmdReceiveStatus Then

                    For Each item In Cmd.CmdReceiveData
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = 27
                            Me.m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 197
                            Exit Sub
                        End If
                    Next
                    Parameterlist.NextAction = 25
                End If

            Case 27
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    ' Erase failure abandons this device through step 39. The log treats
                    ' CmdArgs(1) as the start address and CmdArgs(2) as the length.
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 195
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始擦除Flash数据。起始地址{0}-长度：{1}失败或超时!", Cmd.CmdArgs(1), Cmd.CmdArgs(2)), Color.Black), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                ' The erase command 197 carries the node's first three CmdArgs.
                b = AssembleCommandData1(197, New String() {Cmd.CmdArgs(0), Cmd.CmdArgs(1), Cmd.CmdArgs(2)})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始擦除Flash数据。起始地址{0}-长度：{1}!", Cmd.CmdArgs(1), Cmd.CmdArgs(2)), Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始发送擦除Flash数据命令。{0}", DataProcessing.ByteToString2(b)), Color.Black), 1)
                Cmd.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 28
            Case 28
                ' Writes the timeout deadline and the current time to the console on every poll of
                ' this step.
                Console.WriteLine(String.Format("{0} <{1}", Cmd.CmdSendTime.AddMilliseconds(GetWorkflowReceiveTimeoutMs(Cmd)), Now))
                If IsWorkflowReceiveTimeout(Cmd) Then
                    Parameterlist.NextAction = 27

                    Cmd.CmdSendCountNow += 1
                    Exit Sub
                End If

                If Cmd.CmdReceiveStatus Then

                    For Each item In Cmd.CmdReceiveData
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = 29
                            Parameterlist.CurrentStep = 195
                            Me.m_config.ResendSwitch = False
                            Exit Sub
                        End If

                    Next
                    ' A reply whose byte 8 is not 0 resends the erase without raising the count,
                    ' as in step 26.
                    Parameterlist.NextAction = 27

                End If
            Case 29

                ' CmdArgs(0) of node 195 must hold a SendFileconig. Its Sendlist supplies the
                ' packets, and CmdWriteIndex, zeroed in step 0, is the index of the next packet to
                ' send.
                Dim snd = CType(Cmd.CmdArgs(0), SendFileconig)
                ' This check comes before the retry limit, so once every packet is acknowledged
                ' the flow moves on to verification with node 201. An empty Sendlist gives Count -
                ' 1 = -1, so index 0 goes straight there.
                If Cmd.CmdWriteIndex > snd.Sendlist.Count - 1 Then

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)
                    Parameterlist.NextAction = 32
                    Me.m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 201
                    Exit Sub

                End If
                ' A packet that exhausts its retries abandons the device through step 39.
                ' CmdWriteIndex is raised before logging, so the number shown is the failed
                ' packet's zero-based index plus one: a failure on index 4 logs 【5】.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then

                    Parameterlist.NextAction = 39
                    Cmd.CmdWriteIndex += 1
                    Cmd.CmdSendCountNow = 0
                    Me.m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送升级数据包失败【{0}】失败或超时!", Cmd.CmdWriteIndex.ToString()), Color.Red), 1)
                    Exit Sub
                End If
                Dim Sub1 = snd.Sendlist(Cmd.CmdWriteIndex)
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                ' Command 195 gets Item1 as text through CStr and Item2's bytes as a hex string.
                b = AssembleCommandData1(195, New String() {CStr(Sub1.Item1), DataProcessing.ByteArrayToHexString(Sub1.Item2.ToArray())})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始发送升级数据包【{0}】!", Cmd.CmdWriteIndex.ToString()), Color.Blue), 1)
                ' Progress shows the zero-based index of the packet being sent over the total. A
                ' 120-packet list shows 0/120 for the first packet and 119/120 for the last.
                SetUpgradeProgressProgressbar(Parameterlist.DataGrid, Me.m_config.ReceiverAddress, Me.m_config.DeviceType, String.Format("{0}/{1}", Cmd.CmdWriteIndex, snd.Sendlist.Count), Color.White)
                Cmd.CmdReceiveData.Clear()
                ' Packet sends pass 0 as the last argument, while every other send in this method
                ' passes 1.
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 0)
                Parameterlist.NextAction = 30
            Case 30
                ' A timeout resends the same packet, because CmdWriteIndex advances only on an
                ' acknowledgement.
                If IsWorkflowReceiveTimeout(Cmd) Then

                    Cmd.CmdSendCountNow += 1
                    Parameterlist.NextAction = 29
                    Exit Sub
                End If


                If Cmd.CmdReceiveStatus Then
                    For Each item In Cmd.CmdReceiveData
                        ' Byte 8 = 0 acknowledges the packet. The index moves on and the retry
                        ' count starts over for the next packet.
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = 29
                            Cmd.CmdWriteIndex += 1
                            Cmd.CmdSendCountNow = 0
                            Me.m_config.ResendSwitch = False
                            Exit Sub
                        End If
                    Next
                    ' Any other reply counts as a failed attempt and resends the same packet.
                    Cmd.CmdSendCountNow += 1
                    Parameterlist.NextAction = 29
                End If
            Case 31
                Cmd.CmdSendCountNow += 1
                Parameterlist.NextAction = 29
            Case 32
                ' Node 201 is current here, and a failed verification abandons the device through
                ' step 39.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Me.m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 193
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("校验失败!", Color.Black), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                Dim snd = CType(Cmd.CmdArgs(0), SendFileconig)

                ' CheckCommand derives the check data from the same SendFileconig. That data is
                ' serialized with Newtonsoft.Json and sent as the fourth argument, after SendAddr,
                ' EndAddr and BlockLength.
                Dim l = CheckCommand(snd)

                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                b = AssembleCommandData1(201, New String() {snd.SendAddr, snd.EndAddr, snd.BlockLength, Newtonsoft.Json.JsonConvert.SerializeObject(l)})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送升级校验命令!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)

                Parameterlist.NextAction = 33
            Case 33
                If IsWorkflowReceiveTimeout(Cmd) Then
                    Cmd.CmdSendCountNow += 1
                    Parameterlist.NextAction = 32
                    Exit Sub
                End If

                If Cmd.CmdReceiveStatus Then
                    For Each item In Cmd.CmdReceiveData
                        ' Byte 8 = 0 accepts the verification and selects node 193 for the jump
                        ' back. Anything else costs one attempt.
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = 35
                            Me.m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 193
                            Exit Sub
                        End If

                    Next

                    Cmd.CmdSendCountNow += 1

                    Parameterlist.NextAction = 32
                End If

            Case 35
                ' Sends nothing. Node 193 may still hold attempts from the jump in step 13, so its
                ' count is reset and its CmdArgs(0) set to 2 before step 36 sends.
                Cmd.CmdSendCountNow = 0
                Cmd.CmdArgs(0) = 2

                Parameterlist.NextAction = 36
            Case 36
                ' Failing the jump back abandons the device through step 39.
                If Cmd.CmdSendCountNow >= Cmd.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 192
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送跳转命令失败或超时！！", Color.Black), 1)
                    Exit Sub
                End If
                udp.m_ReceiveQueue.Clear()
                udp.m_ReceiveQueue.Add(Cmd)
                Cmd.setCmdReceiveStatus(False)
                SendDataList = New List(Of Byte)
                SendDataList.AddRange(New Byte() {3, CByte(Parameterlist.Throughport), CByte(Parameterlist.NTimeOut)})
                ' CurrentStep is 193 again and serves as the command code, with argument 2 for the
                ' jump after verification.
                b = AssembleCommandData1(Parameterlist.CurrentStep, New String() {2})
                SendDataList.AddRange(b)
                Cmd.CmdSendData = FillSendDataPacket(SendDataList.ToArray())

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", DataProcessing.ByteToString2(b)), Color.Black), 1)
                Cmd.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, udp,
                                           Cmd, 1)
                Parameterlist.NextAction = 37
            Case 37

                ' Timeouts and rejected replies both go through step 38, which raises the count
                ' before step 36 resends.
                If IsWorkflowReceiveTimeout(Cmd) Then
                    Parameterlist.NextAction = 38
                    Exit Sub
                End If
                If Cmd.CmdReceiveStatus Then
                    For Each item In Cmd.CmdReceiveData
                        If item.Item2(8) = 0 Then
                            ' Success marks the device's row green as finished and returns to step
                            ' 0 with node 192, which loads the next device.
                            SetUpgradeProgressProgressbar(Parameterlist.DataGrid, Me.m_config.ReceiverAddress, Me.m_config.DeviceType, "升级完成", Color.Green)
                            Parameterlist.NextAction = 0
                            Parameterlist.CurrentStep = 192
                            Exit Sub
                        End If
                    Next
                    Parameterlist.NextAction = 38
                End If


            Case 38
                Cmd.CmdSendCountNow += 1
                Parameterlist.NextAction = 36
            Case 39
                ' Common exit for a device that failed after the search. It goes back to step 0
                ' with node 192, so the next pair in addtypeli is tried, and step 0 resets all
                ' node counters first.
                Parameterlist.NextAction = 0
                Parameterlist.CurrentStep = 192
            Case 70
                ' Ends the run by logging, calling ResetButton on Parameterlist.btn and clearing
                ' EnableFlag. NextAction stays 70, so any later call repeats these actions.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束升级设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

        End Select

    End Sub
End Class
