' Runs a firmware upgrade over a serial link, one device at a time, as a polled state machine.
' Each call to NewUpgradeProcess runs one step, chosen by Parameterlist.NextAction, and stores the
' next step there. Parameterlist.CurrentStep picks, through GetSendNode, the command node the next
' call works on. For each device the steps search for it, optionally send a jump, set the upgrade
' baud rate, search again at that rate, erase flash, send every data packet, verify, and send a
' final jump. Every send first resets the controller's receive queue and the node's receive flag,
' and the waiting steps then poll the node's replies and its send deadline. An exhausted retry
' count goes to step 39, which restarts at step 0 for the next entry of addtypeli, and step 50
' ends the run once that list is used up.
Imports Newtonsoft.Json
Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    ''' <summary>
    ''' Runs exactly one step per call and returns. A waiting step leaves NextAction unchanged when
    ''' no reply has arrived and the deadline has not passed, so the next call polls the same step
    ''' again.
    ''' </summary>
    Public Overrides Sub NewUpgradeProcess(Parameterlist As Parameterlist)

        Dim currentNode As Cmdconfig
        ' The node is looked up once on entry, from CurrentStep. When a step changes CurrentStep,
        ' the rest of that call still uses the old node and the new node takes effect on the next
        ' call; steps 13, 35, 40 and 42 depend on this.
        currentNode = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)

        Dim SerialControlNode As SerialController = m_Transmitter

        Dim sendcommand As Byte()

        Select Case Parameterlist.NextAction
            ' Starts one device: clears the resend flags and zeroes the send count, write index
            ' and receive status of every process node, so retry budgets and packet position start
            ' fresh.
            Case 0
                m_config.ResendSwitch = False
                m_config.SingleSwitch = False
                Parameterlist.NextAction = 1

                SerialControlNode.m_SpecialReceiveFlag = -1

                For Each value In Parameterlist.ProcessList
                    value.Item2.CmdSendCountNow = 0
                    value.Item2.CmdWriteIndex = 0
                    value.Item2.CmdReceiveStatus = False
                Next

                m_config.MyAddress = Parameterlist.StartAddress

                ' addtypeliindx is advanced before the device is tried, so a failure routed
                ' through step 39 moves on to the next entry instead of retrying this one. For
                ' example, with two entries, the third visit to step 0 finds index 2 not below
                ' Count 2 and goes to step 50.
                If Parameterlist.addtypeliindx < Parameterlist.addtypeli.Count Then
                    m_config.ReceiverAddress = Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item1
                    m_config.DeviceType = Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item2
                    Parameterlist.addtypeliindx += 1
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级就绪!", Color.White), 1)
                Else
                    Parameterlist.NextAction = 50

                End If
            ' Steps 1-8 search for the device, trying first at BootBaudRate (steps 1-3) and then
            ' at AppBaudRate (steps 5-7). The attempt counter rises only in step 8, so
            ' CmdSendCount = 3 allows three boot-rate and three app-rate searches.
            Case 1 '设置发送器波特率
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 2

            Case 2
                ' The retry budget check used by every sending step: CmdSendCountNow counts failed
                ' attempts on the current node, and once it reaches CmdSendCount the device is
                ' abandoned through step 39.
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("未搜索到设备或搜索超时", Color.Red), 1)
                    Exit Select
                End If
                ' Search command 192 is built from the node's first two arguments and kept in
                ' CmdSendData, so steps 6 and 18 can resend the same bytes without rebuilding
                ' them.
                sendcommand = AssembleCommandData1(192, currentNode.CmdArgs(0), currentNode.CmdArgs(1))
                currentNode.CmdSendData = sendcommand

                ' Before every send the node is re-registered as the only entry in the
                ' controller's receive queue and its receive flag is cleared, so a flag left over
                ' from an earlier command is not read as this command's answer.
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", DataProcessing.ByteToString2(sendcommand)), Color.Black), 1)

                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)

                Parameterlist.NextAction = 3

            Case 3

                ' The deadline test used by every waiting step: the reply window ends
                ' CmdSendInterval milliseconds after CmdSendTime. For example, sent at
                ' 10:00:00.000 with an interval of 500, any poll after 10:00:00.500 counts as a
                ' timeout.
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("重发搜索命令!", Color.Black), 1)

                    Exit Select
                End If


                ' Byte 8 of each received frame is read as a status code. Status 1 goes straight
                ' to setting the upgrade baud rate (step 22, node 194), and status 2 first sends
                ' the jump command (step 9, node 193).
                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        ' Exit Select inside the loop leaves the whole Select Case, so the
                        ' fallback NextAction after the loop applies only when no frame carried a
                        ' recognised status.
                        If value.Item2(8) = 1 Then
                            Parameterlist.NextAction = 22
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 194
                            Exit Select
                        ElseIf value.Item2(8) = 2 Then
                            Parameterlist.NextAction = 9
                            Parameterlist.CurrentStep = 193
                            m_config.ResendSwitch = False
                            Exit Select
                        End If
                    Next
                    ' A reply with any other status is handled like a timeout and goes on to the
                    ' app-rate retry.
                    Parameterlist.NextAction = 5
                Else

                End If

            Case 4

                Parameterlist.NextAction = 5

            Case 5 '发送搜索命令
                ' The transmitter switches to AppBaudRate before step 6, which resends the
                ' CmdSendData built in step 2.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.AppBaudRate, 1)

                Parameterlist.NextAction = 6

            Case 6
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", DataProcessing.ByteToString2(currentNode.CmdSendData)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 7

            Case 7
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 8
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        If value.Item2(8) = 1 Then
                            Parameterlist.NextAction = 22
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 194
                            Exit Select
                        ElseIf value.Item2(8) = 2 Then
                            Parameterlist.NextAction = 9
                            Parameterlist.CurrentStep = 193
                            m_config.ResendSwitch = False
                            Exit Select
                        End If
                    Next
                    Parameterlist.NextAction = 8
                Else

                End If

            ' The search attempt is counted only here, after both baud rates were tried. Control
            ' then returns to step 1, which switches back to BootBaudRate.
            Case 8
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 1

            ' The status-2 path sends the jump at AppBaudRate. CurrentStep is already 193, so
            ' currentNode is the jump node from here to step 12.
            Case 9
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = 10
            Case 10

                ' Out of jump attempts, the device is abandoned through step 39.
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 192
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("跳转失败或跳转超时！！", Color.Red), 1)
                    Exit Select
                End If


                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                ' The command code comes from CurrentStep (193 on this path) with argument "1",
                ' while step 36 sends the same code with "2". CmdReceiveData is cleared so the
                ' search reply is not read again as the jump acknowledgement.
                sendcommand = AssembleCommandData1(Parameterlist.CurrentStep, CStr(1))
                currentNode.CmdSendData = sendcommand
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", DataProcessing.ByteToString2(sendcommand)), Color.Black), 1)
                currentNode.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 11
            Case 11

                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 12
                    Exit Select
                End If
                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        ' Status 0 acknowledges the jump, and CurrentStep 192 makes step 13 work
                        ' on the search node again.
                        If value.Item2(8) = 0 Then
                            Parameterlist.NextAction = 13
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            Exit Select
                        End If
                    Next
                    Parameterlist.NextAction = 12
                Else

                End If
            ' Counts a failed jump attempt and resends through step 10.
            Case 12

                Parameterlist.NextAction = 10
                currentNode.CmdSendCountNow += 1
            Case 13

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.BootBaudRate, 1)

                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = 192
                ' currentNode is now the search node (192), whose counter was partly spent in
                ' steps 2-8, so it is zeroed to give the search after the jump a full budget.
                currentNode.CmdSendCountNow = 0
                Parameterlist.NextAction = 14
            ' Steps 14-21 repeat the search after the jump, alternating BootBaudRate and
            ' AppBaudRate as steps 1-8 do. Only status 1 is accepted here; status 2 takes no
            ' branch, so the jump is not sent a second time.
            Case 14

                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索失败或超时！！", Color.Red), 1)
                    Exit Select
                End If

                sendcommand = AssembleCommandData1(192, currentNode.CmdArgs(0), currentNode.CmdArgs(1))
                currentNode.CmdSendData = sendcommand

                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", DataProcessing.ByteToString2(sendcommand)), Color.Black), 1)

                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)

                Parameterlist.NextAction = 15

            Case 15

                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 17
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        If value.Item2(8) = 1 Then
                            Parameterlist.NextAction = 22
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 194
                            Exit Select
                        ElseIf value.Item2(8) = 2 Then

                        End If
                    Next
                    ' Any reply without status 1 ends this attempt early; step 16 only forwards to
                    ' 17.
                    Parameterlist.NextAction = 16
                Else

                End If

            Case 16

                Parameterlist.NextAction = 17

            Case 17 '发送搜索命令
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.AppBaudRate, 1)

                Parameterlist.NextAction = 18

            Case 18
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", DataProcessing.ByteToString2(currentNode.CmdSendData)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 19

            Case 19
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 20
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        If value.Item2(8) = 1 Then
                            Parameterlist.NextAction = 22
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 194
                            Exit Select
                        ElseIf value.Item2(8) = 2 Then

                        End If
                    Next
                    Parameterlist.NextAction = 20
                Else

                End If

            ' The counter rises once per boot/app pair; step 21 then returns to BootBaudRate and
            ' re-enters step 14.
            Case 20
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 21
            Case 21
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 14

            Case 22
                ' This step can be reached from an app-rate search in steps 7 or 19, so the
                ' transmitter is set back to BootBaudRate before the set-baud command. The node is
                ' 194 because the step that routed here set CurrentStep.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 23
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = 194
            Case 23 '发送波特率
                ' Failing to set the upgrade rate abandons the device; the CurrentStep of 197 set
                ' here is replaced by 192 in step 39.
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 197
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置升级波特率为{0}失败或超时!", Parameterlist.UpgradeBaudRate), Color.Red), 1)
                    Exit Select
                End If
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)
                ' Command 194 carries the node's first two arguments, and the log reports
                ' UpgradeBaudRate as the rate being requested. CmdReceiveData is cleared so
                ' earlier search replies cannot pass the status check in step 24.
                sendcommand = AssembleCommandData1(194, currentNode.CmdArgs(0), currentNode.CmdArgs(1))
                currentNode.CmdSendData = sendcommand
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置升级波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送设置升级波特率命令{0}!", DataProcessing.ByteToString2(sendcommand)), Color.Black), 1)
                currentNode.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 24

            Case 24
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 25
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        ' Status 0 confirms the new rate, and step 41 then moves the transmitter
                        ' to UpgradeBaudRate to match.
                        If value.Item2(8) = 0 Then
                            Parameterlist.NextAction = 41
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 197
                            Exit Select
                        End If
                    Next
                    Parameterlist.NextAction = 25
                Else

                End If
            ' Counts a failed set-baud attempt and resends through step 23.
            Case 25
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 23

            Case 41
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                ' From here on the transmitter stays at UpgradeBaudRate until step 1 of the next
                ' device switches it back to BootBaudRate.
                SerialControlNode.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = 192

                ' On entry CurrentStep is 197, set by step 24, so the search node 192 used by steps
                ' 42-49 is looked up here and its counter cleared, giving that search its full
                ' CmdSendCount.
                GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList).CmdSendCountNow = 0
                Parameterlist.NextAction = 42

            ' Steps 42-49 check that the device answers at UpgradeBaudRate, using a search on node
            ' 192. Unlike the earlier searches, retries stay at this one rate (step 49 sets the
            ' same rate again), and only status 1 moves on.
            Case 42
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索设备失败或超时！！", Color.Black), 1)
                    Exit Select
                End If
                sendcommand = AssembleCommandData1(192, currentNode.CmdArgs(0), currentNode.CmdArgs(1))
                currentNode.CmdSendData = sendcommand

                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送搜索命令!:{0}", DataProcessing.ByteToString2(sendcommand)), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 43

            Case 43
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 44
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        ' Status 1 leads to step 40 with CurrentStep 197, so step 40's currentNode
                        ' is the erase node.
                        If value.Item2(8) = 1 Then
                            Parameterlist.NextAction = 40
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 197
                            Exit Select


                        End If
                    Next
                    Parameterlist.NextAction = 44
                Else

                End If

            Case 44
                Parameterlist.NextAction = 48
            Case 48
                ' Counts a failed search at the upgrade rate before step 49 retries.
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 49

            Case 49
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)

                Parameterlist.NextAction = 42
            Case 40

                ' currentNode is the erase node (197), because step 43 set CurrentStep before this
                ' call. The zeroed counter is therefore the erase retry budget.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.UpgradeBaudRate), Color.Black), 1)
                SerialControlNode.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                Parameterlist.NextAction = 26
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = 197
                currentNode.CmdSendCountNow = 0
                Parameterlist.NextAction = 26
            Case 26 '发送擦除命令

                ' Out of erase attempts; the log reports CmdArgs(1) and CmdArgs(2) as the start
                ' address and length that failed.
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 195
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始擦除Flash数据。起始地址{0}-长度：{1}失败或超时!", currentNode.CmdArgs(1), currentNode.CmdArgs(2)), Color.Black), 1)
                    Exit Select
                End If
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                ' Erase command 197 carries three node arguments, logged as start address
                ' (CmdArgs(1)) and length (CmdArgs(2)).
                sendcommand = AssembleCommandData1(197, currentNode.CmdArgs(0), currentNode.CmdArgs(1), currentNode.CmdArgs(2))
                currentNode.CmdSendData = sendcommand
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始擦除Flash数据。起始地址{0}-长度：{1}!", currentNode.CmdArgs(1), currentNode.CmdArgs(2)), Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("开始发送擦除Flash数据命令。{0}!", DataProcessing.ByteToString2(sendcommand)), Color.Black), 1)
                currentNode.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 27

            Case 27 '接收应答

                ' Writes the reply deadline and the current time to the console on every poll of
                ' this step.
                Console.WriteLine(String.Format("{0} <{1}", currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval), Now))

                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 28
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        ' Status 0 acknowledges the erase. CurrentStep 195 makes step 29 use the
                        ' data node, whose CmdWriteIndex was zeroed in step 0, so packets start
                        ' from the first.
                        If value.Item2(8) = 0 Then
                            Parameterlist.NextAction = 29
                            Parameterlist.CurrentStep = 195
                            m_config.ResendSwitch = False
                            Exit Select
                        End If
                    Next
                    Parameterlist.NextAction = 28
                Else
                End If
            Case 28
                ' Counts a failed erase attempt and resends through step 26.
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 26

            Case 29 '发送升级数据
                ' CmdArgs(0) of the data node holds the prepared file. Its Sendlist is the ordered
                ' packet list, and CmdWriteIndex is the position of the next packet to send.
                Dim sendfile = CType(currentNode.CmdArgs(0), SendFileconig)
                ' With Sendlist.Count = 3, indices 0, 1 and 2 are sent, and the acknowledgement of
                ' index 2 raises CmdWriteIndex to 3. That exceeds Count - 1 = 2 and moves on to
                ' verification on node 201. An empty list goes straight to verification.
                If currentNode.CmdWriteIndex > sendfile.Sendlist.Count - 1 Then
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)
                    Parameterlist.NextAction = 32
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 201
                    Exit Select
                End If
                ' The retry budget applies to each packet, because every acknowledged packet
                ' zeroes CmdSendCountNow. When one packet runs out, the device is abandoned, and
                ' CmdWriteIndex is raised first, so the logged number is the failed packet's
                ' zero-based index plus one.
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    currentNode.CmdWriteIndex += 1
                    currentNode.CmdSendCountNow = 0
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送升级数据包失败【{0}】失败或超时!", currentNode.CmdWriteIndex.ToString), Color.Red), 1)
                    Exit Select
                End If

                Dim sednode = sendfile.Sendlist(currentNode.CmdWriteIndex)
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                If currentNode.CmdWriteIndex = 250 Then
                    Console.WriteLine("250")
                End If
                ' Each Sendlist entry gives Item1 as the first command argument, and its Item2
                ' bytes are turned into a hex string by ByteArrayToHexString for command 195.
                sendcommand = AssembleCommandData1(195, sednode.Item1, DataProcessing.ByteArrayToHexString(sednode.Item2.ToArray))
                currentNode.CmdSendData = sendcommand
                ' Progress shows the zero-based index of the packet being sent over the packet
                ' count, for example "0/120" for the first of 120 packets, so it never reads
                ' Count/Count; completion is shown by step 37.
                SetUpgradeProgressProgressbar(Parameterlist.DataGrid, m_config.ReceiverAddress, m_config.DeviceType, String.Format("{0}/{1}", currentNode.CmdWriteIndex, sendfile.Sendlist.Count), Color.White, Parameterlist.RText_OutputText)
                currentNode.CmdReceiveData.Clear()
                ' This send passes 0 as its last argument, where every other send in this method
                ' passes 1.
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 0)
                Parameterlist.NextAction = 30

            Case 30

                ' A timeout counts as a failed attempt and resends the same packet, since
                ' CmdWriteIndex is unchanged.
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    currentNode.CmdSendCountNow += 1 '失败超时加1
                    Parameterlist.NextAction = 29
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        ' Status 0 acknowledges the packet, so the next packet is sent with a
                        ' fresh retry budget.
                        If value.Item2(8) = 0 Then
                            Parameterlist.NextAction = 29
                            currentNode.CmdWriteIndex += 1
                            currentNode.CmdSendCountNow = 0
                            m_config.ResendSwitch = False
                            Exit Select
                        End If
                    Next
                    ' A reply without status 0 also counts as a failed attempt, and the same
                    ' packet is resent on the next call without waiting for the deadline.
                    currentNode.CmdSendCountNow += 1
                    Parameterlist.NextAction = 29
                Else

                End If

            Case 31
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 29

            Case 32 '发送校验命令
                ' Out of verify attempts; the CurrentStep of 193 set here is replaced by 192 in
                ' step 39.
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 193
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("校验失败!", Color.Black), 1)
                    Exit Select

                End If
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)
                Dim sendfile = CType(currentNode.CmdArgs(0), SendFileconig)
                ' CheckCommand derives a list from the same file. The list is serialised to JSON
                ' and sent as command 201, together with the file's SendAddr, EndAddr and
                ' BlockLength.
                Dim list = CheckCommand(sendfile)
                sendcommand = AssembleCommandData1(201, sendfile.SendAddr, sendfile.EndAddr, sendfile.BlockLength, JsonConvert.SerializeObject(list))
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送升级校验命令!", Color.Black), 1)
                currentNode.CmdSendData = sendcommand
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 33

            Case 33
                ' As in the data steps, both a timeout and a reply without status 0 use up one
                ' verify attempt and resend through step 32.
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    currentNode.CmdSendCountNow += 1
                    Parameterlist.NextAction = 32
                    Exit Select
                End If

                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        ' Verification passed; CurrentStep 193 makes step 35 and the final jump
                        ' steps use the jump node.
                        If value.Item2(8) = 0 Then
                            Parameterlist.NextAction = 35
                            m_config.ResendSwitch = False
                            Parameterlist.CurrentStep = 193
                            Exit Select
                        End If
                    Next
                    currentNode.CmdSendCountNow += 1
                    Parameterlist.NextAction = 32
                Else

                End If
            Case 34
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 32

            Case 35
                ' currentNode is the jump node (193), which the earlier jump path may already have
                ' counted against, so its counter is zeroed before the final jump; CmdArgs(0) is
                ' set to 2.
                currentNode.CmdSendCountNow = 0
                currentNode.CmdArgs(0) = 2
                Parameterlist.NextAction = 36

            Case 36
                ' Steps 36-38 send command 193 with argument "2" at UpgradeBaudRate and retry
                ' until status 0 arrives or the budget runs out.
                If currentNode.CmdSendCountNow >= currentNode.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 192
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送跳转命令失败或超时！！", Color.Black), 1)
                    Exit Select
                End If
                SerialControlNode.m_ReceiveQueue.Clear()
                SerialControlNode.m_ReceiveQueue.Add(currentNode)
                currentNode.setCmdReceiveStatus(False)

                sendcommand = AssembleCommandData1(Parameterlist.CurrentStep, CStr(2))
                currentNode.CmdSendData = sendcommand
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("发送跳转命令!{0}", DataProcessing.ByteToString2(sendcommand)), Color.Black), 1)
                currentNode.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialControlNode, currentNode, 1)
                Parameterlist.NextAction = 37

            Case 37
                If currentNode.CmdSendTime.AddMilliseconds(currentNode.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 38
                    Exit Select
                End If
                If currentNode.CmdReceiveStatus Then
                    For Each value In currentNode.CmdReceiveData
                        If value.Item2(8) = 0 Then
                            ' Status 0 marks this device as done in the grid, and NextAction 0
                            ' with CurrentStep 192 starts the next device.
                            SetUpgradeProgressProgressbar(Parameterlist.DataGrid, m_config.ReceiverAddress, m_config.DeviceType, "升级完成", Color.Green, Nothing)
                            Parameterlist.NextAction = 0
                            Parameterlist.CurrentStep = 192
                            Exit Select
                        End If
                    Next
                    Parameterlist.NextAction = 38
                Else

                End If
            Case 38
                ' Counts a failed final-jump attempt and resends through step 36.
                currentNode.CmdSendCountNow += 1
                Parameterlist.NextAction = 36

            Case 39
                ' The common failure exit: the current device is left unfinished, and step 0 takes
                ' the next entry of addtypeli, because the index was advanced when this device
                ' started.
                Parameterlist.NextAction = 0
                Parameterlist.CurrentStep = 192

            Case 50
                ' Reached from step 0 once every entry of addtypeli has been taken. It calls
                ' ResetButton on Parameterlist.btn and clears EnableFlag, and NextAction stays 50,
                ' so a further call repeats this step.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束升级设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

        End Select
    End Sub
End Class
