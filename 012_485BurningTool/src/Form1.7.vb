' Drives device search and firmware file loading for the burning form. A search reads the form's
' text boxes, packs them into a Parameterlist through CreateParameterlist, and hands that list and
' a command list to m_CommunicationFlow through SetThreadParameter. Address and timeout boxes are
' read as hexadecimal, and baud rates and pass-through values as decimal. Btn_Search works as a
' toggle keyed on its own caption, and the validation failures in Btn_Search_Click_1 and
' CreateParameterlist click it again so that its stop branch resets it. Firmware loading picks a
' parser by file extension. Both parsers cut the image into (address, bytes) chunks sized by
' txt_cdataleng, and a 32-bit byte sum and the address range are then shown on labels and in a
' message box.
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Toggles searching on and off, using the button caption as the state: the stop caption means
    ''' a search is running. Every failed check below calls PerformClick, which raises Click with
    ''' the button as sender and so re-enters this handler through the stop branch.
    ''' </summary>
    Private Sub Btn_Search_Click_1(sender As System.Object, e As System.EventArgs) Handles Btn_Search.Click

        Dim Btdev As Integer = 0
        Dim Sendtimeoutdev As Integer = 0

        If Btn_Search.Text = "停止搜索" Then

            ' The stop steps run only if a receiver exists; otherwise only the caption and the log
            ' change.
            If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
                Dim m_Receiverdev As PELRETIA_Bootloader = m_CommunicationFlow.m_Receiver
                m_CommunicationFlow.m_Receiver.SetSearchEquipmentProcessSwitch(False)
                m_CommunicationFlow.SetThreadFlag(False) '线程停止,通讯关闭
                m_CommunicationFlow.m_Transmitter.ClearReadData() '发送缓冲清零
            End If

            ' PerformClick also passes the button as sender, so the caption reset runs both for a
            ' user click and for the automatic click after a failed check.
            If Not IsNothing(sender) Then


                Btn_Search.Text = "搜索"

                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止搜索设备!", Color.Black), 1)

            End If


        Else
            ' The caption changes before validation so that the PerformClick calls below land in
            ' the stop branch.
            Btn_Search.Text = "停止搜索"
            If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
                MsgBox("发送器未打开，请先打开发送器！")
                Btn_Search.PerformClick()
                Exit Sub
            End If

            If IsNothing(m_CommunicationFlow.m_Receiver) Then
                MsgBox("请先选择通信协议")
                Btn_Search.PerformClick()
                Exit Sub
            End If

            ' Timeout and effective time are hexadecimal, so 1F gives 31; Sendtimeout below is
            ' parsed as decimal.
            If GetinputTextToint(txt_BootTimeout.Text, Btdev) = False Then
                MsgBox("未输入正确的超时时间！")
                Btn_Search.PerformClick()
                Exit Sub
            End If

            If GetinputTextToint(EffTime.Text, Sendtimeoutdev) = False Then
                MsgBox("未输入正确的有效时间！")
                Btn_Search.PerformClick()
                Exit Sub
            End If
            Dim n As Integer
            If Integer.TryParse(Sendtimeout.Text, n) = False Then
                MsgBox("未输入正确的超时时间！")
                Btn_Search.PerformClick()
                Exit Sub
            End If
            ' Old search results are cleared only after all inputs have passed.
            DataGridView1.Rows.Clear()

            If m_CommunicationFlow.IsCreateProtocol() Then

                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始搜索设备!", Color.Black), 1)

                Dim liTimeoutTipInfo As List(Of (Integer, Cmdconfig)) = New List(Of (Integer, Cmdconfig))
                ' Command 192 is keyed to itself in the list; the decimal Sendtimeout value is the
                ' last array element, and the two hex-parsed values are appended as arguments in
                ' this order.
                Dim gscancmd As New Cmdconfig({192, 1, 0, 10, n})
                gscancmd.CmdArgs.Add(Btdev)
                gscancmd.CmdArgs.Add(Sendtimeoutdev)
                gscancmd.SetProtocol(m_CommunicationFlow.m_Receiver)
                gscancmd.setCmdSendcontinueTime(60)
                liTimeoutTipInfo.Add((192, gscancmd))

                m_CommunicationFlow.m_Transmitter.ClearSendData()

                ' Using 192 as both the current step and the action means CreateParameterlist
                ' reads no upgrade baud rate for a search.
                If Not mtest(192, 192, liTimeoutTipInfo, Btn_Search) Then

                    ' On this path the caption stays 停止搜索 unless a check inside
                    ' CreateParameterlist has already clicked the button.
                    RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
                    If Btn_Search.Text = "停止搜索" Then
                        Btn_Search.Text = "搜索"
                    End If
                    Exit Sub
                End If
            Else
                MsgBox("请先选择通信协议")
                Btn_Search.PerformClick()
            End If

        End If

    End Sub


    ''' <summary>
    ''' Starts a workflow. It refuses while a task is active, builds the Parameterlist from the
    ''' form, attaches the optional addtypeli list, runs PrepareDeviceFiles, and only then hands
    ''' everything to the worker thread. It returns False at the first step that fails, and an
    ''' exception from SetThreadParameter is written to the console and also gives False.
    ''' </summary>
    Public Function mtest(gCmdType As Integer, gWorkflowType As Integer, li As List(Of (Integer, Cmdconfig)), btn As Button, Optional addtypeli As List(Of (Integer, Integer)) = Nothing) As Boolean
        If IsTaskActive() Then
            MessageBox.Show("请先停止当前任务。")
            Return False
        Else

        End If
        ' Passes 0 as NextAction; on a bad input CreateParameterlist has already shown a message
        ' and clicked btn.
        Dim curpar = CreateParameterlist(gCmdType, li, gWorkflowType, btn, 0)
        If IsNothing(curpar) Then
            Return False
        End If
        curpar.addtypeli = addtypeli
        If Not PrepareDeviceFiles(curpar) Then
            Return False
        End If
        Try
            m_CommunicationFlow.SetThreadParameter(curpar)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Checks the form inputs in a fixed order and stops at the first bad one: it shows a message,
    ''' clicks btn to reset it and returns Nothing. Address, device-type and timeout fields are
    ''' hexadecimal through GetinputTextToint; baud rates and pass-through values are decimal
    ''' through Integer.TryParse.
    ''' </summary>
    Public Function CreateParameterlist(CurrentStep As Integer, li As List(Of (Integer, Cmdconfig)), Action As Integer, btn As Button, NextAction As Integer) As Parameterlist
        Dim lab As New Parameterlist

        Dim Btdev As Integer
        Dim Throughtimeout1 As Integer
        Dim TransDurationdev As Integer
        Dim UpGbaud As Integer
        Dim app_BaudRatedev As Integer
        Dim Throughporttimadev As Integer
        Dim EffTimedev As Integer
        Dim StartAddressdev As Integer
        Dim ReceiveAddressdev As Integer
        ' The device count is fixed at 1 rather than read from the form.
        Dim deviceNumberdev As Integer = 1
        Dim ReceiveAddressRangeLengthdev As Integer
        Dim deviceTypedev As Integer
        Dim boot_BaudRatedev As Integer

        If Not GetinputTextToint(txt_BootTimeout.Text, Btdev) Then
            MsgBox("未输入正确的超时时间！")
            btn.PerformClick()
            Return Nothing
        End If


        If Not GetinputTextToint(EffTime.Text, EffTimedev) Then
            MsgBox("未输入正确的有效时间！")
            btn.PerformClick()
            Return Nothing
        End If


        If Not GetinputTextToint(Txt_Myaddr.Text, StartAddressdev) Then
            MsgBox("未输入正确的本机地址！")
            btn.PerformClick()
            Return Nothing
        End If


        If Not GetinputTextToint(Txt_startaddr.Text, ReceiveAddressdev) Then
            MsgBox("未输入正确的起始地址或结束地址！")
            btn.PerformClick()
            Return Nothing
        End If


        If Not GetinputTextToint(Txt_stopaddr.Text, ReceiveAddressRangeLengthdev) Then
            MsgBox("未输入正确的发送范围！")
            btn.PerformClick()
            Return Nothing
        End If


        If Not GetinputTextToint(l_DeviceType.Text, deviceTypedev) Then
            MsgBox("设备类型输入错误！")
            btn.PerformClick()
            Return Nothing
        End If


        If Not Integer.TryParse(Cbo_Baud.Text, app_BaudRatedev) Then
            MsgBox("未输入正确的APP波特率！")
            btn.PerformClick()
            Return Nothing
        End If


        If Not Integer.TryParse(Text_BootBaud.Text, boot_BaudRatedev) Then
            MsgBox("未输入正确的Boot波特率！")
            btn.PerformClick()
            Return Nothing
        End If

        ' The upgrade baud rate is required only for actions 199 and 195; for any other action it
        ' stays 0 in the result.
        If Action = 199 OrElse Action = 195 Then
            If Not Integer.TryParse(c_UpBaud.Text, UpGbaud) Then
                MsgBox("未输入正确的升级波特率！")
                btn.PerformClick()
                Return Nothing
            End If
        End If

        ' Index 1 is the pass-through tab; for any other index all pass-through values stay 0.
        If Tab_SerialSettings.SelectedIndex = 1 Then '空中透传
            If String.IsNullOrEmpty(Throughport.Text) OrElse Not Integer.TryParse(Throughport.Text, Throughporttimadev) Then
                MsgBox("未选择透传串口！")
                btn.PerformClick()
                Return Nothing
            End If

            If String.IsNullOrEmpty(TransmissionDuration.Text) OrElse Not Integer.TryParse(TransmissionDuration.Text, TransDurationdev) Then
                MsgBox("未输入透传超时时间！")
                btn.PerformClick()
                Return Nothing
            End If
        End If

        If Tab_SerialSettings.SelectedIndex = 1 Then

            If Not Integer.TryParse(NudTimeOut1.Text, Throughtimeout1) Then
                MsgBox("未输入正确的透传超时时间！")
                btn.PerformClick()
                Return Nothing
            End If
        End If

        ' Values not parsed above keep their default of 0.
        lab.NTimeOut = Throughtimeout1

        lab.Throughport = Throughporttimadev
        lab.TransnDuion = TransDurationdev


        lab.DevNumber = deviceNumberdev
        lab.EnableFlag = True
        lab.Action = Action
        lab.StartAddress = StartAddressdev
        lab.ReceiveAddress = ReceiveAddressdev
        lab.ReceiveAddressRangeLength = ReceiveAddressRangeLengthdev
        lab.DeviceType = deviceTypedev
        lab.AppBaudRate = app_BaudRatedev
        lab.btn = btn
        lab.DataGrid = DataGridView1
        lab.RText_OutputText = RText_OutputText
        lab.BootBaudRate = boot_BaudRatedev
        lab.ProcessList = li
        lab.CurrentStep = CurrentStep
        lab.NextAction = NextAction
        lab.UpgradeBaudRate = UpGbaud
        Return lab
    End Function

    ''' <summary>
    ''' Accepts only non-empty plain hex digits, with no 0x prefix or spaces, so an empty box fails
    ''' and 0100 gives 256. A value too large for Int32 past eight digits returns False, and eight
    ''' digits with the top bit set give a negative number, as FFFFFFFF gives -1.
    ''' </summary>
    Public Function GetinputTextToint(str As String, ByRef result As Integer) As Boolean
        If IsHexStr(str) Then
            Try
                result = Convert.ToInt32(str, 16) '将十六进制字符串转换为整数
            Catch ex As OverflowException
                Return False
            End Try
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' The anchored pattern with + makes an empty string, or any space, sign or prefix, fail the
    ''' match.
    ''' </summary>
    Public Function IsHexStr(str As String) As Boolean
        Dim reg As New Regex("^[0-9A-Fa-f]+$")

        Return reg.IsMatch(str)

    End Function

    ''' <summary>
    ''' Opens a file picker in the folder of the file already named in Tb_HexFilePath, or in the
    ''' program folder if that file is missing, then parses the chosen file and reports the result.
    ''' Cancelling leaves the path box and the labels unchanged.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim openFile As New OpenFileDialog()
        openFile.InitialDirectory = Application.StartupPath()
        openFile.Filter = "Logic File|*.dat;*.ihex;*.hex;*.bin;"
        Dim mHexFilePath As String = Tb_HexFilePath.Text
        If System.IO.File.Exists(mHexFilePath) Then
            openFile.InitialDirectory = System.IO.Path.GetDirectoryName(mHexFilePath) '设置问价打开路径默认为文本框中已存在文件的所处路径
            openFile.FileName = mHexFilePath
        Else
            openFile.InitialDirectory = Application.StartupPath() '设置文件打开路径默认为当前软件运行路径
        End If

        If openFile.ShowDialog() = DialogResult.OK Then
            Tb_HexFilePath.Text = openFile.FileName
            ShowFilePreviewResult(ParsSelectedUpgradeFile(Tb_HexFilePath.Text))
        Else
            Return
        End If

    End Sub

    ''' <summary>
    ''' Builds the failed result used for the early exits, carrying the message that
    ''' ShowFilePreviewResult will display.
    ''' </summary>
    Private Shared Function FileParseFailure(reason As String) As SendFileconig
        Return New SendFileconig With {
            .IsFileAnalysis = False,
            .Analysis = reason
        }
    End Function

    ''' <summary>
    ''' The length shown is EndAddr minus SendAddr, so zero-filled gaps inside a HEX image count
    ''' toward it; for example, start 0x8000 and end 0x9000 give 4096.
    ''' </summary>
    Private Sub ShowFilePreviewResult(result As SendFileconig)
        If result.IsFileAnalysis = False Then
            MsgBox(result.Analysis)
            Return
        End If

        MsgBox("文件装载成功！" + vbCrLf + "起始地址：0x" &
               Hex(result.SendAddr) & vbCrLf + "结束地址：0x" &
               Hex(result.EndAddr) & vbCrLf +
               "文件长度：" & (result.EndAddr - result.SendAddr).ToString + vbCrLf +
               "文件版本：" & result.NVersions)
    End Sub

    ''' <summary>
    ''' Chooses a parser by the file extension, compared in lower case, and fills the preview labels
    ''' on success. The two length boxes are saved first and given defaults only when blank, because
    ''' both parsers return an error on text they cannot parse. The Finally block puts the original
    ''' text back on every path, early returns included.
    ''' </summary>
    Public Function ParsSelectedUpgradeFile(filepath As String) As SendFileconig
        Dim ParsFileResult As SendFileconig
        Dim savedDataLengthText As String = txt_cdataleng.Text
        Dim savedBlockLengthText As String = txt_BlockLength.Text

        If String.IsNullOrWhiteSpace(savedDataLengthText) Then
            txt_cdataleng.Text = "256"
        End If

        If String.IsNullOrWhiteSpace(savedBlockLengthText) Then
            txt_BlockLength.Text = "512"
        End If

        Try
            If Not File.Exists(filepath) Then
                Return FileParseFailure("文件不存在，请重新选择升级文件。")
            End If

            If Path.GetExtension(filepath).ToLower() = ".ihex" OrElse Path.GetExtension(filepath).ToLower() = ".hex" Then
                ParsFileResult = ParsHexFile(filepath)

                Dim checkSumStr As String = ""
                If ParsFileResult.IsFileAnalysis Then
                    Dim filelen As UInteger = ParsFileResult.EndAddr - ParsFileResult.SendAddr

                    ' CalcCheckSum writes the 32-bit sum most significant byte first; reading
                    ' indexes 3 down to 0 shows it least significant byte first, so a sum of
                    ' 0x0001A2F3 appears as F3A20100.
                    Dim checkSum() As Byte = New Byte(3) {}
                    CalcCheckSum(ParsFileResult.Sendlist, ParsFileResult.SendLen, checkSum)
                    checkSumStr = HexByte2Str(checkSum(3))
                    checkSumStr &= " " & HexByte2Str(checkSum(2))
                    checkSumStr &= " " & HexByte2Str(checkSum(1))
                    checkSumStr &= " " & HexByte2Str(checkSum(0))

                    If String.IsNullOrEmpty(ParsFileResult.NVersions) Then
                        Label27.Text = "固件版本未知"
                    Else
                        Label27.Text = ParsFileResult.NVersions.Replace("_", " ")
                    End If
                    ' Reads the date of the path in Tb_HexFilePath rather than filepath;
                    ' Button3_Click sets both to the same file.
                    lab_HexLastModifyDate.Text = File.GetLastWriteTime(Tb_HexFilePath.Text)
                    ' The ###,### format groups thousands, so 70000 shows as 70,000 Bytes.
                    lab_HexDataLenght.Text = Format(filelen, "###,###") & " Bytes"

                    lab_HexDataCks.Text = checkSumStr.Replace(" ", "")
                    Label22.Text = "0x" & Hex(ParsFileResult.SendAddr)
                    Label23.Text = "0x" & Hex(ParsFileResult.EndAddr)
                End If
                Return ParsFileResult
            End If

            If Path.GetExtension(filepath).ToLower() = ".dat" OrElse Path.GetExtension(filepath).ToLower() = ".bin" Then
                Dim binstartaddr As Integer
                ' BIN and DAT images need the hexadecimal start address from the toolbar box; a
                ' bad value fails before the file is read.
                If Not GetinputTextToint(ToolStripTextBox1.Text, binstartaddr) Then
                    Return FileParseFailure("BIN 文件起始地址输入有误。")
                End If

                ParsFileResult = ParsbinFile(binstartaddr, filepath)

                Dim checkSumStr As String = ""
                If ParsFileResult.IsFileAnalysis Then
                    Dim filelen As UInteger = ParsFileResult.EndAddr - ParsFileResult.SendAddr

                    Dim checkSum() As Byte = New Byte(3) {}
                    CalcCheckSum(ParsFileResult.Sendlist, ParsFileResult.SendLen, checkSum)
                    checkSumStr = HexByte2Str(checkSum(3))
                    checkSumStr &= " " & HexByte2Str(checkSum(2))
                    checkSumStr &= " " & HexByte2Str(checkSum(1))
                    checkSumStr &= " " & HexByte2Str(checkSum(0))
                    ' ParsbinFileCore always sets a fixed NVersions text on success, so the
                    ' unknown-version label applies only to HEX files.
                    If String.IsNullOrEmpty(ParsFileResult.NVersions) Then
                        Label27.Text = "固件版本未知"
                    Else
                        Label27.Text = ParsFileResult.NVersions.Replace("_", " ")
                    End If
                    lab_HexLastModifyDate.Text = File.GetLastWriteTime(Tb_HexFilePath.Text)
                    lab_HexDataLenght.Text = Format(filelen, "###,###") & " Bytes"

                    lab_HexDataCks.Text = checkSumStr.Replace(" ", "")
                    Label22.Text = "0x" & Hex(ParsFileResult.SendAddr)
                    Label23.Text = "0x" & Hex(ParsFileResult.EndAddr)
                End If

                Return ParsFileResult
            End If

            ' Reached for any extension other than the four handled above.
            Return FileParseFailure("不支持的固件文件类型，请选择 HEX、IHEX、BIN 或 DAT 文件。")
        Catch ex As Exception
            Return FileParseFailure("升级文件解析失败：" & ex.Message)
        Finally
            txt_cdataleng.Text = savedDataLengthText
            txt_BlockLength.Text = savedBlockLengthText
        End Try

    End Function

    ''' <summary>
    ''' Pads to two uppercase hex digits, so 10 gives 0A and 171 gives AB.
    ''' </summary>
    Private Function HexByte2Str(hexByte As Byte) As String
        If hexByte < 16 Then
            Return "0" & Hex(hexByte)
        Else
            Return Hex(hexByte)
        End If
    End Function

    ''' <summary>
    ''' Turns any exception from reading or chunking the BIN file into a failed result.
    ''' </summary>
    Public Function ParsbinFile(start As Long, filepath As String) As SendFileconig
        Try
            Return ParsbinFileCore(start, filepath)
        Catch ex As Exception
            Return FileParseFailure("升级文件解析失败：" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file, pads it with zero bytes to a multiple of four, and cuts it into
    ''' consecutive chunks of DataLength bytes, each tagged with start plus its offset; the last
    ''' chunk holds whatever is left. For example, a 1030-byte file is padded to 1032 bytes. With
    ''' DataLength 256, chunks start at start+0, +256, +512 and +768 with 256 bytes each, and at
    ''' +1024 with 8 bytes.
    ''' </summary>
    Public Function ParsbinFileCore(start As Long, filepath As String) As SendFileconig
        Dim result As New SendFileconig
        result.IsFileAnalysis = False
        result.Sendlist.Clear()
        Dim DataLength As Integer = 0
        Dim s_blocklen As Integer = 512

        ''获取数据块大小
        If Integer.TryParse(txt_BlockLength.Text, s_blocklen) Then

            result.BlockLength = s_blocklen
        Else
            result.Analysis = "块大小异常！！"
            Return result
        End If
        ''获取单段数据的长度
        If Not Integer.TryParse(txt_cdataleng.Text, DataLength) OrElse DataLength <= 0 Then

            result.Analysis = "数据长度输入有误！！"
            Return result

        End If
        Dim filedata() As Byte = File.ReadAllBytes(filepath)
        Dim resiLength As Integer = 0

        resiLength = filedata.Length Mod 4
        If resiLength > 0 Then
            resiLength = 4 - resiLength
            ReDim Preserve filedata(filedata.Length + resiLength - 1)
            For i As Integer = filedata.Length - resiLength To filedata.Length - 1
                filedata(i) = 0
            Next
        End If
        Dim alignmentAddr As Integer
        Dim leng As Integer
        Dim data() As Byte


        For index As Integer = 0 To filedata.Length - 1 Step DataLength


            alignmentAddr = start + index

            Dim dataContentList As New List(Of Byte)

            ' 需要复制的数据长度
            leng = DataLength
            If filedata.Length - index < DataLength Then
                leng = filedata.Length - index
                resiLength = DataLength - leng
                ReDim data(leng - 1)
            Else
                ReDim data(leng - 1)
            End If

            ' 复制数据
            Array.Copy(filedata, index, data, 0, leng)
            dataContentList.AddRange(data)

            result.Sendlist.Add((alignmentAddr, dataContentList))
        Next


        ' SendLen and EndAddr include the zero padding; an empty file yields no chunks but still
        ' counts as parsed, with EndAddr equal to start.
        result.SendAddr = start
        result.SendLen = filedata.Length
        result.EndAddr = start + filedata.Length
        result.IsFileAnalysis = True
        result.NVersions = "bin文件无版本信息！"
        Return result
    End Function
    ''' <summary>
    ''' Turns any exception raised while parsing, such as one from a malformed line or an unreadable
    ''' file, into a failed result.
    ''' </summary>
    Private Function ParsHexFile(filepath As String) As SendFileconig
        Try
            Return ParsHexFileCore(filepath)
        Catch ex As Exception
            Return FileParseFailure("升级文件解析失败：" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads Intel HEX records line by line and verifies each record's checksum. It tracks the
    ''' extended segment (type 2) and linear (type 4) base addresses and lays data records (type 0)
    ''' into address-tagged chunks, each filled up to chunkLength bytes before a new one starts. It succeeds
    ''' only on an end record (type 1) that follows some data, and lines after that record are never
    ''' read. Text found between two 2A2A2A markers in the record hex is collected and passed to
    ''' SetVersionsInfo.
    ''' </summary>
    Private Function ParsHexFileCore(filepath As String) As SendFileconig
        Dim result As New SendFileconig
        result.IsFileAnalysis = False
        ' Opening and closing the stream throws if the file cannot be opened for reading, which
        ' ParsHexFile turns into a failed result.
        Dim fs = New IO.FileStream(filepath, FileMode.Open, FileAccess.Read)
        fs.Close()


        ' Lines are split on CR LF, on a lone carriage return or on a lone line feed; the Trim in
        ' the loop removes any remaining whitespace around each line.
        Dim fStr() As String = (File.ReadAllText(filepath).Trim().Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None))

        Dim reclen, offset, type, recordChecksum As Integer
        Dim content As String
        Dim mOffsetAddr As Integer = 0
        Dim mExtOffsetAddr As Integer = 0

        Dim diff As Integer = 0
        Dim dataContentList As List(Of Byte)
        Dim chunkLength As Integer = 0


        Dim diffCnt As Integer = 0
        Dim content2 As String = ""
        Dim versionsflag As Integer = 0
        ''获取单段数据的长度
        Dim s_blocklen As Integer = 512

        ''获取数据块大小
        If Integer.TryParse(txt_BlockLength.Text, s_blocklen) Then

            result.BlockLength = s_blocklen
        Else
            result.Analysis = "块大小异常！！"
            Return result
        End If

        ''获取单段数据的长度
        If Not Integer.TryParse(txt_cdataleng.Text, chunkLength) Then

            result.Analysis = "数据长度输入有误！！"
            Return result

        End If


        For Each hexDataStr As String In fStr
            hexDataStr = hexDataStr.Trim()
            Dim recordBytes() As Byte
            ' A blank line makes Substring(1) throw, which ends the parse as a failure; the text
            ' is decoded before the colon is checked.
            content = hexDataStr.Substring(1)
            recordBytes = DataProcessing.GetStringToDataByte(content)


            ' Lines that do not start with a colon are skipped.
            If hexDataStr.Substring(0, 1) = ":" Then

                reclen = recordBytes(0)
                ' The record's 16-bit address plus both base addresses; for example, after a type
                ' 4 record holding 00 08 the base is 0x00080000, and a record address of 0x1000
                ' lands at 0x00081000.
                offset = recordBytes(1) * 256 + recordBytes(2) + mOffsetAddr + mExtOffsetAddr
                type = recordBytes(3)
                dataContentList = New List(Of Byte)
                Dim _data(reclen - 1) As Byte
                Array.Copy(recordBytes, 4, _data, 0, _data.Length)
                recordChecksum = recordBytes(reclen + 4) '校验 9-17
                dataContentList.AddRange(_data)

                ' For an intact record, the sum of every byte, checksum included, is 0 modulo 256,
                ' which makes CalcCheckSum return 255; the check runs after the data copy, so a
                ' record whose length byte overruns the line throws before reaching it.
                If CalcCheckSum(recordBytes, recordBytes.Length) <> 255 Then
                    result.Analysis = "校验错误,文件损坏！！"
                    Return result
                End If

                ' The marker is searched for in the record's hex text after the colon; the opening
                ' record keeps its text from the marker up to, but not including, the two checksum
                ' digits.
                If versionsflag = 0 Then
                    If content.Contains("2A2A2A") Then

                        versionsflag += 1
                        Dim index As Integer = content.IndexOf("2A2A2A")

                        content2 = content.Substring(index, content.Length - 2 - index)


                    End If
                ElseIf versionsflag = 1 Then
                    ' On the closing record, the text from position 8 (past the length, address
                    ' and type digits) through the end of the closing marker is added, and the
                    ' collected hex text is turned into ASCII. Records in between add their data
                    ' bytes as hex, and the flag is reset so a later marker pair can start again.
                    If content.Contains("2A2A2A") Then
                        versionsflag = 0
                        content2 &= (content.Substring(8, content.IndexOf("2A2A2A") - 2))
                        Dim byteData As Byte() = DataProcessing.GetStringToDataByte(content2.Replace(" ", ""))

                        ' 将字节数组转换为 ASCII 字符串
                        content2 = System.Text.Encoding.ASCII.GetString(byteData)
                        result.SetVersionsInfo(content2)

                    Else
                        content2 &= DataProcessing.ByteArrayToHexString(_data)

                    End If

                End If


                Select Case type
                    Case 0
                        ' The first data record fixes the image start; SendAddr does not change
                        ' after it.
                        If diffCnt = 0 Then
                            filestartaddr = offset
                            result.SendAddr = offset
                            result.EndAddr = offset
                        End If
                        diffCnt += 1

                        ' A forward jump past EndAddr is filled with zero bytes. The fill first
                        ' tops up the last chunk to chunkLength bytes, then opens one-byte chunks at the
                        ' gap address that later bytes extend. A record at or below EndAddr gets
                        ' no fill.
                        If offset - result.EndAddr > 0 Then
                            diff = offset - result.EndAddr

                            For index As Integer = 0 To diff - 1
                                If result.Sendlist(result.Sendlist.Count - 1).Item2.Count < chunkLength Then
                                    result.Sendlist(result.Sendlist.Count - 1).Item2.Add(0)
                                Else
                                    dataContentList = New List(Of Byte)
                                    dataContentList.Add(0)
                                    result.Sendlist.Add((result.EndAddr + index, dataContentList))
                                End If
                            Next
                            result.SendLen += diff
                        End If

                        If result.Sendlist.Count < 1 OrElse offset < result.EndAddr Then
                            dataContentList = New List(Of Byte)
                            dataContentList.AddRange(_data.ToArray())
                            result.Sendlist.Add((offset, dataContentList))
                        Else

                            ' A record that does not fit is split: the first diff bytes complete
                            ' the last chunk, and the rest start a new chunk at offset plus diff.
                            ' With chunkLength of 256, a last chunk of 248 bytes and a 16-byte record at
                            ' 0x80F8, 8 bytes go to the old chunk and 8 bytes start a chunk at
                            ' 0x8100.
                            If result.Sendlist(result.Sendlist.Count - 1).Item2.Count + _data.Count > chunkLength Then

                                diff = chunkLength - result.Sendlist(result.Sendlist.Count - 1).Item2.Count
                                dataContentList = New List(Of Byte)

                                For index As Integer = 0 To reclen - 1
                                    If index < diff Then
                                        result.Sendlist(result.Sendlist.Count - 1).Item2.Add(_data(index))
                                    Else
                                        dataContentList.Add(_data(index))
                                    End If
                                Next
                                result.Sendlist.Add((offset + diff, dataContentList))
                            Else
                                result.Sendlist(result.Sendlist.Count - 1).Item2.AddRange(_data.ToArray())
                            End If
                        End If
                        ' SendLen counts record bytes and the zero fill, while EndAddr marks the
                        ' end of the latest record.
                        result.SendLen += _data.Count
                        result.EndAddr = offset + _data.Count
                    Case 1
                        ' An end record with no data before it leaves EndAddr at 0 and is reported
                        ' as an empty file.
                        If result.EndAddr = 0 Then
                            result.Analysis = "文件发送数据内容为空！！"
                            Return result
                        Else
                            result.IsFileAnalysis = True
                        End If
                        Return result

                    Case 2
                        If reclen = 2 Then
                            ' Segment base is the two data bytes shifted left by 4, so data bytes
                            ' 10 00 give 0x10000.
                            mOffsetAddr = CInt(recordBytes(4) * 256 + recordBytes(5))
                            mOffsetAddr = mOffsetAddr << 4
                        Else
                            result.Analysis = "文件偏移地址异常！！"
                            Return result
                        End If
                    Case 4

                        If reclen = 2 Then
                            ' Linear base is the two data bytes shifted left by 16; both bases are
                            ' added to every later data address, and other record types fall
                            ' through unhandled.
                            mExtOffsetAddr = (recordBytes(4) * 256 + recordBytes(5))
                            mExtOffsetAddr = mExtOffsetAddr << 16
                        Else
                            result.Analysis = "文件偏移地址异常！！"
                            Return result
                        End If

                End Select
            End If

        Next

        ' Reached when the lines run out without a type 1 record.
        result.Analysis = "未找到文件结束符！！"
        Return result
    End Function


    ''' <summary>
    ''' 计算校验和（将传入数组累加求和，取累加和的低八位，然后按位取反，得到最终的校验和）  
    ''' </summary>
    ''' <param name="buf">需要计算校验和的字节数组</param>
    ''' <param name="len">数组长度</param>
    ''' <returns>校验和（1字节）</returns>
    Private Function CalcCheckSum(ByVal buf() As Byte, ByVal len As UInt16) As Byte
        ' Masking after each addition keeps ret below 256, so the Int16 cannot overflow, and &HFF
        ' minus the byte equals its bitwise complement. For the bytes 01 00 00 00 41 BE the sum is
        ' 0x100, the low byte is 0, and the result is 255.
        Dim ret As Int16 = 0
        Dim ub As UInt16

        For ub = 0 To len - 1
            ret += buf(ub)
            ret = ret And &HFF
        Next

        Return &HFF - (ret And &HFF)
    End Function

    ''' <summary>
    ''' Adds every byte of every chunk, keeping the low 32 bits; zero fill leaves the sum unchanged.
    ''' It writes the total into resultBuf most significant byte first, so resultBuf needs at least
    ''' four elements. A total of 0x0001A2F3 gives 00, 01, A2, F3.
    ''' </summary>
    Private Sub CalcCheckSum(ByVal buflisrList As List(Of (Integer, List(Of Byte))), ByVal len As UInt32, ByRef resultBuf() As Byte)
        Dim ret As Int64 = 0
        Dim ub As UInt32 = 0
        Dim uw As UInt32 = 0

        For ub = 0 To buflisrList.Count - 1 '开始内容到倒数第2字节校验内容
            For uw = 0 To buflisrList(ub).Item2.Count - 1
                ret += buflisrList(ub).Item2(uw)
                ret = ret And &HFFFFFFFF
            Next
        Next

        Dim checksumVal As Int64 = ret

        resultBuf(0) = ((checksumVal \ &H1000000) And &HFF)
        resultBuf(1) = ((checksumVal \ &H10000) And &HFF)
        resultBuf(2) = ((checksumVal \ &H100) And &HFF)
        resultBuf(3) = (checksumVal And &HFF)

    End Sub

    ''' <summary>
    ''' Lets only hex digits and backspace through in the hexadecimal fields; text set without
    ''' typing, such as a paste, is not filtered here, so GetinputTextToint still checks it.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Txt_startaddr.KeyPress, txt_BootTimeout.KeyPress, Txt_stopaddr.KeyPress, Txt_Myaddr.KeyPress, EffTime.KeyPress, l_DeviceType.KeyPress, ToolStripTextBox1.KeyPress
        e.Handled = Not String.Format("0123456789ABCDEFabcdef{0}", vbBack).Contains(e.KeyChar)
    End Sub


    ''' <summary>
    ''' On a tab change the flow switches to the tab's communication type: the serial tab (0) to the
    ''' serial port, the network tab (1) to UDP, with a taller tab strip for its fields; nothing
    ''' happens while m_CommunicationFlow is Nothing.
    ''' </summary>
    Private Sub Tab_SerialSettings_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Tab_SerialSettings.SelectedIndexChanged
        If Not m_CommunicationFlow Is Nothing Then
            Dim network = Tab_SerialSettings.SelectedIndex = 1
            m_CommunicationFlow.ChangeCommunicationType(DataProcessing.GetEnumDescription(If(network, CommunicationFlow.CommunicationType.Udp, CommunicationFlow.CommunicationType.SerialPort)), RText_OutputText)
            Tab_SerialSettings.Height = If(network, 160, 60)
        End If


    End Sub

    Private Sub Cbo_Baud_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cbo_Baud.SelectedIndexChanged

    End Sub


    ''' <summary>
    ''' Only RuningLog.Clear is called; the output box is not cleared directly here.
    ''' </summary>
    Private Sub ToolStripButton1_Click_1(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        RuningLog.Clear()
    End Sub

End Class
