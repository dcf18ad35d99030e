' Runs a production flash upgrade as a step machine: each call of NewFlashGroupUpgrade runs only
' the case named by Parameterlist.NextAction, sets the next step and returns, so the upgrade moves
' forward only through repeated calls. The steps search for the device at the boot and app baud
' rates, send the jump command, search again, set and switch to the upgrade baud rate, erase
' flash, send every data block, send a check command, send the jump command again with argument 2,
' and finish. The command node is looked up again from CurrentStep on every call, so each phase
' selects the next node by changing CurrentStep, and that node's CmdSendCountNow and CmdSendCount
' limit its attempts. Every frame goes out through g_SerialControllerSendData, which logs it and
' then hands it to the transmitter. The steps share m_config, the serial controller's receive
' queue, its special receive flag and its current baud rate.
Imports Newtonsoft.Json
Imports _485_BurningTool.DataProcessing

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

#Region "生产工序Flash分置多文件升级"

    ''' <summary>
    ''' 生产工序Flash分置多文件升级
    ''' </summary>
    ''' <param name="Parameterlist"> [in] 参数列表 </param>
    Public Overrides Sub NewFlashGroupUpgrade(ByVal Parameterlist As Parameterlist)
        ' The lookup uses CurrentStep and ProcessList at the start of every call, so when a case
        ' changes CurrentStep the following calls work on a different node, with its own counters,
        ' arguments and write index.
        Dim CmdSend As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        ' The baud-rate, receive-queue and special-flag members used below exist only on
        ' SerialController; CType throws InvalidCastException if m_Transmitter holds another type.
        Dim SerialController As SerialController = CType(m_Transmitter, SerialController)
        Dim sendCommand As Byte()

        ' Each call runs a single case. Wait cases leave NextAction unchanged until their timeout
        ' fires, and values without a matching case do nothing. No case sets NextAction back to 0,
        ' so step 0 runs once per upgrade.
        Select Case Parameterlist.NextAction
            Case 0

                m_config.ResendSwitch = False
                m_config.SingleSwitch = True

                Parameterlist.NextAction = 1
                SerialController.m_SpecialReceiveFlag = -1
            Case 1

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                ' Step 1 is entered again from step 8, so every round of the first search starts
                ' at BootBaudRate and copies the addresses again.
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)

                Parameterlist.NextAction = 2

                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = Parameterlist.ReceiveAddress
                m_config.DeviceType = Parameterlist.DeviceType
            Case 2

                ' This is the first search phase. Each round sends a search at BootBaudRate (steps
                ' 2–4) and then the same frame at AppBaudRate (steps 5–8). In this method the only
                ' way out is this counter. For example, CmdSendCount=2 gives two rounds and four
                ' frames before step 9.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    Parameterlist.NextAction = 9
                    ' The jump node is selected here, so the next call's CmdSend is that node.
                    ' Step 10 builds its frame from this CurrentStep.
                    Parameterlist.CurrentStep = ProcessCommand1.跳转BootLoader.CommandCode

                    m_config.ResendSwitch = False
                    Exit Sub
                End If

                ' The frame is stored in CmdSendData so that step 6 can resend exactly the same
                ' bytes at the second rate.
                sendCommand = AssembleCommandData1(ProcessCommand1.搜索.CommandCode, New String() {CmdSend.CmdArgs(0), CmdSend.CmdArgs(1)})

                CmdSend.CmdSendData = sendCommand
                SerialController.m_SpecialReceiveFlag = ProcessCommand1.搜索.CommandCode

                ' Only the outstanding command is kept in the receive queue. Its receive status is
                ' cleared so that a status left by an earlier send does not carry into this one.
                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(sendCommand)}", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 3

                Exit Sub
            Case 3

                ' The deadline is CmdSendTime plus CmdReceiveTimeout milliseconds, and Compare is
                ' negative once it has passed. For example, a frame sent at t with timeout 300
                ' moves on at t+301 ms. The silent-timeout test below can end the wait sooner. If
                ' neither test fires, the step stays at 3 and tests again on the next call.
                If DateTime.Compare(CmdSend.CmdSendTime.AddMilliseconds(CmdSend.CmdReceiveTimeout), Now()) < 0 Then
                    Parameterlist.NextAction = 4

                    Exit Sub
                End If
                If SerialController.IsSearchReceiveSilentTimeout(CmdSend) = True Then

                    Parameterlist.NextAction = 4

                    Exit Sub
                End If

            Case 4

                Parameterlist.NextAction = 5
            Case 5

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black), 1)
                ' Exit Sub puts the rate change and the resend in step 6 on separate calls.
                SerialController.SetBaudRate(Parameterlist.AppBaudRate, 1)

                Parameterlist.NextAction = 6
                Exit Sub
            Case 6

                SerialController.m_SpecialReceiveFlag = ProcessCommand1.搜索.CommandCode

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)
                ' The stored frame from step 2 is sent without being rebuilt.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(CmdSend.CmdSendData)}", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 7

            Case 7
                If DateTime.Compare(CmdSend.CmdSendTime.AddMilliseconds(CmdSend.CmdReceiveTimeout), Now()) < 0 Then
                    Parameterlist.NextAction = 8

                    Exit Sub
                End If

                If SerialController.IsSearchReceiveSilentTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 8

                    Exit Sub
                End If
            Case 8

                ' One round at both rates counts as one attempt. Step 1 then restores
                ' BootBaudRate.
                CmdSend.CmdSendCountNow += 1
                Parameterlist.NextAction = 1
            Case 9
                ' The flag is set back to -1 once the searches end, and the jump commands go out
                ' at AppBaudRate.
                SerialController.m_SpecialReceiveFlag = -1

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black), 1)
                SerialController.SetBaudRate(Parameterlist.AppBaudRate, 1)

                Parameterlist.NextAction = 10

            Case 10
                ' After CmdSendCount jump attempts, this selects the search node and moves to step
                ' 13.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    Parameterlist.NextAction = 13
                    Parameterlist.CurrentStep = ProcessCommand1.搜索.CommandCode

                    m_config.ResendSwitch = False

                    Exit Sub
                End If

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                ' CurrentStep still holds the jump code set in step 2, and only CmdArgs(0) goes
                ' into the frame.
                sendCommand = AssembleCommandData1(Parameterlist.CurrentStep, New String() {CmdSend.CmdArgs(0)})
                CmdSend.CmdSendData = sendCommand
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{ByteToString2(sendCommand)}", Color.Black), 1)

                ' The reply buffer is emptied before the send so that it holds only what arrives
                ' afterwards.
                CmdSend.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 11
            Case 11

                ' The step stays at 11 until IsWorkflowReceiveTimeout returns true. Step 12 then
                ' counts the attempt, and step 10 either resends or leaves.
                If IsWorkflowReceiveTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 12

                    Exit Sub
                End If

            Case 12
                Parameterlist.NextAction = 10

                CmdSend.CmdSendCountNow += 1

            Case 13
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                ' The counter reset below applies to the node looked up at the start of this call.
                ' That is the node CurrentStep named when step 10 ran out, the search node, whose
                ' count the first search phase used up.
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = ProcessCommand1.搜索.CommandCode
                CmdSend.CmdSendCountNow = 0
                Parameterlist.NextAction = 14

            Case 14

                ' Steps 14–21 repeat steps 2–8, except that step 21 restores BootBaudRate in place
                ' of step 1 and this phase exits to step 22.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    Parameterlist.NextAction = 22

                    Exit Sub
                End If

                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = Parameterlist.ReceiveAddress
                m_config.DeviceType = Parameterlist.DeviceType
                sendCommand = AssembleCommandData1(ProcessCommand1.搜索.CommandCode, New String() {CmdSend.CmdArgs(0), CmdSend.CmdArgs(1)})

                CmdSend.CmdSendData = sendCommand
                SerialController.m_SpecialReceiveFlag = ProcessCommand1.搜索.CommandCode

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(sendCommand)}", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 15

                Exit Sub
            Case 15

                If DateTime.Compare(CmdSend.CmdSendTime.AddMilliseconds(CmdSend.CmdReceiveTimeout), Now()) < 0 Then
                    Parameterlist.NextAction = 16

                    Exit Sub
                End If

                If SerialController.IsSearchReceiveSilentTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 16

                    Exit Sub
                End If

            Case 16

                Parameterlist.NextAction = 17

            Case 17

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black), 1)
                SerialController.SetBaudRate(Parameterlist.AppBaudRate, 1)
                Parameterlist.NextAction = 18
                Exit Sub
            Case 18
                ' This resends at AppBaudRate the frame built in step 14.
                SerialController.m_SpecialReceiveFlag = ProcessCommand1.搜索.CommandCode

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(CmdSend.CmdSendData)}", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 19
            Case 19

                If DateTime.Compare(CmdSend.CmdSendTime.AddMilliseconds(CmdSend.CmdReceiveTimeout), Now()) < 0 Then
                    Parameterlist.NextAction = 20

                    Exit Sub
                End If
                If SerialController.IsSearchReceiveSilentTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 20

                    Exit Sub
                End If
            Case 20

                ' Both rates together count as one attempt. Step 21 switches back to BootBaudRate
                ' before the next round.
                CmdSend.CmdSendCountNow += 1
                Parameterlist.NextAction = 21
            Case 21
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                Parameterlist.NextAction = 14

            Case 22
                ' The set-upgrade-baud phase is sent at BootBaudRate, with the special flag
                ' cleared.
                SerialController.m_SpecialReceiveFlag = -1

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)

                Parameterlist.NextAction = 23
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = ProcessCommand1.设置升级波特率.CommandCode
            Case 23

                ' When the attempts run out, this selects the erase node and moves to step 41.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    Parameterlist.NextAction = 41
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = ProcessCommand1.擦除FLASH.CommandCode

                    Exit Sub
                End If

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                ' The frame carries CmdArgs(0) and CmdArgs(1). Parameterlist.UpgradeBaudRate
                ' appears only in the log line here.
                sendCommand = AssembleCommandData1(ProcessCommand1.设置升级波特率.CommandCode, New String() {CmdSend.CmdArgs(0), CmdSend.CmdArgs(1)})

                CmdSend.CmdSendData = sendCommand

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置升级波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送设置升级波特率命令{ByteToString2(sendCommand)}!", Color.Black), 1)

                CmdSend.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 24

            Case 24

                If IsWorkflowReceiveTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 25

                    Exit Sub
                End If

            Case 25
                CmdSend.CmdSendCountNow += 1
                Parameterlist.NextAction = 23

            Case 41
                ' Step 41 moves the transmitter to UpgradeBaudRate and selects the search node for
                ' a search at the new rate.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                SerialController.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = ProcessCommand1.搜索.CommandCode
                CmdSend.CmdSendCountNow = 0
                GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList).CmdSendCountNow = 0
                Parameterlist.NextAction = 42

            Case 42

                ' Steps 42–49 send one search per round, always at UpgradeBaudRate. Step 44 goes
                ' straight to 48, step 49 sets the rate again, and the phase exits to step 40.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then

                    Parameterlist.NextAction = 40

                    Exit Sub
                End If

                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = Parameterlist.ReceiveAddress
                m_config.DeviceType = Parameterlist.DeviceType
                sendCommand = AssembleCommandData1(ProcessCommand1.搜索.CommandCode, New String() {CmdSend.CmdArgs(0), CmdSend.CmdArgs(1)})

                CmdSend.CmdSendData = sendCommand
                SerialController.m_SpecialReceiveFlag = ProcessCommand1.搜索.CommandCode

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{ByteToString2(sendCommand)}", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 43
            Case 43

                If DateTime.Compare(CmdSend.CmdSendTime.AddMilliseconds(CmdSend.CmdReceiveTimeout), Now()) < 0 Then
                    Parameterlist.NextAction = 44

                    Exit Sub
                End If

                If SerialController.IsSearchReceiveSilentTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 44

                    Exit Sub
                End If
            Case 44

                Parameterlist.NextAction = 48
            Case 48

                CmdSend.CmdSendCountNow += 1
                Parameterlist.NextAction = 49
            Case 49
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                SerialController.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                Parameterlist.NextAction = 42
            Case 40
                ' Step 40 clears the flag, selects the erase node and zeroes the counter of the
                ' node looked up in this call.
                SerialController.m_SpecialReceiveFlag = -1

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                SerialController.SetBaudRate(Parameterlist.UpgradeBaudRate, 1)
                Parameterlist.NextAction = 26
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = ProcessCommand1.擦除FLASH.CommandCode
                CmdSend.CmdSendCountNow = 0
                Parameterlist.NextAction = 26
            Case 26

                ' When the erase attempts run out, this selects the data node and moves to step
                ' 29.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    Parameterlist.NextAction = 29
                    Parameterlist.CurrentStep = ProcessCommand1.发送升级数据.CommandCode
                    m_config.ResendSwitch = False

                    Exit Sub
                End If

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                ' The erase frame carries three arguments, and the log reports CmdArgs(1) as the
                ' start address and CmdArgs(2) as the length.
                sendCommand = AssembleCommandData1(ProcessCommand1.擦除FLASH.CommandCode, New String() {CmdSend.CmdArgs(0), CmdSend.CmdArgs(1), CmdSend.CmdArgs(2)})

                CmdSend.CmdSendData = sendCommand

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始擦除Flash数据。起始地址{CmdSend.CmdArgs(1)}-长度：{CmdSend.CmdArgs(2)}!", Color.Black), 1)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送擦除Flash数据命令。{ByteToString2(sendCommand)}!", Color.Black), 1)

                CmdSend.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 27

            Case 27

                If IsWorkflowReceiveTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 28

                    Exit Sub
                End If

            Case 28
                CmdSend.CmdSendCountNow += 1

                Parameterlist.NextAction = 26

            Case 29

                ' The data node's CmdArgs(0) holds a SendFileconig whose Sendlist contains
                ' (AddressOffset, Data) blocks. CmdWriteIndex points at the block being sent.
                Dim sendfileconfig As SendFileconig = CmdSend.CmdArgs(0)

                ' This first check catches an index that is already past the end on entry, such as
                ' an empty Sendlist, and goes straight to the check phase without sending.
                If CmdSend.CmdWriteIndex > sendfileconfig.Sendlist.Count - 1 Then

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)

                    Parameterlist.NextAction = 32

                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = ProcessCommand1.结束升级.CommandCode
                    Exit Sub
                End If
                ' A block advances only when its count reaches CmdSendCount, so each block is sent
                ' that many times. For example, CmdSendCount=3 with two blocks sends block 0 three
                ' times, then moves to index 1 with count 0 and sends it three times. Index 2 then
                ' exceeds 1 and the phase ends.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    CmdSend.CmdWriteIndex += 1
                    CmdSend.CmdSendCountNow = 0
                    m_config.ResendSwitch = False
                End If

                ' The check is repeated because the increment above can move past the last block.
                If CmdSend.CmdWriteIndex > sendfileconfig.Sendlist.Count - 1 Then

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)

                    Parameterlist.NextAction = 32

                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = ProcessCommand1.结束升级.CommandCode
                    Exit Sub
                End If

                Dim CmdWrite As (AddressOffset As Integer, Data As List(Of Byte)) = sendfileconfig.Sendlist.Item(CmdSend.CmdWriteIndex)

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                ' The block's offset and its data as a hex string are the two arguments.
                sendCommand = AssembleCommandData1(ProcessCommand1.发送升级数据.CommandCode, New String() {CmdWrite.AddressOffset, ByteArrayToHexString(CmdWrite.Data.ToArray)})

                CmdSend.CmdSendData = sendCommand

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送升级数据包【{CmdSend.CmdWriteIndex.ToString}】!", Color.Blue), 1)

                CmdSend.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 30

            Case 30

                ' Each timeout counts one send and returns to step 29, which decides whether to
                ' resend this block or move on.
                If IsWorkflowReceiveTimeout(CmdSend) = True Then

                    CmdSend.CmdSendCountNow += 1
                    Parameterlist.NextAction = 29

                    Exit Sub
                End If
            Case 31
                ' Step 31 does the same count-and-return as a timeout in step 30.
                CmdSend.CmdSendCountNow += 1
                Parameterlist.NextAction = 29

            Case 32

                ' When the check attempts run out, this selects the jump node and moves to step
                ' 35.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    Parameterlist.NextAction = 35
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = ProcessCommand1.跳转BootLoader.CommandCode

                    Exit Sub
                End If

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                Dim sendfileconfig As SendFileconig = CmdSend.CmdArgs(0)
                ' CheckCommand builds an integer list from the file config. It is sent as JSON
                ' text after SendAddr, EndAddr and BlockLength.
                Dim CmdSendCheck As List(Of Integer) = CheckCommand(sendfileconfig)
                sendCommand = AssembleCommandData1(ProcessCommand1.结束升级.CommandCode, New String() {sendfileconfig.SendAddr, sendfileconfig.EndAddr, sendfileconfig.BlockLength, JsonConvert.SerializeObject(CmdSendCheck)})

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送升级校验命令{ByteToString2(sendCommand)}!", Color.Black), 1)
                CmdSend.CmdSendData = sendCommand
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 33
            Case 33

                If IsWorkflowReceiveTimeout(CmdSend) = True Then
                    CmdSend.CmdSendCountNow += 1
                    Parameterlist.NextAction = 32

                    Exit Sub
                End If

            Case 34

                ' Step 34 does the same count-and-return as a timeout in step 33.
                CmdSend.CmdSendCountNow += 1

                Parameterlist.NextAction = 32
            Case 35
                ' Step 35 runs on the jump node selected in step 32. It restarts that node's count
                ' and sets CmdArgs(0) to 2, which step 36 sends as the single jump argument.
                CmdSend.CmdSendCountNow = 0
                CmdSend.CmdArgs(0) = 2
                Parameterlist.NextAction = 36
            Case 36

                ' When the jump attempts run out, this selects the search node and moves to step
                ' 39.
                If CmdSend.CmdSendCountNow >= CmdSend.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = ProcessCommand1.搜索.CommandCode

                    Exit Sub
                End If

                SerialController.m_ReceiveQueue.Clear()
                SerialController.m_ReceiveQueue.Add(CmdSend)
                CmdSend.setCmdReceiveStatus(False)

                sendCommand = AssembleCommandData1(Parameterlist.CurrentStep, New String() {CmdSend.CmdArgs(0)})

                CmdSend.CmdSendData = sendCommand
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{ByteToString2(sendCommand)}", Color.Black), 1)

                CmdSend.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialController, CmdSend, 1)

                Parameterlist.NextAction = 37
            Case 37

                If IsWorkflowReceiveTimeout(CmdSend) = True Then
                    Parameterlist.NextAction = 38

                    Exit Sub
                End If

            Case 38
                CmdSend.CmdSendCountNow += 1

                Parameterlist.NextAction = 36
            Case 39
                ' NextAction stays at 39, so any later call repeats this logging, the button reset
                ' and the clearing of EnableFlag.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束搜索设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
            ' Steps 45–47 do nothing and leave NextAction unchanged.
            Case 45

            Case 46

            Case 47
        End Select

    End Sub

