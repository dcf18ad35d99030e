' Runs an upgrade of one device after another through a network host, as a polled state machine.
' Each call of NewUpgradeProcess2 runs only the step chosen by Parameterlist.NextAction and then
' returns, so the run moves forward only while the caller keeps calling it. Each step takes its
' command package from Parameterlist.ProcessList using CurrentStep, and the retry counters, send
' time and reply data live on that package. The host is first put into transparent mode and
' queried. Device commands are then wrapped for pass-through in this order: search, baud rate
' change, erase, data packets, check and jump. A failure either moves on to the next device or
' ends the whole run.
Imports System.IO.Ports
Imports System.Math
Imports _485_BurningTool.My.Resources
Imports System.Drawing.Imaging
Imports Newtonsoft.Json

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader
#Region "             "
    ''' <summary>
    ''' Most stages use two cases. A send case first checks the retry budget, then registers the
    ''' package, builds the frame and sends it. A wait case goes back to the send case on timeout
    ''' and adds one to CmdSendCountNow. For example, with CmdSendCount = 3 the command is sent at
    ''' counts 0, 1 and 2. The third timeout raises the count to 3, and the send case then takes its
    ''' failure branch instead of sending again. While neither a reply nor a timeout has come, a
    ''' wait case leaves NextAction unchanged and simply returns.
    ''' </summary>
    Public Overrides Sub NewUpgradeProcess2(ByVal Parameterlist As Parameterlist)
        ' This is captured before case 0 can overwrite m_config.ReceiverAddress, so it holds the
        ' receiver address that was current when this call started. The search cases write this
        ' captured value back before sending.
        Dim DeviceAddress As Integer = CInt(m_config.ReceiverAddress)
        ' The package is looked up again on every call. Setting Parameterlist.CurrentStep in one
        ' case therefore changes which package, and which counters and reply buffers, the next
        ' call works with.
        Dim CmdPackage As Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)

        ' CType on a reference type throws InvalidCastException if m_Transmitter is not a
        ' DevNetworkCommunication, so this method only runs over the network transmitter.
        Dim UdpTrans = CType(Me.m_Transmitter, DevNetworkCommunication)
        Select Case Parameterlist.NextAction
            ' Prepares the next device. It clears the switches and moves to case 1, or goes to
            ' case 70 when the device list is used up.
            Case 0
                m_config.ResendSwitch = False
                m_config.SingleSwitch = False
                Parameterlist.NextAction = 1
                UdpTrans.m_SpecialReceiveFlag = -1
                ' The counters, write index and receive flag persist on each package between
                ' devices, so all packages are reset here. Without this, a new device would start
                ' with the retry counts already used up by the last one.
                For Each noteli In Parameterlist.ProcessList
                    noteli.Item2.CmdSendCountNow = 0
                    noteli.Item2.CmdWriteIndex = 0
                    noteli.Item2.CmdReceiveStatus = False
                Next
                m_config.MyAddress = Parameterlist.StartAddress
                ' The index moves one entry forward per device. For example, with three entries,
                ' arrivals at case 0 take entries 0, 1 and 2, and the fourth arrival sends the run
                ' to case 70.
                If Parameterlist.addtypeliindx < Parameterlist.addtypeli.Count Then
                    m_config.ReceiverAddress = Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item1
                    m_config.DeviceType = Parameterlist.addtypeli(Parameterlist.addtypeliindx).Item2
                    Parameterlist.addtypeliindx += 1
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级就绪!", Color.White), 1)
                Else
                    Parameterlist.NextAction = 70
                End If
            ' Puts the host into transparent mode at the boot baud rate. A failure here ends the
            ' whole run, not just this device.
            Case 1 '设置工控机为网络透传模式
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                ' Clearing and then adding leaves this command package as the only entry in the
                ' transmitter's receive queue. The wait case then reads its reply flags from the
                ' same package.
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                CmdPackage.setUDPCommunicationnode()
                Dim BaudRateIndex As Integer = GetBaudRateIndex(Parameterlist.BootBaudRate)
                ' The elements of this byte array are narrowed from Integer. BaudRateIndex,
                ' Throughport and TransnDuion must each lie between 0 and 255, or the conversion
                ' throws an OverflowException.
                Dim trancmd As Byte() = FillSendDataPacket(New Byte() {2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, 2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trancmd, 1)
                ' The wait in case 2 measures CmdReceiveTimeout from this moment.
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 2
            ' Waits for the host's reply to the transparent-mode command. A timeout returns to
            ' case 1 with one more attempt counted.
            Case 2
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 1
                    CmdPackage.CmdSendCountNow += 1
                Else
                    ' CurrentStep does not change, so case 3 uses this same package. The count is
                    ' reset so that the query gets its own full retry budget instead of whatever
                    ' the mode command left over.
                    If CmdPackage.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 3
                        CmdPackage.CmdSendCountNow = 0
                    End If
                End If
            ' Sends a query asking the host which mode it is in. The frame carries only the query
            ' byte and the through port.
            Case 3
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim trandata As Byte() = FillSendDataPacket(New Byte() {1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trandata, 1)
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 4
            ' Only a reported mode of 2 lets the run go on, and it moves to CurrentStep 192 for
            ' the search. Any other reported mode goes to case 70 and ends the run for every
            ' remaining device.
            Case 4
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 3
                    CmdPackage.CmdSendCountNow += 1
                Else
                    If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 5
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            CmdPackage.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else

                    End If

                End If
            ' Searches for the device through the host. If every retry fails, the run does not
            ' abort. It goes to case 7, which sets up the host again at the application baud rate
            ' and searches a second time.
            Case 5
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 7
                    CmdPackage.CmdSendCountNow = 0
                    Exit Sub
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                ' This writes back the address captured at the top of this call. Case 0 may
                ' already have replaced the value from the device list in an earlier call.
                m_config.ReceiverAddress = DeviceAddress
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.CmdReceiveData.Clear()
                CmdPackage.setCmdReceiveStatus(False)
                Dim transfile As New List(Of Byte)
                ' Every pass-through command starts with the same three bytes: a leading 3, the
                ' through port and NTimeOut. The device command follows them, and
                ' FillSendDataPacket then wraps the whole list. NTimeOut is also narrowed to a
                ' byte.
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                ' Uses command code 192 with the first two CmdArgs of the current package,
                ' converted with CStr.
                Dim sendpackdata As Byte() = AssembleCommandData1(192, CStr(CmdPackage.CmdArgs(0)), CStr(CmdPackage.CmdArgs(1)))
                transfile.AddRange(sendpackdata)
                ' The finished frame is stored on the package. Here the package itself is passed
                ' to g_SerialControllerSendData, unlike the host-mode cases, which pass a raw byte
                ' array.
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), sendpackdata), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 6
            ' Byte 8 of a reply decides the path. A 1 goes to the baud rate step (CurrentStep 194,
            ' case 21). A 2 goes to the jump step (CurrentStep 193, case 13).
            Case 6
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 5
                    CmdPackage.CmdSendCountNow += 1
                Else
                    '发送完后直接判断 第一个条命令延时过后判断命令是否回复，超时跳转，未超时收到命令转下一步
                    If CmdPackage.CmdReceiveStatus Then

                        ' The first reply whose byte 8 is 1 or 2 decides the path. Replies with
                        ' any other value are passed over, so the case keeps waiting until the
                        ' timeout causes a resend.
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 1 Then
                                Parameterlist.NextAction = 21
                                m_config.ResendSwitch = False
                                Parameterlist.CurrentStep = 194
                                Exit For
                            ElseIf celi.Item2(8) = 2 Then
                                Parameterlist.NextAction = 13
                                Parameterlist.CurrentStep = 193
                                m_config.ResendSwitch = False
                                Exit For
                            End If
                        Next
                    Else

                    End If

                End If
            ' Same as case 1, but at AppBaudRate. This is reached only after the search at the
            ' boot baud rate has used up its retries.
            Case 7
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                CmdPackage.setUDPCommunicationnode()
                Dim BaudRateIndex As Integer = GetBaudRateIndex(Parameterlist.AppBaudRate)
                Dim trancmd As Byte() = FillSendDataPacket(New Byte() {2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, 2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.AppBaudRate}!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trancmd, 1)
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 8
            ' Waits for the host's reply, as in case 2. On a reply it goes on to the mode query in
            ' case 9 with a fresh count.
            Case 8
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 7
                    CmdPackage.CmdSendCountNow += 1
                Else
                    If CmdPackage.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 9
                        CmdPackage.CmdSendCountNow = 0
                    End If
                End If
            ' Mode query for the application baud rate path. A failure here ends the run.
            Case 9
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim trandata As Byte() = FillSendDataPacket(New Byte() {1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trandata, 1)
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 10
            ' Only mode 2 moves on to the second search in case 11. Any other mode ends the run.
            Case 10
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 9
                    CmdPackage.CmdSendCountNow += 1
                Else
                    If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 11
                            CmdPackage.CmdSendCountNow = 0
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            CmdPackage.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else

                    End If

                End If
            ' This second search has no fallback. Using up its retries ends the run through case
            ' 70.
            Case 11
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    CmdPackage.CmdSendCountNow = 0
                    Exit Sub
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = DeviceAddress
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.CmdReceiveData.Clear()
                CmdPackage.setCmdReceiveStatus(False)
                Dim transfile As New List(Of Byte)
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendpackdata As Byte() = AssembleCommandData1(192, CStr(CmdPackage.CmdArgs(0)), CStr(CmdPackage.CmdArgs(1)))
                transfile.AddRange(sendpackdata)
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), sendpackdata), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 12
            ' Branches on byte 8 the same way as case 6, so a device found at the application baud
            ' rate joins the same baud rate or jump path.
            Case 12
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 11
                    CmdPackage.CmdSendCountNow += 1
                Else
                    '发送完后直接判断 第一个条命令延时过后判断命令是否回复，超时跳转，未超时收到命令转下一步
                    If CmdPackage.CmdReceiveStatus Then

                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 1 Then
                                Parameterlist.NextAction = 21
                                m_config.ResendSwitch = False
                                Parameterlist.CurrentStep = 194
                                Exit For
                            ElseIf celi.Item2(8) = 2 Then
                                Parameterlist.NextAction = 13
                                Parameterlist.CurrentStep = 193
                                m_config.ResendSwitch = False
                                Exit For
                            End If
                        Next
                    Else

                    End If

                End If
            ' CurrentStep was set to 193 by the case that came here. That value selects the
            ' package and is also passed to AssembleCommandData1 as the command code, with the
            ' literal argument 1. If every retry fails, the run ends.
            Case 13 '超时跳转发送
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 192
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("跳转失败或跳转超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim jumptrans As New List(Of Byte)
                jumptrans.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendpack As Byte() = AssembleCommandData1(Parameterlist.CurrentStep, CStr(1))
                jumptrans.AddRange(sendpack)
                CmdPackage.CmdSendData = FillSendDataPacket(jumptrans.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{ByteToString2(sendpack)}", Color.Black), 1)
                CmdPackage.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 14
            Case 14
                ' This wait uses CmdSendInterval rather than CmdReceiveTimeout. A reply whose byte
                ' 8 is 0 moves on to case 15 at CurrentStep 192.
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 13
                    CmdPackage.CmdSendCountNow += 1
                Else
                    '发送完后直接判断 第一个条命令延时过后判断命令是否回复，超时跳转，未超时收到命令转下一步

                    If CmdPackage.CmdReceiveStatus Then
                        ' If replies arrived but none has 0 in byte 8, the loop ends without
                        ' leaving the method. The code after it then counts this as a failed
                        ' attempt and resends the jump.
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 0 Then
                                Parameterlist.NextAction = 15
                                Parameterlist.CurrentStep = 192
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        Next
                        Parameterlist.NextAction = 13
                        CmdPackage.CmdSendCountNow += 1
                    Else

                    End If

                End If
            ' After the jump, the host is set back to transparent mode at the boot baud rate, and
            ' the device is searched for again in cases 17 to 20.
            Case 15
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                CmdPackage.setUDPCommunicationnode()
                Dim BaudRateIndex As Integer = GetBaudRateIndex(Parameterlist.BootBaudRate)
                Dim trancmd As Byte() = FillSendDataPacket(New Byte() {2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, 2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trancmd, 1)
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 16
            ' Waits for the host's mode reply, then goes on to the query in case 17 with a fresh
            ' count.
            Case 16
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 15
                    CmdPackage.CmdSendCountNow += 1
                Else
                    If CmdPackage.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        Parameterlist.NextAction = 17
                        CmdPackage.CmdSendCountNow = 0
                    End If
                End If
            ' Mode query after the jump. A failure or timeout here ends the run.
            Case 17
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim trandata As Byte() = FillSendDataPacket(New Byte() {1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trandata, 1)
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 18
            ' Mode 2 moves on to the search in case 19. Any other mode ends the run.
            Case 18
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 17
                    CmdPackage.CmdSendCountNow += 1
                Else
                    If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 19
                            CmdPackage.CmdSendCountNow = 0
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            CmdPackage.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else

                    End If

                End If
            ' Search after the jump. Using up its retries ends the run.
            Case 19
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    CmdPackage.CmdSendCountNow = 0
                    Exit Sub
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = DeviceAddress
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                CmdPackage.CmdReceiveData.Clear()
                Dim transfile As New List(Of Byte)
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendpackdata As Byte() = AssembleCommandData1(192, CStr(CmdPackage.CmdArgs(0)), CStr(CmdPackage.CmdArgs(1)))
                transfile.AddRange(sendpackdata)
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), sendpackdata), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 20
            ' After the jump, only a reply of 1 moves forward. A reply of 2 leaves NextAction at
            ' 20, so the case waits until the timeout resends the search.
            Case 20
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 19
                    CmdPackage.CmdSendCountNow += 1
                Else
                    '发送完后直接判断 第一个条命令延时过后判断命令是否回复，超时跳转，未超时收到命令转下一步
                    If CmdPackage.CmdReceiveStatus Then
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 1 Then
                                Parameterlist.NextAction = 21
                                m_config.ResendSwitch = False
                                Parameterlist.CurrentStep = 194
                                Exit For
                            ElseIf celi.Item2(8) = 2 Then
                                Exit For
                            End If
                        Next
                    Else

                    End If

                End If
            ' Sends command 194 with the first two CmdArgs of the CurrentStep 194 package. If it
            ' fails, the run goes to case 39 and moves on to the next device instead of ending.
            Case 21 '应用层波特率
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 197
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置升级波特率为{Parameterlist.UpgradeBaudRate}失败或超时!", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim transfile As New List(Of Byte)
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut}) '设置升级波特率
                Dim sendpackdata As Byte() = AssembleCommandData1(194, CStr(CmdPackage.CmdArgs(0)), CStr(CmdPackage.CmdArgs(1)))
                transfile.AddRange(sendpackdata)
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置升级波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送设置升级波特率命令{ByteToString2(sendpackdata)}!", Color.Black), 1)
                CmdPackage.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 22
            Case 22 ' 超时跳转发送
                ' A reply with 0 in byte 8 moves on to case 41 and selects CurrentStep 197 for the
                ' erase. Replies without a 0 count as a failed attempt.
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 21
                    CmdPackage.CmdSendCountNow += 1
                Else
                    '发送完后直接判断 第一个条命令延时过后判断命令是否回复，超时跳转，未超时收到命令转下一步
                    If CmdPackage.CmdReceiveStatus Then
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 0 Then
                                Parameterlist.NextAction = 41
                                m_config.ResendSwitch = False
                                Parameterlist.CurrentStep = 197
                                Exit Sub
                            End If
                        Next
                        Parameterlist.NextAction = 21
                        CmdPackage.CmdSendCountNow += 1
                    Else

                    End If

                End If
            ' The host is switched to UpgradeBaudRate only after the device has acknowledged
            ' command 194, so the device's change comes first.
            Case 41 ' 设置工控机为网络透传模式
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("设置主机透传模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                CmdPackage.setUDPCommunicationnode()
                Dim BaudRateIndex As Integer = GetBaudRateIndex(Parameterlist.UpgradeBaudRate)
                Dim trancmd As Byte() = FillSendDataPacket(New Byte() {2, Parameterlist.Throughport, BaudRateIndex, Parameterlist.TransnDuion, 2})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置主机为网络透传模式，波特率为{Parameterlist.UpgradeBaudRate}!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trancmd, 1)
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 42
            Case 42
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 41
                    CmdPackage.CmdSendCountNow += 1
                Else
                    If CmdPackage.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS Then
                        ' The next step is case 23, not 43, so the numbering does not follow the
                        ' order the cases run in.
                        Parameterlist.NextAction = 23
                        CmdPackage.CmdSendCountNow = 0
                    End If
                End If
            ' Mode query at the upgrade baud rate. A failure ends the run.
            Case 23
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    Parameterlist.CurrentStep = 193
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机通讯模式超时！！", Color.Red), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim trandata As Byte() = FillSendDataPacket(New Byte() {1, Parameterlist.Throughport})
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("查询主机是否进入透传模式!", Color.Black), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, Me.m_Transmitter, trandata, 1)
                CmdPackage.CmdSendTime = System.DateTime.Now
                Parameterlist.NextAction = 24
            ' Mode 2 moves on to the search in case 25 at CurrentStep 192.
            Case 24
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 23
                    CmdPackage.CmdSendCountNow += 1
                Else
                    If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS Then
                        If CmdPackage.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 2 Then
                            Parameterlist.NextAction = 25
                            Parameterlist.CurrentStep = 192
                            m_config.ResendSwitch = False
                            CmdPackage.CmdSendCountNow = 0
                        Else
                            Parameterlist.NextAction = 70
                        End If
                    Else

                    End If

                End If
            ' Searches for the device again at the upgrade baud rate. If the retries run out, the
            ' run ends.
            Case 25
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 70
                    CmdPackage.CmdSendCountNow = 0
                    Exit Sub
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = DeviceAddress
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                CmdPackage.CmdReceiveData.Clear()
                Dim transfile As New List(Of Byte)
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendpackdata As Byte() = AssembleCommandData1(192, CStr(CmdPackage.CmdArgs(0)), CStr(CmdPackage.CmdArgs(1)))
                transfile.AddRange(sendpackdata)
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送搜索命令!:", Color.Black, New Font("宋体", 8), sendpackdata), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 26
            ' A reply with 1 in byte 8 moves on to the erase. Any other reply goes back to case 25
            ' without adding to the count, so only timeouts use up this retry budget.
            Case 26
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 25
                    CmdPackage.CmdSendCountNow += 1
                Else
                    '发送完后直接判断 第一个条命令延时过后判断命令是否回复，超时跳转，未超时收到命令转下一步
                    If CmdPackage.CmdReceiveStatus Then
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 1 Then
                                Parameterlist.NextAction = 27
                                m_config.ResendSwitch = False
                                Parameterlist.CurrentStep = 197
                                Exit Sub
                            End If
                        Next
                        Parameterlist.NextAction = 25
                    Else

                    End If

                End If
            ' Sends command 197 with three CmdArgs. The log text labels argument 1 as the start
            ' address and argument 2 as the length. If the retries run out, the run goes to case
            ' 39 and moves on to the next device.
            Case 27 '开始擦除命令发送
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 195
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始擦除Flash数据。起始地址{CmdPackage.CmdArgs(1)}-长度：{CmdPackage.CmdArgs(2)}失败或超时!", Color.Black), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim transfile As New List(Of Byte)
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendpackdata As Byte() = AssembleCommandData1(197, CStr(CmdPackage.CmdArgs(0)), CStr(CmdPackage.CmdArgs(1)), CStr(CmdPackage.CmdArgs(2))) '擦除数据
                transfile.AddRange(sendpackdata)
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始擦除Flash数据。起始地址{CmdPackage.CmdArgs(1)}-长度：{CmdPackage.CmdArgs(2)}!", Color.Black), 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送擦除Flash数据命令。{ByteToString2(sendpackdata)}", Color.Black), 1)
                CmdPackage.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 28
            Case 28
                ' Writes the deadline and the current time to the console on every poll while the
                ' erase reply is awaited.
                Console.WriteLine($"{CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval)} <{Now}")
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 27
                    CmdPackage.CmdSendCountNow += 1
                Else
                    ' A reply with 0 in byte 8 moves on to the data packets at CurrentStep 195.
                    ' Any other reply resends the erase without adding to the count.
                    If CmdPackage.CmdReceiveStatus Then
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 0 Then
                                Parameterlist.NextAction = 29
                                Parameterlist.CurrentStep = 195
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        Next
                        Parameterlist.NextAction = 27
                    Else

                    End If

                End If
            Case 29
                ' CmdArgs(0) on this package must hold a SendFileconig. The packet list and
                ' CmdWriteIndex both belong to this package, so the index survives across calls
                ' until case 0 resets it.
                Dim sfcfg As SendFileconig = CType(CmdPackage.CmdArgs(0), SendFileconig)
                ' The end of the list is checked before the retry budget. An empty Sendlist
                ' therefore goes straight to the check step (case 32, CurrentStep 201).
                If CmdPackage.CmdWriteIndex > sfcfg.Sendlist.Count - 1 Then
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("升级数据发送完毕!", Color.Black), 1)
                    Parameterlist.NextAction = 32
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 201
                    Exit Sub
                End If
                ' When a packet fails, the run goes to case 39 and on to the next device. The
                ' index is raised before the log line, so the logged number is the failed packet's
                ' index plus one.
                If Not CmdPackage.CmdSendCountNow < CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    CmdPackage.CmdWriteIndex += 1
                    CmdPackage.CmdSendCountNow = 0
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送升级数据包失败【{CmdPackage.CmdWriteIndex.ToString}】失败或超时!", Color.Red), 1)
                    Exit Sub
                End If
                ' Each list entry pairs an Integer, sent as text, with the packet's bytes, sent as
                ' a hex string, in one command 195.
                Dim cellitem As (Integer, List(Of Byte)) = sfcfg.Sendlist(CmdPackage.CmdWriteIndex)

                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim transfile As New List(Of Byte)
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendpackdata As Byte() = AssembleCommandData1(195, CStr(cellitem.Item1), ByteArrayToHexString(cellitem.Item2.ToArray))  '发数据
                transfile.AddRange(sendpackdata)
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray) '最后处理
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"开始发送升级数据包【{CmdPackage.CmdWriteIndex.ToString}】!", Color.Blue), 1)
                ' The progress text shows the zero-based index of the packet about to be sent. For
                ' example, with 10 packets it shows 0/10 up to 9/10, and it never shows 10/10.
                SetUpgradeProgressProgressbar(Parameterlist.DataGrid, CStr(m_config.ReceiverAddress), CStr(m_config.DeviceType), $"{CmdPackage.CmdWriteIndex}/{sfcfg.Sendlist.Count}", Color.White, Nothing)
                CmdPackage.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 0)
                Parameterlist.NextAction = 30
            Case 30
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval) < Now Then
                    CmdPackage.CmdSendCountNow += 1
                    Parameterlist.NextAction = 29
                Else
                    ' Only a reply with 0 in byte 8 moves on to the next packet and resets the
                    ' count. Any other reply, or a timeout, resends the same packet with one more
                    ' attempt counted.
                    If CmdPackage.CmdReceiveStatus Then
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 0 Then
                                Parameterlist.NextAction = 29
                                CmdPackage.CmdWriteIndex += 1
                                CmdPackage.CmdSendCountNow = 0
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        Next
                        CmdPackage.CmdSendCountNow += 1
                        Parameterlist.NextAction = 29
                    Else

                    End If

                End If
            ' Counts one attempt and resends the current data packet.
            Case 31
                CmdPackage.CmdSendCountNow += 1
                Parameterlist.NextAction = 29
            ' Sends the check command once all packets are sent. If it fails, the run goes to case
            ' 39 and on to the next device.
            Case 32
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    m_config.ResendSwitch = False
                    Parameterlist.CurrentStep = 193
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("校验失败!", Color.Black), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim sendfileconfig As SendFileconig = CType(CmdPackage.CmdArgs(0), SendFileconig)
                ' Newtonsoft.Json turns this list into JSON array text. For example, a list of 3,
                ' 7 and 9 becomes "[3,7,9]", which is passed as the fifth command argument.
                Dim checklist As List(Of Integer) = CheckCommand(sendfileconfig)


                Dim transfile As New List(Of Byte)
                transfile.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut}) '设置校验
                ' Command 201 carries SendAddr, EndAddr and BlockLength from the same
                ' SendFileconig as the data packets, plus the JSON text.
                Dim sendpackdata As Byte() = AssembleCommandData1(201, CStr(sendfileconfig.SendAddr), CStr(sendfileconfig.EndAddr), CStr(sendfileconfig.BlockLength), JsonConvert.SerializeObject(checklist))  '发数据
                transfile.AddRange(sendpackdata)
                CmdPackage.CmdSendData = FillSendDataPacket(transfile.ToArray)   '最后处理
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送升级校验命令!", Color.Black), 1)

                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 33
            Case 33
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval) < Now Then
                    CmdPackage.CmdSendCountNow += 1
                    Parameterlist.NextAction = 32
                Else
                    ' A reply with 0 in byte 8 moves on to case 35 and selects CurrentStep 193 for
                    ' the final jump. Replies without a 0 count as a failed attempt.
                    If CmdPackage.CmdReceiveStatus Then
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 0 Then
                                Parameterlist.NextAction = 35
                                m_config.ResendSwitch = False
                                Parameterlist.CurrentStep = 193
                                Exit Sub
                            End If
                        Next
                        CmdPackage.CmdSendCountNow += 1
                        Parameterlist.NextAction = 32
                    Else

                    End If

                End If
            ' CurrentStep is already 193 here, so this resets the counter of the jump package and
            ' sets its CmdArgs(0) to 2. Case 36 builds its argument from a literal 2.
            Case 35
                CmdPackage.CmdSendCountNow = 0
                CmdPackage.CmdArgs(0) = 2
                Parameterlist.NextAction = 36
            ' This is the same jump command as case 13, but with argument 2 instead of 1. If it
            ' fails, the run goes to case 39 and on to the next device.
            Case 36
                If CmdPackage.CmdSendCountNow >= CmdPackage.CmdSendCount Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 192
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送跳转命令失败或超时！！", Color.Black), 1)
                    Exit Sub
                End If
                UdpTrans.m_ReceiveQueue.Clear()
                UdpTrans.m_ReceiveQueue.Add(CmdPackage)
                CmdPackage.setCmdReceiveStatus(False)
                Dim jumptrans As New List(Of Byte)
                jumptrans.AddRange(New Byte() {3, Parameterlist.Throughport, Parameterlist.NTimeOut})
                Dim sendpack As Byte() = AssembleCommandData1(Parameterlist.CurrentStep, CStr(2))
                jumptrans.AddRange(sendpack)
                CmdPackage.CmdSendData = FillSendDataPacket(jumptrans.ToArray)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{ByteToString2(sendpack)}", Color.Black), 1)
                CmdPackage.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, UdpTrans, CmdPackage, 1)
                Parameterlist.NextAction = 37
            ' A reply with 0 in byte 8 marks the device green and returns to case 0 at CurrentStep
            ' 192, which picks the next device. A timeout or any other reply goes to case 38.
            Case 37
                If CmdPackage.CmdSendTime.AddMilliseconds(CmdPackage.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 38
                Else
                    '发送完后直接判断 第一个条命令延时过后判断命令是否回复，超时跳转，未超时收到命令转下一步
                    If CmdPackage.CmdReceiveStatus Then
                        For Each celi In CmdPackage.CmdReceiveData
                            If celi.Item2(8) = 0 Then
                                SetUpgradeProgressProgressbar(Parameterlist.DataGrid, CStr(m_config.ReceiverAddress), CStr(m_config.DeviceType), "升级完成", Color.Green, Nothing)
                                Parameterlist.NextAction = 0
                                Parameterlist.CurrentStep = 192
                                Exit Sub
                            End If

                        Next
                        Parameterlist.NextAction = 38
                    Else

                    End If

                End If
            ' Counts one attempt and resends the jump.
            Case 38
                CmdPackage.CmdSendCountNow += 1
                Parameterlist.NextAction = 36
            ' The path for a failed device: it returns to case 0 at CurrentStep 192, so the run
            ' goes on with the next entry in the list.
            Case 39
                Parameterlist.NextAction = 0
                Parameterlist.CurrentStep = 192

            ' Ends the whole run. It resets the button and clears EnableFlag. NextAction stays at
            ' 70, so a later call would run this case again.
            Case 70
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"结束升级设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

        End Select

    End Sub

#End Region

End Class
