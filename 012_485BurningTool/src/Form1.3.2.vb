' Turns a firmware file into address-tagged chunks and drives a bootloader upgrade from the form.
' ParsbinFile handles a raw binary and ParsHexFile handles an Intel HEX file; each returns a
' SendFileconig holding the chunk list, the first address, a byte count, the end address and, for
' HEX files, version text. The upgrade handlers read timing, baud and retry fields from the form
' and build one Cmdconfig per bootloader command, attaching the parsed file to the write, erase
' and check commands. They then pass these commands, with the devices checked in the grid, to the
' receiver. The upgrade button also acts as the stop button, and every validation failure clicks
' it to undo the started state.
Imports _485_BurningTool.Form_Uitl
Imports _485_BurningTool.Model
Imports _485_BurningTool.Model.Protocol
Imports _485_BurningTool.SharedFunctions
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pads the image with zeros to a multiple of 4 bytes, then cuts it into chunks of the
    ''' data-length size. Each chunk is tagged with start plus its offset. The block-length box is
    ''' only stored in BlockLength; the chunk size comes from txt_cdataleng.
    ''' </summary>
    Public Function ParsbinFile(start As Long, filepath As String) As SendFileconig
        Dim Result As New SendFileconig
        Result.IsFileAnalysis = False
        Result.Sendlist.Clear()
        Dim CbaseTemp As Integer = 0
        Dim sendBlockLen As Integer = 512 '分包大小
        ' TryParse writes 0 into sendBlockLen when it fails, so the 512 default matters only as a
        ' starting value; on failure the method returns early anyway.
        If (Integer.TryParse(txt_BlockLength.Text, sendBlockLen)) Then
            Result.BlockLength = sendBlockLen
        Else
            MsgBox("块大小异常！")
            Result.Analysis = "块大小异常！！"
            Return Result
        End If

        ' CbaseTemp becomes the Step of the chunking loop, so it must be greater than zero; the
        ' method rejects zero and negative input here.
        If (Integer.TryParse(txt_cdataleng.Text, CbaseTemp) AndAlso CbaseTemp > 0) Then
        Else
            MsgBox("数据长度输入有误！")
            Result.Analysis = "数据长度输入有误！！"
            Return Result
        End If
        Dim bytes As Byte()
        bytes = File.ReadAllBytes(filepath)
        Dim TempBytes As Byte()
        Dim Templist As List(Of Byte)
        Dim TempCpu As Integer
        Dim TempaddrStart As Integer
        Dim lastlen As Integer = 0
        ' Example: a 10-byte file gives 10 Mod 4 = 2, so lastlen becomes 2 and the array grows to
        ' 12 bytes with the two new bytes set to 0.
        lastlen = bytes.Length Mod 4
        If lastlen > 0 Then
            lastlen = 4 - lastlen
            ReDim Preserve bytes(bytes.Length + lastlen - 1)
            For i = bytes.Length - lastlen To bytes.Length - 1
                bytes(i) = 0
            Next
        End If
        ' Example: 12 padded bytes with a chunk size of 8 give chunks at start+0 (8 bytes) and
        ' start+8 (4 bytes). Only the final chunk can be shorter than CbaseTemp.
        For i = 0 To bytes.Length - 1 Step CbaseTemp
            TempaddrStart = start + i
            Templist = New List(Of Byte)
            TempCpu = CbaseTemp
            If bytes.Length - i < CbaseTemp Then
                TempCpu = bytes.Length - i '最后一包字节数
                lastlen = CbaseTemp - TempCpu
                ReDim TempBytes(TempCpu - 1)
            Else
                ReDim TempBytes(TempCpu - 1)
            End If
            ' TempBytes is reallocated on every pass and copied into a new list, so no two chunks
            ' share a buffer.
            Array.Copy(bytes, i, TempBytes, 0, TempCpu)
            Templist.AddRange(TempBytes)
            Result.Sendlist.Add((TempaddrStart, Templist))
        Next
        Result.SendAddr = start
        Result.SendLen = bytes.Length
        ' SendLen and EndAddr include the zero padding, so EndAddr is one past the last padded
        ' byte.
        Result.EndAddr = start + bytes.Length
        Result.IsFileAnalysis = True
        Result.NVersions = "bin文件无版本信息！"
        Return Result
    End Function

    ''' <summary>
    ''' Reads an Intel HEX file record by record and checks each record's checksum. It builds full
    ''' 32-bit addresses from segment (type 2) and linear (type 4) base records. Data bytes are
    ''' packed into chunks of at most the data-length size, and gaps between records are filled with
    ''' zero bytes. The method succeeds only when an end-of-file record (type 1) follows at least
    ''' one data record.
    ''' </summary>
    Private Function ParsHexFile(filepath As String) As SendFileconig
        Dim Result As New SendFileconig
        Result.IsFileAnalysis = False
        ' Opening and then closing a read stream makes a missing or unreadable file throw here,
        ' before any text is parsed.
        Dim Textfile As New FileStream(filepath, FileMode.Open, FileAccess.Read)
        Textfile.Close()
        Dim fileresult As String = File.ReadAllText(filepath)
        ' Lines are split on carriage return, line feed or both; the Trim below removes any
        ' whitespace left around each piece.
        Dim fliedatalist As String() = fileresult.Trim().Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        Dim LINE_LEN As Integer
        Dim OFFSET_H As Integer
        Dim LINE_TYPE As Integer
        Dim CRC As Byte
        Dim lineStr As String
        Dim inttemp As Integer = 0
        Dim linenum As Integer = 0
        Dim cpu_OFFSET As Integer = 0
        Dim Templist As List(Of Byte)
        Dim emptyCount As Integer = 0
        Dim linecount As Integer = 0
        Dim sendBlockLen As Integer = 512 '分包大小
        Dim Versions As String = ""
        Dim jj As Integer = 0
        Dim JLower As Integer = 0
        If (Integer.TryParse(txt_BlockLength.Text, sendBlockLen)) Then
            Result.BlockLength = sendBlockLen
        Else
            MsgBox("块大小异常！")
            Result.Analysis = "块大小异常！！"
            Return Result
        End If
        ' Here linecount is the chunk size used by the gap filling and packing below.
        If (Integer.TryParse(txt_cdataleng.Text, linecount)) Then
        Else
            MsgBox("数据长度输入有误！")
            Result.Analysis = "数据长度输入有误！！"
            Return Result
        End If
        For Each line As String In fliedatalist
            Dim LineData As Byte()
            line = line.Trim()
            ' lineStr drops the first character, which is the ':' start code. Lines that do not
            ' begin with ':' are still converted to bytes but skipped by the check below.
            lineStr = line.Substring(1)
            LineData = DataProcessing.GetStringToDataByte(lineStr)
            If line.Substring(0, 1) = ":" Then
                LINE_LEN = LineData(0)
                ' The record's 16-bit offset is added to the segment base (cpu_OFFSET) and the
                ' linear base (JLower). Example: offset 0x0100 with linear base 0x08000000 gives
                ' 0x08000100.
                OFFSET_H = LineData(1) * 256 + LineData(2) + cpu_OFFSET + JLower
                ' Despite its name, CRC holds byte 3 of the record, which is the Intel HEX record
                ' type used by the Select Case below.
                CRC = LineData(3)
                Dim cpu_data As New List(Of Byte)
                Dim cpu_data_len As Byte() = New Byte(LINE_LEN - 1) {}
                Array.Copy(LineData, 4, cpu_data_len, 0, cpu_data_len.Length)
                ' LINE_TYPE reads the byte after the data, which is the record's own checksum
                ' byte.
                LINE_TYPE = LineData(LINE_LEN + 4)
                cpu_data.AddRange(cpu_data_len)
                ' All bytes of a valid record, checksum included, sum to 0 modulo 256, so
                ' CalcCheckSum returns Not 0 And &HFF = &HFF. Example: 02 00 00 04 00 01 F9 sums
                ' to 0x100, whose low byte is 0.
                inttemp = CalcCheckSum(LineData, LineData.Length)
                If inttemp <> &HFF Then
                    Result.Analysis = "校验错误,文件损坏！！"
                    Return Result
                End If
                ' jj is a two-state capture. A record containing the marker starts collecting hex
                ' text from the marker, without the trailing checksum digits. Later records append
                ' their data as hex. A second record with the marker ends the capture, and the
                ' collected hex is decoded as ASCII and handed to SetVersionsInfo.
                If jj = 0 Then
                    If lineStr.Contains("2A2A2A") Then
                        jj += 1
                        Versions = lineStr.Substring(lineStr.IndexOf("2A2A2A"), lineStr.Length - 2 - lineStr.IndexOf("2A2A2A"))
                    End If
                ElseIf jj = 1 Then
                    If lineStr.Contains("2A2A2A") Then
                        jj = 0
                        ' Position 8 in lineStr is the first data digit, after the two length,
                        ' four address and two type hex digits.
                        Versions += lineStr.Substring(8, lineStr.IndexOf("2A2A2A") - 2)
                        Dim verSions_str As Byte() = DataProcessing.GetStringToDataByte(Versions.Replace(" ", ""))   '版本号解析
                        Versions = System.Text.Encoding.ASCII.GetString(verSions_str)
                        '解析
                        Result.SetVersionsInfo(Versions)
                    Else
                        Versions += DataProcessing.ByteArrayToHexString(cpu_data_len)
                    End If
                End If
                Select Case CRC
                    Case 0 '数据记录
                        ' The first data record fixes the file start, and EndAddr begins equal to
                        ' it, so no gap is filled before the first record.
                        If linenum = 0 Then
                            filestartaddr = OFFSET_H
                            Result.SendAddr = OFFSET_H
                            Result.EndAddr = OFFSET_H
                        End If
                        linenum += 1
                        If Result.Sendlist.Count = 194 Then
                            Console.WriteLine("")
                        End If

                        ' A data record that starts past the previous EndAddr leaves a hole.
                        ' Example: EndAddr 0x0110 and a record at 0x0120 insert 16 zero bytes,
                        ' which are counted in SendLen.
                        If OFFSET_H - Result.EndAddr > 0 Then
                            emptyCount = OFFSET_H - Result.EndAddr
                            For i = 0 To emptyCount - 1
                                ' Zeros first top up the last chunk to linecount. Once it is full,
                                ' a new one-byte chunk is opened at EndAddr + i, and the remaining
                                ' zeros then fill that chunk.
                                If Result.Sendlist(Result.Sendlist.Count - 1).Item2.Count < linecount Then
                                    Result.Sendlist(Result.Sendlist.Count - 1).Item2.Add(0) '最后一包不满一行时，不足一行的用0补齐
                                Else
                                    Dim cpuList As New List(Of Byte)
                                    cpuList.Add(0)
                                    Result.Sendlist.Add((Result.EndAddr + i, cpuList))
                                End If
                            Next
                            Result.SendLen += emptyCount
                        End If
                        If Result.Sendlist.Count < 1 Then
                            Templist = New List(Of Byte)
                            Templist.AddRange(cpu_data.ToArray)
                            Result.Sendlist.Add((OFFSET_H, Templist))

                        Else
                            ' When the record does not fit, the first emptyCount bytes complete
                            ' the current chunk and the rest start a new chunk. Example: chunk
                            ' size 16, 10 bytes already held, a 16-byte record at 0x0100 puts 6
                            ' bytes in the old chunk and 10 in a new chunk at 0x0106.
                            If Result.Sendlist(Result.Sendlist.Count - 1).Item2.Count + cpu_data.Count > linecount Then
                                emptyCount = linecount - Result.Sendlist(Result.Sendlist.Count - 1).Item2.Count '不满一行时，不足一行的用数据补齐
                                Templist = New List(Of Byte)
                                For i = 0 To LINE_LEN - 1
                                    If i < emptyCount Then
                                        Result.Sendlist(Result.Sendlist.Count - 1).Item2.Add(cpu_data(i))
                                    Else
                                        Templist.Add(cpu_data(i))
                                    End If
                                Next
                                Result.Sendlist.Add((OFFSET_H + emptyCount, Templist))
                            Else
                                Result.Sendlist(Result.Sendlist.Count - 1).Item2.AddRange(cpu_data.ToArray) '复制时，不转换成int，确保网络发送时不用再转换
                            End If
                        End If
                        ' SendLen counts bytes taken from data records and zero-filled gap
                        ' bytes, while EndAddr stays one past the last data byte. The erase
                        ' command is given SendAddr and SendLen.
                        Result.SendLen += cpu_data.Count
                        Result.EndAddr = OFFSET_H + cpu_data.Count
                    Case 1 '文件结束
                        ' EndAddr still 0 at the end-of-file record is treated as a file with no
                        ' data to send.
                        If Result.EndAddr = 0 Then
                            Result.Analysis = "文件发送数据内容为空！！"
                            Return Result
                        Else
                            Result.IsFileAnalysis = True
                            Return Result
                        End If
                    Case 2 '数据记录,段偏移地址，进入0x10000，即16进制左移4位
                        If LINE_LEN = 2 Then
                            ' A segment base is the 16-bit value shifted left by 4. Example:
                            ' 0x1000 becomes 0x10000.
                            cpu_OFFSET = LineData(4) * 256 + LineData(5)
                            cpu_OFFSET = cpu_OFFSET << 4
                            ' EndAddr moves to the segment base only when the previous data ended
                            ' above it; otherwise the next gap is measured from the end of the previous data.
                            If Result.EndAddr > cpu_OFFSET Then Result.EndAddr = cpu_OFFSET
                        Else
                            Result.Analysis = "文件偏移地址异常！！"
                            Return Result
                        End If
                    Case 3
                        ' 启动段地址设置 未定义
                    Case 4 '数据记录,线性基址,位地址空间
                        '偏移地址为2字节
                        If LINE_LEN = 2 Then
                            ' A linear base supplies the upper 16 address bits. Example: 0x0800
                            ' becomes 0x08000000.
                            JLower = LineData(4) * 256 + LineData(5)
                            JLower = JLower << 16
                        Else
                            Result.Analysis = "文件偏移地址异常！！"
                            Return Result
                        End If
                End Select
            End If
        Next
        ' Reached only when the lines run out before a type 1 record, so IsFileAnalysis stays
        ' False.
        Result.Analysis = "未找到文件结束符！！"
        Return Result
    End Function

    ''' <summary>
    ''' Sums len bytes of buf, keeping only the low 8 bits after each add so the Short never
    ''' overflows, and returns the inverted low byte.
    ''' </summary>
    Private Function CalcCheckSum(buf As Byte(), len As UShort) As Byte
        Dim Total As Short = 0
        Dim i As UShort = 0
        For i = 0 To len - 1
            Total += buf(i)
            Total = Total And &HFF
        Next
        CalcCheckSum = (Not Total) And &HFF
    End Function

    ''' <summary>
    ''' 计算文件内容的和，作为校验
    ''' </summary>
    ''' <param name="buflisrList"></param>
    ''' <param name="len"></param>
    ''' <param name="resultBuf"></param>
    ''' <remarks></remarks>
    Private Sub CalcCheckSum(buflisrList As List(Of (Integer, List(Of Byte))), len As UInteger, ByRef resultBuf As Byte())
        ' Adds every byte of every chunk, in list order, into a total masked to 32 bits.
        Dim Total As Long = 0
        Dim i As UInteger = 0
        Dim k As UInteger = 0
        Dim result As Long
        For i = 0 To buflisrList.Count - 1
            For k = 0 To buflisrList(i).Item2.Count - 1
                Total += buflisrList(i).Item2(k)
                Total = Total And &HFFFFFFFF
            Next
        Next

        result = Total
        ' Writes the 32-bit total big-endian into the first four elements of resultBuf, which must
        ' hold at least 4 bytes. Example: 0x00012345 gives 00 01 23 45.
        resultBuf(0) = ((result \ (256 * 256 * 256)) And &HFF)
        resultBuf(1) = ((result \ (256 * 256)) And &HFF)
        resultBuf(2) = ((result \ 256) And &HFF)
        resultBuf(3) = (result And &HFF)
    End Sub


    Private Sub TextBox1_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Txt_startaddr.KeyPress, Txt_stopaddr.KeyPress, Txt_Myaddr.KeyPress, EffTime.KeyPress, txt_BootTimeout.KeyPress, l_DeviceType.KeyPress, ToolStripTextBox1.KeyPress
        ' Only hex digits and backspace pass; setting Handled for any other key stops it from
        ' reaching the text box.
        e.Handled = Not $"0123456789ABCDEFabcdef{ControlChars.Back}".Contains(e.KeyChar)
    End Sub

    Private Sub Tab_SerialSettings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tab_SerialSettings.SelectedIndexChanged
        ' An open connection is closed by clicking the connect button before the communication
        ' type changes.
        If Btn_OpenPort.Text = "Disconnect" Then
            Btn_OpenPort.PerformClick()
        End If
        ' Tab index 0 maps to the enum value 1 and tab 1 to 2; the enum's description text is the
        ' key given to ChangeCommunicationType.
        Dim TabControl_Index As CommunicationFlow.CommunicationType = CType(Tab_SerialSettings.SelectedIndex + 1, CommunicationFlow.CommunicationType)
        Dim commmune_Key As String = DataProcessing.GetEnumDescription(TabControl_Index)
        Select Case Tab_SerialSettings.SelectedIndex
            Case 0
                m_CommunicationFlow.ChangeCommunicationType(commmune_Key, RText_OutputText)
                ' The tab strip height is resized to fit the settings panel of the chosen
                ' transport.
                Tab_SerialSettings.Height = 60
            Case 1
                m_CommunicationFlow.ChangeCommunicationType(commmune_Key, RText_OutputText)
                Tab_SerialSettings.Height = 160
        End Select


    End Sub

    Private Sub Cbo_Baud_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cbo_Baud.SelectedIndexChanged
    End Sub

    Private Sub ToolStripButton1_Click_1(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        RText_OutputText.Clear()
    End Sub

    ''' <summary>
    ''' Starting an upgrade: the file is parsed, the form inputs are validated, and one Cmdconfig
    ''' per bootloader command is built. The checked grid rows are collected as (address, baud)
    ''' pairs, and everything is passed to mtest.
    ''' </summary>
    Private Sub Btn_Upgrade_Click(sender As Object, e As EventArgs) Handles Btn_Upgrade.Click
        If Btn_Upgrade.Text.Equals("升级设备") Then
            ' The caption changes before validation so that each PerformClick on a failure runs
            ' the stop branch below, which restores the caption and clears the thread flag.
            Btn_Upgrade.Text = "停止升级"
            Dim ret_file As SendFileconig = ParsSelectedUpgradeFile(Tb_HexFilePath.Text)
            If IsNothing(ret_file) Then
                MsgBox("文件解析失败")
                Btn_Upgrade.PerformClick()
                Return
            End If
            If Not ret_file.IsFileAnalysis Then
                MsgBox(ret_file.Analysis)
                Btn_Upgrade.PerformClick()
                Return
            End If
            Dim SendTimeoutValue As Integer

            If Integer.TryParse(Sendtimeout.Text, SendTimeoutValue) Then
            Else
                MsgBox("未输入正确的超时时间！")
                Btn_Upgrade.PerformClick()
                Return
            End If
            Dim BootLoaderTimeout As Integer
            If GetinputTextToint(EffTime.Text, BootLoaderTimeout) Then
            Else
                MsgBox("未输入正确的有效时间！")
                Btn_Upgrade.PerformClick()
                Return
            End If
            If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter Then
                MsgBox("发送器未打开，请先打开发送器！")
                Btn_Upgrade.PerformClick()
                Return
            End If
            Dim boot_timeout As Integer

            If GetinputTextToint(txt_BootTimeout.Text, boot_timeout) Then

            Else
                MsgBox("未输入正确的超时时间！")
                Btn_Upgrade.PerformClick()
                Return
            End If
            Dim Baud As Integer
            If Integer.TryParse(c_UpBaud.Text, Baud) Then

            Else
                MsgBox("未输入正确的波特率！")
                Btn_Upgrade.PerformClick()
                Return
            End If
            Dim RecoitryCount As Integer
            If Integer.TryParse(ResendNumber.Text, RecoitryCount) Then
            Else
                MsgBox("未输入正确的重发次数！")
                Btn_Upgrade.PerformClick()
                Return
            End If
            Dim DevieRecoverytime As Integer
            If Integer.TryParse(ResendIntervalr.Text, DevieRecoverytime) Then
            Else
                MsgBox("未输入正确的发送间隔！")
                Btn_Upgrade.PerformClick()
                Return
            End If
            If IsNothing(m_CommunicationFlow.m_Receiver) Then
                MsgBox("请先选择通信协议")
                Btn_Upgrade.PerformClick()
                Return
            End If

            If m_CommunicationFlow.IsCreateProtocol Then

                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始升级设备!", Color.Black), 1)
                Dim _cmdconfig As Cmdconfig
                Dim cmdconfiglsit As New List(Of (Integer, Cmdconfig))
                ' Walks every CmdType value from SearchCommand up to 201. Only the six handled
                ' commands get a Cmdconfig; Continue For skips the others, so they never reach
                ' cmdconfiglsit.
                For CmdTypeIndex As PELRETIA_Bootloader.CmdType = PELRETIA_Bootloader.CmdType.SearchCommand To 201
                    _cmdconfig = New Cmdconfig({CmdTypeIndex, 1, RecoitryCount, DevieRecoverytime, SendTimeoutValue})
                    Select Case CmdTypeIndex
                        Case PELRETIA_Bootloader.CmdType.SearchCommand
                            _cmdconfig.CmdArgs.Add(boot_timeout)
                            _cmdconfig.CmdArgs.Add(BootLoaderTimeout)
                        Case PELRETIA_Bootloader.CmdType.skipCommand
                            _cmdconfig.CmdArgs.Add(1)
                        Case PELRETIA_Bootloader.CmdType.SetUpParameters
                            _cmdconfig.CmdArgs.AddRange({Baud, boot_timeout})
                        Case PELRETIA_Bootloader.CmdType.WriteFlashData
                            _cmdconfig.CmdArgs.Add(ret_file)
                            _cmdconfig.CmdReceiveTimeout = 3
                        Case PELRETIA_Bootloader.CmdType.EraseFlashData
                            ' The erase command gets the first address and the byte count from the
                            ' parsed file; for HEX files the count includes the zero-filled gaps.
                            _cmdconfig.CmdArgs.AddRange({2, ret_file.SendAddr, ret_file.SendLen})
                        Case PELRETIA_Bootloader.CmdType.CheckCommand
                            _cmdconfig.CmdArgs.Add(ret_file)
                        Case Else
                            Continue For
                    End Select
                    _cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
                    cmdconfiglsit.Add((CmdTypeIndex, _cmdconfig))
                Next

                ' 添加搜索列表
                Dim arglist As New List(Of (Integer, Integer))
                Dim addrtemp As Integer
                Dim bauderate As Integer
                Dim versionNumber As Integer
                ' Rows with column 1 equal to 1 are selected. Column 2 holds the device address,
                ' column 3 the baud rate and column 8 the device's version.
                For i = 0 To DataGridView1.Rows.Count - 1
                    If DataGridView1.Rows(i).Cells(1).Value = 1 Then
                        If Integer.TryParse(DataGridView1.Rows(i).Cells(2).Value, addrtemp) Then
                        Else
                            MsgBox("未输入正确的发送地址！")
                            Btn_Upgrade.PerformClick()
                            Return
                        End If
                        If Integer.TryParse(DataGridView1.Rows(i).Cells(3).Value, bauderate) Then
                        Else
                            MsgBox("未输入正确的发送地址！")
                            Btn_Upgrade.PerformClick()
                            Return
                        End If
                        versionNumber = 0
                        Integer.TryParse(DataGridView1.Rows(i).Cells(8).Value, versionNumber)

                        ' A device whose version is above the file's VersionsNumber is added only
                        ' if the user answers Yes. A No cancels the whole upgrade.
                        If ret_file.VersionsNumber >= versionNumber Then
                            arglist.Add((addrtemp, bauderate))
                        Else
                            If MsgBox("设备版本低于当前固件版本，是否继续升级？", MsgBoxStyle.YesNo, "提示") = vbYes Then
                                arglist.Add((addrtemp, bauderate))
                            Else
                                MsgBox("已取消升级！")
                                Btn_Upgrade.PerformClick()
                                Return
                            End If
                        End If


                    End If
                Next
                ' With no checked row the upgrade is stopped at once. Otherwise mtest runs with
                ' the collected devices, and a False result is logged in red.
                If arglist.Count = 0 Then
                    MsgBox("未选择升级设备！")
                    Btn_Upgrade.PerformClick()
                Else
                    If mtest(&HC0, &HC3, cmdconfiglsit, Btn_Upgrade, arglist) Then
                    Else
                        RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
                    End If
                End If
            Else
                MsgBox("请先选择通信协议")
                Btn_Upgrade.PerformClick()
            End If

        Else

            ' Stop branch: the caption returns to the start label, and the receiver's thread flag
            ' is cleared when a receiver exists.
            Btn_Upgrade.Text = "升级设备"
            If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
                m_CommunicationFlow.SetThreadFlag(False)
            End If
            ' The stop message is logged only when the click has a sender, which is the case for
            ' both user clicks and PerformClick.
            If IsNothing(sender) Then '不是按钮
            Else
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止升级设备!", Color.Black), 1)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Builds the same command set as Btn_Upgrade_Click from an already parsed file, but with fixed
    ''' retry, interval and timeout values and a fixed second parameter-setup argument. It then
    ''' calls MainProcess once for each checked grid row. The returned value is False on every path.
    ''' </summary>
    Public Function EnterTheUpgradeProcess(resultli As SendFileconig) As Boolean
        Dim result = False
        Dim boot_timeout As Integer
        Dim Timeout As Integer
        If GetinputTextToint(EffTime.Text, Timeout) Then
        Else
            MsgBox("未输入正确的有效时间！")
            Btn_Upgrade.PerformClick()
            Return result
        End If
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter Then
            MsgBox("发送器未打开，请先打开发送器！")
            Btn_Upgrade.PerformClick()
            Return result
        End If
        If GetinputTextToint(txt_BootTimeout.Text, boot_timeout) Then
        Else
            MsgBox("未输入正确的超时时间！")
            Btn_Upgrade.PerformClick()
            Return result
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Btn_Upgrade.PerformClick()
            Return result
        End If

        Dim CboBaud As Integer
        If Integer.TryParse(Cbo_Baud.Text, CboBaud) Then

        Else
            MsgBox("未输入正确的波特率！")
            Btn_Upgrade.PerformClick()
            Return result
        End If
        Dim CboBaud_Up As Integer
        If Integer.TryParse(c_UpBaud.Text, CboBaud_Up) Then

        Else
            MsgBox("未输入正确的波特率！")
            Btn_Upgrade.PerformClick()
            Return result
        End If

        Dim MyAddr As Integer
        If GetinputTextToint(Txt_Myaddr.Text, MyAddr) Then
        Else
            MsgBox("未输入正确的发送地址！")
            Btn_Upgrade.PerformClick()
            Return result
        End If
        Dim l_DeviceType_ As Integer
        If GetinputTextToint(l_DeviceType.Text, l_DeviceType_) Then
        Else
            MsgBox("设备类型输入错误！")
            Btn_Upgrade.PerformClick()
            Return result
        End If


        If m_CommunicationFlow.IsCreateProtocol Then
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始升级设备!", Color.Black), 1)
            Dim _cmdconfig As Cmdconfig
            Dim cmdconfiglsit As New List(Of (Integer, Cmdconfig))
            For CmdTypeIndex As PELRETIA_Bootloader.CmdType = PELRETIA_Bootloader.CmdType.SearchCommand To 201
                ' The array here carries literal values in place of the retry, interval and
                ' timeout fields read by the button handler.
                _cmdconfig = New Cmdconfig({CmdTypeIndex, 1, 0, 10, 2})
                Select Case CmdTypeIndex
                    Case PELRETIA_Bootloader.CmdType.SearchCommand
                        _cmdconfig.CmdArgs.Add(boot_timeout)
                        _cmdconfig.CmdArgs.Add(Timeout)
                    Case PELRETIA_Bootloader.CmdType.skipCommand
                        _cmdconfig.CmdArgs.Add(1)
                    Case PELRETIA_Bootloader.CmdType.SetUpParameters
                        _cmdconfig.CmdArgs.AddRange({CboBaud_Up, 10})
                    Case PELRETIA_Bootloader.CmdType.WriteFlashData
                        _cmdconfig.CmdArgs.Add(resultli)
                        _cmdconfig.CmdReceiveTimeout = 3
                    Case PELRETIA_Bootloader.CmdType.EraseFlashData
                        _cmdconfig.CmdArgs.AddRange({2, resultli.SendAddr, resultli.SendLen})
                    Case PELRETIA_Bootloader.CmdType.CheckCommand
                        _cmdconfig.CmdArgs.Add(resultli) '校验包
                    Case Else
                        Continue For
                End Select
                _cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
                cmdconfiglsit.Add((CmdTypeIndex, _cmdconfig))
            Next
            Dim addrtemp As Integer
            Dim nums As Integer = 0
            For i = 0 To DataGridView1.Rows.Count - 1
                If DataGridView1.Rows(i).Cells(1).Value = 1 Then
                    If Integer.TryParse(DataGridView1.Rows(i).Cells(2).Value, addrtemp) Then
                    Else
                        MsgBox("未输入正确的发送地址！")
                        Btn_Upgrade.PerformClick()
                        Return result
                    End If
                    If Integer.TryParse(DataGridView1.Rows(i).Cells(2).Value, addrtemp) Then
                    Else
                        MsgBox("未输入正确的发送地址！")
                        Btn_Upgrade.PerformClick()
                        Return result
                    End If
                    ' Each selected device is handled in turn, with the local address, the device
                    ' address, the current and upgrade baud rates, and the device type.
                    m_CommunicationFlow.m_Receiver.MainProcess(&HC3, cmdconfiglsit, RText_OutputText, MyAddr, addrtemp, CboBaud, CboBaud_Up, Btn_Upgrade, l_DeviceType_)
                    nums += 1
                End If

            Next
            If nums = 0 Then
                MsgBox("未选择升级设备！！")
            End If

        Else
            MsgBox("请先选择通信协议")
            Btn_Upgrade.PerformClick()
        End If
        ' nums only decides whether the user is told that nothing was selected; it does not change
        ' the returned value.
        Return result
    End Function

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The communication thread is stopped before settings are saved, so no transfer is still
        ' running while the form's values are written.
        m_CommunicationFlow.StopThread()
        SaveSettings()
    End Sub


End Class