#End Region
    ''' <summary>
    ''' If RuningLog.ShouldLog allows the given level, this logs the node's CmdSendData as TX. It
    ''' then hands the whole node to SendData, so the log entry is queued before the send.
    ''' </summary>
    Public Sub g_SerialControllerSendData(ByVal RText_OutputText As RichTextBox, ByVal SerialController As Transmitter, ByVal data As Cmdconfig, Optional ByVal lev As Integer = 1)

        If RuningLog.ShouldLog(lev) Then

            AddQueue(RText_OutputText, New RuningLogConfig("TX:", Color.DarkGreen, RuningLog.DisplayFont, data.CmdSendData), lev)

        End If

        SerialController.SendData(data)

    End Sub
    ''' <summary>
    ''' This overload does the same for a raw byte array, logging those bytes and then passing them
    ''' to SendData.
    ''' </summary>
    Public Sub g_SerialControllerSendData(ByVal RText_OutputText As RichTextBox, ByVal SerialController As Transmitter, ByVal data As Byte(), Optional ByVal lev As Integer = 1)

        If RuningLog.ShouldLog(lev) Then

            AddQueue(RText_OutputText, New RuningLogConfig("TX:", Color.DarkGreen, RuningLog.DisplayFont, data), lev)

        End If

        SerialController.SendData(data)
    End Sub

End Class
