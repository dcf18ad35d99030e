' Searches for devices through the transmitter with a step-by-step state machine. Each call runs
' one step chosen by Parameterlist.NextAction and stores the next step there, so the caller must
' invoke a routine repeatedly. Each round asks the host to enter pass-through mode at a baud rate
' and queries the mode. Once the query reports 2, it sends a search command built from the current
' node's first two CmdArgs and parses replies into the data grid. Shared state is the Cmdconfig
' node from GetSendNode, the transmitter's receive queue and m_config. The first routine
' alternates boot and application baud rates, the second uses only the boot rate, and both finish
' in step 5.
Imports System.IO.Ports

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader


    ''' <summary>
    ''' The usual path runs steps 0, 1, 2, 3, 4, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15 and then back to
    ''' 1. Only steps 1, 3, 6 and 13 can branch to the finishing step 5.
    ''' </summary>
    Public Overrides Sub NewSearchEquipmentProcess2(Parameterlist As Parameterlist)

        ' The node for the current step carries two timers. NodeCreateTime plus
        ' CmdSendcontinueTime seconds bounds the whole search, and CmdSendTime plus
        ' CmdReceiveTimeout milliseconds bounds each reply wait.
        Dim CurrentJlinkCom As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Dim CommDevice As DevNetworkCommunication = m_Transmitter
        Dim Datapacket As Byte()

        ' A wait case that sees neither a timeout nor a reply leaves NextAction unchanged, so the
        ' same wait is checked again on the next call.
        Select Case Parameterlist.NextAction
            Case 0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = 1
                m_config.SingleSwitch = False
                ' Uses &HC0, the same code later passed to AssembleCommandData for the search
                ' command; step 5 sets the flag back to -1.
                CommDevice.m_SpecialReceiveFlag = &HC0
            Case 1
                ' Date.Compare is negative when the deadline lies before now. For example,
                ' NodeCreateTime 10:00:00 with CmdSendcontinueTime 30 ends the search at any call
                ' after 10:00:30.
                If Date.Compare(CurrentJlinkCom.NodeCreateTime.AddSeconds(CurrentJlinkCom.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                ' Leaves this node as the only queued entry and clears its receive status before
                ' the request goes out, so the wait in step 2 starts from a fresh state.
                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)
                CurrentJlinkCom.setUDPCommunicationnode()
                Dim BaudRateIndex As Integer = GetBaudRateIndex(Parameterlist.BootBaudRate)
                ' The packet is code 2, the port, the index of the boot baud rate, TransnDuion and
                ' the constant 2. The log line below names it as the request that sets
                ' pass-through mode.
                Datapacket = FillSendDataPacket({2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, Datapacket, 1)
                ' Starts the reply window checked in step 2. Sent at 10:00:01.000 with
                ' CmdReceiveTimeout 500, the wait expires after 10:00:01.500.
                CurrentJlinkCom.CmdSendTime = Now
                Parameterlist.NextAction = 2
            Case 2
                ' A timeout and a reply both lead to step 3, so the mode is always confirmed by an
                ' explicit query.
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 3
                    Exit Sub
                End If
                If CurrentJlinkCom.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                    Parameterlist.NextAction = 3
                    Exit Sub
                End If
            Case 3
                ' The overall window is checked again before the query, so a search that ran out
                ' of time while waiting in step 2 ends here.
                If Date.Compare(CurrentJlinkCom.NodeCreateTime.AddSeconds(CurrentJlinkCom.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)
                ' The query packet carries only code 1 and the port.
                Datapacket = FillSendDataPacket({1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, Datapacket, 1)
                CurrentJlinkCom.CmdSendTime = Now
                Parameterlist.NextAction = 4
            Case 4
                ' A timed-out query goes back to step 1, which resends the mode request.
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                If CurrentJlinkCom.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                    ' Only a reported mode of 2 lets the search go ahead; any other value resends
                    ' the mode request.
                    If CurrentJlinkCom.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = &H2 Then
                        Parameterlist.NextAction = 6
                    Else
                        Parameterlist.NextAction = 1
                    End If
                    Exit Sub
                End If
            Case 6
                ' A result of -1 ends the search, logging that the search range length is 0.
                Dim currentaddress As Integer = GetReceivingAddress(Parameterlist)
                If currentaddress = -1 Then

                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red), 1)
                    Exit Sub
                End If
                ' The sender address, the chosen receiver address and the device type are stored
                ' in m_config before the search command is assembled.
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = currentaddress
                m_config.DeviceType = Parameterlist.DeviceType

                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)


                ' The search packet is code 3, the port and NTimeOut. It is followed by the frame
                ' AssembleCommandData builds from &HC0 and the node's first two CmdArgs, and
                ' FillSendDataPacket wraps the result into CmdSendData.
                Dim nds As New List(Of Byte)
                nds.AddRange({3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim comd As Byte() = AssembleCommandData(&HC0, {CurrentJlinkCom.CmdArgs(0), CurrentJlinkCom.CmdArgs(1)})

                nds.AddRange(comd)
                CurrentJlinkCom.CmdSendData = FillSendDataPacket(nds.ToArray)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), comd), 1)
                ' This overload is given the node itself, with its packet already stored in
                ' CmdSendData, rather than a raw byte array.
                g_SerialControllerSendData(Parameterlist.RText_OutputText, CommDevice, CurrentJlinkCom, 1)
                Parameterlist.NextAction = 7
            Case 7
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 8
                    Exit Sub
                End If
                ' NextAction stays 7 after parsing, so the step keeps handling replies until the
                ' reply window closes and step 8 follows.
                If CurrentJlinkCom.CmdReceiveStatus Then
                    '解析下发通讯命令的响应
                    ParsingCommandResponse(CurrentJlinkCom, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                Else
                    Exit Sub
                End If
            Case 8
                ' Parses once more after the window closes, then empties recvBufferli before the
                ' next stage.
                ParsingCommandResponse(CurrentJlinkCom, Parameterlist.DataGrid, Parameterlist.RText_OutputText)

                CommDevice.recvBufferli.Clear()

                Parameterlist.NextAction = 9

            ' The second pass repeats the mode request with AppBaudRate and NTimeOut in place of
            ' BootBaudRate and TransnDuion. Unlike step 1, it does not check the overall time
            ' window.
            Case 9   '特殊处理
                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)
                CurrentJlinkCom.setUDPCommunicationnode()

                Dim BaudRateIndex As Integer = GetBaudRateIndex(Parameterlist.AppBaudRate)
                Datapacket = FillSendDataPacket({2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.NTimeOut, &H2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, Datapacket, 1)
                CurrentJlinkCom.CmdSendTime = Now
                Parameterlist.NextAction = 10
            Case 10
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    ' A timeout returns to step 1 and the boot baud rate, where the overall window
                    ' is checked again.
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                If CurrentJlinkCom.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                    Parameterlist.NextAction = 11
                    Exit Sub
                End If
            Case 11
                ' Same mode query as step 3, but without a time-window check.
                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)
                Datapacket = FillSendDataPacket({1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, Datapacket, 1)
                CurrentJlinkCom.CmdSendTime = Now
                Parameterlist.NextAction = 12
            Case 12
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                If CurrentJlinkCom.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                    If CurrentJlinkCom.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = &H2 Then

                        Parameterlist.NextAction = 13
                    Else
                        ' A mode other than 2 repeats the application-rate request in step 9,
                        ' whereas a query timeout goes back to step 1.
                        Parameterlist.NextAction = 9
                    End If
                    Exit Sub
                End If
            Case 13
                Dim currentaddress As Integer = GetReceivingAddress(Parameterlist)
                If currentaddress = -1 Then

                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red), 1)
                    Exit Sub
                End If
                ' Repeats the search command of step 6 at the application baud rate; m_config
                ' keeps the addresses written in step 6.
                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                Dim nds As New List(Of Byte)
                nds.AddRange({3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim comd As Byte() = AssembleCommandData(&HC0, {CurrentJlinkCom.CmdArgs(0), CurrentJlinkCom.CmdArgs(1)})

                nds.AddRange(comd)
                CurrentJlinkCom.CmdSendData = FillSendDataPacket(nds.ToArray)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), comd), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, CommDevice, CurrentJlinkCom, 1)
                Parameterlist.NextAction = 14
            Case 14

                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 15
                    Exit Sub
                End If
                If CurrentJlinkCom.CmdReceiveStatus Then
                    '解析下发通讯命令的响应
                    ParsingCommandResponse(CurrentJlinkCom, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                Else
                    Exit Sub
                End If
            Case 15
                ParsingCommandResponse(CurrentJlinkCom, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                CommDevice.recvBufferli.Clear()

                ' After both passes the cycle restarts at step 1 with the boot baud rate, until
                ' step 1 or 3 finds the time window closed.
                Parameterlist.NextAction = 1

            ' Steps 16 to 18 have no body, so a NextAction with one of these values stays
            ' unchanged on every call.
            Case 16

            Case 17
            Case 18

            Case 5
                ' Resets the special receive flag set in step 0, logs the end of the search,
                ' resets the button and clears EnableFlag. NextAction itself is not changed here.
                CommDevice.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"结束搜索设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

        End Select
        Return

    End Sub



    ''' <summary>
    ''' Same state machine as the routine above up to step 8, but only at the boot baud rate and
    ''' with the special receive flag at -1 from the start. Step 8 returns straight to step 1.
    ''' </summary>
    Public Overrides Sub NewBootSearchEquipmentProcess2(Parameterlist As Parameterlist)

        Dim CurrentJlinkCom As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Dim CommDevice As DevNetworkCommunication = m_Transmitter
        Select Case Parameterlist.NextAction
            Case 0
                m_config.ResendSwitch = False
                m_config.SingleSwitch = False
                Parameterlist.NextAction = 1
                ' Step 5 writes the same -1, so this routine never sets the &HC0 receive flag.
                CommDevice.m_SpecialReceiveFlag = -1
            Case 1
                ' Past NodeCreateTime plus CmdSendcontinueTime seconds, the search ends in step 5.
                If Date.Compare(CurrentJlinkCom.NodeCreateTime.AddSeconds(CurrentJlinkCom.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)
                CurrentJlinkCom.setUDPCommunicationnode()
                Dim BaudRateIndex As Integer = GetBaudRateIndex(Parameterlist.BootBaudRate)
                Dim Datapacket As Byte() = FillSendDataPacket({2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, &H2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, Datapacket, 1)
                CurrentJlinkCom.CmdSendTime = Now
                Parameterlist.NextAction = 2
            Case 2
                ' A reply or a timeout both lead on to the mode query in step 3.
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 3
                    Exit Sub
                End If
                If CurrentJlinkCom.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                    Parameterlist.NextAction = 3
                    Exit Sub
                End If
            Case 3
                If Date.Compare(CurrentJlinkCom.NodeCreateTime.AddSeconds(CurrentJlinkCom.CmdSendcontinueTime), Now) < 0 Then
                    Parameterlist.NextAction = 5
                    Exit Sub
                End If
                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)

                Dim Datapacket As Byte() = FillSendDataPacket({1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, m_Transmitter, Datapacket, 1)
                CurrentJlinkCom.CmdSendTime = Now
                Parameterlist.NextAction = 4
            Case 4
                ' A timed-out query resends the mode request; only a reported mode of 2 reaches
                ' the search in step 6.
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 1
                    Exit Sub
                End If
                If CurrentJlinkCom.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                    If CurrentJlinkCom.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = &H2 Then

                        Parameterlist.NextAction = 6
                    Else
                        Parameterlist.NextAction = 1
                    End If
                    Exit Sub
                End If
            Case 6
                Dim currentaddress As Integer = GetReceivingAddress(Parameterlist)
                If currentaddress = -1 Then

                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red), 1)
                    Exit Sub
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = currentaddress
                m_config.DeviceType = Parameterlist.DeviceType

                CommDevice.m_ReceiveQueue.Clear()
                CommDevice.m_ReceiveQueue.Add(CurrentJlinkCom)
                CurrentJlinkCom.setCmdReceiveStatus(False)
                ' Unlike the first routine, this one also empties the node's CmdReceiveData, so
                ' data left from an earlier round is dropped before this search.
                CurrentJlinkCom.CmdReceiveData.Clear()

                Dim nds As New List(Of Byte)
                nds.AddRange({3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim comd As Byte() = AssembleCommandData(&HC0, {CurrentJlinkCom.CmdArgs(0), CurrentJlinkCom.CmdArgs(1)})

                nds.AddRange(comd)
                CurrentJlinkCom.CmdSendData = FillSendDataPacket(nds.ToArray)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), comd), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, CommDevice, CurrentJlinkCom, 1)
                Parameterlist.NextAction = 7
            Case 7
                If Date.Compare(CurrentJlinkCom.CmdSendTime.AddMilliseconds(CurrentJlinkCom.CmdReceiveTimeout), Now) < 0 Then
                    Parameterlist.NextAction = 8
                    Exit Sub
                End If
                ' As in the first routine, NextAction stays 7 after parsing, so replies are
                ' handled until the window closes.
                If CurrentJlinkCom.CmdReceiveStatus Then
                    '解析下发通讯命令的响应
                    ParsingCommandResponse(CurrentJlinkCom, Parameterlist.DataGrid, Parameterlist.RText_OutputText)

                Else
                    Exit Sub
                End If
            Case 8
                ParsingCommandResponse(CurrentJlinkCom, Parameterlist.DataGrid, Parameterlist.RText_OutputText)

                CommDevice.recvBufferli.Clear()
                ' Back to step 1, so the mode request, query and search repeat until the time
                ' window closes or no receiving address remains.
                Parameterlist.NextAction = 1

            Case 5
                ' Same finish as the first routine: the flag goes to -1, the end is logged, the
                ' button is reset and EnableFlag is cleared.
                CommDevice.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"结束搜索设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

        End Select
        Return

    End Sub


End Class
