' Runs a serial bootloader upgrade as a state machine that advances one step per call. Each call
' to NewFlashGroupUpgrade runs the case chosen by Parameterlist.NextAction and sets the next one,
' so the caller must keep calling it while the run is active. The command node is looked up from
' Parameterlist.CurrentStep when each call begins, so a case that changes CurrentStep only
' switches nodes on the following call. The phases search for the device at alternating baud
' rates, send the jump command, search again, set the upgrade baud rate, search at that rate,
' erase flash, send the data packets, send a checksum check, send the jump command again, and then
' reset the button. Every frame goes out through g_SerialControllerSendData, which logs it and
' hands it to the transmitter.
Imports Newtonsoft.Json

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

#Region "读取单包集合"
    ''' <summary>
    ''' 新搜索并烧录函数组
    ''' </summary>
    ''' <param name="Parameterlist">入参合集</param>

    Public Overrides Sub NewFlashGroupUpgrade(ByVal Parameterlist As Parameterlist)
        ' The node is looked up again on every call from CurrentStep. Its counters and send data
        ' therefore belong to whichever phase CurrentStep named when this call began. Resetting or
        ' incrementing sendcommand right after changing CurrentStep still acts on the previous
        ' phase's node.
        Dim sendcommand As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        ' CType throws if m_Transmitter is not a SerialController. The cast is what gives access
        ' to SetBaudRate, m_ReceiveQueue and m_SpecialReceiveFlag.
        Dim SerialController As SerialController = CType(Me.m_Transmitter, SerialController)
#Region "切换到bootloader模式"
        ' A NextAction value with no matching case makes the call do nothing.
        Select Case Parameterlist.NextAction
            Case 0
                ' ResendSwitch is cleared here at the start and again at every phase change below.
                m_config.ResendSwitch = False
                m_config.SingleSwitch = True
                Parameterlist.NextAction = 1
                ' m_SpecialReceiveFlag is set only here, once per run, and no later case changes
                ' it.
                SerialController.m_SpecialReceiveFlag = -1

#Region ""
            Case 1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black))
                ' Each search round starts at BootBaudRate. Cases 5 and 6 resend the same frame at
                ' AppBaudRate, so one round reaches a device listening at either rate.
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 2
                ' The addresses and device type are copied into m_config before case 2 builds the
                ' search frame.
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = Parameterlist.ReceiveAddress
                m_config.DeviceType = Parameterlist.DeviceType
            Case 2
                ' CmdSendCount limits the rounds. For example, with CmdSendCount = 3 and
                ' CmdSendCountNow starting at 0, rounds run at counts 0, 1 and 2, and the fourth
                ' visit moves on to the jump phase.
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then
                    Parameterlist.NextAction = 9
                    ' Setting CurrentStep here makes the next call fetch the jump-command node,
                    ' which cases 9 to 12 use.
                    Parameterlist.CurrentStep = Command.切换到bootloader模式
                    m_config.ResendSwitch = False

                Else
                    Dim RSendData = AssembleCommandData1(Command.搜索设备, {sendcommand.CmdArgs(0), sendcommand.CmdArgs(1)})
                    sendcommand.CmdSendData = RSendData
                    ' The receive queue is emptied and given only this node, with its received
                    ' flag cleared, so it holds just the command now waiting for a reply.
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(RSendData)}", Color.Black))
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 3
                End If


            Case 3
                ' Waits without blocking. Each call checks whether CmdSendInterval milliseconds
                ' have passed since CmdSendTime; if not, it returns and leaves NextAction at 3.
                ' With an interval of 500, the step moves on at the first call made more than 500
                ' ms after the recorded send time.
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 4

                Else
                    '计时中


                End If
            Case 4
                ' Case 4 only forwards to 5, so the baud change happens on a separate call from
                ' the end of the wait.
                Parameterlist.NextAction = 5
            Case 5
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black))
                SerialController.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = 6
            Case 6
                SerialController.m_ReceiveQueue.Clear()
                ' Resends the frame built in case 2 without rebuilding it, so the same bytes go
                ' out at AppBaudRate.
                SerialController.m_ReceiveQueue.Add(sendcommand)
                sendcommand.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(sendcommand.CmdSendData)}", Color.Black))
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                Parameterlist.NextAction = 7
            Case 7
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 8

                Else
                    '计时中

                End If
            Case 8
                ' A round counts as one attempt only after both baud rates have been tried.
                ' Returning to case 1 puts the rate back to BootBaudRate.
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 1

#End Region

