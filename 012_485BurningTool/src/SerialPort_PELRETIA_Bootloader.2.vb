' Implements RS-485 bootloader workflows on a SerialController: a blocking address-sweep search,
' step-driven state machines for plain, jump, read and timed search commands, parsing of search
' replies into a grid, and CRC16 per data block. Each state-machine method runs one step per call,
' chosen by Parameterlist.NextAction, and sets the next one, so the caller must keep calling.
' Every send follows the same order: set addresses in m_config, assemble the frame into
' CmdSendData, put the node in m_ReceiveQueue, clear its status, then send. ParseReceiveData
' appends accepted frames to the node's CmdReceiveData, and ParsingCommandResponse turns them into
' rows and clears the list.
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Text
Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader


    ''' <summary>
    ''' Linear search that returns the first entry whose key equals the workflow type, so a later
    ''' duplicate key is ignored. Returns Nothing when there is no match, and the callers here use
    ''' the result directly, so the current step must have an entry.
    ''' </summary>
    Public Function GetSendNode(ByVal g_WorkflowType As Integer, ByVal g_Cmdconfig As List(Of ValueTuple(Of Integer, Cmdconfig))) As Cmdconfig

        For Each item As ValueTuple(Of Integer, Cmdconfig) In g_Cmdconfig
            If item.Item1 = g_WorkflowType Then
                Return item.Item2 ' 返回与 g_WorkflowType 相同的 sendnode 实例
            End If
        Next


        Return Nothing ' 如果未找到相同的 sendnode，则返回 Nothing
    End Function

    ''' <summary>
    ''' Joins the byte lists of Sendlist in order into blocks of BlockLength bytes and returns one
    ''' CRC16 per block, with a shorter last block getting its own CRC. Example with BlockLength 4
    ''' and items of 2, 2 and 1 bytes: the first two items fill one block, which gets a CRC, and the
    ''' last byte forms a final 1-byte block, giving two checksums.
    ''' </summary>
    Public Function CheckCommand(ByVal SendFileconig As SendFileconig) As List(Of Integer)
        Dim resultPairList As New List(Of Byte)
        Dim CheckSumList As New List(Of Integer)
        Dim tempint As Integer = 0

        Dim BlockLength As Integer = SendFileconig.BlockLength

        For Each Newitem In SendFileconig.Sendlist
            If resultPairList.Count < BlockLength Then
                tempint = BlockLength - resultPairList.Count
                ' The whole item fits into the current block. Otherwise its bytes are added one by
                ' one, and each block they fill is closed inside the loop.
                If tempint >= Newitem.Item2.Count Then
                    resultPairList.AddRange(Newitem.Item2)
                Else
                    For i1 As Integer = 0 To Newitem.Item2.Count - 1

                        resultPairList.Add(Newitem.Item2(i1))
                        If resultPairList.Count = BlockLength Then
                            CheckSumList.Add(DataProcessing.GetCRC16(resultPairList.ToArray))
                            resultPairList.Clear()
                        End If
                    Next
                End If

            End If
            ' Closes a block that the whole-item branch filled exactly, so the next item starts an
            ' empty block.
            If resultPairList.Count = BlockLength Then
                CheckSumList.Add(DataProcessing.GetCRC16(resultPairList.ToArray))
                resultPairList.Clear()
            End If

        Next
        ' A non-empty tail gets its own checksum. An empty tail adds nothing, so an empty Sendlist
        ' returns an empty list.
        If resultPairList.Count > 0 Then
            If resultPairList.Count < BlockLength Then
                CheckSumList.Add(DataProcessing.GetCRC16(resultPairList.ToArray))
                resultPairList.Clear()
            End If
        End If
        Return CheckSumList
    End Function

    ''' <summary>
    ''' Dispatches on workflow type: &amp;HC0 runs the blocking search with the first configured
    ''' command, &amp;HC3 runs the upgrade, and &amp;HC6 does nothing.
    ''' </summary>
    Public Overrides Function MainProcess(ByVal g_WorkflowType As Integer, ByVal g_Cmdconfig As List(Of ValueTuple(Of Integer, Cmdconfig)), ParamArray ByVal args() As Object) As Boolean
        Select Case g_WorkflowType

            Case &HC0  ' 工作流程类型为搜索设备
                ' 处理搜索设备
                SearchEquipmentProcess(g_Cmdconfig(0).Item2, args)

            Case &HC3

                UpgradeProcess(g_Cmdconfig, args)

            Case &HC6

        End Select
    End Function

    Private Sub SerialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs)
    End Sub


#Region "搜索设备命令处理"

    ''' <summary>
    ''' Sweeps receiver addresses from args(4) to args(5). Each address is probed twice: once at
    ''' 2400 baud and once at the operation baud, with a 1-second wait and a parse after each send.
    ''' The sweep stops when the switch is cleared, when elapsed whole seconds reach args(0), or
    ''' when the start address passes the end address.
    ''' </summary>
    Public Overrides Function SearchEquipmentProcess(ByVal g_Cmdconfig As Cmdconfig, ParamArray ByVal args() As Object) As Boolean

        ' 检查串口
        Dim SerialPort As SerialController = CType(Me.m_Transmitter, SerialController)
        ' Positional contract for args: 0 time limit in seconds, 1 grid, 2 log box, 3 own address,
        ' 4 and 5 inclusive start and end address, 6 operation baud rate, 7 run button.
        Dim SearchNumber As Integer = CType(args(0), Integer)
        Dim BootAddress As Integer = 0

        Dim data_grid_view As DataGridView = args(1)
        Dim gRicText As RichTextBox = args(2)
        Dim MyAddress As Integer = args(3)
        Dim start_address_dec As Integer = args(4)
        Dim end_address_dec As Integer = args(5)
        Dim tempvar_OperationBaudRate As Integer = args(6)
        Dim run_button As Button = args(7) 'sender
        Dim start_time As DateTime = DateTime.Now
        Dim elapsed_time As Integer = 0
        m_config.SearchEquipmentProcessSwitch = True
        ' The node is added to the receive queue once, before the loop, so replies at both baud
        ' rates collect in the same CmdReceiveData.
        SerialPort.m_ReceiveQueue.Add(g_Cmdconfig)
        g_Cmdconfig.setCmdReceiveStatus(False)
        Do While (m_config.SearchEquipmentProcessSwitch = True AndAlso elapsed_time < SearchNumber)
            If start_address_dec > end_address_dec Then

                ' Leaving here after the last address resets the button, as the time-limit exit
                ' does.
                ResetButton(run_button)
                Return True
            End If
            ' CByte throws OverflowException for values outside 0–255, so both addresses must be
            ' within the byte range.
            m_config.MyAddress = CByte(MyAddress)
            m_config.ReceiverAddress = CByte(start_address_dec)
            AddQueue(gRicText, New RuningLogConfig("设置发送器波特率为2400!", Color.Black), 1)
            SerialPort.SetBaudRate(2400, 1)
            ' The frame is rebuilt for each address, after m_config has been updated for that
            ' address.
            Dim tempbyte As Byte() = AssembleCommandData(192, {CType(g_Cmdconfig.CmdArgs(0), String), CType(g_Cmdconfig.CmdArgs(1), String)})

            g_Cmdconfig.CmdSendData = tempbyte
            AddQueue(gRicText, New RuningLogConfig($"发送搜索命令!:{DataProcessing.ByteToString2(tempbyte)}", Color.Black), 1)
            g_SerialControllerSendData(gRicText, SerialPort, g_Cmdconfig, 1)
            DataProcessing.Delay(1000)
            ' When replies were parsed, CmdReceiveData is cleared, so the parse after the second
            ' send only sees newer replies.
            ParsingCommandResponse(g_Cmdconfig, data_grid_view, gRicText)

            AddQueue(gRicText, New RuningLogConfig($"设置发送器波特率为{tempvar_OperationBaudRate}!", Color.Black), 1)

            SerialPort.SetBaudRate(tempvar_OperationBaudRate, 1)
            AddQueue(gRicText, New RuningLogConfig($"发送搜索命令!{DataProcessing.ByteToString2(tempbyte)}", Color.Black), 1)

            g_SerialControllerSendData(gRicText, SerialPort, g_Cmdconfig, 1)
            DataProcessing.Delay(1000)
            ParsingCommandResponse(g_Cmdconfig, data_grid_view, gRicText)
            ' CInt rounds to the nearest whole second. The limit is checked only at the top of the
            ' loop, so one address pass, about 2 seconds, can overrun it.
            elapsed_time = CInt(DateTime.Now.Subtract(start_time).TotalSeconds)
            start_address_dec += 1
        Loop
        ' The button is clicked only if the loop ended with the switch still on, that is by time
        ' limit. An external stop through SetSearchEquipmentProcessSwitch(False) leaves the button
        ' alone.
        If m_config.SearchEquipmentProcessSwitch Then
            ResetButton(run_button)
        End If

    End Function
    ''' <summary>
    ''' Marshals to the button's UI thread with a synchronous Invoke, then simulates a click, so the
    ''' button's own Click handler runs.
    ''' </summary>
    Public Sub ResetButton(ByVal btn As Button)

        If btn.InvokeRequired Then
            Dim x As New delResetButton(AddressOf ResetButton)
            btn.Invoke(x, New Object() {btn})
        Else
            btn.PerformClick()
        End If
    End Sub
    ''' <summary>
    ''' Off the UI thread, the same call is handed to RuningLog.PostLatest under a key of grid,
    ''' address and device type. On the UI thread, the progress text is written into column 6 of the
    ''' matching rows.
    ''' </summary>
    Public Overrides Sub SetUpgradeProgressProgressbar(ByVal gTable As DataGridView, ByVal addr As String, ByVal devtype As String, ByVal val As String, ByVal bcolor As Color, Optional ByVal RText_OutputText As RichTextBox = Nothing)


        ' A disposed grid (form closed) makes the update a no-op instead of touching dead
        ' controls.
        If gTable.IsDisposed Then Return


        If gTable.InvokeRequired Then
            RuningLog.PostLatest(Tuple.Create(gTable, addr, devtype), Sub()
                                                                          SetUpgradeProgressProgressbar(gTable, addr, devtype, val, bcolor, RText_OutputText)
                                                                      End Sub)
        Else

            If Not IsNothing(RText_OutputText) Then
                ' The log shows the text before the first "/". For "3/120" it logs 3, and without
                ' a slash it logs the whole value.
                Dim str = val.Split("/"c)
                AddQueue(RText_OutputText, New RuningLogConfig($"开始发送升级数据包：【{str(0)}】!", Color.DarkGreen), 1)
            End If

            ' All rows whose column 2 equals the trimmed address and column 3 the trimmed type are
            ' updated, not just the first. The cell text itself is not trimmed.
            For i As Integer = 0 To gTable.Rows.Count - 1
                If addr.Trim.Equals(CType(gTable.Rows(i).Cells(2).Value.ToString, String)) AndAlso devtype.Trim.Equals(CType(gTable.Rows(i).Cells(3).Value.ToString, String)) Then

                    gTable.Rows(i).Cells(6).Value = val
                    gTable.Rows(i).Cells(6).Style.BackColor = bcolor

                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Decodes search replies. Byte 0 is the address, byte 2 the type and byte 8 the mode. Bytes 9
    ''' and 10 go to columns 8 and 7. Byte 11 gives the length N of an ID field at 12, the byte at
    ''' 12+N gives the version length, and the ASCII version follows. Example: N = 4 means ID bytes
    ''' 12–15, version length at 16 and version text from 17.
    ''' </summary>
    Public Sub ParsingCommandResponse(ByVal gCmdconfig As Cmdconfig, ByVal gTable As DataGridView, ByVal gRicText As RichTextBox)
        Dim return_BootAddress As Integer

        ' Re-enters itself on the log box's UI thread with a synchronous Invoke, so all grid
        ' changes happen on that thread.
        If gRicText.InvokeRequired Then
            Dim x As New delParsingCommandResponse(AddressOf ParsingCommandResponse)
            gRicText.Invoke(x, New Object() {gCmdconfig, gTable, gRicText})
        Else
            Dim numb = gCmdconfig.CmdReceiveData.Count
            Dim i3 As Boolean = False
            ' With no replies, nothing is changed or cleared.
            If numb >= 1 Then
                Select Case gCmdconfig.CmdValue

                    Case &HC0
                        Dim byte_leng As Integer
                        Dim i As Integer = 0

                        For j As Integer = 0 To gCmdconfig.CmdReceiveData.Count - 1

                            Dim rxdata = gCmdconfig.CmdReceiveData.Item(j)
                            byte_leng = rxdata.Item2(11)
                            Dim tempstr As Byte() = New Byte(byte_leng - 1) {}
                            Array.Copy(rxdata.Item2, 12, tempstr, 0, tempstr.Length)
                            Dim hexstr As String = DataProcessing.ByteArrayToHexString(tempstr)

                            ' Spaces are removed so the ID matches the form stored in column 9
                            ' when the row is created.
                            hexstr = hexstr.Replace(" ", "")

                            ' Starts as "no matching row". A match clears it, and if it is still
                            ' set after the scan, a new row is appended.
                            i3 = True

                            For i2 As Integer = 0 To gTable.Rows.Count - 1
                                byte_leng = rxdata.Item2(11)

                                ' A row counts as the same device only if address, type and hex ID
                                ' all match. Address alone is not enough.
                                If (gTable.Rows(i2).Cells(2).Value = rxdata.Item2(0) AndAlso gTable.Rows(i2).Cells(3).Value = rxdata.Item2(2) AndAlso hexstr.Trim.Equals(CType(gTable.Rows(i2).Cells(9).Value, String))) Then

                                    If rxdata.Item2(8) = 1 Then
                                        gTable.Rows(i2).Cells(5).Value = "Boot"
                                    ElseIf rxdata.Item2(8) = 2 Then
                                        gTable.Rows(i2).Cells(5).Value = "APP"
                                    Else
                                        gTable.Rows(i2).Cells(5).Value = "未知"
                                    End If
                                    ' Moves byte_leng from the ID length to the offset of the
                                    ' version-length byte.
                                    byte_leng += 12

                                    Dim versionLength As Integer = rxdata.Item2(byte_leng)

                                    Dim versionData As Byte() = New Byte(versionLength - 1) {}

                                    ' 从源字节数组中复制version对应的值到目标字节数组versionData中
                                    Try
                                        ' If the stated version length runs past the frame end,
                                        ' Array.Copy throws before copying anything. The exception
                                        ' is swallowed, so the zero-filled buffer is decoded.
                                        Array.Copy(rxdata.Item2, byte_leng + 1, versionData, 0, versionData.Length)
                                    Catch ex As Exception

                                    End Try

                                    gTable.Rows(i2).Cells(4).Value = Encoding.ASCII.GetString(versionData)

                                    gTable.Rows(i2).Cells(8).Value = rxdata.Item2(9)
                                    gTable.Rows(i2).Cells(7).Value = rxdata.Item2(10)
                                    i3 = False
                                    Exit For
                                End If
                            Next
                            If i3 Then
                                gTable.Rows.Add()
                                If rxdata.Item2(8) = 1 Then
                                    gTable.Rows(gTable.Rows.Count - 1).Cells(5).Value = "Boot"
                                ElseIf rxdata.Item2(8) = 2 Then
                                    gTable.Rows(gTable.Rows.Count - 1).Cells(5).Value = "APP"
                                Else
                                    gTable.Rows(gTable.Rows.Count - 1).Cells(5).Value = "未知"
                                End If
                                byte_leng += 12
                                Dim versionLength As Integer = rxdata.Item2(byte_leng)


                                Dim versionData As Byte() = New Byte(versionLength - 1) {}

                                ' 从源字节数组中复制version对应的值到目标字节数组versionData中
                                Try
                                    Array.Copy(rxdata.Item2, byte_leng + 1, versionData, 0, versionData.Length)
                                Catch ex As Exception

                                End Try

                                gTable.Rows(gTable.Rows.Count - 1).Cells(4).Value = Encoding.ASCII.GetString(versionData)

                                gTable.Rows(gTable.Rows.Count - 1).Cells(2).Value = rxdata.Item2(0)
                                gTable.Rows(gTable.Rows.Count - 1).Cells(3).Value = rxdata.Item2(2)
                                gTable.Rows(gTable.Rows.Count - 1).Cells(8).Value = rxdata.Item2(9)
                                gTable.Rows(gTable.Rows.Count - 1).Cells(7).Value = rxdata.Item2(10)
                                ' Column 0 gets the new row count, a 1-based serial number.
                                gTable.Rows(gTable.Rows.Count - 1).Cells(0).Value = gTable.Rows.Count
                                gTable.Rows(gTable.Rows.Count - 1).Cells(9).Value = hexstr
                            End If

                        Next


                        Exit Select
                    ' The other known command values need no decoding here; they only fall through
                    ' to the clearing below.
                    Case &HC1

                        Exit Select
                    Case &HC2

                        Exit Select
                    Case &HC3

                        Exit Select
                    Case &HC4

                        Exit Select
                    Case &HC5

                        Exit Select
                    Case &HC6

                        Exit Select
                    Case &HC7

                        Exit Select
                    Case &HC8

                        Exit Select
                    Case &HC9

                        Exit Select
                    ' Unknown command values return without clearing, so their replies stay in the
                    ' list.
                    Case Else
                        Return
                End Select
                ' Clearing prevents the same replies from being parsed again on the next call.
                gCmdconfig.CmdReceiveData.Clear()
                Return
            Else

            End If
        End If
    End Sub
    ''' <summary>
    ''' Accepts a frame only if DataProcessing.SumAndMod gives 0 over the whole frame. Byte 7 must
    ''' equal the node's command value, the low nibble of byte 1 must equal that of sent byte 1, and
    ''' byte 3 must equal sent byte 0. Example: sent byte 1 is &amp;H25 and reply byte 1 is
    ''' &amp;H15, so the low nibbles (5) match.
    ''' </summary>
    Public Overrides Function ParseReceiveData(ByVal gCmdconfig As Cmdconfig, ByVal data() As Byte) As Boolean
        If DataProcessing.SumAndMod(data) = 0 Then
            If data(7) = gCmdconfig.CmdValue Then
                If (data(1) And &HF) = (gCmdconfig.CmdSendData(1) And &HF) AndAlso gCmdconfig.CmdSendData(0) = data(3) Then

                    gCmdconfig.CmdReceiveData.Add(New ValueTuple(Of DateTime, Byte())(Now, data))

                    ' The status flag is what the workflow steps poll to learn that a reply has
                    ' arrived.
                    gCmdconfig.CmdReceiveStatus = True
                    Return True
                End If
                Return False
            Else

                ' A valid frame for a different command value also returns True, but it is not
                ' stored.
                Return True
            End If
        Else

            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs while UpgradeProcessSwitch is on and clears it after one pass over the rows.
    ''' For each checked row whose column 5 reads "Boot", it sends g_Cmdconfig at 2400 baud, waits 3
    ''' s, switches to 9600, waits 1 s and sends g_Cmdconfig again. Args are grid, log box and own
    ''' address.
    ''' </summary>
    Function WriteFlash(ByVal g_Cmdconfig As Cmdconfig, ParamArray args() As Object) As Boolean
        ' 检查串口
        Dim SerialPort As SerialController = CType(Me.m_Transmitter, SerialController)
        Dim BootAddress As Integer = 0

        Dim data_grid_view As DataGridView = args(0)
        Dim gRicText As RichTextBox = args(1)
        Dim MyAddress As Integer = args(2)

        Do While m_config.UpgradeProcessSwitch

            For Each row As DataGridViewRow In data_grid_view.Rows
                If row.Cells(0).Value = True Then

                    If row.Cells(5).Value = "Boot" Then
                        AddQueue(gRicText, New RuningLogConfig("设置发送器波特率为2400!", Color.Black), 1)

                        SerialPort.SetBaudRate(2400, 1)
                        g_Cmdconfig.CmdSendData = AssembleCommandData(193, {CStr(2)})

                        AddQueue(gRicText, New RuningLogConfig("发送跳转APP命令!", Color.Black), 1)

                        g_SerialControllerSendData(gRicText, SerialPort, g_Cmdconfig, 1)
                        DataProcessing.Delay(3000)
                        AddQueue(gRicText, New RuningLogConfig("设置发送器波特率为9600!", Color.Black), 1)

                        SerialPort.SetBaudRate(9600, 1)
                        AddQueue(gRicText, New RuningLogConfig("下发擦除Flash命令!", Color.Black), 1)

                        g_Cmdconfig.CmdSendData = AssembleCommandData(197, {CStr(2)})
                        DataProcessing.Delay(1000)

                        g_SerialControllerSendData(gRicText, SerialPort, g_Cmdconfig, 1)
                    End If

                End If
            Next
            m_config.UpgradeProcessSwitch = False

        Loop

    End Function

    ''' <summary>
    ''' Clearing the switch stops the SearchEquipmentProcess loop at its next check. Because the
    ''' switch is then off, that method skips its final ResetButton.
    ''' </summary>
    Public Overrides Sub SetSearchEquipmentProcessSwitch(ByVal iswitch As Boolean)
        m_config.SearchEquipmentProcessSwitch = iswitch
    End Sub


