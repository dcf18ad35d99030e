' Runs a device search as a state machine whose step is kept in Parameterlist.NextAction,
' advancing at most one state per call, so the caller must keep calling until the end state runs.
' First the host on m_Transmitter is told to pass data through at a baud rate. It is then asked
' which mode it is in, and only a mode reply of &H2 lets the search command (code &HC0 inside an
' &H3 passthrough packet) go out. Replies are handed to ParsingCommandResponse for the grid and
' log. Both methods work on the Cmdconfig node from GetSendNode, put it alone on the receive queue
' before each send, and stop once the node's CmdSendcontinueTime has run out or the address range
' is empty.
Imports System.IO.Ports
Imports System.Management
Imports Newtonsoft.Json

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    ''' <summary>
    ''' Alternates two search passes. States 1 to 8 search at BootBaudRate, and states 9 to 15
    ''' switch the host to AppBaudRate and search again. State 15 returns to 1, so the run keeps
    ''' cycling between both rates. The overall time limit is checked only in states 1 and 3, so a
    ''' pass already started at the second rate always finishes.
    ''' </summary>
    Public Overrides Sub NewSearchEquipmentProcess2(ByVal Parameterlist As Parameterlist)
        ' The node is looked up by CurrentStep on every call, and the timestamps and receive flags
        ' written on it in one state are what later states test.
        Dim mycmdarg As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        ' m_Transmitter is used as a DevNetworkCommunication, and its receive queue, special
        ' receive flag and receive buffer are what the states below manage; if it holds another
        ' type, this conversion throws.
        Dim myDevNetworkCommunication As DevNetworkCommunication = m_Transmitter
        Select Case Parameterlist.NextAction
            Case 0  '搜索设备
                m_config.ResendSwitch = False
                Parameterlist.NextAction = 1
                '指令操作类搜索
                m_config.SingleSwitch = False
                ' &HC0 matches the command code sent in states 6 and 13, and the flag stays set
                ' for the whole run until state 5 puts it back to -1.
                myDevNetworkCommunication.m_SpecialReceiveFlag = &HC0
            Case 1
                ' Overall time limit measured from the node's creation. For example,
                ' NodeCreateTime 10:00:00 with CmdSendcontinueTime 60 gives 10:01:00, and any call
                ' after that goes to the end state instead of sending.
                If DateTime.Compare(mycmdarg.NodeCreateTime.AddSeconds(mycmdarg.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                ' Clearing first leaves this node as the only queue entry while the command is
                ' out, and resetting its receive status keeps an earlier reply from being taken
                ' for the new one.
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                mycmdarg.setUDPCommunicationnode()
                ' The host command carries a baud index, not the rate itself, laid out as {&H2,
                ' port, index, TransnDuion, &H2} before FillSendDataPacket wraps it.
                Dim lBaudIndex As Integer = GetBaudRateIndex(Parameterlist.BootBaudRate)
                Dim mytransdatas As Byte() = FillSendDataPacket(New Byte() {&H2, Parameterlist.Throughport, lBaudIndex, Parameterlist.TransnDuion, &H2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, mytransdatas, 1)
                ' Start time for the reply timeout that state 2 checks.
                mycmdarg.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 2
            Case 2
                ' Both a timeout and a passthrough reply lead to state 3. The mode query is
                ' therefore sent even if no reply to the baud command came. For example, a send at
                ' 10:00:05.000 with CmdReceiveTimeout 500 times out after 10:00:05.500.
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 3
                    Exit Sub
                End If
                If mycmdarg.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                    Parameterlist.NextAction = 3
                End If
            Case 3
                ' The time limit is checked again, since the loop can come back here without
                ' passing state 1.
                If DateTime.Compare(mycmdarg.NodeCreateTime.AddSeconds(mycmdarg.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                ' The mode query is only {&H1, port}, and its answer arrives in the
                ' UDP_QUERY_HOST_CURRENT_MODE fields of OtherProtocol.
                Dim mytransdatas As Byte() = FillSendDataPacket(New Byte() {&H1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, mytransdatas, 1)
                mycmdarg.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 4
            Case 4
                ' With no answer in time, the whole handshake restarts from the baud command in
                ' state 1.
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                ' Without a query reply yet, the state is kept and the next call checks again.
                If mycmdarg.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = False Then
                    Exit Sub
                End If
                ' Only a result of &H2 moves on to the search, and any other mode sends the baud
                ' command again.
                If mycmdarg.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = &H2 Then
                    Parameterlist.NextAction = 6
                Else
                    Parameterlist.NextAction = 1
                End If
            Case 6
                ' A return of -1 is the empty address range, as the log line says, and it ends the
                ' run rather than sending a search with nothing to address.
                Dim rAddress As Integer = GetReceivingAddress(Parameterlist)
                If rAddress = -1 Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red), 1)
                    Exit Sub
                End If
                ' These are written before AssembleCommandData builds the search command, so each
                ' pass uses the current start address, receiver address and device type.
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = rAddress
                m_config.DeviceType = Parameterlist.DeviceType
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                Dim TransData As New List(Of Byte)
                ' Passthrough packet: &H3, the port, and NTimeOut, followed by the assembled
                ' search command bytes.
                TransData.AddRange(New Byte() {&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                ' CmdArgs must hold at least two entries, or this line throws.
                Dim sendCmdData As Byte() = AssembleCommandData(&HC0, mycmdarg.CmdArgs(0), mycmdarg.CmdArgs(1))
                TransData.AddRange(sendCmdData)
                ' Unlike the host commands, the search is stored in CmdSendData and the whole node
                ' is passed to the send call.
                mycmdarg.CmdSendData = FillSendDataPacket(TransData.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, sendCmdData), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, myDevNetworkCommunication, mycmdarg, 1)
                Parameterlist.NextAction = 7
            Case 7
                ' State 7 is left only when the timeout passes. Until then, ParsingCommandResponse
                ' runs on each call once CmdReceiveStatus is set, so replies from several devices
                ' within the window can be shown.
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 8
                    Exit Sub
                End If
                If mycmdarg.CmdReceiveStatus = False Then
                    Exit Sub
                End If
                ParsingCommandResponse(mycmdarg, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
            Case 8
                ' One last parse after the timeout picks up a reply that arrived at the end of the
                ' window. Clearing recvBufferli afterwards keeps leftover bytes out of the next
                ' pass.
                ParsingCommandResponse(mycmdarg, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                myDevNetworkCommunication.recvBufferli.Clear()
                Parameterlist.NextAction = 9
            Case 9
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                mycmdarg.setUDPCommunicationnode()
                ' Second pass: the host is switched to the application baud rate, using the same
                ' packet layout as in state 1.
                Dim lBaudIndex As Integer = GetBaudRateIndex(Parameterlist.AppBaudRate)
                Dim mytransdatas As Byte() = FillSendDataPacket(New Byte() {&H2, Parameterlist.Throughport, lBaudIndex, Parameterlist.TransnDuion, &H2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, mytransdatas, 1)
                mycmdarg.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 10
            Case 10
                ' A timeout here restarts from state 1 at the boot rate, not from state 9, so the
                ' time limit is checked before any retry.
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                If mycmdarg.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = False Then
                    Exit Sub
                End If
                Parameterlist.NextAction = 11
            Case 11
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                Dim mytransdatas As Byte() = FillSendDataPacket(New Byte() {&H1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, mytransdatas, 1)
                mycmdarg.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 12
            Case 12
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                If mycmdarg.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = False Then
                    Exit Sub
                End If
                ' Mode &H2 leads to the search at the application rate, and any other mode resends
                ' the baud command in state 9.
                If mycmdarg.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = &H2 Then
                    Parameterlist.NextAction = 13
                Else
                    Parameterlist.NextAction = 9
                End If
            Case 13
                ' Same empty-range stop as in state 6.
                Dim rAddress As Integer = GetReceivingAddress(Parameterlist)
                If rAddress = -1 Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red), 1)
                    Exit Sub
                End If
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                Dim TransData As New List(Of Byte)
                TransData.AddRange(New Byte() {&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendCadData As Byte() = AssembleCommandData(&HC0, mycmdarg.CmdArgs(0), mycmdarg.CmdArgs(1))
                TransData.AddRange(sendCadData)
                mycmdarg.CmdSendData = FillSendDataPacket(TransData.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, sendCadData), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, myDevNetworkCommunication, mycmdarg, 1)
                Parameterlist.NextAction = 14
            Case 14
                ' Same reply window as state 7, which ends in state 15 after the timeout.
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 15
                    Exit Sub
                End If
                If mycmdarg.CmdReceiveStatus = False Then
                    Exit Sub
                End If
                ParsingCommandResponse(mycmdarg, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
            Case 15
                ParsingCommandResponse(mycmdarg, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                myDevNetworkCommunication.recvBufferli.Clear()
                ' Returning to 1 starts the next cycle at the boot rate, where the overall time
                ' limit is checked.
                Parameterlist.NextAction = 1
            Case 5
                ' End state for every stop path. It drops the special receive flag, logs the end,
                ' and resets the button. EnableFlag is cleared so the run is marked finished.
                myDevNetworkCommunication.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束搜索设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
        End Select
    End Sub
    ''' <summary>
    ''' Single-rate search. Only BootBaudRate is used, the special receive flag stays -1, state 8
    ''' returns straight to state 1, and the node's CmdReceiveData is emptied before each search
    ''' command.
    ''' </summary>
    Public Overrides Sub NewBootSearchEquipmentProcess2(ByVal Parameterlist As Parameterlist)
        Dim mycmdarg As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Dim myDevNetworkCommunication As DevNetworkCommunication = m_Transmitter
        Select Case Parameterlist.NextAction
            Case 0
                m_config.ResendSwitch = False
                '指令操作类搜索
                m_config.SingleSwitch = False
                Parameterlist.NextAction = 1
                ' Unlike the two-rate search, no special receive code is set here.
                myDevNetworkCommunication.m_SpecialReceiveFlag = -1
            Case 1
                If DateTime.Compare(mycmdarg.NodeCreateTime.AddSeconds(mycmdarg.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                mycmdarg.setUDPCommunicationnode()
                Dim lBaudIndex As Integer = GetBaudRateIndex(Parameterlist.BootBaudRate)
                Dim mytransdatas As Byte() = FillSendDataPacket(New Byte() {&H2, Parameterlist.Throughport, lBaudIndex, Parameterlist.TransnDuion, &H2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置主机为网络透传模式，波特率为{0}!", Parameterlist.BootBaudRate), Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, mytransdatas, 1)
                mycmdarg.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 2
            Case 2
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 3
                    Exit Sub
                End If
                ' This state waits until either the passthrough reply arrives or the timeout
                ' passes. Both lead to the mode query in state 3.
                If mycmdarg.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = False Then
                    Exit Sub
                End If
                Parameterlist.NextAction = 3
            Case 3
                If DateTime.Compare(mycmdarg.NodeCreateTime.AddSeconds(mycmdarg.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                Dim mytransdatas As Byte() = FillSendDataPacket(New Byte() {&H1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, mytransdatas, 1)
                mycmdarg.CmdSendTime = DateTime.Now
                Parameterlist.NextAction = 4
            Case 4
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                If mycmdarg.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = False Then
                    Exit Sub
                End If
                ' Only mode &H2 goes on to the search, and anything else resends the baud command.
                If mycmdarg.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = &H2 Then
                    Parameterlist.NextAction = 6
                Else
                    Parameterlist.NextAction = 1
                End If
            Case 6
                Dim rAddress As Integer = GetReceivingAddress(Parameterlist)
                If rAddress = -1 Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red), 1)
                    Exit Sub
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = rAddress
                m_config.DeviceType = Parameterlist.DeviceType
                myDevNetworkCommunication.m_ReceiveQueue.Clear()
                myDevNetworkCommunication.m_ReceiveQueue.Add(mycmdarg)
                mycmdarg.setCmdReceiveStatus(False)
                ' Emptying the node's received data means bytes from an earlier pass are gone
                ' before the new search goes out and ParsingCommandResponse reads them.
                mycmdarg.CmdReceiveData.Clear()
                Dim TransData As New List(Of Byte)
                TransData.AddRange(New Byte() {&H3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendCadData As Byte() = AssembleCommandData(&HC0, mycmdarg.CmdArgs(0), mycmdarg.CmdArgs(1))
                TransData.AddRange(sendCadData)
                mycmdarg.CmdSendData = FillSendDataPacket(TransData.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, RuningLog.DisplayFont, sendCadData), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, myDevNetworkCommunication, mycmdarg, 1)
                Parameterlist.NextAction = 7
            Case 7
                If DateTime.Compare(mycmdarg.CmdSendTime.AddMilliseconds(mycmdarg.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 8
                    Exit Sub
                End If
                If mycmdarg.CmdReceiveStatus = False Then
                    Exit Sub
                End If
                ParsingCommandResponse(mycmdarg, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
            Case 8
                ' A final parse after the reply window, then the receive buffer is cleared before
                ' the next cycle.
                ParsingCommandResponse(mycmdarg, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                myDevNetworkCommunication.recvBufferli.Clear()
                ' Back to state 1, where the handshake repeats and the time limit is checked.
                Parameterlist.NextAction = 1
            Case 5
                ' Same end handling as the two-rate search: flag back to -1, log, button reset,
                ' EnableFlag cleared.
                myDevNetworkCommunication.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束搜索设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
        End Select
    End Sub
End Class