#End Region
#Region "发送切换Bootloader命令!"
            Case 9
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black))
                ' The jump command is sent only at AppBaudRate; the rate is set once here, before
                ' the attempt loop.
                SerialController.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = 10
            Case 10
                ' sendcommand is now the jump-command node, so its own CmdSendCount and
                ' CmdSendCountNow limit these attempts, separately from the search count.
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then

                    Parameterlist.NextAction = 13
                    Parameterlist.CurrentStep = Command.搜索设备
                    m_config.ResendSwitch = False
                Else
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    ' The command code comes from CurrentStep, which is the switch-to-bootloader
                    ' step here, with CmdArgs(0) as its only argument.
                    Dim RSendData = AssembleCommandData1(Parameterlist.CurrentStep, {sendcommand.CmdArgs(0)})
                    sendcommand.CmdSendData = RSendData
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{ByteToString2(RSendData)}", Color.Black))
                    ' Clearing CmdReceiveData drops any reply stored from an earlier attempt
                    ' before the new frame goes out.
                    sendcommand.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 11
                End If
            Case 11
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 12
                Else
                    '计时中

                End If
            Case 12
                Parameterlist.NextAction = 10
                sendcommand.CmdSendCountNow += 1
            Case 13
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black))
                ' On this call sendcommand is the search node, because case 10 changed CurrentStep
                ' before returning. Its counter was used up by cases 1 to 8, so it is reset to let
                ' cases 14 to 21 run full rounds again. Setting CurrentStep again repeats what
                ' case 10 did.
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = Command.搜索设备
                sendcommand.CmdSendCountNow = 0
                Parameterlist.NextAction = 14
            Case 14
                ' Repeats the two-rate search of cases 2 to 8, but the addresses are refreshed
                ' inside the loop and each round ends by restoring BootBaudRate in case 21.
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then

                    Parameterlist.NextAction = 22
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = Parameterlist.ReceiveAddress
                    m_config.DeviceType = Parameterlist.DeviceType
                    Dim RSendData = AssembleCommandData1(Command.搜索设备, {sendcommand.CmdArgs(0), sendcommand.CmdArgs(1)})
                    sendcommand.CmdSendData = RSendData
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(RSendData)}", Color.Black))
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 15
                End If


            Case 15
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 16
                Else
                    '计时中

                End If
            Case 16
                Parameterlist.NextAction = 17
            Case 17
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black))
                SerialController.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = 18
            Case 18
                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(sendcommand)
                sendcommand.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(sendcommand.CmdSendData)}", Color.Black))
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                Parameterlist.NextAction = 19
            Case 19
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 20
                Else
                    '计时中

                End If
            Case 20
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 21
            Case 21
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black))
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 14
#End Region

#Region "设置升级波特率命令!"
            Case 22
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black))
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 23
                m_config.ResendSwitch = False
                ' On the next call sendcommand becomes the set-upgrade-baud node. Its counter is
                ' not reset here, so it starts from whatever value that node holds.
                Parameterlist.CurrentStep = Command.设置升级波特率
            Case 23
                ' These attempts all stay at BootBaudRate. The sender switches to UpgradeBaudRate
                ' only in case 41, after every attempt has run.
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then
                    Parameterlist.NextAction = 41
                    m_config.ResendSwitch = False
                    '擦除Flash
                    Parameterlist.CurrentStep = Command.删除Flash扇区
                Else
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    '修改波特率参数，将前面存入的参数取出
                    Dim RSendData = AssembleCommandData1(Command.设置升级波特率, {sendcommand.CmdArgs(0), sendcommand.CmdArgs(1)})
                    sendcommand.CmdSendData = RSendData
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置升级波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black))
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送设置升级波特率命令{ByteToString2(RSendData)}!", Color.Black))
                    sendcommand.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 24

                End If

#Region "此段随时更改"
            Case 24
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 25
                Else
                    '计时中

                End If
            Case 25
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 23
#End Region

#End Region

