' Runs a device flash upgrade through a network host as a state machine keyed by
' Parameterlist.NextAction. Each call does one state's work and leaves the next state number for
' the following call. Most phases follow the same pattern: set the host's pass-through baud rate,
' confirm its mode, broadcast a device search, then send a device command, with the state after
' each send waiting on CmdSendTime plus CmdReceiveTimeout and looping back to resend. The command
' block, its retry counters and its arguments are looked up afresh from Parameterlist.CurrentStep
' on every call, so assigning CurrentStep switches which block later states use. The phases run in
' this order: boot baud rate, application baud rate, a jump command, boot rate again, upgrade baud
' rate, flash erase, packet writes, verification and a final jump.
Imports Newtonsoft.Json

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    ''' <summary>
    ''' Parameterlist carries NextAction, CurrentStep and the user's settings from one call to
    ''' the next. Nothing in the method loops, so each call moves the flow forward by at most
    ''' one state, and the caller must call it again for the upgrade to progress.
    ''' </summary>
    Public Overrides Sub NewFlashGroupUpgrade2(Parameterlist As Parameterlist)
        Dim DestAddr As Integer
        Dim ComBlock As Cmdconfig
        ' ComBlock is the block for CurrentStep as it stood when the call began. Fields
        ' written on it later in the same call, such as CmdSendCountNow after CurrentStep has
        ' been reassigned, still belong to the block of the step being left. The next call
        ' fetches the block for the new step, with its own counter, timeout and CmdArgs.
        ComBlock = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        ' ss and m_Transmitter refer to the same object. Host control packets are sent through
        ' m_Transmitter as a raw byte array. Device commands are sent through ss by passing
        ' the whole ComBlock after its CmdSendData has been filled.
        Dim ss As DevNetworkCommunication = m_Transmitter
        Dim SendData() As Byte
        Dim BaudRateIndex As Integer

        ' The send states share one retry rule: each first compares CmdSendCountNow with
        ' CmdSendCount, and the wait state after it adds one on every timeout and returns.
        ' With CmdSendCount = 3, the command goes out at counts 0, 1 and 2, and the fourth
        ' visit, at count 3, takes the give-up branch.
        Select Case Parameterlist.NextAction
            Case 0 '设置主机为透传模式
                ' Clears the resend switch and sets the single switch on the shared config
                ' before any traffic. m_SpecialReceiveFlag on the transmitter is set to -1
                ' here and is not written anywhere else in this method.
                m_config.ResendSwitch = False
                m_config.SingleSwitch = True
                Parameterlist.NextAction = 1
                ss.m_SpecialReceiveFlag = -1
            Case 1 '设置主机为透传模式
                ' Give-up branch: the boot-rate mode change never got a reply within its
                ' tries. CurrentStep moves to DEVICESUCCESSSSTEP and NextAction to ERRORSTEP,
                ' and the timeout is logged in red.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    ' Empties the transmitter's receive queue and leaves ComBlock as its only
                    ' entry, then resets the block's receive status. This way, the entry
                    ' waiting for the next reply is this block and carries no status from an
                    ' earlier send.
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ComBlock.setUDPCommunicationnode()
                    ' The baud rate goes to the host as the index returned by
                    ' GetBaudRateIndex, not as the rate itself. The packet is lead byte &H2,
                    ' the pass-through port, that index, TransnDuion and a trailing &H2,
                    ' framed by FillSendDataPacket.
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.BootBaudRate)
                    SendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ' Stamps the send time because state 2 measures its deadline from
                    ' CmdSendTime. Without this line the wait would time against whatever
                    ' stamp the block held from an earlier send.
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 2
                End If

            Case 2
                ' The deadline is CmdSendTime plus CmdReceiveTimeout milliseconds. With a 500
                ' ms timeout, a call at 400 ms with reply status still 0 matches neither
                ' branch and stays in state 2. A call at 600 ms adds one to the count and
                ' resends through state 1. The timeout is tested first, so a reply seen only
                ' after the deadline is ignored.
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now() Then
                    Parameterlist.NextAction = 1
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS <> 0 Then
                    Parameterlist.NextAction = 3
                    ComBlock.CmdSendCountNow = 0
                End If
            Case 3 '查询主机是否已进入透传模式
                ' Same give-up handling as state 1, but for the mode query.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ' The host mode query is lead byte &H1 followed by the pass-through port,
                    ' sent through the same retry and timeout settings as the mode change.
                    SendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 4
                End If

            Case 4
                ' After the timeout test there are three outcomes. A reply status of 0 means
                ' no answer yet, so the state keeps waiting. A reply whose result is 2 is the
                ' only one that moves on. Any other result sets NextAction to ERRORSTEP
                ' without a log line and without touching CurrentStep.
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 3
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    Parameterlist.NextAction = 5
                    ' CurrentStep becomes DEVICEDISCOVERYSTEP, so the next call works on the
                    ' discovery block and its CmdArgs. The counter reset two lines down
                    ' applies to the block being left, not to the discovery block.
                    Parameterlist.CurrentStep = DEVICEDISCOVERYSTEP
                    m_config.ResendSwitch = False
                    ComBlock.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = ERRORSTEP
                End If
            Case 5 '执行41动作，广播搜索设备
                ' The search loop between states 5 and 6 leaves only through this branch, once
                ' its tries are used up; nothing in this method reads the search reply. The
                ' discovery block's counter is cleared before CurrentStep moves to
                ' DEVICESUCCESSSSTEP, so the later searches in states 13 and 21 start from
                ' zero.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = 41
                    ComBlock.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                Else
                    ' The sender address comes from StartAddress and the device type from the
                    ' settings. These shared config values are written again before every
                    ' search resend.
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = DestAddr
                    m_config.DeviceType = Parameterlist.DeviceType
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.CmdReceiveData.Clear()
                    ComBlock.setCmdReceiveStatus(False)
                    ' Device commands are wrapped for the host as lead byte &H3, the
                    ' pass-through port and NTimeOut, followed by the bytes from
                    ' AssembleCommandData1. FillSendDataPacket then frames the whole list.
                    ' Here the device command is code 192 with the discovery block's first two
                    ' CmdArgs. The log line shows only the inner device command, not the
                    ' wrapped packet.
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    SendData = AssembleCommandData1(192, New String() {ComBlock.CmdArgs(0), ComBlock.CmdArgs(1)})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, SendData), 1)
                    ' The send passes ComBlock itself, with the framed bytes already stored in
                    ' CmdSendData, rather than a separate byte array as the host steps do.
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 6
                End If

            Case 6
                ' Only the timeout is handled here. The Else branch is empty, so before the
                ' deadline the state simply waits, and each expiry sends the search again
                ' through state 5.
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 5
                    ComBlock.CmdSendCountNow += 1
                Else

                End If
            ' Same host mode change as state 1, but at AppBaudRate. ComBlock is now the
            ' DEVICESUCCESSSSTEP block chosen in state 5, so that block's CmdSendCount and
            ' CmdReceiveTimeout govern these retries.
            Case 41
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ComBlock.setUDPCommunicationnode()
                    ' The only difference from states 1, 9 and 17 is which rate is turned into
                    ' an index: AppBaudRate here, BootBaudRate in states 1 and 9,
                    ' UpgradeBaudRate in states 17 and 51.
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.AppBaudRate)

                    SendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 42
                End If

            Case 42
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now() Then
                    Parameterlist.NextAction = 41
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS <> 0 Then
                    Parameterlist.NextAction = 43
                    ComBlock.CmdSendCountNow = 0
                End If
            ' Mode query at the application rate, with the same outcomes as state 3. Its
            ' counter is still the DEVICESUCCESSSSTEP block's, which state 42 zeroed.
            Case 43 '查询主机是否已进入透传模式
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    SendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 44
                End If

            Case 44
                ' As in state 4, only a reply result of 2 continues. Here the flow goes to a
                ' second search at the new rate.
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 43
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    Parameterlist.NextAction = 45
                    ' Back to the discovery block, whose counter state 5 cleared, so the
                    ' search in state 45 gets its full number of tries.
                    Parameterlist.CurrentStep = DEVICEDISCOVERYSTEP
                    m_config.ResendSwitch = False
                    ComBlock.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = ERRORSTEP
                End If

            Case 45 '执行0动作,广播搜索设备
                ' As in state 5, using up the searches is what moves the flow on, here to the
                ' command in state 7 with CurrentStep back at DEVICESUCCESSSSTEP. The
                ' discovery counter is cleared again for the next search in state 13.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = 7
                    ComBlock.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = DestAddr
                    m_config.DeviceType = Parameterlist.DeviceType
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.CmdReceiveData.Clear()
                    ComBlock.setCmdReceiveStatus(False)
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    SendData = AssembleCommandData1(192, New String() {ComBlock.CmdArgs(0), ComBlock.CmdArgs(1)})

                    UDPCmd.AddRange(SendData)

                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, SendData), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 46
                End If

            Case 46
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 45
                    ComBlock.CmdSendCountNow += 1
                Else

                End If
            Case 7
                ' After its tries the DEVICESUCCESSSSTEP counter is cleared and CurrentStep
                ' returns to DEVICEDISCOVERYSTEP. The host is then set back to the boot rate
                ' from state 9.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    ComBlock.CmdSendCountNow = 0
                    Parameterlist.NextAction = 9
                    Parameterlist.CurrentStep = DEVICEDISCOVERYSTEP
                    m_config.ResendSwitch = False

                Else

                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ComBlock.CmdReceiveData.Clear()
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ' The device command code is Parameterlist.CurrentStep itself, which is
                    ' DEVICESUCCESSSSTEP as set in state 45, with the single argument 1. The
                    ' log labels it a jump command. State 30 sends the same code with argument
                    ' 2.
                    SendData = AssembleCommandData1(Parameterlist.CurrentStep, New String() {1})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", DataProcessing.ByteToString2(SendData)), Color.Black), 1)
                    ComBlock.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 8
                End If

            Case 8
                ' IsWorkflowReceiveTimeout stands in for the inline deadline test that the
                ' host-mode waits use. A true result resends state 7 with the count raised by
                ' one.
                If IsWorkflowReceiveTimeout(ComBlock) Then
                    Parameterlist.NextAction = 7
                    ComBlock.CmdSendCountNow += 1
                Else

                End If
            Case 9
                ' Same give-up handling as state 1, except that this branch also clears the
                ' block's counter, which belongs to the discovery block at this point.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    ComBlock.CmdSendCountNow = 0
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ComBlock.setUDPCommunicationnode()
                    ' Returns the host to BootBaudRate after the jump command, so the device
                    ' can be searched for again at that rate in state 13.
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.BootBaudRate)

                    SendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 10
                End If

            Case 10
                ' A timeout here returns to state 9 to resend the mode change. A
                ' non-zero reply status continues to the mode query in state 11.
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now() Then
                    Parameterlist.NextAction = 9
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS <> 0 Then
                    Parameterlist.NextAction = 11
                    ComBlock.CmdSendCountNow = 0
                End If

            Case 11
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    SendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 12
                End If

            Case 12
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 11
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    ' The counter is cleared twice in this branch; both assignments touch the
                    ' same block and the second changes nothing.
                    Parameterlist.NextAction = 13
                    ComBlock.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = DEVICEDISCOVERYSTEP
                    m_config.ResendSwitch = False
                    ComBlock.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = ERRORSTEP
                End If
            Case 13
                ' When the searches run out, CurrentStep is set to the literal 194. State 15
                ' then works on the block for step 194 and also sends device command code 194.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = 15
                    ComBlock.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = 194
                    m_config.ResendSwitch = False
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = DestAddr
                    m_config.DeviceType = Parameterlist.DeviceType
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.CmdReceiveData.Clear()
                    ComBlock.setCmdReceiveStatus(False)
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    SendData = AssembleCommandData1(192, New String() {ComBlock.CmdArgs(0), ComBlock.CmdArgs(1)})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, SendData), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 14
                End If

            Case 14
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 13
                    ComBlock.CmdSendCountNow += 1
                Else

                End If
            Case 15 '设置升级波特率
                ' After the tries on the 194 block, CurrentStep becomes FLASHERASE. The
                ' calling thread then blocks for 5000 ms inside this call before state 17
                ' switches the host to UpgradeBaudRate.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = 17
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = FLASHERASE
                    System.Threading.Thread.Sleep(5000)

                Else

                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ' Code 194 carries only the block's first two CmdArgs. UpgradeBaudRate
                    ' appears in the log line below but is not itself part of this device
                    ' command.
                    SendData = AssembleCommandData1(194, New String() {ComBlock.CmdArgs(0), ComBlock.CmdArgs(1)})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                    ' Two log lines go out for one send: the target upgrade rate, then the hex
                    ' of the inner device command.
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置升级波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送设置升级波特率命令{0}!", DataProcessing.ByteToString2(SendData)), Color.Black), 1)
                    ComBlock.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 16
                End If

            Case 16
                ' Resends code 194 after each timeout until CmdSendCount is reached. The state
                ' then moves on through the give-up branch above.
                If IsWorkflowReceiveTimeout(ComBlock) Then
                    Parameterlist.NextAction = 15
                    ComBlock.CmdSendCountNow += 1
                Else

                End If

            Case 17
                ' ComBlock here is the FLASHERASE block, so its counter and timeout govern the
                ' change to the upgrade rate. A failure still lands on DEVICESUCCESSSSTEP with
                ' ERRORSTEP.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ComBlock.setUDPCommunicationnode()
                    ' From this point, host and device traffic runs at UpgradeBaudRate, which
                    ' state 51 sets again before the packets are written.
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.UpgradeBaudRate)
                    SendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 18
                End If

            Case 18
                ' Same wait as state 2, but a timeout returns to state 17 at the upgrade rate.
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now() Then
                    Parameterlist.NextAction = 17
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS <> 0 Then
                    Parameterlist.NextAction = 19
                    ComBlock.CmdSendCountNow = 0
                End If
            Case 19
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    SendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 20
                End If

            Case 20
                ' The query outcomes match state 4. A result of 2 moves to the search at the
                ' upgrade rate with CurrentStep set to DEVICEDISCOVERYSTEP.
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 19
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    Parameterlist.NextAction = 21
                    Parameterlist.CurrentStep = DEVICEDISCOVERYSTEP
                    m_config.ResendSwitch = False
                    ComBlock.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = ERRORSTEP
                End If

            Case 21 '执行0动作，广播搜索设备
                ' Once the searches at the upgrade rate run out, CurrentStep becomes
                ' FLASHERASE, so state 23 reads the erase arguments from the FLASHERASE block.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = 23
                    ComBlock.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = FLASHERASE
                    m_config.ResendSwitch = False
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = DestAddr
                    m_config.DeviceType = Parameterlist.DeviceType
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ComBlock.CmdReceiveData.Clear()

                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    SendData = AssembleCommandData1(192, New String() {ComBlock.CmdArgs(0), ComBlock.CmdArgs(1)})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, SendData), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 22

                End If

            Case 22
                ' Each timeout repeats the search in state 21. The exit is the exhausted-tries
                ' branch there.
                If IsWorkflowReceiveTimeout(ComBlock) Then
                    Parameterlist.NextAction = 21
                    ComBlock.CmdSendCountNow += 1
                Else

                End If
            Case 23

                ' The erase command is repeated until its tries run out. CurrentStep then
                ' returns to DEVICEDISCOVERYSTEP, the FLASHERASE counter is cleared, and the
                ' call blocks for 3000 ms before state 51. ResendSwitch is cleared twice; the
                ' second assignment has no further effect.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = 51
                    m_config.ResendSwitch = False
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = DEVICEDISCOVERYSTEP
                    ComBlock.CmdSendCountNow = 0
                    System.Threading.Thread.Sleep(3000)

                Else

                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ' Code 197 takes three CmdArgs from the FLASHERASE block. The log reports
                    ' CmdArgs(1) as the start address and CmdArgs(2) as the length, so those
                    ' must be set on that block before this state runs.
                    SendData = AssembleCommandData1(197, New String() {ComBlock.CmdArgs(0), ComBlock.CmdArgs(1), ComBlock.CmdArgs(2)})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始擦除Flash数据。起始地址{0}-长度：{1}!", ComBlock.CmdArgs(1), ComBlock.CmdArgs(2)), Color.Black), 1)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始发送擦除Flash数据命令。{0}", DataProcessing.ByteToString2(SendData)), Color.Black), 1)

                    ComBlock.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 24

                End If

            Case 24
                ' A timeout resends the erase command through state 23 with the count raised.
                If IsWorkflowReceiveTimeout(ComBlock) Then
                    Parameterlist.NextAction = 23
                    ComBlock.CmdSendCountNow += 1
                Else

                End If

            Case 51 '设置普通数据波特率
                ' This state sets the host to UpgradeBaudRate, the same rate as state 17, and
                ' runs on the discovery block's counter. On giving up it sets CurrentStep to
                ' 195 rather than the DEVICESUCCESSSSTEP used by the other host-mode failures.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = 195
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    ComBlock.setUDPCommunicationnode()
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.UpgradeBaudRate)

                    SendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 52
                End If

            Case 52
                ' Writes the deadline, the current time and their difference in milliseconds
                ' to the console on every call. The difference is negative while waiting and
                ' positive after timeout: 380 ms into a 500 ms timeout prints -120.
                Console.WriteLine(ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout))
                Console.WriteLine(Now())
                Console.WriteLine((Now() - ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout)).TotalMilliseconds)
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now() Then
                    Parameterlist.NextAction = 51
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS <> 0 Then
                    Parameterlist.NextAction = 53
                    ComBlock.CmdSendCountNow = 0
                End If
            Case 53
                ' Mode query before the packet writes, with the same give-up path as the other
                ' queries.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    SendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, SendData, 1)
                    ComBlock.CmdSendTime = Date.Now
                    Parameterlist.NextAction = 54
                End If

            Case 54
                If ComBlock.CmdSendTime.AddMilliseconds(ComBlock.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 53
                    ComBlock.CmdSendCountNow = ComBlock.CmdSendCountNow + 1
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0 Then
                ElseIf ComBlock.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                    ' A result of 2 switches CurrentStep to FLASHWRITE, so state 25 reads the
                    ' file configuration from the FLASHWRITE block.
                    Parameterlist.NextAction = 25
                    Parameterlist.CurrentStep = FLASHWRITE
                    m_config.ResendSwitch = False
                    ComBlock.CmdSendCountNow = 0
                Else
                    Parameterlist.NextAction = ERRORSTEP
                End If
            Case 25
                ' CmdArgs(0) of the FLASHWRITE block must hold a SendFileconig whose Sendlist
                ' holds the packets in order. CmdWriteIndex on the block is the position of
                ' the packet to send. This method never resets it and advances it only when a
                ' packet's tries run out.
                Dim sendFileConfig As SendFileconig = ComBlock.CmdArgs(0)
                ' This first end check covers entry when the index is already past the last
                ' packet, for example with an empty Sendlist, where Count - 1 is -1 and index
                ' 0 is already beyond it.
                If ComBlock.CmdWriteIndex > sendFileConfig.Sendlist.Count - 1 Then
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)
                    Parameterlist.NextAction = 27
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = CHECKUPGRADEDATA
                    Exit Select
                End If
                ' When a packet's tries are used up, the index moves past it and the next
                ' packet starts with a fresh count. The upgrade does not stop on a packet that
                ' never got through.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    ComBlock.CmdWriteIndex += 1
                    ComBlock.CmdSendCountNow = 0
                    m_config.ResendSwitch = False
                End If
                ' This repeated end check is needed because the skip above may have just moved
                ' the index past the last packet. With Sendlist.Count = 4 and packet 3
                ' exhausted, the index becomes 4, which is greater than 3, so the flow goes to
                ' verification instead of reading Sendlist(4).
                If ComBlock.CmdWriteIndex > sendFileConfig.Sendlist.Count - 1 Then
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)
                    Parameterlist.NextAction = 27
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = CHECKUPGRADEDATA
                    Exit Select
                End If

                Dim value = sendFileConfig.Sendlist(ComBlock.CmdWriteIndex)

                ss.m_ReceiveQueue.Clear()
                ss.m_ReceiveQueue.Add(ComBlock)
                ComBlock.setCmdReceiveStatus(False)
                Dim UDPCmd As New List(Of Byte)
                UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                ' The packet is code 195 with the entry's Item1 and Item2's bytes turned into
                ' a hex string.
                SendData = AssembleCommandData1(195, New String() {value.Item1, DataProcessing.ByteArrayToHexString(value.Item2.ToArray)})
                UDPCmd.AddRange(SendData)
                ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始发送升级数据包【{0}】!", ComBlock.CmdWriteIndex.ToString), Color.Blue), 1)
                ' The progress text is the index before sending over the packet count. With
                ' four packets the first shows "0/4" and the last "3/4".
                SetUpgradeProgressProgressbar(Parameterlist.DataGrid, m_config.ReceiverAddress, m_config.DeviceType, String.Format("{0}/{1}", ComBlock.CmdWriteIndex, sendFileConfig.Sendlist.Count), Color.White, Nothing)
                ComBlock.CmdReceiveData.Clear()
                ' Packet writes pass 0 as the last argument, where every other send in this
                ' method passes 1.
                g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 0)
                Parameterlist.NextAction = 26

            Case 26
                ' A timeout raises the current packet's count and sends the same packet again
                ' from state 25.
                If IsWorkflowReceiveTimeout(ComBlock) Then
                    ComBlock.CmdSendCountNow += 1
                    Parameterlist.NextAction = 25
                Else

                End If

            Case 27
                ' Verification is repeated until its tries run out. CurrentStep then moves to
                ' DEVICESUCCESSSSTEP and state 29 prepares the final jump.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = 29
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = DEVICESUCCESSSSTEP
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)

                    ComBlock.setCmdReceiveStatus(False)
                    Dim sendConfig As SendFileconig = ComBlock.CmdArgs(0)
                    ' The result of CheckCommand is serialized to JSON with Newtonsoft and
                    ' sent as the fourth argument of code 201, after SendAddr, EndAddr and
                    ' BlockLength from the same file configuration.
                    Dim dd = CheckCommand(sendConfig)
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})

                    SendData = AssembleCommandData1(201, New String() {sendConfig.SendAddr, sendConfig.EndAddr, sendConfig.BlockLength, JsonConvert.SerializeObject(dd)})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送升级校验命令!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 28
                End If
            Case 28
                ' A timeout resends verification through state 27.
                If IsWorkflowReceiveTimeout(ComBlock) Then
                    ComBlock.CmdSendCountNow += 1
                    Parameterlist.NextAction = 27
                Else

                End If
            Case 29
                ' ComBlock is now the DEVICESUCCESSSSTEP block. Its counter is cleared so that
                ' state 30 gets its full number of tries. CmdArgs(0) is set to 2, while state
                ' 30 itself passes the literal 2.
                ComBlock.CmdSendCountNow = 0
                ComBlock.CmdArgs(0) = 2

                Parameterlist.NextAction = 30
            Case 30
                ' Giving up on the final jump sets ERRORSTEP with CurrentStep
                ' DEVICEDISCOVERYSTEP. No log line is written and ResendSwitch is left as it
                ' is.
                If ComBlock.CmdSendCountNow >= ComBlock.CmdSendCount Then
                    Parameterlist.NextAction = ERRORSTEP
                    Parameterlist.CurrentStep = DEVICEDISCOVERYSTEP
                Else
                    ss.m_ReceiveQueue.Clear()
                    ss.m_ReceiveQueue.Add(ComBlock)
                    ComBlock.setCmdReceiveStatus(False)
                    Dim UDPCmd As New List(Of Byte)
                    UDPCmd.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ' Same code as state 7, taken from CurrentStep, which is
                    ' DEVICESUCCESSSSTEP since state 27, but with argument 2.
                    SendData = AssembleCommandData1(Parameterlist.CurrentStep, New String() {2})
                    UDPCmd.AddRange(SendData)
                    ComBlock.CmdSendData = FillSendDataPacket(UDPCmd.ToArray)

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", DataProcessing.ByteToString2(SendData)), Color.Black), 1)
                    ComBlock.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, ss, ComBlock, 1)
                    Parameterlist.NextAction = 31
                End If

            Case 31
                ' A timeout repeats the jump command from state 30.
                If IsWorkflowReceiveTimeout(ComBlock) Then
                    ComBlock.CmdSendCountNow += 1
                    Parameterlist.NextAction = 30
                Else

                End If

            Case 70
                ' End state: logs the end of the upgrade, resets the button passed in
                ' Parameterlist and clears EnableFlag. NextAction stays at 70.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束升级设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
        End Select

    End Sub

End Class
