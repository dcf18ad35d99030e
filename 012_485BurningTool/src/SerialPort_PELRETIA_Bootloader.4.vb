' Drives the serial firmware upgrade of each listed device one state per call: NewUpgradeProcess
' reads Parameterlist.NextAction, runs that one case, sets the next state and returns, so the wait
' states only move on when the method is called again. Each device goes through a search, an
' optional jump command, setting the upgrade baud rate, a search at that rate, flash erase, packet
' writes, a check command and a final jump. Parameterlist.CurrentStep selects the ProcessList node
' whose retry counter, send time, replies and arguments these states share with the
' SerialController through its receive queue. Every exhausted retry leads to state &H27, which
' moves on to the next device, and when none remain state &H32 ends the run.
Imports System.IO.Ports
Imports System.Reflection.Emit
Imports System.Windows.Forms.ListView

Imports Newtonsoft.Json
Imports _485_BurningTool.DataProcessing

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    ''' <summary>
    ''' Each case either builds and sends one frame and moves to a wait state, or tests what arrived
    ''' and picks success, retry or give-up; retries loop back through a small counting state.
    ''' </summary>
    Public Overrides Sub NewUpgradeProcess(Parameterlist As Parameterlist)
        ' The node is looked up once on entry, so when a case assigns Parameterlist.CurrentStep,
        ' the local CurrentStep still refers to the old node until the next call.
        Dim CurrentStep = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)

        ' CType throws InvalidCastException here if the transmitter is not a SerialController,
        ' before any state runs.
        Dim current = CType(m_Transmitter, SerialController)


        Select Case Parameterlist.NextAction
            ' State 0 starts each device: it clears the resend and single switches and resets
            ' every ProcessList node's retry count, write index and receive status, so no counter
            ' carries over from the previous device.
            Case 0 '开始搜索
                m_config.ResendSwitch = False
                m_config.SingleSwitch = False
                ' This is set before the device check so that the run continues with state 1 when
                ' a device remains; the Else branch overrides it.
                Parameterlist.NextAction = 1
                current.m_SpecialReceiveFlag = -1
                For Each item In Parameterlist.ProcessList
                    item.Item2.CmdSendCountNow = 0
                    item.Item2.CmdWriteIndex = 0
                    item.Item2.CmdReceiveStatus = False
                Next
                m_config.MyAddress = CByte(Parameterlist.StartAddress)
                ' addtypeliindx walks addtypeli, one (address, type) pair per pass through state
                ' 0. Because it only ever increases, a device that failed through &H27 is not
                ' retried. An empty list goes straight to &H32.
                If Parameterlist.addtypeliindx < Parameterlist.addtypeli.Count Then
                    m_config.ReceiverAddress = CByte(Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item1)
                    m_config.DeviceType = CByte(Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item2)
                    ' Called with the new type and address before any frame for this device is
                    ' built.
                    Parameterlist.ApplyDeviceFile(m_config.DeviceType, m_config.ReceiverAddress)
                    Parameterlist.addtypeliindx += 1
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级就绪!", Color.White), 1)
                Else
                    Parameterlist.NextAction = &H32I
                End If
            Case 1
                ' States 1 to 8 search at two rates: one frame at BootBaudRate and, if no reply is
                ' accepted, the same frame again at AppBaudRate. One such round costs one retry.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                Call current.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 2
            Case 2
                ' Retries are counted per node. With CmdSendCount 3, state 8 raises
                ' CmdSendCountNow to 3 after the third round, and the next entry here gives up.
                ' The step set here is replaced by &HC0 in state &H27.
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = &H27I
                    Parameterlist.CurrentStep = &HC1I
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("未搜索到设备或搜索超时", Color.Red), 1)
                    Exit Sub
                End If
                ' The search frame takes the node's first two arguments. It is stored in
                ' CmdSendData so that state 6 can resend it unchanged at the other baud rate.
                Dim data = AssembleCommandData1(&HC0I, New String() {CStr(CurrentStep.CmdArgs(0)), CStr(CurrentStep.CmdArgs(1))})
                CurrentStep.CmdSendData = data '构造搜索命令

                ' 192 equals &HC0, the search step value. It is set on the transmitter during each
                ' search and put back to -1 in states 0, 9, &H16 and &H28.
                current.m_SpecialReceiveFlag = 192
                ' The receive queue is emptied and given only this node, and the node's receive
                ' status is cleared before sending, so the wait state tests a status set after
                ' this send.
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", ByteToString2(data)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)

                Parameterlist.NextAction = 3
            Case 3
                ' The deadline is CmdSendTime plus CmdReceiveTimeout. Both timeout tests run
                ' before the reply test, so a reply that lands after the deadline is not examined
                ' and the search moves on to AppBaudRate.
                If CurrentStep.CmdSendTime.AddMilliseconds(CurrentStep.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("重发搜索命令!", Color.Black), 1)
                    Exit Sub
                ElseIf current.IsSearchReceiveSilentTimeout(CurrentStep) Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("重发搜索命令!", Color.Black), 1)
                    Exit Sub
                End If
                If CurrentStep.CmdReceiveStatus = True Then
                    '接收完成解析数据
                    For Each item In CurrentStep.CmdReceiveData
                        ' Byte 8 of each reply picks the route. A 1 goes straight to state &H16
                        ' with step &HC2, skipping the jump; a 2 goes to the jump sequence at
                        ' state 9 with step &HC1. The first matching reply wins, and any other
                        ' value falls through to the retry at AppBaudRate.
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = &H16I
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = &HC2I
                            Exit Sub
                        Else
                            If item.Item2(8) = &H2 Then
                                Parameterlist.NextAction = &H9I
                                Parameterlist.CurrentStep = &HC1I
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        End If
                    Next

                    Parameterlist.NextAction = 5
                    Exit Sub
                End If

            Case 4
                Parameterlist.NextAction = 5
            Case 5
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                Call current.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = 6
            Case 6
                current.m_SpecialReceiveFlag = 192
                current.m_ReceiveQueue.Clear()
                ' Resends the frame built in state 2 without rebuilding it; only the baud rate
                ' differs.
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", ByteToString2(CurrentStep.CmdSendData)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)

                Parameterlist.NextAction = 7
            Case 7

                ' These are the same tests as in state 3, but any miss here ends the round at
                ' state 8 instead of switching the rate again.
                If CurrentStep.CmdSendTime.AddMilliseconds(CurrentStep.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = &H8I
                    Exit Sub
                ElseIf current.IsSearchReceiveSilentTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &H8I
                    Exit Sub
                End If
                If CurrentStep.CmdReceiveStatus = True Then
                    '接收完成解析数据
                    For Each item In CurrentStep.CmdReceiveData
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = &H16I
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = &HC2I
                            Exit Sub
                        Else
                            If item.Item2(8) = &H2 Then
                                Parameterlist.NextAction = &H9I
                                Parameterlist.CurrentStep = &HC1I
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        End If

                    Next
                    Parameterlist.NextAction = &H8I
                    Exit Sub
                End If
            Case 8
                ' Counting here, after both rates have been tried, makes one retry cover two
                ' frames; state 1 then switches back to BootBaudRate.
                CurrentStep.CmdSendCountNow += 1

                Parameterlist.NextAction = 1
            Case 9 '有设备可跳转到升级模式
                ' Search reception is turned off, and the jump command goes out at AppBaudRate.
                current.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                Call current.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = &HAI
            Case &HA
                ' The jump uses the &HC1 node's own counter. On give-up the step is set to &HC0,
                ' which state &H27 would also do.
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = &H27I
                    Parameterlist.CurrentStep = &HC0I
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("跳转失败或跳转超时！！", Color.Red), 1)
                    Exit Sub
                End If
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)

                ' The command value comes from Parameterlist.CurrentStep, which state 3 or 7 set
                ' to &HC1, with the single argument 1. State &H24 later sends the same step number
                ' with argument 2.
                Dim data = AssembleCommandData1(Parameterlist.CurrentStep, New String() {CStr(1)})
                CurrentStep.CmdSendData = data
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", ByteToString2(data)), Color.Black), 1)
                ' Earlier replies are cleared so that state &HB does not read replies from a
                ' previous attempt.
                CurrentStep.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)
                Parameterlist.NextAction = &HBI
            Case &HB '等待跳转回复
                ' IsWorkflowReceiveTimeout takes the place of the explicit deadline used by the
                ' search states. Acceptance needs a reply whose byte 8 is 0; any other reply
                ' counts as a failed attempt through &HC.
                If IsWorkflowReceiveTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &HCI
                    Exit Sub
                ElseIf CurrentStep.CmdReceiveStatus = True Then '接收完成，进行校验

                    If CurrentStep.CmdReceiveData.Count > 0 Then
                        For Each item In CurrentStep.CmdReceiveData
                            If item.Item2(8) = 0 Then
                                Parameterlist.NextAction = &HDI
                                Parameterlist.CurrentStep = &HC0I
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        Next
                    End If
                    Parameterlist.NextAction = &HCI
                End If
            Case &HC
                Parameterlist.NextAction = &HAI
                CurrentStep.CmdSendCountNow += 1
            Case &HD '进入升级模式之前
                ' After a successful jump the device is searched for again, starting at
                ' BootBaudRate. The counter cleared is that of the node looked up on entry, which
                ' is the &HC0 node because state &HB already selected it.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                Call current.SetBaudRate(Parameterlist.BootBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = &HC0I
                CurrentStep.CmdSendCountNow = 0
                Parameterlist.NextAction = &HEI '搜索设置升级波特率
            Case &HE
                ' 39 is the decimal form of &H27, the give-up state.
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索失败或超时！！", Color.Red), 1)
                    Exit Sub
                End If
                Dim data = AssembleCommandData1(&HC0I, New String() {CStr(CurrentStep.CmdArgs(0)), CStr(CurrentStep.CmdArgs(1))})
                CurrentStep.CmdSendData = data '构造搜索命令
                current.m_SpecialReceiveFlag = 192
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", ByteToString2(data)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)

                Parameterlist.NextAction = &HFI
            Case &HF '等待搜索回复
                If CurrentStep.CmdSendTime.AddMilliseconds(CurrentStep.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = &H11I
                    Exit Sub
                ElseIf current.IsSearchReceiveSilentTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &H11I
                    Exit Sub
                End If
                If CurrentStep.CmdReceiveStatus = True Then
                    '接收完成解析数据
                    For Each item In CurrentStep.CmdReceiveData
                        ' After the jump only status 1 is accepted. A status 2 no longer leads
                        ' back to the jump; it falls to &H10 and the retry at AppBaudRate.
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = &H16I
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = &HC2I
                            Exit Sub
                        End If
                    Next
                    Parameterlist.NextAction = &H10I
                    Exit Sub
                End If
            Case &H10
                Parameterlist.NextAction = &H11I
            Case &H11
                ' States &H11 to &H15 mirror states 5 to 8: resend the &HE frame at AppBaudRate,
                ' wait, count one retry, then return to BootBaudRate.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                Call current.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = &H12I
            Case &H12
                current.m_SpecialReceiveFlag = 192
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", ByteToString2(CurrentStep.CmdSendData)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)

                Parameterlist.NextAction = &H13I
            Case &H13
                If CurrentStep.CmdSendTime.AddMilliseconds(CurrentStep.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = &H14I
                    Exit Sub
                ElseIf current.IsSearchReceiveSilentTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &H14I
                    Exit Sub
                End If
                If CurrentStep.CmdReceiveStatus = True Then
                    '接收完成解析数据
                    For Each item In CurrentStep.CmdReceiveData
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = &H16I
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = &HC2I
                            Exit Sub
                        End If
                    Next
                    Parameterlist.NextAction = &H14I
                    Exit Sub
                End If

            Case &H14
                CurrentStep.CmdSendCountNow += 1

                Parameterlist.NextAction = &H15I
            Case &H15
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                Call current.SetBaudRate(Parameterlist.BootBaudRate, 1)
                ' 14 is &HE, so the loop re-enters the retry check with the raised count.
                Parameterlist.NextAction = 14
            Case &H16
                ' Reached from every search that got status 1. The flag is cleared and
                ' BootBaudRate is set so that the &HC2 command goes out at that rate.
                current.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                Call current.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = &H17I
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = &HC2I
            Case &H17 '设置升级波特率

                ' On give-up the step is set to &HC5, but state &H27 then resets it to &HC0.
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = &HC5I
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置升级波特率为{0}失败或超时!", Parameterlist.UpgradeBaudRate), Color.Red), 1)
                    Exit Sub
                End If
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)
                ' The &HC2 frame carries only the node's first two arguments. The log text shows
                ' UpgradeBaudRate, but that value does not enter the frame.
                Dim data = AssembleCommandData1(&HC2I, New String() {CStr(CurrentStep.CmdArgs(0)), CStr(CurrentStep.CmdArgs(1))})
                CurrentStep.CmdSendData = data
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置升级波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送设置升级波特率命令{0}!", ByteToString2(data)), Color.Black), 1)
                CurrentStep.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)

                Parameterlist.NextAction = &H18I
            Case &H18 '等待回复
                If IsWorkflowReceiveTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &H19I
                    Exit Sub
                ElseIf CurrentStep.CmdReceiveStatus = True Then '接收完成，进行校验

                    For Each item In CurrentStep.CmdReceiveData
                        ' Byte 8 equal to 0 accepts the command and moves to &H29 with the erase
                        ' step &HC5 queued. For Each over an empty reply list simply falls through
                        ' to &H19.
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = &H29I
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = &HC5I
                            Exit Sub
                        End If
                    Next
                    Parameterlist.NextAction = &H19I
                End If
            Case &H19

                CurrentStep.CmdSendCountNow += 1
                Parameterlist.NextAction = &H17I
            Case &H29
                ' Switches the transmitter to UpgradeBaudRate and searches once more at that rate
                ' before erasing. CurrentStep is still the node entered with, so the &HC0 node is
                ' looked up to clear its counter.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                current.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = &HC0I
                GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList).CmdSendCountNow = 0
                Parameterlist.NextAction = &H2AI
            Case &H2A
                ' Unlike the earlier give-up branches, this one leaves the step unchanged; state
                ' &H27 sets it to &HC0.
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = &H27I
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索设备失败或超时！！", Color.Black), 1)
                    Exit Sub
                End If
                Dim data = AssembleCommandData1(&HC0I, New String() {CStr(CurrentStep.CmdArgs(0)), CStr(CurrentStep.CmdArgs(1))})
                CurrentStep.CmdSendData = data '构造搜索命令
                current.m_SpecialReceiveFlag = 192
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", ByteToString2(data)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)
                Parameterlist.NextAction = &H2BI
            Case &H2B
                ' Only status 1 is accepted. A hit moves to &H28 with step &HC5.
                If CurrentStep.CmdSendTime.AddMilliseconds(CurrentStep.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = &H2CI
                    Exit Sub
                ElseIf current.IsSearchReceiveSilentTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &H2CI
                    Exit Sub
                End If
                If CurrentStep.CmdReceiveStatus = True Then

                    '接收完成解析数据
                    For Each item In CurrentStep.CmdReceiveData
                        If item.Item2(8) = 1 Then
                            Parameterlist.NextAction = &H28I
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = &HC5I
                            Exit Sub
                        End If
                    Next
                    Parameterlist.NextAction = &H2CI
                    Exit Sub
                End If
            Case &H2C
                ' States &H2C, &H30 and &H31 count one retry and reapply UpgradeBaudRate before
                ' resending, so every attempt of this search runs at that one rate.
                Parameterlist.NextAction = &H30I
            Case &H30
                CurrentStep.CmdSendCountNow += 1
                Parameterlist.NextAction = &H31I
            Case &H31
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                current.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                Parameterlist.NextAction = &H2AI
            Case &H28 '有设备可以进入升级模式
                ' Leaves search mode at UpgradeBaudRate, selects the erase step and clears the
                ' counter of the node entered with. That node is already &HC5 from state &H2B, so
                ' the erase starts with its full retry budget.
                current.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                current.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                Parameterlist.NextAction = &H1AI
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = &HC5I
                CurrentStep.CmdSendCountNow = 0
                Parameterlist.NextAction = &H1AI
            Case &H1A '擦除
                ' CmdArgs(1) and CmdArgs(2) are logged as start address and length, and all three
                ' arguments go into the frame. Give-up selects step &HC3, which &H27 then resets.
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = &H27I
                    Parameterlist.CurrentStep = &HC3I
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始擦除Flash数据。起始地址{CurrentStep.CmdArgs(1)}-长度：{CurrentStep.CmdArgs(2)}失败或超时!", Color.Black), 1)
                    Exit Sub
                End If
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)
                Dim data = AssembleCommandData1(&HC5I, New String() {CStr(CurrentStep.CmdArgs(0)), CStr(CurrentStep.CmdArgs(1)), CStr(CurrentStep.CmdArgs(2))})
                CurrentStep.CmdSendData = data
                Dim ip As String = String.Format("开始擦除Flash数据。起始地址{0}-长度：{1}!", CurrentStep.CmdArgs(1), CurrentStep.CmdArgs(2))
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(ip, Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始发送擦除Flash数据命令。{0}!", ByteToString2(data)), Color.Black), 1)
                CurrentStep.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)

                Parameterlist.NextAction = &H1BI
            Case &H1B
                ' Writes the deadline from GetWorkflowReceiveTimeoutMs next to the current time to
                ' the console on every call in this wait state.
                Console.WriteLine($"{CurrentStep.CmdSendTime.AddMilliseconds(GetWorkflowReceiveTimeoutMs(CurrentStep))} <{Now}")
                If IsWorkflowReceiveTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &H1CI
                    Exit Sub
                ElseIf CurrentStep.CmdReceiveStatus = True Then
                    If CurrentStep.CmdReceiveData.Count > 0 Then
                        For Each item In CurrentStep.CmdReceiveData
                            ' A reply with byte 8 equal to 0 ends the erase and starts writing
                            ' with step &HC3, whose CmdWriteIndex was set to 0 in state 0.
                            If item.Item2(8) = 0 Then
                                Parameterlist.NextAction = &H1DI
                                Parameterlist.CurrentStep = &HC3I
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        Next
                    End If
                    Parameterlist.NextAction = &H1CI
                End If
            Case &H1C
                CurrentStep.CmdSendCountNow += 1
                Parameterlist.NextAction = &H1AI
            Case &H1D '写数据
                ' CmdArgs(0) of the write node holds the SendFileconig. Its Sendlist gives one
                ' (Item1, byte list) packet per index, and CmdWriteIndex points at the next packet
                ' to send.
                Dim sdd = CType(CurrentStep.CmdArgs(0), SendFileconig)
                ' The write index is tested before the retry count, so once the last packet is
                ' acknowledged the run moves to the check step &HC9. With an empty Sendlist no
                ' packet is sent at all.
                If CurrentStep.CmdWriteIndex > sdd.Sendlist.Count - 1 Then
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("升级数据发送完毕!"), Color.Black), 1)
                    Parameterlist.NextAction = &H20I
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = &HC9I
                ElseIf CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = &H27I
                    CurrentStep.CmdWriteIndex += 1
                    CurrentStep.CmdSendCountNow = 0
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送升级数据包失败【{0}】失败或超时!", (CurrentStep.CmdWriteIndex - 1).ToString), Color.Red), 1)
                Else
                    Dim item = sdd.Sendlist(CurrentStep.CmdWriteIndex)
                    current.m_ReceiveQueue.Clear()
                    current.m_ReceiveQueue.Add(CurrentStep)
                    CurrentStep.setCmdReceiveStatus(False)
                    ' The console line at index 250 does not change the flow.
                    If CurrentStep.CmdWriteIndex = 250 Then
                        Console.WriteLine("250")
                    End If
                    ' Each data frame carries the packet's Item1 as text and its bytes as a hex
                    ' string.
                    Dim data = AssembleCommandData1(&HC3I, New String() {CStr(item.Item1), ByteArrayToHexString(item.Item2.ToArray)})
                    CurrentStep.CmdSendData = data
                    ' Progress shows the index being sent over the packet count, so the first
                    ' packet shows 0/N and this line never shows N/N; state &H25 later writes the
                    ' completion text.
                    SetUpgradeProgressProgressbar(Parameterlist.DataGrid, CStr(m_config.ReceiverAddress), CStr(m_config.DeviceType), String.Format("{0}/{1}", CStr(CurrentStep.CmdWriteIndex), CStr(sdd.Sendlist.Count)), Color.White, Parameterlist.RText_OutputText)
                    CurrentStep.CmdReceiveData.Clear()
                    ' The final argument is 0 only here; every other send in this method passes 1.
                    g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 0) '发送
                    Parameterlist.NextAction = &H1EI
                End If
            Case &H1E '等待写数据响应
                ' A timeout, like any reply without byte 8 equal to 0, costs one retry and resends
                ' the same packet. An accepted reply advances the index and restores the full
                ' retry budget for the next packet.
                If IsWorkflowReceiveTimeout(CurrentStep) Then
                    CurrentStep.CmdSendCountNow += 1
                    Parameterlist.NextAction = &H1DI
                    Exit Sub
                ElseIf CurrentStep.CmdReceiveStatus = True Then '接收完成，进行校验
                    For Each item In CurrentStep.CmdReceiveData
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = &H1DI
                            CurrentStep.CmdWriteIndex += 1
                            CurrentStep.CmdSendCountNow = 0
                            m_config.ResendSwitch = False
                            Exit Sub
                        End If
                    Next
                    CurrentStep.CmdSendCountNow += 1
                    Parameterlist.NextAction = &H1DI
                    Exit Sub
                End If
            Case &H1F
                CurrentStep.CmdSendCountNow += 1
                Parameterlist.NextAction = &H1DI
            Case &H20 '校验

                ' On give-up, the last entry of CmdReceiveData is parsed by
                ' ParseCheckCommandResponse, and each returned string is logged with a comma and
                ' line feed after it, together with their count. With no replies the count is 0.
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = &HC1I

                    Dim ip As String = ""
                    Dim obj As List(Of String) = New List(Of String)
                    If CurrentStep.CmdReceiveData.Count > 0 Then

                        obj = ParseCheckCommandResponse(CurrentStep.CmdReceiveData(CurrentStep.CmdReceiveData.Count - 1).Item2)
                        If obj.Count > 0 Then
                            For Each item In obj
                                ip += (item + "," + vbLf)
                            Next
                        End If
                    End If
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"校验失败【{obj.Count}】{vbLf}{ip}!", Color.Red), 1)
                    Exit Sub
                End If
                ' Unlike the other send states, this one does not clear CmdReceiveData before
                ' sending.
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)

                Dim sdd = CType(CurrentStep.CmdArgs(0), SendFileconig)

                ' CheckCommand builds a list from the SendFileconig, which goes into the frame as
                ' JSON after the SendAddr, EndAddr and BlockLength values.
                Dim l = CheckCommand(sdd)
                Dim data = AssembleCommandData1(&HC9I, New String() {CStr(sdd.SendAddr), CStr(sdd.EndAddr), CStr(sdd.BlockLength), JsonConvert.SerializeObject(l)})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送升级校验命令!", Color.Black), 1)
                CurrentStep.CmdSendData = data
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)

                Parameterlist.NextAction = &H21I
            Case &H21
                If IsWorkflowReceiveTimeout(CurrentStep) Then
                    CurrentStep.CmdSendCountNow += 1
                    Parameterlist.NextAction = &H20I
                    Exit Sub
                ElseIf CurrentStep.CmdReceiveStatus = True Then '接收完成，进行校验
                    ' A reply with byte 8 equal to 0 passes the check and queues step &HC1 for the
                    ' final jump. Anything else costs one retry and rebuilds the check frame.
                    For Each item In CurrentStep.CmdReceiveData
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = &H23I
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = &HC1I
                            Exit Sub
                        End If
                    Next
                    CurrentStep.CmdSendCountNow += 1
                    Parameterlist.NextAction = &H20I
                    Exit Sub
                End If
            Case &H22
                CurrentStep.CmdSendCountNow += 1
                Parameterlist.NextAction = &H20I
            Case &H23 '升级成功，跳转APP

                ' Runs with the &HC1 node selected by state &H21: its counter is cleared and
                ' CmdArgs(0) is set to 2, although state &H24 builds its frame from the literal 2.
                CurrentStep.CmdSendCountNow = 0
                CurrentStep.CmdArgs(0) = 2
                Parameterlist.NextAction = &H24I
            Case &H24
                If CurrentStep.CmdSendCountNow >= CurrentStep.CmdSendCount Then
                    Parameterlist.NextAction = &H27I
                    Parameterlist.CurrentStep = &HC0I
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送跳转命令失败或超时！！", Color.Black), 1)
                    Exit Sub
                End If
                current.m_ReceiveQueue.Clear()
                current.m_ReceiveQueue.Add(CurrentStep)
                CurrentStep.setCmdReceiveStatus(False)

                ' This is the same step number as the jump in state &HA, but with argument 2
                ' instead of 1.
                Dim data = AssembleCommandData1(Parameterlist.CurrentStep, New String() {CStr(2)})
                CurrentStep.CmdSendData = data
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", ByteToString2(data)), Color.Black), 1)
                CurrentStep.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, current, CurrentStep, 1)
                Parameterlist.NextAction = &H25I
            Case &H25 '跳转回复
                If IsWorkflowReceiveTimeout(CurrentStep) Then
                    Parameterlist.NextAction = &H26I
                    Exit Sub
                ElseIf CurrentStep.CmdReceiveStatus = True Then
                    If CurrentStep.CmdReceiveData.Count > 0 Then

                        For Each item In CurrentStep.CmdReceiveData
                            ' On byte 8 equal to 0, the grid row for this address and type is
                            ' marked complete in green, and state 0 then picks the next device.
                            If item.Item2(8) = 0 Then

                                SetUpgradeProgressProgressbar(Parameterlist.DataGrid, CStr(m_config.ReceiverAddress), CStr(m_config.DeviceType), "升级完成", Color.Green, Nothing)
                                '升级完成
                                Parameterlist.NextAction = 0
                                Parameterlist.CurrentStep = &HC0I
                                Exit Sub
                            End If
                        Next

                    End If
                    Parameterlist.NextAction = &H26I
                End If
            Case &H26
                CurrentStep.CmdSendCountNow += 1
                Parameterlist.NextAction = &H24I

            Case &H27

                ' This is the common give-up state for every stage. The same device is not
                ' retried; the run returns to state 0 with step &HC0, which selects the next pair
                ' in addtypeli.
                Parameterlist.NextAction = 0
                Parameterlist.CurrentStep = &HC0I
            Case &H32
                ' Reached only from state 0 once addtypeli is exhausted. NextAction is left at
                ' &H32 and EnableFlag is cleared.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束升级设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

        End Select
    End Sub

End Class