#Region "搜索设备"
            Case 41
                '设置完波特率之后，切换到升级波特率
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black))
                ' From here on, every send uses UpgradeBaudRate, and the search in cases 42 to 49
                ' runs at that rate.
                SerialController.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = Command.搜索设备
                ' CurrentStep was 删除Flash扇区 when this call began, so the first reset acts on the
                ' erase node. The search node named just above is reset by looking it up directly.
                sendcommand.CmdSendCountNow = 0
                GetSendNode(Command.搜索设备, Parameterlist.ProcessList).CmdSendCountNow = 0
                Parameterlist.NextAction = 42
            Case 42
                ' sendcommand is the search node again, reset in case 41. Unlike the earlier
                ' searches, this loop does not alternate rates; case 49 simply applies
                ' UpgradeBaudRate again.
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then

                    Parameterlist.NextAction = 40
                Else
                    m_config.MyAddress = Parameterlist.StartAddress
                    m_config.ReceiverAddress = Parameterlist.ReceiveAddress
                    m_config.DeviceType = Parameterlist.DeviceType
                    Dim RSendData = AssembleCommandData1(Command.搜索设备, {sendcommand.CmdArgs(0), sendcommand.CmdArgs(1)})
                    sendcommand.CmdSendData = RSendData
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(RSendData)}", Color.Black))
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 43
                End If


            Case 43
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 44
                Else
                    '计时中

                End If
            Case 44
                Parameterlist.NextAction = 48

            Case 48
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 49

            Case 49
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black))
                SerialController.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                Parameterlist.NextAction = 42

