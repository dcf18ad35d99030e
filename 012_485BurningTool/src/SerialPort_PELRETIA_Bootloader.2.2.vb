' Drives a serial bootloader link to devices listed in a DataGridView. It searches addresses for
' devices, turns their search replies into grid rows, and sends jump, erase and read commands.
' Most sends follow one order: set the m_config addresses, build a frame with AssembleCommandData
' or AssembleCommandData1, store it in the Cmdconfig's CmdSendData, register that Cmdconfig in
' m_Transmitter's receive queue, reset its receive status, then send. ParseReceiveData files
' matching incoming frames into the registered Cmdconfig's CmdReceiveData, and
' ParsingCommandResponse later turns them into grid rows and clears them. The Parameterlist
' methods run one NextAction case per call and store the next one, so progress depends on repeated
' calls; each of their case 5 branches clears EnableFlag.
Imports System.IO.Ports

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    ''' <summary>
    ''' Computes one CRC16 per BlockLength-sized block of the concatenated Item2 payloads in
    ''' Sendlist, and a shorter final block gets its own CRC. Example with BlockLength 4 and two
    ''' 3-byte items a and b: a fits whole, leaving one free byte. b then overflows, so a1 a2 a3 b1
    ''' is hashed and cleared. b2 b3 remain and are hashed after the loop, giving two CRCs.
    ''' </summary>
    Public Function CheckCommand(ByVal SendFileconig As SendFileconig) As List(Of Integer)
        Dim CRCList As New List(Of Integer)
        Dim DataList As New List(Of Byte)
        Dim DataLen As Integer = 0
        Dim Maxfixlen As Integer = SendFileconig.BlockLength
        For Each item In SendFileconig.Sendlist
            ' A full buffer is always hashed and cleared as soon as it fills, so the buffer has
            ' room here whenever BlockLength is positive.
            If DataList.Count < Maxfixlen Then
                DataLen = Maxfixlen - DataList.Count
                ' The whole item fits in the remaining room and is appended at once; if that fills
                ' the block exactly, it is hashed just after this If.
                If DataLen >= item.Item2.Count Then
                    DataList.AddRange(item.Item2)
                Else

                    ' The item overflows the current block, so it is copied byte by byte and a
                    ' block is closed each time the buffer reaches Maxfixlen. One long item can
                    ' therefore yield several CRCs and still leave a partial remainder.
                    For j As Integer = 0 To item.Item2.Count - 1

                        DataList.Add(item.Item2(j))
                        If DataList.Count = Maxfixlen Then
                            CRCList.Add(DataProcessing.GetCRC16(DataList.ToArray))
                            DataList.Clear()
                        End If
                    Next
                End If

            End If
            '累计一个数据块 将长度会清零 并不累加当前的数据
            If DataList.Count = Maxfixlen Then
                CRCList.Add(DataProcessing.GetCRC16(DataList.ToArray))
                DataList.Clear()
            End If
        Next

        ' A trailing partial block still gets a CRC; an empty remainder adds none.
        If DataList.Count > 0 AndAlso DataList.Count < Maxfixlen Then
            CRCList.Add(DataProcessing.GetCRC16(DataList.ToArray))
            DataList.Clear()
        End If
        Return CRCList
    End Function

    ''' <summary>
    ''' Dispatches on the workflow code: 192 runs the address search with the first command's
    ''' config, and 195 runs the upgrade process. Every other code, 198 included, does nothing here.
    ''' </summary>
    Public Overrides Function MainProcess(ByVal g_WorkflowType As Integer, ByVal g_Cmdconfig As List(Of (Integer, Cmdconfig)), ParamArray args() As Object) As Boolean
        Select Case g_WorkflowType
            Case 192
                SearchEquipmentProcess(g_Cmdconfig(0).Item2, args)
            Case 195

                Call UpgradeProcess(g_Cmdconfig, args)
            Case 198
        End Select

    End Function

    Private Sub SerialPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)

    End Sub

    Overrides Function SearchEquipmentProcess(ByVal g_Cmdconfig As Cmdconfig, ByVal ParamArray args() As Object) As Boolean
        Dim g_SerialController As SerialController = m_Transmitter

        ' args order: search time limit in seconds, result grid, log box, master address, first
        ' and last receiver address, host startup baud rate, and the button to click when done.
        Dim Searchtime As Integer = args(0)
        Dim g_DataGrid As DataGridView = args(1) '表格
        Dim g_RText_OutputText As RichTextBox = args(2) ' 执行日志
        Dim MasterAddress As Integer = args(3)
        Dim StartADDRESS As Integer = args(4)
        Dim HostEndAddress As Integer = args(5)
        Dim HostStartupRate As Integer = args(6)
        Dim btn As Button = args(7)
        Dim Startdate As Date = Date.Now
        Dim Searchtime2 As Integer = 0
        m_config.SearchEquipmentProcessSwitch = True
        ' The command is registered once before the sweep, so replies for every probed address
        ' collect in the same Cmdconfig; ParsingCommandResponse empties that list after each
        ' parse.
        g_SerialController.m_ReceiveQueue.Add(g_Cmdconfig)
        g_Cmdconfig.setCmdReceiveStatus(False)
        ' The loop stops when the time limit is reached or when SearchEquipmentProcessSwitch is
        ' cleared from elsewhere.
        Do While m_config.SearchEquipmentProcessSwitch AndAlso Searchtime2 < Searchtime

            ' Running past the end address returns True at once, and ResetButton is not called on
            ' this path.
            If StartADDRESS > HostEndAddress Then
                Return True
            End If
            ' The addresses are set before AssembleCommandData runs, so each iteration builds its
            ' frame after the new receiver address is in place.
            m_config.MyAddress = MasterAddress
            m_config.ReceiverAddress = StartADDRESS

            AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"设置发送器波特率为2400!", Drawing.Color.Black}), 1)
            Call g_SerialController.SetBaudRate(2400, 1)
            Dim g_SendData() As Byte = AssembleCommandData(192, g_Cmdconfig.CmdArgs(0), g_Cmdconfig.CmdArgs(1))
            g_Cmdconfig.CmdSendData = g_SendData
            AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"发送搜索命令!:{DataProcessing.ByteToString2(g_SendData)}", Drawing.Color.Black}), 1)
            ' The same frame is sent first at 2400 baud and then at HostStartupRate. Each send is
            ' followed by a one-second wait and a parse, so devices listening at either rate can
            ' be recorded.
            g_SerialControllerSendData(g_RText_OutputText, g_SerialController, g_Cmdconfig, 1)
            DataProcessing.Delay(1000)
            ParsingCommandResponse(g_Cmdconfig, g_DataGrid, g_RText_OutputText)
            AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"设置发送器波特率为{HostStartupRate}!", Drawing.Color.Black}), 1)
            Call g_SerialController.SetBaudRate(HostStartupRate, 1)
            AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"发送搜索命令!{DataProcessing.ByteToString2(g_SendData)}", Drawing.Color.Black}), 1)
            g_SerialControllerSendData(g_RText_OutputText, g_SerialController, g_Cmdconfig, 1)
            DataProcessing.Delay(1000)
            ParsingCommandResponse(g_Cmdconfig, g_DataGrid, g_RText_OutputText)

            ' Elapsed time is the TotalSeconds Double converted to Integer, so it is rounded; for
            ' example, 2.6 s counts as 3 against Searchtime.
            Searchtime2 = Date.Now.Subtract(Startdate).TotalSeconds
            StartADDRESS += 1
        Loop
        ' The button is clicked only when the loop ended with the switch still on, such as on
        ' timeout. A search stopped through SetSearchEquipmentProcessSwitch(False) leaves the
        ' button alone.
        If m_config.SearchEquipmentProcessSwitch Then ResetButton(btn)

    End Function
    ''' <summary>
    ''' Simulates a click from any thread. Off the UI thread, it re-enters itself through the
    ''' button's Invoke, and on the UI thread PerformClick raises the button's Click handlers.
    ''' </summary>
    Public Sub ResetButton(ByVal [btn] As Button)
        If btn.InvokeRequired Then
            Dim d As New delResetButton(AddressOf ResetButton)
            btn.Invoke(d, New Object() {btn})
        Else
            [btn].PerformClick()
        End If

    End Sub

    ''' <summary>
    ''' Marshals to the grid's thread, then writes val and bcolor into column 6 of every row whose
    ''' column 2 equals the trimmed addr and whose column 3 equals the trimmed devtype.
    ''' </summary>
    Public Overrides Sub SetUpgradeProgressProgressbar(ByVal gTable As DataGridView, ByVal addr As String, ByVal devtype As String, ByVal val As String, ByVal bcolor As Drawing.Color, Optional ByVal RText_OutputText As RichTextBox = Nothing)
        If gTable.InvokeRequired Then
            Dim d As New delSetUpgradeProgressProgressbar(AddressOf SetUpgradeProgressProgressbar)
            gTable.Invoke(d, New Object() {gTable, addr, devtype, val, bcolor, RText_OutputText})
        Else
            Dim ValParts() As String
            ' Logging happens only when a log box is passed, and it shows the text before the
            ' first '/', so a val of "3/10" logs packet 3.
            If Not IsNothing(RText_OutputText) Then
                ValParts = val.Split("/"c)
                AddQueue(RText_OutputText, New RuningLogConfig(New Object() {$"开始发送升级数据包：【{ValParts(0)}】!", Drawing.Color.DarkGreen}), 1)
            End If
            For i As Integer = 0 To gTable.Rows.Count - 1
                If addr.Trim.Equals(gTable.Rows(i).Cells(2).Value.ToString) AndAlso devtype.Trim.Equals(gTable.Rows(i).Cells(3).Value.ToString) Then
                    gTable.Rows(i).Cells(6).Value = val
                    gTable.Rows(i).Cells(6).Style.BackColor = bcolor
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs on the log box's thread. Only replies to command 192 are turned into rows; for other
    ''' command codes nothing is parsed and CmdReceiveData is left as it is.
    ''' </summary>
    Public Sub ParsingCommandResponse(ByVal gCmdconfig As Cmdconfig, ByVal gTable As DataGridView, ByVal gRicText As RichTextBox)
        If gRicText.InvokeRequired Then
            Dim d As New delParsingCommandResponse(AddressOf ParsingCommandResponse)
            gRicText.Invoke(d, New Object() {gCmdconfig, gTable, gRicText})
        Else
            ' With no stored replies, the method returns without touching the grid.
            Dim Cmdcount As Integer = gCmdconfig.CmdReceiveData.Count
            Dim IfAdd As Boolean = False
            Dim DatetienRow As Integer = 0
            If Cmdcount < 1 Then
                Return
            End If
            Select Case gCmdconfig.CmdValue
                Case 192

                    For i As Integer = 0 To gCmdconfig.CmdReceiveData.Count - 1 Step 1
                        Dim RecivData = gCmdconfig.CmdReceiveData(i)
                        ' Reply layout read below: byte 0 address, byte 2 device type, byte 8
                        ' mode, bytes 9 and 10 into columns 8 and 7, byte 11 version length N,
                        ' then N version bytes, then a name-length byte M and M ASCII name bytes.
                        ' With N = 4, the version is bytes 12–15, the name length is byte 16 and
                        ' the name starts at byte 17.
                        Dim Datelen As Integer = RecivData.Item2(11)
                        Dim VersionByte(Datelen - 1) As Byte
                        Array.Copy(RecivData.Item2, 12, VersionByte, 0, VersionByte.Length)
                        ' The version bytes become a hex string that is stored in column 9 and is
                        ' part of a row's identity.
                        Dim Str As String = DataProcessing.ByteArrayToHexString(VersionByte)

                        IfAdd = True
                        ' A row matches only when address, device type and version string all
                        ' agree. A match is updated in place, so repeated replies from one device
                        ' do not add rows.
                        For j As Integer = 0 To gTable.Rows.Count - 1
                            Datelen = RecivData.Item2(11)
                            If gTable.Rows(j).Cells(2).Value = RecivData.Item2(0) AndAlso gTable.Rows(j).Cells(3).Value = RecivData.Item2(2) AndAlso Str.Trim.Equals(gTable.Rows(j).Cells(9).Value) Then

                                If RecivData.Item2(8) = 1 Then
                                    gTable.Rows(j).Cells(5).Value = "Boot"
                                ElseIf RecivData.Item2(8) = 2 Then
                                    gTable.Rows(j).Cells(5).Value = "APP"
                                Else
                                    gTable.Rows(j).Cells(5).Value = "未知"
                                End If
                                ' Datelen now points at the name-length byte.
                                Datelen = Datelen + 12
                                Dim ParlyByte2(RecivData.Item2(Datelen) - 1) As Byte
                                ' If the reply is shorter than its name length claims, Array.Copy
                                ' throws before copying, the exception is discarded, and the
                                ' all-zero buffer decodes to NUL characters.
                                Try
                                    Array.Copy(RecivData.Item2, Datelen + 1, ParlyByte2, 0, ParlyByte2.Length)
                                Catch ex As Exception

                                End Try
                                gTable.Rows(j).Cells(4).Value = System.Text.Encoding.ASCII.GetString(ParlyByte2)
                                gTable.Rows(j).Cells(8).Value = RecivData.Item2(9)
                                gTable.Rows(j).Cells(7).Value = RecivData.Item2(10)
                                IfAdd = False
                                Exit For
                            End If
                        Next


                        ' No row matched, so a new row is appended; column 0 gets the new row
                        ' count as a 1-based serial number.
                        If IfAdd Then
                            gTable.Rows.Add()

                            If RecivData.Item2(8) = 1 Then
                                gTable.Rows(gTable.Rows.Count - 1).Cells(5).Value = "Boot"
                            ElseIf RecivData.Item2(8) = 2 Then
                                gTable.Rows(gTable.Rows.Count - 1).Cells(5).Value = "APP"
                            Else
                                gTable.Rows(gTable.Rows.Count - 1).Cells(5).Value = "未知"
                            End If
                            Datelen = Datelen + 12
                            Dim ParlyByte2(RecivData.Item2(Datelen) - 1) As Byte
                            DatetienRow = RecivData.Item2(11)
                            Try
                                Array.Copy(RecivData.Item2, Datelen + 1, ParlyByte2, 0, ParlyByte2.Length)
                            Catch ex As Exception

                            End Try

                            gTable.Rows(gTable.Rows.Count - 1).Cells(4).Value = System.Text.Encoding.ASCII.GetString(ParlyByte2)
                            gTable.Rows(gTable.Rows.Count - 1).Cells(2).Value = RecivData.Item2(0)
                            gTable.Rows(gTable.Rows.Count - 1).Cells(3).Value = RecivData.Item2(2)
                            gTable.Rows(gTable.Rows.Count - 1).Cells(8).Value = RecivData.Item2(9)
                            gTable.Rows(gTable.Rows.Count - 1).Cells(7).Value = RecivData.Item2(10)
                            gTable.Rows(gTable.Rows.Count - 1).Cells(0).Value = gTable.Rows.Count
                            gTable.Rows(gTable.Rows.Count - 1).Cells(9).Value = Str
                        End If
                    Next

                    ' Clearing after parsing means each reply is handled once, so polling this
                    ' method during a wait does not add a device twice.
                    gCmdconfig.CmdReceiveData.Clear()
                Case 193

                Case 194

                Case 195

                Case 196

                Case 197

                Case 198

                Case 199

                Case 200

                Case 201

            End Select


        End If
    End Sub
    ''' <summary>
    ''' A frame is considered only when SumAndMod over all its bytes returns 0. A frame for the
    ''' awaited command (byte 7) is stored with a timestamp, and the received flag is set, only if
    ''' the low nibble of byte 1 matches the sent frame's byte 1 and byte 3 equals the sent byte 0;
    ''' otherwise it returns False. A valid frame for a different command returns True but is not
    ''' stored.
    ''' </summary>
    Overrides Function ParseReceiveData(ByVal gCmdconfig As Cmdconfig, ByVal data() As Byte) As Boolean
        Dim Sum As Byte = DataProcessing.SumAndMod(data)
        If Sum = 0 Then
            If data(7) = gCmdconfig.CmdValue Then
                If (data(1) And &HF) = (gCmdconfig.CmdSendData(1) And &HF) Then
                    If gCmdconfig.CmdSendData(0) = data(3) Then
                        gCmdconfig.CmdReceiveData.Add((Now, data))
                        gCmdconfig.CmdReceiveStatus = True
                        Return True
                    End If
                End If
                Return False
            Else
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' args order: grid, log box, resend count. For each checked row in Boot mode, it sets 2400
    ''' baud and sends command 193 with argument 2. After 3 s it switches to 9600 baud, then waits 1
    ''' s and sends command 197. Checked rows in any other mode are passed over.
    ''' </summary>
    Function WriteFlash(ByVal g_Cmdconfig As Cmdconfig, ByVal ParamArray args() As Object) As Boolean
        Dim g_SerialController As SerialController = m_Transmitter
        Dim g_DataGrid As DataGridView = args(0)
        Dim g_RText_OutputText As RichTextBox = args(1)
        Dim MaxResendCount As Integer = args(2)
        Dim g_SendData() As Byte

        Do While m_config.UpgradeProcessSwitch
            For Each rw As DataGridViewRow In g_DataGrid.Rows
                If rw.Cells(0).Value = True Then
                    '           执行升级

                    If rw.Cells(5).Value = "Boot" Then
                        AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"设置发送器波特率为2400!", Drawing.Color.Black}), 1)
                        Call g_SerialController.SetBaudRate(2400, 1)
                        g_SendData = AssembleCommandData(193, 2)
                        g_Cmdconfig.CmdSendData = g_SendData
                        AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"发送跳转APP命令!", Drawing.Color.Black}), 1)
                        g_SerialControllerSendData(g_RText_OutputText, g_SerialController, g_Cmdconfig, 1)
                        DataProcessing.Delay(3000)
                        AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"设置发送器波特率为9600!", Drawing.Color.Black}), 1)
                        Call g_SerialController.SetBaudRate(9600, 1)



                        AddQueue(g_RText_OutputText, New RuningLogConfig(New Object() {$"下发擦除Flash命令!", Drawing.Color.Black}), 1)
                        g_SendData = AssembleCommandData(197, 2)
                        g_Cmdconfig.CmdSendData = g_SendData
                        DataProcessing.Delay(1000)
                        g_SerialControllerSendData(g_RText_OutputText, g_SerialController, g_Cmdconfig, 1)

                    Else


                    End If

                End If
            Next
            ' Clearing the switch at the end of the pass means the Do loop runs once when the
            ' switch is on at entry, and not at all when it is off.
            m_config.UpgradeProcessSwitch = False
        Loop
    End Function
    ''' <summary>
    ''' Clearing this switch makes SearchEquipmentProcess leave its loop at the next check without
    ''' clicking its button.
    ''' </summary>
    Public Overrides Sub SetSearchEquipmentProcessSwitch(ByVal iswitch As Boolean)
        m_config.SearchEquipmentProcessSwitch = iswitch
    End Sub

    ''' <summary>
    ''' NextAction 0 resets the resend and single flags and the special receive flag. NextAction 1
    ''' resolves the receiver address, then builds and sends the step's own command with its
    ''' CmdArgs. NextAction 5 logs completion and stops the run through isRuning and EnableFlag. No
    ''' reply is awaited between sending and finishing.
    ''' </summary>
    Public Overrides Sub WorkflowTypeNone(ByVal Parameterlist As Parameterlist, ByRef isRuning As Boolean)
        Dim g_Cmdconfig As Cmdconfig
        g_Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Dim g_SerialController As SerialController = m_Transmitter
        Dim ReceivingAddress As Integer
        Select Case Parameterlist.NextAction
            Case 0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = 1
                m_config.SingleSwitch = False
                g_SerialController.m_SpecialReceiveFlag = -1
            Case 1
                ReceivingAddress = GetReceivingAddress(Parameterlist)
                ' -1 means no receiving address could be resolved, so the send is skipped and the
                ' run goes straight to the finishing step.
                If ReceivingAddress = -1 Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"未找读取设备地址！请将读接收起始地址 设置为目标地址", Drawing.Color.Red}), 1)
                    Exit Select
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = ReceivingAddress
                m_config.DeviceType = Parameterlist.DeviceType
                Dim listcmd As New List(Of String)
                ' Each argument is converted to String before being passed to
                ' AssembleCommandData1.
                For Each item In g_Cmdconfig.CmdArgs
                    listcmd.Add(item)
                Next
                Dim g_SendData() As Byte = AssembleCommandData1(g_Cmdconfig.CmdValue, listcmd.ToArray)


                g_Cmdconfig.CmdSendData = g_SendData
                ' Clearing before adding leaves this command as the only entry in the receive
                ' queue.
                g_SerialController.m_ReceiveQueue.Clear()
                g_SerialController.m_ReceiveQueue.Add(g_Cmdconfig)
                g_Cmdconfig.setCmdReceiveStatus(False)

                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"发送命令!:{DataProcessing.ByteToString2(g_SendData)}", Drawing.Color.Black}), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialController, g_Cmdconfig, 1)
                Parameterlist.NextAction = 5
            Case 5
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"发送完毕!", Drawing.Color.Black}), 1)
                SetSearchEquipmentProcessSwitch(False)
                isRuning = False
                Parameterlist.EnableFlag = False
            Case Else

        End Select
    End Sub
    ''' <summary>
    ''' Retry loop for the jump command: NextAction 1 sends, 11 waits, 12 counts a failed attempt,
    ''' and 13 switches to the boot baud rate after success. With CmdSendCount 3, attempts run with
    ''' CmdSendCountNow 0, 1 and 2; at 3, NextAction 1 gives up, setting NextAction 39 and
    ''' CurrentStep 192.
    ''' </summary>
    Public Overrides Sub OrdinaryOccurrenceCommand(ByVal Parameterlist As Parameterlist)
        Dim g_Cmdconfig As Cmdconfig
        g_Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Dim g_SerialController As SerialController = m_Transmitter
        Dim ReceivingAddress As Integer
        Select Case Parameterlist.NextAction
            Case 0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = 1
                m_config.SingleSwitch = False
                g_SerialController.m_SpecialReceiveFlag = -1
            Case 1
                If Not (g_Cmdconfig.CmdSendCountNow < g_Cmdconfig.CmdSendCount) Then
                    Parameterlist.NextAction = 39
                    Parameterlist.CurrentStep = 192
                    m_config.ResendSwitch = False
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"跳转失败或跳转超时！！", Drawing.Color.Red}), 1)
                    Exit Select
                End If
                g_SerialController.m_ReceiveQueue.Clear()
                g_SerialController.m_ReceiveQueue.Add(g_Cmdconfig)
                g_Cmdconfig.setCmdReceiveStatus(False)
                Dim g_SendData() As Byte = AssembleCommandData1(Parameterlist.CurrentStep, 1)
                g_Cmdconfig.CmdSendData = g_SendData
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"发送跳转命令!{DataProcessing.ByteToString2(g_SendData)}", Drawing.Color.Black}), 1)
                ' Stored replies are cleared before sending, so NextAction 11 only judges replies
                ' to this attempt.
                g_Cmdconfig.CmdReceiveData.Clear()
                g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialController, g_Cmdconfig, 1)
                Parameterlist.NextAction = 11
            Case 11
                ' Once CmdSendInterval milliseconds have passed since the send, the attempt counts
                ' as failed and is retried.
                If g_Cmdconfig.CmdSendTime.AddMilliseconds(g_Cmdconfig.CmdSendInterval) < Now Then
                    Parameterlist.NextAction = 12
                    Exit Select
                Else
                    If g_Cmdconfig.CmdReceiveStatus Then
                        For Each Res In g_Cmdconfig.CmdReceiveData
                            ' Any reply whose byte 8 is 0 counts as success; Exit Sub leaves both
                            ' the loop and the Select.
                            If Res.Item2(8) = 0 Then
                                Parameterlist.NextAction = 13
                                Parameterlist.CurrentStep = 192
                                m_config.ResendSwitch = False
                                Exit Sub
                            End If
                        Next
                        ' Replies arrived but none carried 0 in byte 8, so the retry starts at
                        ' once instead of waiting out the interval.
                        Parameterlist.NextAction = 12
                    End If

                End If
            Case 12
                Parameterlist.NextAction = 1
                g_Cmdconfig.CmdSendCountNow += 1
            ' On success the baud rate switches to BootBaudRate and the attempt counter is reset;
            ' the step hands off with CurrentStep 192 and NextAction 14.
            Case 13
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"设置发送器波特率为{Parameterlist.BootBaudRate}!", Drawing.Color.Black}), 1)
                Call g_SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                m_config.ResendSwitch = False
                Parameterlist.CurrentStep = 192
                g_Cmdconfig.CmdSendCountNow = 0
                Parameterlist.NextAction = 14
            ' Read-device path: sends command 196 with the first two CmdArgs to the resolved
            ' address, then finishes at NextAction 5.
            Case 2
                ReceivingAddress = GetReceivingAddress(Parameterlist)
                If ReceivingAddress = -1 Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"未找读取设备地址！请将读接收起始地址 设置为目标地址", Drawing.Color.Red}), 1)
                    Exit Select
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = ReceivingAddress
                m_config.DeviceType = Parameterlist.DeviceType
                Dim g_SendData() As Byte = AssembleCommandData1(196, g_Cmdconfig.CmdArgs(0), g_Cmdconfig.CmdArgs(1))
                g_Cmdconfig.CmdSendData = g_SendData
                g_SerialController.m_ReceiveQueue.Clear()
                g_SerialController.m_ReceiveQueue.Add(g_Cmdconfig)
                g_Cmdconfig.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"发送读取设备命令!:{DataProcessing.ByteToString2(g_SendData)}", Drawing.Color.Black}), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialController, g_Cmdconfig, 1)
                Parameterlist.NextAction = 5
            ' Ends the read by logging, clicking the run button through ResetButton and clearing
            ' EnableFlag.
            Case 5
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"读取设备结束!", Drawing.Color.Black}), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
            Case 3
            Case 4
            Case Else

        End Select
    End Sub
    Public Overrides Sub NewBootSearchEquipmentProcess(ByVal Parameterlist As Parameterlist)
        '升级设备的时候 获取 是boot模式还是app模式
        Dim g_Cmdconfig As Cmdconfig
        ' Cycle: set the boot baud rate, send an addressed search (NextAction 2), parse replies
        ' until the receive timeout (3, 4), send a group search (6, 7), wait out its timeout (8),
        ' then return to 2. The cycle repeats until the overall deadline or a missing address
        ' sends it to 5.
        g_Cmdconfig = GetSendNode(Parameterlist.CurrentStep, Parameterlist.ProcessList)
        Dim g_SerialController As SerialController = m_Transmitter
        Dim ReceivingAddress As Integer
        Select Case Parameterlist.NextAction
            Case 0
                m_config.ResendSwitch = False
                Parameterlist.NextAction = 1
                m_config.SingleSwitch = False
                g_SerialController.m_SpecialReceiveFlag = -1
            Case 1
                g_SerialController.SetBaudRate(Parameterlist.BootBaudRate, 1)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"设置发送器波特率为{Parameterlist.BootBaudRate}!", Drawing.Color.Black}), 1)
                Parameterlist.NextAction = 2


            Case 2

                ' The overall deadline is CmdSendcontinueTime seconds after NodeCreateTime. It is
                ' checked before every addressed send and every group send.
                If g_Cmdconfig.NodeCreateTime.AddSeconds(g_Cmdconfig.CmdSendcontinueTime) < Now Then
                    Parameterlist.NextAction = 5
                    Exit Select

                End If
                ReceivingAddress = GetReceivingAddress(Parameterlist)
                If ReceivingAddress = -1 Then
                    Parameterlist.NextAction = 5
                    AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"搜索范围长度为0停止搜索", Drawing.Color.Red}), 1)
                    Exit Select
                End If
                m_config.MyAddress = Parameterlist.StartAddress
                m_config.ReceiverAddress = ReceivingAddress
                m_config.DeviceType = Parameterlist.DeviceType
                Dim g_SendData() As Byte = AssembleCommandData(192, g_Cmdconfig.CmdArgs(0), g_Cmdconfig.CmdArgs(1))
                g_Cmdconfig.CmdSendData = g_SendData
                g_SerialController.m_ReceiveQueue.Clear()
                g_SerialController.m_ReceiveQueue.Add(g_Cmdconfig)
                g_Cmdconfig.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"发送搜索命令!:{DataProcessing.ByteToString2(g_SendData)}", Drawing.Color.Black}), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialController, g_Cmdconfig, 1)
                Parameterlist.NextAction = 3

                Exit Sub
            Case 3
                ' For CmdReceiveTimeout milliseconds after the send, replies are parsed as soon as
                ' the receive flag is set; because parsing clears them, later polls only add new
                ' devices.
                If g_Cmdconfig.CmdSendTime.AddMilliseconds(g_Cmdconfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 4
                    Exit Select
                End If

                If g_Cmdconfig.CmdReceiveStatus Then
                    ParsingCommandResponse(g_Cmdconfig, Parameterlist.DataGrid, Parameterlist.RText_OutputText)

                Else

                End If
                Exit Sub
            Case 4
                ' A last parse after the timeout picks up replies that arrived after the previous
                ' poll.
                ParsingCommandResponse(g_Cmdconfig, Parameterlist.DataGrid, Parameterlist.RText_OutputText)
                Parameterlist.NextAction = 6
            Case 6
                ' SingleSwitch is set before the frame is rebuilt, so AssembleCommandData runs
                ' with it on for the group search.
                m_config.SingleSwitch = True
                Dim g_SendData() As Byte = AssembleCommandData(192, g_Cmdconfig.CmdArgs(0), g_Cmdconfig.CmdArgs(1))
                g_Cmdconfig.CmdSendData = g_SendData
                Parameterlist.NextAction = 7
            Case 7

                If g_Cmdconfig.NodeCreateTime.AddSeconds(g_Cmdconfig.CmdSendcontinueTime) < Now Then
                    Parameterlist.NextAction = 5
                    Exit Select
                End If
                g_SerialController.m_ReceiveQueue.Clear()
                g_SerialController.m_ReceiveQueue.Add(g_Cmdconfig)
                g_Cmdconfig.setCmdReceiveStatus(False)
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"群发送搜索命令!:{DataProcessing.ByteToString2(g_Cmdconfig.CmdSendData)}", Drawing.Color.Black}), 1)
                g_SerialControllerSendData(Parameterlist.RText_OutputText, g_SerialController, g_Cmdconfig, 1)
                Parameterlist.NextAction = 8
            Case 8
                ' This step only waits; replies gathered during the group search wait are not
                ' parsed here.
                If g_Cmdconfig.CmdSendTime.AddMilliseconds(g_Cmdconfig.CmdReceiveTimeout) < Now Then
                    Parameterlist.NextAction = 9
                    Exit Select
                End If
            Case 9
                ' Clears SingleSwitch and returns to the addressed search, so both searches keep
                ' alternating until a deadline check moves to NextAction 5.
                Parameterlist.NextAction = 2
                m_config.SingleSwitch = False
                Exit Select
            Case 5
                AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig(New Object() {$"结束搜索设备!", Drawing.Color.Black}), 1)
                ResetButton(Parameterlist.btn)
                Parameterlist.EnableFlag = False
            Case Else
        End Select
    End Sub
End Class
