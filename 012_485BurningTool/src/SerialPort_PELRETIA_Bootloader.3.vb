' Runs a device search as a step machine that advances one step per call, keyed by
' Parameterlist.NextAction. Each round sends a search command (code &HC0) to one receiver address
' at the boot baud rate and collects replies until a timeout. It then sends the same command at
' the app baud rate and returns to the boot rate. GetReceivingAddress picks each round's address
' from the range in Parameterlist and the last address stored in m_config.ReceiverAddress. Replies
' pass through the transmitter's receive queue into ParsingCommandResponse, which fills the data
' grid.
Imports System.Drawing
Imports System.IO.Ports
Imports System.Management
Imports System.Threading
Imports Newtonsoft.Json


Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader
    ''' <summary>
    ''' Must be called repeatedly; each call runs one case and sets NextAction for the next call, so
    ''' waiting states just return until their condition holds.
    ''' </summary>
    Public Overrides Sub NewSearchEquipmentProcess(Parameterlist As Parameterlist)
        ' The same node is fetched on every call, so its creation time, send time and send data
        ' carry across steps and rounds.
        Dim RecvCmd As Cmdconfig = Me.GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Select Case Parameterlist.NextAction
            Case 0
                Me.m_config.ResendSwitch = False
                Parameterlist.NextAction = 1
                Me.m_config.SingleSwitch = False
                ' &HC0 marks the transmitter as receiving search replies; case 5 sets it back to
                ' -1 when the search ends.
                CType(Me.m_Transmitter, SerialController).m_SpecialReceiveFlag = &HC0
                CType(Me.m_Transmitter, SerialController).recvBufferliindex = 0
            Case 1
                CType(Me.m_Transmitter, SerialController).SetBaudRate(CInt(Parameterlist.BootBaudRate), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                Parameterlist.NextAction = 2
            Case 2
                ' CmdSendcontinueTime, in seconds from the node's creation, bounds the whole
                ' search, not a single send.
                If RecvCmd.NodeCreateTime.AddSeconds(RecvCmd.CmdSendcontinueTime) < Now Then
                    Parameterlist.NextAction = 5
                    Exit Select
                End If
                ' Any value other than -1 is stored below as a Byte, and the next round's address
                ' is derived from it.
                Dim recvadd As Integer = Me.GetReceivingAddress(Parameterlist)
                If (recvadd = -1) Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"搜索范围长度为0停止搜索", Color.Red), 1)
                    Exit Select
                End If
                Me.m_config.MyAddress = CByte(Parameterlist.StartAddress)
                Me.m_config.ReceiverAddress = CByte(recvadd)
                Me.m_config.DeviceType = CByte(Parameterlist.DeviceType)
                RecvCmd.CmdReceiveData.Clear()
                ' The two command arguments are passed as strings together with the addresses just
                ' set in m_config.
                Dim cmdSendData = Me.AssembleCommandData(&HC0, {CStr(RecvCmd.CmdArgs(0)), CStr(RecvCmd.CmdArgs(1))})
                RecvCmd.CmdSendData = cmdSendData
                ' Only this node stays in the receive queue, so incoming data is matched to the
                ' current search command.
                CType(Me.m_Transmitter, SerialController).m_ReceiveQueue.Clear()
                CType(Me.m_Transmitter, SerialController).m_ReceiveQueue.Add(RecvCmd)
                Call RecvCmd.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:", Color.Black, RuningLog.DisplayFont, cmdSendData), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, RecvCmd, 1)
                Parameterlist.NextAction = 3
            Case 3
                ' CmdReceiveTimeout is in milliseconds from the send time; once it passes, the
                ' round stops collecting.
                If RecvCmd.CmdSendTime.AddMilliseconds(RecvCmd.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 4
                    Exit Select
                End If
                If CType(Me.m_Transmitter, SerialController).IsSearchReceiveSilentTimeout(RecvCmd) Then
                    Parameterlist.NextAction = 4
                    Exit Select
                End If
                ' Replies are parsed while polling, and the state stays 3 until one of the
                ' timeouts above fires.
                If RecvCmd.CmdReceiveStatus = True Then
                    ParsingCommandResponse(RecvCmd, DirectCast(Parameterlist.DataGrid, DataGridView), Parameterlist.RText_OutputText)
                End If
            Case 4
                ' A final parse picks up data that arrived before the timeout, then the receive
                ' buffer is emptied so the next send starts clean.
                ParsingCommandResponse(RecvCmd, DirectCast(Parameterlist.DataGrid, DataGridView), Parameterlist.RText_OutputText)
                CType(Me.m_Transmitter, SerialController).recvBufferli.Clear()
                CType(Me.m_Transmitter, SerialController).recvBufferliindex = 0
                Parameterlist.NextAction = 6
            Case 6
                CType(Me.m_Transmitter, SerialController).SetBaudRate(CInt(Parameterlist.AppBaudRate), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.AppBaudRate}!", Color.Black), 1)
                Parameterlist.NextAction = 7
                ' The pause gives the port time at the new baud rate before case 7 sends.
                System.Threading.Thread.Sleep(100)
            Case 7
                If RecvCmd.NodeCreateTime.AddSeconds(RecvCmd.CmdSendcontinueTime) < Now Then
                    Parameterlist.NextAction = 5
                    Exit Select
                End If
                CType(Me.m_Transmitter, SerialController).m_ReceiveQueue.Clear()
                CType(Me.m_Transmitter, SerialController).m_ReceiveQueue.Add(RecvCmd)
                Call RecvCmd.setCmdReceiveStatus(False)
                ' Resends CmdSendData built in case 2, so the same address is queried again at the
                ' app baud rate.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:", Color.Black, RuningLog.DisplayFont, RecvCmd.CmdSendData), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, RecvCmd, 1)
                Parameterlist.NextAction = 8
            Case 8
                If RecvCmd.CmdSendTime.AddMilliseconds(RecvCmd.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 9
                    Exit Select
                End If
                If CType(Me.m_Transmitter, SerialController).IsSearchReceiveSilentTimeout(RecvCmd) Then
                    Parameterlist.NextAction = 9
                    Exit Select
                End If
                If RecvCmd.CmdReceiveStatus = True Then
                    ParsingCommandResponse(RecvCmd, DirectCast(Parameterlist.DataGrid, DataGridView), Parameterlist.RText_OutputText)
                End If
            Case 9
                ParsingCommandResponse(RecvCmd, DirectCast(Parameterlist.DataGrid, DataGridView), Parameterlist.RText_OutputText)
                CType(Me.m_Transmitter, SerialController).recvBufferli.Clear()
                CType(Me.m_Transmitter, SerialController).recvBufferliindex = 0
                ' Returning to case 1 restores the boot baud rate, and case 2 then moves to the
                ' next address.
                Parameterlist.NextAction = 1
            Case 5
                ' This is the only exit; it undoes the flag set in case 0 and re-enables the
                ' button.
                CType(Me.m_Transmitter, SerialController).m_SpecialReceiveFlag = -1
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"结束搜索设备!", Color.Black), 1)
                Me.ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
        End Select
    End Sub
    ''' <summary>
    ''' Returns &amp;HFF unchanged, -1 for an empty range, or the next address in a cycle. Example
    ''' with ReceiveAddress 10 and length 3: after 0 it returns 10, then 11, then 12, then wraps to
    ''' 10.
    ''' </summary>
    Public Function GetReceivingAddress(Parameterlist As Parameterlist) As Integer
        Dim recvaddress As Integer
        If Parameterlist.ReceiveAddress = &HFF Then
            recvaddress = &HFF
        Else
            If Parameterlist.ReceiveAddressRangeLength > 0 Then
                ' A stored address below the range start restarts the cycle at the start.
                If Parameterlist.ReceiveAddress > Me.m_config.ReceiverAddress Then
                    recvaddress = CInt(Parameterlist.ReceiveAddress)
                Else
                    ' The last address in the range is ReceiveAddress + length - 1; below it (and
                    ' below &HFF) the address steps up by one, otherwise it wraps.
                    If Me.m_config.ReceiverAddress < Parameterlist.ReceiveAddress + Parameterlist.ReceiveAddressRangeLength - 1 AndAlso Me.m_config.ReceiverAddress < &HFF Then
                        recvaddress = Me.m_config.ReceiverAddress + 1
                    Else
                        recvaddress = CInt(Parameterlist.ReceiveAddress)
                    End If
                End If
            Else
                recvaddress = -1
            End If
        End If
        Return recvaddress
    End Function
End Class