#End Region
            Case 40
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black))
                SerialController.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                Parameterlist.NextAction = 26
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = Command.删除Flash扇区
                ' sendcommand here is the search node, because CurrentStep was the search step
                ' when this call began. The erase node's counter was already reset in case 41.
                ' NextAction is set to 26 twice, to the same value.
                sendcommand.CmdSendCountNow = 0
                Parameterlist.NextAction = 26

            Case 26
                ' sendcommand is the erase node. Each attempt sends three arguments, and the log
                ' treats CmdArgs(1) as the start address and CmdArgs(2) as the length.
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then

                    Parameterlist.NextAction = 29
                    Parameterlist.CurrentStep = Command.发送升级数据
                    m_config.ResendSwitch = False
                Else
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    Dim RSendData = AssembleCommandData1(Command.删除Flash扇区, {sendcommand.CmdArgs(0), sendcommand.CmdArgs(1), sendcommand.CmdArgs(2)})
                    sendcommand.CmdSendData = RSendData


                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始擦除Flash数据。起始地址{sendcommand.CmdArgs(1)}-长度：{sendcommand.CmdArgs(2)}!", Color.Black))
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送擦除Flash数据命令。{ByteToString2(RSendData)}!", Color.Black))
                    sendcommand.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 27

                End If


            Case 27
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 28
                Else
                    '计时中

                End If
            Case 28
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 26
            Case 29
                ' CmdArgs(0) of the data node holds the file description whose Sendlist entries
                ' are the packets. CmdWriteIndex is the cursor into that list.
                Dim SendFileconig = CType(sendcommand.CmdArgs(0), SendFileconig)
                ' With an empty Sendlist, Count - 1 is -1, so any non-negative CmdWriteIndex ends
                ' the phase at once and goes on to the check.
                If sendcommand.CmdWriteIndex > SendFileconig.Sendlist.Count - 1 Then
                    '进入下一步
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"升级数据发送完毕!", Color.Black))
                    Parameterlist.NextAction = 32
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = Command.升级校验

                Else

                    ' Each packet is sent until its attempt count reaches CmdSendCount; then the
                    ' cursor moves on and the count restarts. Example: with CmdSendCount 2 and two
                    ' packets, visits send packet 0, packet 0, packet 1, packet 1, and the fifth
                    ' visit moves the index to 2, past the last entry.
                    If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then
                        sendcommand.CmdWriteIndex += 1
                        sendcommand.CmdSendCountNow = 0
                        m_config.ResendSwitch = False
                    End If

                    ' Checked again after the advance so that the final attempt on the last packet
                    ' leads to the check phase instead of reading Sendlist past its end.
                    If sendcommand.CmdWriteIndex > SendFileconig.Sendlist.Count - 1 Then
                        '进入下一步
                        AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"升级数据发送完毕!", Color.Black))
                        Parameterlist.NextAction = 32
                        m_config.ResendSwitch = False
                        Parameterlist.CurrentStep = Command.升级校验

                        Return
                    End If
                    Dim Item = SendFileconig.Sendlist(sendcommand.CmdWriteIndex)
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    ' The packet's first tuple item is passed unchanged, and its byte list is
                    ' passed as a hex string.
                    Dim RSendData = AssembleCommandData1(Command.发送升级数据, {Item.Item1, ByteArrayToHexString(Item.Item2.ToArray())})
                    sendcommand.CmdSendData = RSendData

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送升级数据包【{sendcommand.CmdWriteIndex.ToString()}】!", Color.Blue))

                    sendcommand.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 30

                End If


            Case 30
                ' Unlike the other waits, a timeout here increments the count and returns to case
                ' 29 in the same call.
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    sendcommand.CmdSendCountNow += 1
                    Parameterlist.NextAction = 29
                Else
                    '计时中

                End If
            Case 31
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 29
            Case 32
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then
                    Parameterlist.NextAction = 35
                    m_config.ResendSwitch = False
                    '进入升级，发送切换bootloader命令!
                    Parameterlist.CurrentStep = Command.切换到bootloader模式
                Else
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    '计算发送文件的Crc32值
                    Dim SendFileConfig = CType(sendcommand.CmdArgs(0), SendFileconig)
                    ' The result of CheckCommand is serialized with Newtonsoft.Json and passed as
                    ' the fourth argument, after the file's SendAddr, EndAddr and BlockLength.
                    Dim UploadCrc = CheckCommand(SendFileConfig)
                    Dim RSendData = AssembleCommandData1(Command.升级校验, {SendFileConfig.SendAddr, SendFileConfig.EndAddr, SendFileConfig.BlockLength, JsonConvert.SerializeObject(UploadCrc)})
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送升级校验命令{ByteToString2(RSendData)}!", Color.Black))
                    sendcommand.CmdSendData = RSendData
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 33


                End If


                '升级校验命令
            Case 33
                ' A timeout counts one attempt and returns to case 32, which rebuilds the frame
                ' and computes the checksum again on every retry.
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    sendcommand.CmdSendCountNow += 1
                    Parameterlist.NextAction = 32
                Else
                    '计时中

                End If
            Case 34
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 32
            Case 35
                ' sendcommand is the jump-command node here, because case 32 changed CurrentStep.
                ' Its counter was used up by cases 9 to 12, so it is reset. CmdArgs(0) is set to 2
                ' so that case 36 builds the jump frame with that argument.
                sendcommand.CmdSendCountNow = 0
                sendcommand.CmdArgs(0) = 2
                Parameterlist.NextAction = 36


            Case 36
                ' Uses the same attempt loop as cases 10 to 12, but ends in case 39 instead of
                ' starting another search.
                If sendcommand.CmdSendCountNow >= sendcommand.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = Command.搜索设备
                Else
                    SerialController.m_ReceiveQueue.Clear()
                    SerialController.m_ReceiveQueue.Add(sendcommand)
                    sendcommand.setCmdReceiveStatus(False)
                    Dim RSendData = AssembleCommandData1(Parameterlist.CurrentStep, {sendcommand.CmdArgs(0)})
                    sendcommand.CmdSendData = RSendData


                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{ByteToString2(RSendData)}", Color.Black))
                    sendcommand.CmdReceiveData.Clear()
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, sendcommand)
                    Parameterlist.NextAction = 37

                End If


            Case 37
                If sendcommand.CmdSendTime.AddMilliseconds(sendcommand.CmdSendInterval) < Now Then
                    '超时
                    Parameterlist.NextAction = 38
                Else
                    '计时中

                End If
            Case 38
                sendcommand.CmdSendCountNow += 1
                Parameterlist.NextAction = 36

            Case 39
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"结束搜索设备!", Color.Black))
                ' NextAction stays at 39, so later calls would repeat the log and the button
                ' reset. Clearing EnableFlag is the only end signal this method sets.
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False



        End Select
    End Sub

    ''' <summary>
    ''' Logs the node's CmdSendData as a TX entry in the output box at level lev, then passes the
    ''' whole node to the transmitter. Every send in NewFlashGroupUpgrade goes through this
    ''' overload.
    ''' </summary>
    Public Overloads Sub g_SerialControllerSendData(ByVal RText_OutputText As RichTextBox, ByVal SerialController As Transmitter, ByVal data As Cmdconfig, Optional lev As Integer = 1)
        AddQueue(RText_OutputText, New RuningLogConfig("TX:", Color.DarkGreen, New Font("宋体", 8), data.CmdSendData), lev)
        SerialController.SendData(data)
    End Sub

    ''' <summary>
    ''' Does the same logging for a raw byte frame and sends the bytes directly, without a command
    ''' node.
    ''' </summary>
    Public Overloads Sub g_SerialControllerSendData(ByVal RText_OutputText As RichTextBox, ByVal SerialController As Transmitter, ByVal data As Byte(), Optional lev As Integer = 1)
        AddQueue(RText_OutputText, New RuningLogConfig("TX:", Color.DarkGreen, New Font("宋体", 8), data), lev)
        SerialController.SendData(data)
    End Sub


#End Region

End Class