#End Region

    ''' <summary>
    ''' Steps through &amp;H0 (reset switches and receive flag), then &amp;H1 (resolve address,
    ''' build the node's command from all its CmdArgs, send), then &amp;H5 (log, clear the search
    ''' switch, and clear isRuning and EnableFlag). No step waits for a reply before finishing.
    ''' </summary>
    Public Overrides Sub WorkflowTypeNone(ByVal Parameterlist As Parameterlist, ByRef isRuning As Boolean)


        Dim m_sendNode As Cmdconfig = GetSendNode(Parameterlist.CurrentStep,
                                     Parameterlist.ProcessList)
        Dim SerialPort As SerialController = CType(Me.m_Transmitter, SerialController)

        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim arlen As Integer = 0
        Dim ReceivingAddress As Integer = 0
        Dim tempbyte() As Byte
        Dim tempstringList As New List(Of String)
        Select Case Parameterlist.NextAction

            Case &H0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = &H1
                m_config.SingleSwitch = False
                SerialPort.m_SpecialReceiveFlag = -1
                Return
            Case &H1
                ReceivingAddress = GetReceivingAddress(Parameterlist)


                ' GetReceivingAddress returns -1 when it has no address, and the workflow jumps
                ' straight to the finish step.
                If ReceivingAddress = -1 Then
                    Parameterlist.NextAction = &H5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("未找读取设备地址！请将读接收起始地址 设置为目标地址", Color.Red), 1)
                    Return

                End If
                m_config.MyAddress = CByte(Parameterlist.StartAddress)
                m_config.ReceiverAddress = CByte(ReceivingAddress)
                m_config.DeviceType = CByte(Parameterlist.DeviceType)

                For Each item In m_sendNode.CmdArgs
                    tempstringList.Add(CType(item, String))
                Next
                tempbyte = AssembleCommandData1(m_sendNode.CmdValue, tempstringList.ToArray)

                m_sendNode.CmdSendData = tempbyte
                ' The queue is emptied first so only this node is in the receive queue for the
                ' send.
                SerialPort.m_ReceiveQueue.Clear()
                SerialPort.m_ReceiveQueue.Add(m_sendNode)
                m_sendNode.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送命令!:{DataProcessing.ByteToString2(tempbyte)}", Color.Black), 1)

                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialPort, m_sendNode, 1)
                Parameterlist.NextAction = &H5

                Return
            Case &H5
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("发送完毕!", Color.Black), 1)

                SetSearchEquipmentProcessSwitch(False)
                isRuning = False
                Parameterlist.EnableFlag = False
        End Select
        Return
    End Sub
    ''' <summary>
    ''' Handles two paths chosen by the starting NextAction. The jump path runs &amp;H1 (send,
    ''' counting retries), then &amp;HB (wait for a reply), then &amp;HD on success or &amp;HC to
    ''' count a failed try. The read path runs &amp;H2 (send command 196), then &amp;H5 (finish).
    ''' Each call does one step.
    ''' </summary>
    Public Overrides Sub OrdinaryOccurrenceCommand(ByVal Parameterlist As Parameterlist)


        Dim m_sendNode As Cmdconfig = GetSendNode(Parameterlist.CurrentStep,
                                     Parameterlist.ProcessList)
        Dim SerialPort As SerialController = CType(Me.m_Transmitter, SerialController)


        Dim ReceivingAddress As Integer = 0
        Dim tempbyte As Byte()
        Select Case Parameterlist.NextAction

            Case &H0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = &H1
                m_config.SingleSwitch = False
                SerialPort.m_SpecialReceiveFlag = -1
                Return

            Case &H1

                ' Retry limit: once the send count reaches CmdSendCount, the jump is abandoned
                ' with step &H27 and the failure is logged.
                If m_sendNode.CmdSendCountNow >= m_sendNode.CmdSendCount Then
                    Parameterlist.NextAction = &H27
                    Parameterlist.CurrentStep = &HC0

                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("跳转失败或跳转超时！！", Color.Red), 1)
                    Return
                End If
                SerialPort.m_ReceiveQueue.Clear()
                SerialPort.m_ReceiveQueue.Add(m_sendNode)
                m_sendNode.setCmdReceiveStatus(False)


                tempbyte = AssembleCommandData1(Parameterlist.CurrentStep, {CStr(1)})

                m_sendNode.CmdSendData = tempbyte


                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送跳转命令!{DataProcessing.ByteToString2(tempbyte)}", Color.Black), 1)
                m_sendNode.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialPort, m_sendNode, 1)
                ' No Return is needed; the next call handles the receive step.
                Parameterlist.NextAction = &HB ' 0X0B  跳转指令接收


            Case &HB ' 0X0B  跳转指令接收


                ' On receive timeout, goes to &HC so the attempt is counted.
                If IsWorkflowReceiveTimeout(m_sendNode) Then

                    Parameterlist.NextAction = &HC
                    Return
                End If

                If m_sendNode.CmdReceiveStatus Then
                    For Each item In m_sendNode.CmdReceiveData
                        ' Any reply with byte 8 equal to 0 counts as a successful jump. If replies
                        ' came but none has 0, the attempt is counted as failed.
                        If item.Item2(8) = 0 Then
                            Parameterlist.NextAction = &HD ' 0X0D
                            Parameterlist.CurrentStep = &HC0
                            m_config.ResendSwitch = False

                            Return
                        End If
                    Next
                    Parameterlist.NextAction = &HC
                    Return
                End If
                ' With no reply and no timeout yet, the step stays at &HB and is polled again next
                ' call.
                Exit Select


            Case &HC ' 0X0C

                Parameterlist.NextAction = &H1  ' 0X01 跳转指令

                ' This increment is what the retry limit in step &H1 compares against
                ' CmdSendCount.
                m_sendNode.CmdSendCountNow += 1

                Exit Select

            Case &HD ' 0X0D

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)

                SerialPort.SetBaudRate(Parameterlist.BootBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = &HC0
                ' The retry count is reset so the next command starts with a fresh budget at the
                ' boot baud rate.
                m_sendNode.CmdSendCountNow = 0
                Parameterlist.NextAction = &HE ' 0X0E

                Exit Select

            Case &H2 ' 0x02 获取设备BOOT地址

                ReceivingAddress = GetReceivingAddress(Parameterlist)


                If ReceivingAddress = -1 Then
                    Parameterlist.NextAction = &H5

                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("未找读取设备地址！请将读接收起始地址 设置为目标地址", Color.Red), 1)
                    Return
                End If
                m_config.MyAddress = CByte(Parameterlist.StartAddress)
                m_config.ReceiverAddress = CByte(ReceivingAddress)
                m_config.DeviceType = CByte(Parameterlist.DeviceType)

                ' Read command 196 uses the node's first two arguments. The next step, &H5, ends
                ' the workflow without waiting for a reply.
                tempbyte = AssembleCommandData1(196, {CType(m_sendNode.CmdArgs(0), String), CType(m_sendNode.CmdArgs(1), String)})

                m_sendNode.CmdSendData = tempbyte
                SerialPort.m_ReceiveQueue.Clear()
                SerialPort.m_ReceiveQueue.Add(m_sendNode)
                m_sendNode.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送读取设备命令!:{DataProcessing.ByteToString2(tempbyte)}", Color.Black), 1)

                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialPort, m_sendNode, 1)

                Parameterlist.NextAction = &H5


            Case &H5
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("读取设备结束!", Color.Black), 1)
                ' Clicks the run button through ResetButton, then disables the workflow.
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

            Case &H3, &H4

        End Select
        Return
    End Sub

    ''' <summary>
    ''' Alternates addressed and group searches within a time budget. &amp;H1 sets the boot baud.
    ''' &amp;H2 sends an addressed search, and &amp;H3 parses replies until a timeout, then &amp;H4
    ''' parses again. &amp;H6 rebuilds the command with SingleSwitch on, &amp;H7 sends it again and
    ''' &amp;H8 waits. &amp;H9 returns to &amp;H2 for the next address. &amp;H5 ends.
    ''' </summary>
    Public Overrides Sub NewBootSearchEquipmentProcess(ByVal Parameterlist As Parameterlist)

        Dim m_sendNode As Cmdconfig = GetSendNode(Parameterlist.CurrentStep,
                                     Parameterlist.ProcessList)
        Dim SerialPort As SerialController = CType(Me.m_Transmitter, SerialController)


        Dim ReceivingAddress As Integer = 0
        Dim tempbyte As Byte()
        Select Case Parameterlist.NextAction

            Case &H0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = &H1
                m_config.SingleSwitch = False
                SerialPort.m_SpecialReceiveFlag = -1
                Return



            Case &H1
                SerialPort.SetBaudRate(Parameterlist.BootBaudRate, 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"设置发送器波特率为{Parameterlist.BootBaudRate}!", Color.Black), 1)
                Parameterlist.NextAction = &H2 '0X02
            Case &H2
                ' Overall budget: with CmdSendcontinueTime 30, any pass starting more than 30
                ' seconds after the node was created goes to &H5.
                If m_sendNode.NodeCreateTime.AddSeconds(m_sendNode.CmdSendcontinueTime) < Now Then
                    Parameterlist.NextAction = &H5 '0X05
                    Return

                End If

                ReceivingAddress = GetReceivingAddress(Parameterlist)


                ' -1 means the search range is used up, so the search ends instead of sending.
                If ReceivingAddress = -1 Then
                    Parameterlist.NextAction = &H5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("搜索范围长度为0停止搜索", Color.Red), 1)
                    Return

                End If
                m_config.MyAddress = CByte(Parameterlist.StartAddress)
                m_config.ReceiverAddress = CByte(ReceivingAddress)
                m_config.DeviceType = CByte(Parameterlist.DeviceType)
                tempbyte = AssembleCommandData(192, {CType(m_sendNode.CmdArgs(0), String), CType(m_sendNode.CmdArgs(1), String)})

                m_sendNode.CmdSendData = tempbyte
                SerialPort.m_ReceiveQueue.Clear()
                SerialPort.m_ReceiveQueue.Add(m_sendNode)
                m_sendNode.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"发送搜索命令!:{DataProcessing.ByteToString2(tempbyte)}", Color.Black), 1)

                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialPort, m_sendNode, 1)
                Parameterlist.NextAction = &H3

            Case &H3

                ' Per-send window: if sent at time t with CmdReceiveTimeout 500, replies are
                ' waited for until t + 0.5 s.
                If m_sendNode.CmdSendTime.AddMilliseconds(m_sendNode.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = &H4
                    Return
                End If

                If SerialPort.IsSearchReceiveSilentTimeout(m_sendNode) Then
                    Parameterlist.NextAction = &H4
                    Return
                End If
                If m_sendNode.CmdReceiveStatus = True Then
                    ' Parses as replies come in but stays in &H3, so later replies within the
                    ' window are parsed too.
                    ParsingCommandResponse(m_sendNode, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                    Return
                End If
            Case &H4


                ' A final parse picks up replies that arrived after the last poll in &H3.
                ParsingCommandResponse(m_sendNode, Parameterlist.DataGrid, Parameterlist.RText_OutputText)


                Parameterlist.NextAction = &H6
                Return


            Case &H6

                ' The flag is set before the frame is rebuilt, so the group-send frame is
                ' assembled with SingleSwitch on.
                m_config.SingleSwitch = True

                tempbyte = AssembleCommandData(192, {CType(m_sendNode.CmdArgs(0), String), CType(m_sendNode.CmdArgs(1), String)})

                m_sendNode.CmdSendData = tempbyte
                Parameterlist.NextAction = &H7
                Return

            Case &H7
                ' The group send obeys the same overall budget as the addressed send.
                If m_sendNode.NodeCreateTime.AddSeconds(m_sendNode.CmdSendcontinueTime) < Now Then
                    Parameterlist.NextAction = &H5
                    Return
                End If

                SerialPort.m_ReceiveQueue.Clear()
                SerialPort.m_ReceiveQueue.Add(m_sendNode)
                m_sendNode.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"群发送搜索命令!:{DataProcessing.ByteToString2(m_sendNode.CmdSendData)}", Color.Black), 1)

                g_SerialControllerSendData(Parameterlist.RText_OutputText, SerialPort, m_sendNode, 1)

                Parameterlist.NextAction = &H8

            Case &H8

                ' Waits out the receive window for the group send. This step does not parse
                ' replies.
                If m_sendNode.CmdSendTime.AddMilliseconds(m_sendNode.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = &H9
                    Return
                End If

                If SerialPort.IsSearchReceiveSilentTimeout(m_sendNode) Then
                    Parameterlist.NextAction = &H9
                    Return
                End If

            Case &H9 ' 0X09

                ' SingleSwitch is turned off so step &H2 assembles an addressed frame again for
                ' the next receiving address.
                Parameterlist.NextAction = &H2
                m_config.SingleSwitch = False

            Case &H5


                ' Ends the search: logs, clicks the run button through ResetButton and disables
                ' the workflow.
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束搜索设备!", Color.Black), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False

        End Select

        Return

    End Sub
End Class
