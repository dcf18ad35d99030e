' Searches for devices over a serial link with a state machine that advances one step per call,
' using Parameterlist.NextAction as the step. For each address it builds a search command, sends
' it at the boot baud rate and parses replies until a timeout, then resends the same bytes at the
' application baud rate before looping back. GetReceivingAddress picks each next address, using
' m_config.ReceiverAddress, which state 2 writes, as its cursor. The search ends in state 5 when
' the command node's overall time budget runs out or the address range is empty.
Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader
    ''' <summary>
    ''' Must be called repeatedly, and only one case runs per call. The states run 0, 1, 2, 3, 4, 6,
    ''' 7, 8, 9 and then back to 1, with 5 as the end state.
    ''' </summary>
    Public Overrides Sub NewSearchEquipmentProcess(Parameterlist As Parameterlist)
        Dim cmd As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Dim serial As SerialController = m_Transmitter
        Select Case Parameterlist.NextAction
            Case 0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = 1
                m_config.SingleSwitch = False
                ' 192 matches the command code given to AssembleCommandData in state 2, and state
                ' 5 resets it to -1.
                serial.m_SpecialReceiveFlag = 192
                serial.recvBufferliindex = 0
            Case 1
                serial.SetBaudRate(Parameterlist.BootBaudRate)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.BootBaudRate), Color.Black))
                Parameterlist.NextAction = 2
            Case 2
                ' This is the overall search budget of CmdSendcontinueTime seconds from node
                ' creation, not the per-reply timeout.
                If cmd.NodeCreateTime.AddSeconds(cmd.CmdSendcontinueTime) < Now Then
                    '处理超时
                    Parameterlist.NextAction = 5

                Else
                    Dim ReceiveAddress As Integer = GetReceivingAddress(Parameterlist)
                    If ReceiveAddress = -1 Then
                        Parameterlist.NextAction = 5
                        AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red))

                    Else
                        m_config.MyAddress = Parameterlist.StartAddress
                        ' The next call to GetReceivingAddress reads this value to move the scan
                        ' forward.
                        m_config.ReceiverAddress = ReceiveAddress
                        m_config.DeviceType = Parameterlist.DeviceType

                        cmd.CmdReceiveData.Clear()
                        Dim newcmddata As Byte() = AssembleCommandData(192, {cmd.CmdArgs(0), cmd.CmdArgs(1)})
                        cmd.CmdSendData = newcmddata
                        serial.m_ReceiveQueue.Clear()
                        serial.m_ReceiveQueue.Add(cmd)
                        ' The status is cleared before sending so that state 3 waits for a reply
                        ' to this send.
                        cmd.setCmdReceiveStatus(False)
                        AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), newcmddata))

                        g_SerialControllerSendData(Parameterlist.RText_OutputText, serial, cmd)
                        Parameterlist.NextAction = 3
                    End If


                End If

            Case 3
                ' This is the per-reply timeout in milliseconds from CmdSendTime. On timeout,
                ' state 4 still parses what arrived.
                If cmd.CmdSendTime.AddMilliseconds(cmd.CmdReceiveTimeout) < Now Then
                    '处理超时
                    Parameterlist.NextAction = 4

                ElseIf cmd.CmdReceiveStatus Then
                    ' NextAction stays 3 here, so later calls keep parsing until the reply timeout
                    ' passes.
                    ParsingCommandResponse(cmd, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                Else
                    Exit Select
                End If
            Case 4
                ParsingCommandResponse(cmd, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                ' The receive buffer is emptied so that bytes from this baud rate do not mix into
                ' the next send.
                serial.recvBufferli.Clear()
                serial.recvBufferliindex = 0

                Parameterlist.NextAction = 6
            Case 6
                serial.SetBaudRate(Parameterlist.AppBaudRate)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(String.Format("设置发送器波特率为{0}!", Parameterlist.AppBaudRate), Color.Black))
                Parameterlist.NextAction = 7
                ' This pause lets the new baud rate settle before state 7 sends.
                Threading.Thread.Sleep(100)
            Case 7
                If cmd.NodeCreateTime.AddSeconds(cmd.CmdSendcontinueTime) < Now Then
                    '处理超时
                    Parameterlist.NextAction = 5
                Else
                    ' State 7 resends the CmdSendData built in state 2, so it queries the same
                    ' address again at the application baud rate.
                    serial.m_ReceiveQueue.Clear()
                    serial.m_ReceiveQueue.Add(cmd)
                    cmd.setCmdReceiveStatus(False)
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), cmd.CmdSendData))

                    g_SerialControllerSendData(Parameterlist.RText_OutputText, serial, cmd)
                    Parameterlist.NextAction = 8
                End If

            Case 8
                If cmd.CmdSendTime.AddMilliseconds(cmd.CmdReceiveTimeout) < Now Then
                    '处理超时
                    Parameterlist.NextAction = 9

                ElseIf cmd.CmdReceiveStatus Then
                    ParsingCommandResponse(cmd, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                Else
                    Exit Select
                End If
            Case 9
                ParsingCommandResponse(cmd, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                serial.recvBufferli.Clear()
                serial.recvBufferliindex = 0
                ' Going back to state 1 restores the boot baud rate, and then state 2 picks the
                ' next address.
                Parameterlist.NextAction = 1

            Case 5
                serial.m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束搜索设备!", Color.Black))
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
        End Select
    End Sub
    ''' <summary>
    ''' Returns 255 unchanged, -1 for an empty range, and otherwise the address after the cursor,
    ''' wrapping back to the start. For example, with ReceiveAddress=10 and length 3, a cursor of 0
    ''' gives 10, then 11, then 12, and a cursor of 12 gives 10 again.
    ''' </summary>
    Public Function GetReceivingAddress(Parameterlist As Parameterlist) As Integer
        If Parameterlist.ReceiveAddress = 255 Then
            Return 255
        End If
        If Parameterlist.ReceiveAddressRangeLength > 0 Then
            If Parameterlist.ReceiveAddress > m_config.ReceiverAddress Then
                Return Parameterlist.ReceiveAddress
            End If
            If m_config.ReceiverAddress < Parameterlist.ReceiveAddress + Parameterlist.ReceiveAddressRangeLength - 1 Then
                Return m_config.ReceiverAddress + 1
            Else
                Return Parameterlist.ReceiveAddress
            End If
        Else
            Return -1
        End If
    End Function
End Class
