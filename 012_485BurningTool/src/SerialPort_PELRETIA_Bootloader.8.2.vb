' Drives a firmware upgrade of one device through a host that relays serial traffic. It works as a
' state machine that runs one step per call of NewFlashGroupUpgrade2 and keeps its position in
' Parameterlist.NextAction. Each command has a send state that frames and transmits a packet and a
' wait state; once the timeout passes, the wait state bumps the node's retry counter and returns
' to the send state, and when the counter reaches CmdSendCount the send state moves on.
' Parameterlist.CurrentStep picks, through GetSendNode, the Cmdconfig node that supplies counters,
' arguments and timeouts, so every change of CurrentStep switches the node the next call works on.
' The run puts the host into transparent mode and confirms it, searches, jumps, changes the
' upgrade baud rate, erases flash, streams data packets, verifies and jumps again, and ends in
' state 70, with Newtonsoft.Json serialising the page list for the verify command.
Imports Newtonsoft.Json

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    ''' <summary>
    ''' Each call runs exactly one Case of the Select and returns, so the upgrade advances only when
    ''' this method is called again. State 70 is the only place here that clears
    ''' Parameterlist.EnableFlag.
    ''' </summary>
    Public Overrides Sub NewFlashGroupUpgrade2(Parameterlist As Parameterlist)
        ' The node is looked up again on every call from CurrentStep and ProcessList, so the
        ' counters, CmdArgs, timeouts and reply flags used below belong to whichever node
        ' CurrentStep names when this call starts. A state that sets CurrentStep together with
        ' NextAction hands the next state a different node.
        Dim userSendConfig As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        ' This is the same object as m_Transmitter under a local name. Host-mode commands below
        ' pass m_Transmitter and device commands pass this alias, but both reach one transmitter,
        ' whose receive queue is cleared before each send.
        Dim g_SerialcommproPubInElement4 As DevNetworkCommunication = m_Transmitter
        ' Holds one of two things: a complete host frame for the &H2 and &H1 host commands,
        ' already passed through FillSendDataPacket, or only the device payload from
        ' AssembleCommandData1, which is then placed behind the three-byte &H3 header.
        Dim ObjectSendData() As Byte

        Dim BaudRateIndex As Integer
        ' Never assigned in this method, so it keeps the Integer default of 0 and every search
        ' state writes 0 into m_config.ReceiverAddress, which the progress display in state 25
        ' later reads.
        Dim GroupAddress As Integer
        ' Send states and their wait states come in pairs (1/2, 3/4, 41/42, 51/52, 25/26, 30/31
        ' and so on). The order actually taken is 0, 1-4, 5-6, 41-46, 7-8, 9-14, 15-16, 17-24,
        ' 51-54, 25-28, 29, 30-31 and then 70, not numeric order, and most failures jump directly
        ' to 70.
        Select Case Parameterlist.NextAction
            Case 0
                ' One-time setup with no send. Before any command goes out it turns off resending,
                ' turns on single mode in m_config and sets the transmitter's special receive flag
                ' to -1; the next call starts state 1.
                m_config.ResendSwitch = False
                m_config.SingleSwitch = True
                Parameterlist.NextAction = 1
                g_SerialcommproPubInElement4.m_SpecialReceiveFlag = -1
            Case 1
                ' Retry guard shared by every send state. CmdSendCountNow counts timed-out
                ' attempts on the current node, so with CmdSendCount 3 the command goes out at
                ' counts 0, 1 and 2 and the third timeout makes this test true. Here exhaustion is
                ' a failure: the log reports that setting host transparent mode timed out and the
                ' run jumps to state 70.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    ' Only this node stays in the transmitter's receive queue, so incoming replies
                    ' are matched against it alone. Clearing its receive status first keeps a
                    ' reply from an earlier attempt from satisfying the wait state.
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    userSendConfig.setUDPCommunicationnode()
                    ' The host frame holds command byte &H2, the Throughport, the index
                    ' GetBaudRateIndex returns for the boot baud rate, TransnDuion and a trailing
                    ' &H2. FillSendDataPacket turns this into the wire frame.
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.BootBaudRate)
                    ObjectSendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    ' Host commands stamp the send time here, and the following wait state
                    ' measures its timeout from this value.
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 2
                End If
            Case 2
                ' The timeout is checked before the reply flag. With CmdSendTime 10:00:00.000 and
                ' CmdReceiveTimeout 500, any call after 10:00:00.500 counts a failed attempt and
                ' goes back to resend, even if the reply flag was set meanwhile. Before the
                ' deadline the state advances only once the transparent-mode reply flag is set;
                ' otherwise it stays in state 2 and the next call checks again.
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 1
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 3
                        ' Resets the counter so the next command starts with a full retry budget
                        ' on this node.
                        userSendConfig.CmdSendCountNow = 0
                    Else
                    End If
                End If
            Case 3
                ' Running out of query attempts is a failure, logged as a timeout of the host mode
                ' query, and ends at state 70.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    ' The query frame is just command &H1 and the Throughport; the answer is read
                    ' from the node's OtherProtocol flags in state 4.
                    ObjectSendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 4
                End If
            Case 4
                ' Same timeout-first pattern as state 2; a timeout returns to state 3 to query
                ' again.
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 3
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        ' A reply is accepted only when it reports mode 2. Any other reported mode
                        ' ends the upgrade at state 70 without retrying, while no reply at all
                        ' keeps the state waiting until the timeout.
                        If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 5
                            ' Switching CurrentStep to 192 makes the search state read its
                            ' CmdArgs, counters and timeout from node 192 on the next call. The
                            ' counter reset just below applies to the node that is current now,
                            ' not to node 192.
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            userSendConfig.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else
                    End If
                End If
            Case 5
                '搜索命令
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 41
                    ' Resets node 192's counter, since 192 is still the current node here, so
                    ' later passes that return to node 192 start from zero; node 193, selected
                    ' next, keeps its own counter.
                    userSendConfig.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                Else
                    ' The sender and receiver addresses and the device type for this device are
                    ' written into the shared m_config before the command is assembled.
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = GroupAddress
                    m_config.DeviceType = Parameterlist.DeviceType
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.CmdReceiveData.Clear()
                    userSendConfig.setCmdReceiveStatus(False)
                    Dim mm2 As New List(Of Byte)
                    ' Device commands are framed as &H3, Throughport and NTimeOut followed by the
                    ' AssembleCommandData1 payload. Here the payload is command &HC0 with the
                    ' node's first two CmdArgs.
                    mm2.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ObjectSendData = AssembleCommandData1(&HC0, {userSendConfig.CmdArgs(0), userSendConfig.CmdArgs(1)})
                    mm2.AddRange(ObjectSendData)
                    ' The finished frame is stored on the node, and the node object is what gets
                    ' passed to g_SerialControllerSendData below.
                    userSendConfig.CmdSendData = FillSendDataPacket(mm2.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), ObjectSendData), 1)
                    ' Unlike the host commands, device commands do not set CmdSendTime in this
                    ' method, so the wait state compares against whatever time the node holds
                    ' after this call.
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 6
                End If
            Case 6
                ' The search wait watches only the clock and never reads a reply flag. Within this
                ' method each search is therefore sent until the counter reaches CmdSendCount;
                ' with CmdSendCount 3 that is three sends spaced by CmdReceiveTimeout.
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 5
                    userSendConfig.CmdSendCountNow += 1
                Else
                End If
            ' Second pass of the host setup and query, entered with node 193. It follows the same
            ' steps as states 1 to 4, and its exhaustion message is the same text as state 1's.
            Case 41
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    userSendConfig.setUDPCommunicationnode()
                    ' AppBaudRate here, where states 1 and 9 use BootBaudRate, is the only
                    ' difference from the other transparent-mode setups at this stage.
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.AppBaudRate)
                    ObjectSendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.AppBaudRate}!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 42
                End If
            Case 42
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 41
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 43
                        userSendConfig.CmdSendCountNow = 0
                    Else
                    End If
                End If
            Case 43
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    ObjectSendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 44
                End If
            Case 44
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 43
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 45
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            userSendConfig.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else
                    End If
                End If
            Case 45
                '搜索命令
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 7
                    userSendConfig.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = GroupAddress
                    m_config.DeviceType = Parameterlist.DeviceType
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.CmdReceiveData.Clear()
                    userSendConfig.setCmdReceiveStatus(False)
                    Dim mm3 As New List(Of Byte)
                    mm3.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ObjectSendData = AssembleCommandData1(&HC0, {userSendConfig.CmdArgs(0), userSendConfig.CmdArgs(1)})
                    mm3.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm3.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), ObjectSendData), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 46
                End If
            Case 46
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 45
                    userSendConfig.CmdSendCountNow += 1
                Else
                End If
            Case 7

                ' Jump state. Exhaustion is again the normal exit: it resets node 193's counter
                ' and moves to the third host setup with node 192.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    userSendConfig.CmdSendCountNow = 0
                    Parameterlist.NextAction = 9
                    Parameterlist.CurrentStep = 192
                    m_config.ResendSwitch = False
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    userSendConfig.CmdReceiveData.Clear()
                    Dim mm4 As New List(Of Byte)
                    mm4.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ' The payload's command code is CurrentStep itself, which is 193 when arriving
                    ' from state 45, with the single argument 1. GetSendNode picks the node by the
                    ' same value, so the command code and node agree.
                    ObjectSendData = AssembleCommandData1(Parameterlist.CurrentStep, {1})
                    mm4.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm4.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{DataProcessing.ByteToString2(ObjectSendData)}", Color.Black), 1)
                    userSendConfig.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 8
                End If
            Case 8
                ' Waits from here on in the jump, baud-rate, erase, data, verify and final jump
                ' states use CmdSendInterval rather than CmdReceiveTimeout. Changing either node
                ' setting affects a different set of states.
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 7
                    userSendConfig.CmdSendCountNow += 1
                Else

                End If
            Case 9
                ' Third host setup, back at BootBaudRate and running on node 192. Exhaustion also
                ' resets this node's counter before ending at state 70.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    userSendConfig.CmdSendCountNow = 0
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    userSendConfig.setUDPCommunicationnode()
                    ' BootBaudRate again, matching state 1 rather than the AppBaudRate pass in
                    ' state 41.
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.BootBaudRate)
                    ObjectSendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 10
                End If
            Case 10
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 9
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 11
                        userSendConfig.CmdSendCountNow = 0
                    Else
                    End If
                End If
            Case 11
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    ObjectSendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 12
                End If
            Case 12
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 11
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 13
                            userSendConfig.CmdSendCountNow = 0
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            userSendConfig.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else
                    End If
                End If
            Case 13
                '搜索命令
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 15
                    userSendConfig.CmdSendCountNow = 0
                    Parameterlist.CurrentStep = 194
                    m_config.ResendSwitch = False
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = GroupAddress
                    m_config.DeviceType = Parameterlist.DeviceType
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.CmdReceiveData.Clear()
                    userSendConfig.setCmdReceiveStatus(False)
                    Dim mm5 As New List(Of Byte)
                    mm5.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ObjectSendData = AssembleCommandData1(&HC0, {userSendConfig.CmdArgs(0), userSendConfig.CmdArgs(1)})
                    mm5.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm5.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), ObjectSendData), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 14
                End If
            Case 14
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 13
                    userSendConfig.CmdSendCountNow += 1
                Else
                End If
            Case 15
                ' After the last baud-rate attempt the method pauses five seconds, selects node
                ' 197 and moves to state 17, which sets the host to UpgradeBaudRate. The counter
                ' of node 194 is not reset here.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 17
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 197
                    ' Blocks the thread running this step for five seconds; no further state of
                    ' this method runs during the pause.
                    Threading.Thread.Sleep(5000)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    Dim mm6 As New List(Of Byte)
                    mm6.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ' The command code 194 is written as a literal here, matching CurrentStep 194
                    ' set by state 13. The payload carries only the node's first two CmdArgs,
                    ' while the log line shows Parameterlist.UpgradeBaudRate.
                    ObjectSendData = AssembleCommandData1(194, {userSendConfig.CmdArgs(0), userSendConfig.CmdArgs(1)})
                    mm6.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm6.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置升级波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送设置升级波特率命令{DataProcessing.ByteToString2(ObjectSendData)}!", Color.Black), 1)
                    userSendConfig.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 16
                End If
            Case 16
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 15
                    userSendConfig.CmdSendCountNow += 1
                Else
                End If
            Case 17
                ' Host setup at UpgradeBaudRate, after the device was sent the baud-rate command,
                ' so the host's rate now changes to the one just requested from the device. The
                ' state runs on node 197.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    userSendConfig.setUDPCommunicationnode()
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.UpgradeBaudRate)
                    ObjectSendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 18
                End If
            Case 18
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 17
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 19
                        userSendConfig.CmdSendCountNow = 0
                    Else
                    End If
                End If
            Case 19
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    ObjectSendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 20
                End If
            Case 20
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 19
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 21
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            userSendConfig.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else
                    End If
                End If
            Case 21
                '搜索命令
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 23
                    userSendConfig.CmdSendCountNow = 0
                    ' Node 197 selected here supplies the three erase arguments read in state 23.
                    Parameterlist.CurrentStep = 197
                    m_config.ResendSwitch = False
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = GroupAddress
                    m_config.DeviceType = Parameterlist.DeviceType
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    userSendConfig.CmdReceiveData.Clear()
                    Dim mm7 As New List(Of Byte)
                    mm7.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ObjectSendData = AssembleCommandData1(&HC0, {userSendConfig.CmdArgs(0), userSendConfig.CmdArgs(1)})
                    mm7.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm7.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), ObjectSendData), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 22
                End If
            Case 22
                ' This search wait uses CmdSendInterval, whereas the search waits in states 6, 14
                ' and 46 use CmdReceiveTimeout.
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 21
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else

                End If
            Case 23
                ' After the last erase attempt the method pauses three seconds, selects node 192,
                ' resets node 197's counter and goes to the final host setup in state 51.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 51
                    m_config.ResendSwitch = False
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 192
                    userSendConfig.CmdSendCountNow = 0
                    ' Three-second pause on the calling thread before the host is set up again at
                    ' the upgrade rate.
                    Threading.Thread.Sleep(3000)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    Dim mm8 As New List(Of Byte)
                    mm8.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ' Erase command 197 with three CmdArgs from node 197. The log line treats
                    ' CmdArgs(1) as the start address and CmdArgs(2) as the length.
                    ObjectSendData = AssembleCommandData1(197, {userSendConfig.CmdArgs(0), userSendConfig.CmdArgs(1), userSendConfig.CmdArgs(2)})
                    mm8.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm8.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始擦除Flash数据。起始地址{userSendConfig.CmdArgs(1)}-长度：{userSendConfig.CmdArgs(2)}!", Color.Black), 1)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送擦除Flash数据命令。{DataProcessing.ByteToString2(ObjectSendData)}", Color.Black), 1)
                    userSendConfig.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 24
                End If
            Case 24
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 23
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                End If
            Case 51
                ' Final host setup at UpgradeBaudRate. On exhaustion CurrentStep becomes 195,
                ' while the other setup failures use 193.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 195
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    userSendConfig.setUDPCommunicationnode()
                    BaudRateIndex = GetBaudRateIndex(Parameterlist.UpgradeBaudRate)
                    ObjectSendData = FillSendDataPacket({&H2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 52
                End If
            Case 52
                ' Debug output of the deadline, the current time and their difference in
                ' milliseconds. A positive difference means the timeout has passed, so the test
                ' below is true.
                Console.WriteLine(userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout))
                Console.WriteLine(Now)
                Console.WriteLine((Now - userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout)).TotalMilliseconds)
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 51
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 53
                        userSendConfig.CmdSendCountNow = 0
                    Else
                    End If
                End If
            Case 53
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    ObjectSendData = FillSendDataPacket({&H1, Parameterlist.Throughport})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, ObjectSendData, 1)
                    userSendConfig.CmdSendTime = DateTime.Now
                    Parameterlist.NextAction = 54
                End If
            Case 54
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 53
                    userSendConfig.CmdSendCountNow = userSendConfig.CmdSendCountNow + 1
                Else
                    If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If userSendConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            ' Success here selects node 195, whose CmdArgs(0) holds the file to
                            ' send, and enters the data loop at state 25 rather than another
                            ' search.
                            Parameterlist.NextAction = 25
                            Parameterlist.CurrentStep = 195
                            m_config.ResendSwitch = False
                            userSendConfig.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else
                    End If
                End If
            Case 25
                ' CmdArgs(0) on node 195 must be a SendFileconig. Sendlist holds the packets, and
                ' CmdWriteIndex is the position in it, kept on the node across calls.
                Dim file1 As SendFileconig = userSendConfig.CmdArgs(0)
                ' For an empty Sendlist, Count - 1 is -1, so an index of 0 already passes this
                ' test. The method then logs completion and goes straight to verification in state
                ' 27 with node 201.
                If userSendConfig.CmdWriteIndex > file1.Sendlist.Count - 1 Then
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)
                    Parameterlist.NextAction = 27
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 201
                Else
                    ' Each packet is sent until its counter reaches CmdSendCount, then the index
                    ' advances. With CmdSendCount 2 and three packets, index 0 goes out twice,
                    ' then index 1 twice, then index 2 twice, and index 3 fails the bound and ends
                    ' the loop. The bound is checked again below because this increment can move
                    ' past the last packet.
                    If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                        userSendConfig.CmdWriteIndex += 1
                        userSendConfig.CmdSendCountNow = 0
                        m_config.ResendSwitch = False
                    End If
                    If userSendConfig.CmdWriteIndex > file1.Sendlist.Count - 1 Then
                        AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)
                        Parameterlist.NextAction = 27
                        m_config.ResendSwitch = False
                        ' Node 201 is selected for the verify command, and state 27 reads
                        ' CmdArgs(0) from it as a SendFileconig as well.
                        Parameterlist.CurrentStep = 201
                    Else
                        Dim data1 = file1.Sendlist(userSendConfig.CmdWriteIndex)
                        g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                        g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                        userSendConfig.setCmdReceiveStatus(False)
                        Dim mm9 As New List(Of Byte)
                        mm9.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                        ' Each Sendlist item is a pair: Item1 goes into the 195 payload as it is,
                        ' and Item2's bytes are turned into a hex string.
                        ObjectSendData = AssembleCommandData1(195, {data1.Item1, DataProcessing.ByteArrayToHexString(data1.Item2.ToArray)})
                        mm9.AddRange(ObjectSendData)
                        userSendConfig.CmdSendData = FillSendDataPacket(mm9.ToArray)
                        AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送升级数据包【{userSendConfig.CmdWriteIndex.ToString}】!", Color.Blue), 1)

                        ' The progress text is the zero-based index over the total, so with 10
                        ' packets the first shows 0/10 and the last 9/10.
                        SetUpgradeProgressProgressbar(Parameterlist.DataGrid, m_config.ReceiverAddress, m_config.DeviceType, $"{userSendConfig.CmdWriteIndex}/{file1.Sendlist.Count}", Color.White, Nothing)
                        userSendConfig.CmdReceiveData.Clear()
                        g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 0)
                        Parameterlist.NextAction = 26
                    End If
                End If
            Case 26
                ' Resend or advance happens only after CmdSendInterval has elapsed since
                ' CmdSendTime, so the interval sets the pace of the whole data stream. For
                ' example, 100 packets at CmdSendCount 1 and 200 ms take at least 20 seconds.
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdSendInterval) < Now Then
                    userSendConfig.CmdSendCountNow += 1
                    Parameterlist.NextAction = 25
                Else
                End If
            Case 27
                ' Verification command 201, built from the file's SendAddr, EndAddr and
                ' BlockLength plus the page list CheckCommand derives from the file. Exhaustion
                ' moves on to state 29 with node 193 selected.
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 29
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 193
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    Dim file1 As SendFileconig = userSendConfig.CmdArgs(0)
                    ' CheckCommand is called again on each attempt, and its result is sent as a
                    ' JSON string inside the payload.
                    Dim pagelist = CheckCommand(file1)
                    Dim mm10 As New List(Of Byte)
                    mm10.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})

                    ObjectSendData = AssembleCommandData1(201, {file1.SendAddr, file1.EndAddr, file1.BlockLength, JsonConvert.SerializeObject(pagelist)})
                    mm10.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm10.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送升级校验命令!", Color.Black), 1)
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 28
                End If
            Case 28
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdSendInterval) < Now Then
                    userSendConfig.CmdSendCountNow += 1
                    Parameterlist.NextAction = 27
                Else
                End If
            Case 29
                ' One-shot step with no send. Running on node 193, it resets the counter and
                ' replaces CmdArgs(0) with 2 before the final jump, which starts on the next call.
                userSendConfig.CmdSendCountNow = 0
                userSendConfig.CmdArgs(0) = 2
                Parameterlist.NextAction = 30
            Case 30
                '发送跳转命令
                If userSendConfig.CmdSendCountNow >= userSendConfig.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 192
                Else
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Clear()
                    g_SerialcommproPubInElement4.m_ReceiveQueue.Add(userSendConfig)
                    userSendConfig.setCmdReceiveStatus(False)
                    Dim mm11 As New List(Of Byte)
                    mm11.AddRange({&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                    ObjectSendData = AssembleCommandData1(Parameterlist.CurrentStep, {2})
                    mm11.AddRange(ObjectSendData)
                    userSendConfig.CmdSendData = FillSendDataPacket(mm11.ToArray)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{DataProcessing.ByteToString2(ObjectSendData)}", Color.Black), 1)
                    userSendConfig.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialcommproPubInElement4, userSendConfig, 1)
                    Parameterlist.NextAction = 31
                End If
            Case 31
                ' Same interval-based wait as the other device commands; each expiry counts one
                ' attempt and returns to state 30.
                If userSendConfig.CmdSendTime.AddMilliseconds(userSendConfig.CmdSendInterval) < Now Then
                    userSendConfig.CmdSendCountNow += 1
                    Parameterlist.NextAction = 30
                Else
                End If
            Case 70
                ' Terminal state for both success and failure. It logs that the upgrade has ended,
                ' resets the button and clears EnableFlag; NextAction stays 70, so another call
                ' repeats these three actions.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束升级设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
        End Select
    End Sub

End Class
