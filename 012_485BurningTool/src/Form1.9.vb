' Handles the form's tool screens. Each device-command button first checks that the shared
' communication flow has an open transmitter and a chosen receiver, then parses its text boxes. It
' packs the values into a Cmdconfig bound to that receiver, clears the transmitter's send data and
' passes a one-item command list to mtest, logging a red line when mtest returns False. The
' preview button passes the upgrade file path to the file parser and shows what comes back, while
' the custom-command section skips Cmdconfig and writes typed hex bytes straight to the serial
' controller. Every handler reads m_CommunicationFlow, and only Button10 checks it for Nothing, so
' it must be assigned before the other buttons are used.
Imports System.IO.Ports
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports Microsoft.VisualBasic.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even when disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的

#Region "Tools/指令108"


    ''' <summary>
    ''' Sends the checksum check: start address, end address and expected value travel as three
    ''' arguments in that order under command &amp;HC2.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click

        ' OrElse short-circuits, so IsTransmitter is only read when a transmitter exists.
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse
           m_CommunicationFlow.m_Transmitter.IsTransmitter = False Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If



        Dim StartAddr As Integer
        ' The address and checksum fields go through GetinputTextToint, while the timeout and most
        ' other numbers use Integer.TryParse. Any failed parse leaves the handler before anything
        ' is built or sent.
        If Not GetinputTextToint(TextBox4.Text, StartAddr) Then
            MsgBox("未输入正确的校验起始地址！")
            Exit Sub
        End If
        Dim EndAddr As Integer
        If Not GetinputTextToint(TextBox5.Text, EndAddr) Then
            MsgBox("未输入正确的校验结束地址！")
            Exit Sub
        End If
        Dim CRCvalue As Integer
        If Not GetinputTextToint(TextBox6.Text, CRCvalue) Then
            MsgBox("未输入正确的校验值！")
            Exit Sub
        End If
        Dim OutTime As Integer
        If Not GetinputTextToint(Sendtimeout.Text, OutTime) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        ' Even with a receiver present, the command is only built once IsCreateProtocol is true.
        If m_CommunicationFlow.IsCreateProtocol Then
            Dim cmdlist = New List(Of (Cmd As Integer, m_Cmdconfig As Cmdconfig))

            ' CmdArgs are appended after construction, so their order here is the order they are
            ' handed on with the command.
            Dim m_cmdconfig = New Cmdconfig({CByte(&HC2), 1, 0, 10, OutTime})
            m_cmdconfig.CmdArgs.Add(StartAddr)
            m_cmdconfig.CmdArgs.Add(EndAddr)
            m_cmdconfig.CmdArgs.Add(CRCvalue)
            ' SetProtocol binds the command to the current receiver, so it must follow the
            ' receiver check above.
            m_cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdlist.Add((&HC2I, m_cmdconfig))
            ' The transmitter's send data is cleared before mtest runs, so the command list is the
            ' only thing queued for this run.
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            ' A False result from mtest only adds a red log line; no retry or rollback happens
            ' here.
            If Not mtest(&HC2I, 0, cmdlist, ReadDevbtn, Nothing) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
                Exit Sub
            End If

        Else
            ' When no protocol has been created, the handler shows a message and then raises
            ' ReadDevbtn's Click handler programmatically through PerformClick.
            MsgBox("请先选择通信协议")
            ReadDevbtn.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Sets the app baud rate with command &amp;HC2. For example, the combo text "115200" parses in
    ''' decimal to 115200 and is sent with the wait time 10.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse
           m_CommunicationFlow.m_Transmitter.IsTransmitter = False Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim BaudRate As Integer
        If Not Integer.TryParse(Cbo_Baud.Text, BaudRate) Then
            MsgBox("未输入正确的APP波特率！")
            Exit Sub
        End If
        Dim OutTime As Integer
        If Not Integer.TryParse(Sendtimeout.Text, OutTime) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then
            Dim cmdlist = New List(Of (Cmd As Integer, m_Cmdconfig As Cmdconfig))

            Dim m_cmdconfig = New Cmdconfig({CByte(&HC2), 1, 0, 10, OutTime})
            m_cmdconfig.CmdArgs.Add(BaudRate)
            ' PacketDataSetUpParameters reads a wait time after the rate: 10, as the profile upgrade sends.
            m_cmdconfig.CmdArgs.Add(10)
            m_cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdlist.Add((&HC2I, m_cmdconfig))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If Not mtest(&HC2I, 0, cmdlist, ReadDevbtn, Nothing) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
                Exit Sub
            End If

        Else
            MsgBox("请先选择通信协议")
            ReadDevbtn.PerformClick()
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse
           m_CommunicationFlow.m_Transmitter.IsTransmitter = False Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim OutTime As Integer
        If Not Integer.TryParse(Sendtimeout.Text, OutTime) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        Dim SwitchBank As Integer
        ' Only "1" or "2" after trimming is accepted, so " 2 " selects bank 2 while "02" or "3" is
        ' rejected.
        If TextBox3.Text.Trim.Equals("1") Then
            SwitchBank = 1
        ElseIf TextBox3.Text.Trim.Equals("2") Then
            SwitchBank = 2
        Else
            MsgBox("未输入正确的地址！")
            Exit Sub
        End If


        If m_CommunicationFlow.IsCreateProtocol Then
            Dim cmdlist = New List(Of (Cmd As Integer, m_Cmdconfig As Cmdconfig))
            ' The bank number is the sole argument of command &HC1.
            Dim m_cmdconfig = New Cmdconfig({CByte(&HC1), 1, 0, 10, OutTime})
            m_cmdconfig.CmdArgs.Add(SwitchBank)
            m_cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdlist.Add((&HC1I, m_cmdconfig))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If Not mtest(&HC1I, 0, cmdlist, ReadDevbtn, Nothing) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
                Exit Sub
            End If
        Else
            MsgBox("请先选择通信协议")
            ReadDevbtn.PerformClick()
        End If
    End Sub


    ''' <summary>
    ''' Sends command &amp;HC5 with fixed arguments 2, 0 and 0 and reads no address or length from
    ''' the form.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse
           m_CommunicationFlow.m_Transmitter.IsTransmitter = False Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim OutTime As Integer
        If Not Integer.TryParse(Sendtimeout.Text, OutTime) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then
            Dim cmdlist = New List(Of (Cmd As Integer, m_Cmdconfig As Cmdconfig))
            Dim m_cmdconfig = New Cmdconfig({CByte(&HC5), 1, 0, 10, OutTime})
            m_cmdconfig.CmdArgs.Add(2) '读取
            m_cmdconfig.CmdArgs.Add(0) '起始地址
            m_cmdconfig.CmdArgs.Add(0) '长度
            m_cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdlist.Add((&HC5I, m_cmdconfig))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If Not mtest(&HC5I, 0, cmdlist, ReadDevbtn, Nothing) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
                Exit Sub
            End If
        Else
            MsgBox("请先选择通信协议")
            ReadDevbtn.PerformClick()
        End If
    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse
           m_CommunicationFlow.m_Transmitter.IsTransmitter = False Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim StartAddr, Len As Integer
        ' The address goes through GetinputTextToint, but the length uses plain decimal
        ' Integer.TryParse, so "16" gives 16 while "0x10" is rejected as a length.
        If Not GetinputTextToint(TextBox1.Text, StartAddr) Then
            MsgBox("未输入正确的读取地址！")
            Exit Sub
        End If
        If Not Integer.TryParse(TextBox2.Text, Len) Then
            MsgBox("未输入正确的读取长度！")
            Exit Sub
        End If
        Dim OutTime As Integer
        If Not Integer.TryParse(Sendtimeout.Text, OutTime) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If

        If m_CommunicationFlow.IsCreateProtocol Then
            Dim cmdlist = New List(Of (Cmd As Integer, m_Cmdconfig As Cmdconfig))
            ' Start address and length are appended in that order as the two arguments of command
            ' &HC7.
            Dim m_cmdconfig = New Cmdconfig({CByte(&HC7), 1, 0, 10, OutTime})
            m_cmdconfig.CmdArgs.Add(StartAddr) '读取
            m_cmdconfig.CmdArgs.Add(Len)
            m_cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdlist.Add((&HC7I, m_cmdconfig))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If Not mtest(&HC7I, 0, cmdlist, ReadDevbtn, Nothing) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
                Exit Sub
            End If
        Else
            MsgBox("请先选择通信协议")
            ReadDevbtn.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Has the same shape as Button5 with fixed arguments 2, 0 and 0, but sends command &amp;HC8.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse
           m_CommunicationFlow.m_Transmitter.IsTransmitter = False Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim OutTime As Integer
        If Not Integer.TryParse(Sendtimeout.Text, OutTime) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then
            Dim cmdlist = New List(Of (Cmd As Integer, m_Cmdconfig As Cmdconfig))
            Dim m_cmdconfig = New Cmdconfig({CByte(&HC8), 1, 0, 10, OutTime})
            m_cmdconfig.CmdArgs.Add(2) '读取
            m_cmdconfig.CmdArgs.Add(0) '起始地址
            m_cmdconfig.CmdArgs.Add(0) '长度
            m_cmdconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdlist.Add((&HC8I, m_cmdconfig))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If Not mtest(&HC8I, 0, cmdlist, ReadDevbtn, Nothing) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
                Exit Sub
            End If
        Else
            MsgBox("请先选择通信协议")
            ReadDevbtn.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' One handler serves three inputs. A key passes only if IsNumeric accepts the character or it
    ''' is Backspace; letters, spaces and other keys are swallowed.
    ''' </summary>
    Private Sub c_UpBaud_KeyPress(sender As Object, e As KeyPressEventArgs) Handles c_UpBaud.KeyPress, Cbo_Baud.KeyPress, Text_BootBaud.KeyPress
        '表示输入的是数字或者是backspace即可输入 
        If Not IsNumeric(e.KeyChar) AndAlso e.KeyChar <> Convert.ToChar(System.Windows.Forms.Keys.Back) Then
            e.Handled = True
        End If
    End Sub
#End Region

#Region "Tools/指令210"
    ''' <summary>
    ''' The path text goes to ParsSelectedUpgradeFile unchecked, and whatever it returns is handed
    ''' to ShowFilePreviewResult.
    ''' </summary>
    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        '预览
        Dim PreviewResult = ParsSelectedUpgradeFile(Tb_HexFilePath.Text)
        ShowFilePreviewResult(PreviewResult)
    End Sub

#End Region

#Region "Tools/指令自定义"
    ''' <summary>
    ''' Lets through control characters, digits, A to F in either case, and spaces. Separators such
    ''' as commas or the "x" of "0x" cannot be typed but can still arrive by paste, which
    ''' TryParseCustomHexCommand strips.
    ''' </summary>
    Private Sub TextBox7_KeyPress(sender As Object, e As KeyPressEventArgs) Handles TextBox7.KeyPress
        If Not Char.IsControl(e.KeyChar) AndAlso
       Not Char.IsDigit(e.KeyChar) AndAlso
       Not "ABCDEFabcdef".Contains(e.KeyChar) AndAlso
       e.KeyChar <> " "c Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Regroups hex text into upper-case pairs. For example, "a1b2c" loses its spaces, becomes
    ''' "A1B2C" and comes out as "A1 B2 C", so an odd length leaves the last digit alone.
    ''' </summary>
    Public Function FormatHexWithSpaces(hexString As String) As String
        ' 处理空或 null 的情况
        If String.IsNullOrEmpty(hexString) Then Return String.Empty

        ' 移除输入字符串中已有的所有空格
        Dim cleanText As String = hexString.Replace(" ", "")

        ' 如果处理后是空的，则返回空字符串
        If String.IsNullOrEmpty(cleanText) Then Return String.Empty

        ' 校验字符合法性，遇到非法字符时不改变原串
        For Each c As Char In cleanText
            ' Any non-hex character returns the input untouched, spaces included, so "0a 1g" comes
            ' back as "0a 1g".
            If Not Char.IsDigit(c) AndAlso Not "ABCDEFabcdef".Contains(c) Then
                Return hexString
            End If
        Next

        ' 转换为大写
        cleanText = cleanText.ToUpper()

        ' 用于构建结果的 StringBuilder
        Dim result As New StringBuilder()

        ' 遍历字符串，每隔两个字符插入一个空格
        For i As Integer = 0 To cleanText.Length - 1
            ' 如果不是第一个字符并且是偶数位置，就插入空格
            If i > 0 AndAlso i Mod 2 = 0 Then
                ' A space goes before every even index except 0, giving one space between each
                ' pair of characters.
                result.Append(" ")
            End If
            result.Append(cleanText(i))
        Next

        Return result.ToString()
    End Function

    ''' <summary>
    ''' Turns free-form hex text into bytes. It returns False with a message in errorMessage on
    ''' failure, and leaves bytesOut as Nothing in that case.
    ''' </summary>
    Private Function TryParseCustomHexCommand(inputText As String, ByRef bytesOut As Byte(), ByRef errorMessage As String) As Boolean
        bytesOut = Nothing
        errorMessage = String.Empty

        If String.IsNullOrWhiteSpace(inputText) Then
            errorMessage = "请输入要发送的十六进制命令。"
            Return False
        End If

        Dim normalized As String = inputText.Trim()
        ' The "0x" prefixes are stripped before spaces are removed, so "0x1A, 0x2b" normalizes to
        ' "1A2b".
        normalized = normalized.Replace("0x", "")
        normalized = normalized.Replace("0X", "")
        normalized = normalized.Replace(vbCr, "")
        normalized = normalized.Replace(vbLf, "")
        normalized = normalized.Replace(vbTab, "")
        normalized = normalized.Replace(" ", "")
        normalized = normalized.Replace(",", "")
        normalized = normalized.Replace(";", "")

        If String.IsNullOrWhiteSpace(normalized) Then
            errorMessage = "命令内容为空。"
            Return False
        End If

        ' Each byte needs two digits, so "ABC" is refused rather than padded.
        If normalized.Length Mod 2 <> 0 Then
            errorMessage = "十六进制命令长度必须为偶数。"
            Return False
        End If

        Dim parsedBytes As New List(Of Byte)
        For index As Integer = 0 To normalized.Length - 1 Step 2
            Dim hexPair As String = normalized.Substring(index, 2)
            Dim parsedByte As Byte
            ' Each pair is parsed as hex, so "1A" and "2b" give 26 and 43. A pair with a non-hex
            ' character such as "G1" stops parsing and names the bad pair.
            If Not Byte.TryParse(hexPair, Globalization.NumberStyles.HexNumber, Nothing, parsedByte) Then
                errorMessage = $"存在非法十六进制字节：{hexPair}"
                Return False
            End If
            parsedBytes.Add(parsedByte)
        Next

        If parsedBytes.Count = 0 Then
            errorMessage = "未解析到有效字节。"
            Return False
        End If

        bytesOut = parsedBytes.ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Sends the custom bytes raw through the serial controller, bypassing Cmdconfig, the receiver
    ''' and mtest. Because of this it does not require a chosen protocol.
    ''' </summary>
    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        If IsNothing(m_CommunicationFlow) OrElse IsNothing(m_CommunicationFlow.m_Transmitter) Then
            MsgBox("请先选择并打开当前通信串口。")
            Exit Sub
        End If
        Dim transmitter = m_CommunicationFlow.m_Transmitter

        ' The transmitter is type-checked before the cast below, so any other transmitter type
        ' stops here with a message.
        If Not TypeOf transmitter Is SerialController Then
            MsgBox("自定义命令仅支持当前串口通信方式。")
            Exit Sub
        End If

        ' Unlike the command buttons, this handler checks for an open port with
        ' GetTransmitterStatus rather than IsTransmitter.
        If Not transmitter.GetTransmitterStatus() Then
            MsgBox("当前串口未打开，请先打开连接。")
            Exit Sub
        End If

        Dim sendBytes As Byte() = Nothing
        Dim parseError As String = String.Empty
        If Not TryParseCustomHexCommand(TextBox7.Text, sendBytes, parseError) Then
            MsgBox(parseError)
            Exit Sub
        End If

        Dim serialTransmitter As SerialController = CType(transmitter, SerialController)
        ' The text form is built before sending, so the success and failure log lines show the
        ' same bytes.
        Dim sendText As String = DataProcessing.ByteToString2(sendBytes)

        ' SendData's Boolean result only picks the log colour and wording; no reply is read here.
        If serialTransmitter.SendData(sendBytes) Then
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig($"自定义发送成功: {sendText}", Color.DarkGreen), 1)
        Else
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig($"自定义发送失败: {sendText}", Color.Red), 1)
        End If
    End Sub

#End Region

End Class
