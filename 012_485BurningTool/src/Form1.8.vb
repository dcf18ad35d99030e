' Drives four bootloader actions from the form: upgrading selected devices, upgrading a whole
' group, searching for devices in boot mode and reading back a memory block. Each handler
' validates the text fields and checks that the shared communication flow has an open transmitter
' and a receiver. It then builds a list of (command code, Cmdconfig) pairs, each bound to the
' receiver through SetProtocol, and hands that list to mtest along with two codes and the
' triggering button. The toggle buttons use their own caption as state, and a failed check calls
' PerformClick to re-enter the stop branch. EnterTheUpgradeProcess skips mtest and calls the
' receiver's MainProcess directly for each selected row.
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' The caption doubles as state: the start caption runs validation and launches the upgrade,
    ''' and any other caption runs the stop branch.
    ''' </summary>
    Private Sub Btn_Upgrade_Click(sender As Object, e As EventArgs) Handles Btn_Upgrade.Click
        If Btn_Upgrade.Text.Equals("升级设备") Then
            ' When SelectUpgradeProfile returns False nothing happens and the caption stays on
            ' start.
            If SelectUpgradeProfile() Then
                ' The caption is switched before validation so that each failing check below can
                ' call PerformClick and land in the stop branch, which puts the start caption
                ' back.
                Btn_Upgrade.Text = "停止升级"
                Dim fileconig As SendFileconig = ParsSelectedUpgradeFile(Tb_HexFilePath.Text)
                ' A failed file parse shows the parser's own message and resets the caption by
                ' hand, so the thread flag is not touched on this path.
                If Not fileconig.IsFileAnalysis Then
                    MsgBox(fileconig.Analysis)
                    Btn_Upgrade.Text = "升级设备"
                    Return
                End If
                Dim timeout As Integer
                If Not Integer.TryParse(Sendtimeout.Text, timeout) Then
                    MsgBox("未输入正确的超时时间！")
                    ' PerformClick re-enters this handler with the stop caption set, which
                    ' restores the start caption, clears the thread flag when a receiver exists
                    ' and logs the stop line.
                    Btn_Upgrade.PerformClick()
                    Return
                End If
                Dim boottime As Integer
                If Not GetinputTextToint(EffTime.Text, boottime) Then
                    MsgBox("未输入正确的有效时间！")
                    Btn_Upgrade.PerformClick()
                    Return
                End If
                ' The transmitter is checked only after the file has been parsed, so a bad file is
                ' reported even when the port is closed.
                If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
                    MsgBox("发送器未打开，请先打开发送器！")
                    Btn_Upgrade.PerformClick()
                    Return
                End If
                Dim Boottimeout As Integer
                If Not GetinputTextToint(txt_BootTimeout.Text, Boottimeout) Then
                    MsgBox("未输入正确的超时时间！")
                    Btn_Upgrade.PerformClick()
                    Return
                End If

                Dim upbaud As Integer
                If Not Integer.TryParse(c_UpBaud.Text, upbaud) Then
                    MsgBox("未输入正确的波特率！")
                    Btn_Upgrade.PerformClick()
                    Return
                End If
                Dim resendnum As Integer
                If Not Integer.TryParse(ResendNumber.Text, resendnum) Then
                    MsgBox("未输入正确的重发次数！")
                    Btn_Upgrade.PerformClick()
                    Return
                End If
                Dim resendinterval As Integer
                If Not Integer.TryParse(ResendIntervalr.Text, resendinterval) Then
                    MsgBox("未输入正确的发送间隔！")
                    Btn_Upgrade.PerformClick()
                    Return
                End If

                '检查协议是否生成
                If IsNothing(m_CommunicationFlow.m_Receiver) Then
                    MsgBox("请先选择通信协议")
                    Btn_Upgrade.PerformClick()
                    Return

                End If
                If m_CommunicationFlow.IsCreateProtocol() Then
                    RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始升级设备!", Color.Black), 1)

                    Dim ProtocolSwitch As List(Of (procotolCode As Integer, conf As Cmdconfig)) = New List(Of (Integer, Cmdconfig))() From {}
                    ' Walks every enum value from SearchCommand up to 201; only the six commands
                    ' named below get a config and every other value hits Continue For, so the
                    ' list holds those commands in ascending code order.
                    For type As PELRETIA_Bootloader.CmdType = PELRETIA_Bootloader.CmdType.SearchCommand To CType(201, PELRETIA_Bootloader.CmdType)
                        ' The array is positional: command code, a fixed 1, resend count, resend
                        ' interval, then send timeout.
                        Dim conf As Cmdconfig = New Cmdconfig(New Integer() {type, 1, resendnum, resendinterval, timeout})
                        Select Case type
                            '流程
                            Case PELRETIA_Bootloader.CmdType.SearchCommand '握手 搜索Boot
                                ' The search command takes the boot timeout first and then the
                                ' valid time.
                                conf.CmdArgs.Add(Boottimeout)
                                conf.CmdArgs.Add(boottime)
                            Case PELRETIA_Bootloader.CmdType.skipCommand
                                conf.CmdArgs.Add(1)

                            Case PELRETIA_Bootloader.CmdType.SetUpParameters
                                ' The setup command carries the target baud from c_UpBaud together
                                ' with the boot timeout.
                                conf.CmdArgs.AddRange(New Object() {upbaud, Boottimeout})
                            Case PELRETIA_Bootloader.CmdType.WriteFlashData
                                conf.CmdArgs.Add(fileconig)

                            Case PELRETIA_Bootloader.CmdType.EraseFlashData
                                ' The erase range is the start address and length from the same
                                ' parsed file that the write and check commands receive whole.
                                conf.CmdArgs.AddRange(New Object() {2, fileconig.SendAddr, fileconig.SendLen})
                            Case PELRETIA_Bootloader.CmdType.CheckCommand
                                conf.CmdArgs.Add(fileconig)
                            Case Else
                                Continue For
                        End Select
                        ' Binding each config to the receiver here means the whole list shares the
                        ' receiver that was current when the upgrade started.
                        conf.SetProtocol(m_CommunicationFlow.m_Receiver)
                        ProtocolSwitch.Add((type, conf))
                    Next


                    '获取选择设备 按版本升级已经大于版本，不升级！
                    Dim Devaddrs As List(Of (Integer, Integer)) = New List(Of (Integer, Integer))()
                    ' Collects (address, uid) pairs, and any row whose address or uid does not
                    ' parse aborts the whole upgrade.
                    For Each uprow As DataGridViewRow In GetSelectedDeviceRows()
                        Dim upaddr As Integer
                        If Not Integer.TryParse(uprow.Cells(2).Value, upaddr) Then
                            MsgBox("未输入正确的发送地址！")
                            Btn_Upgrade.PerformClick()
                            Return
                        End If
                        Dim upuids As Integer
                        If Not Integer.TryParse(uprow.Cells(3).Value, upuids) Then
                            MsgBox("未输入正确的发送地址！")
                            Btn_Upgrade.PerformClick()
                            Return
                        End If

                        Dim devversion As Integer = 0
                        ' When parsing fails, devversion is left at 0, so a blank version cell
                        ' passes the check below for any file version of 0 or more.
                        Integer.TryParse(uprow.Cells(8).Value, devversion)
                        ' Example: file version 5 with device version 3 is added silently, while
                        ' file version 2 with device version 3 prompts. Answering No cancels the
                        ' entire batch, including rows already collected.
                        If fileconig.VersionsNumber >= devversion Then
                            Devaddrs.Add((upaddr, upuids))
                        Else
                            If MsgBox("设备版本低于当前固件版本，是否继续升级？", MsgBoxStyle.YesNo, "提示") = MsgBoxResult.Yes Then
                                Devaddrs.Add((upaddr, upuids))
                            Else
                                MsgBox("已取消升级！")
                                Btn_Upgrade.PerformClick()
                                Return
                            End If
                        End If
                    Next

                    ' This is reached when no rows are selected, or when every selected row was
                    ' skipped.
                    If Devaddrs.Count = 0 Then
                        MsgBox("未选择升级设备！")
                        Btn_Upgrade.PerformClick()
                        Return
                    End If

                    ' mtest receives 192 and 195, the command list, the button and the collected
                    ' pairs; a False result is logged in red and the handler returns.
                    If mtest(192, 195, ProtocolSwitch, Btn_Upgrade, Devaddrs) = False Then
                        RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
                        Return
                    End If
                Else
                    MsgBox("请先选择通信协议")
                    Btn_Upgrade.PerformClick()
                    Return
                End If

            End If
        Else
            ' Stop branch: it restores the start caption and clears the thread flag only when a
            ' receiver exists.
            Btn_Upgrade.Text = "升级设备"
            If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
                m_CommunicationFlow.SetThreadFlag(False)
            End If

            ' A direct call with a Nothing sender resets the button without writing the stop line
            ' to the log.
            If Not IsNothing(sender) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止升级设备!", Color.Black), 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the upgrade synchronously through MainProcess, once per selected row, with fixed timing
    ''' values instead of the send timeout and resend fields.
    ''' </summary>
    Public Function EnterTheUpgradeProcess(resultli As SendFileconig) As Boolean
        ' Nothing ever sets bootcode to True, so every return path yields False.
        Dim bootcode As Boolean = False
        Dim boottime As Integer
        If Not GetinputTextToint(EffTime.Text, boottime) Then
            MsgBox("未输入正确的有效时间！")
            Btn_Upgrade.PerformClick()
            Return bootcode
        End If
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Btn_Upgrade.PerformClick()
            Return bootcode
        End If
        Dim Boottimeout As Integer
        If Not GetinputTextToint(txt_BootTimeout.Text, Boottimeout) Then
            MsgBox("未输入正确的超时时间！")
            Btn_Upgrade.PerformClick()
            Return bootcode
        End If
        '检查协议是否生成
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Btn_Upgrade.PerformClick()
            Return bootcode

        End If
        Dim upbaud As Integer
        ' Cbo_Baud gives the current baud and c_UpBaud the new one, and both travel to
        ' MainProcess.
        If Not Integer.TryParse(Cbo_Baud.Text, upbaud) Then
            MsgBox("未输入正确的波特率！")
            Btn_Upgrade.PerformClick()
            Return bootcode
        End If
        Dim newbaud As Integer
        If Not Integer.TryParse(c_UpBaud.Text, newbaud) Then
            MsgBox("未输入正确的波特率！")
            Btn_Upgrade.PerformClick()
            Return bootcode
        End If
        '自己的地址
        Dim myaddr As Integer
        If Not GetinputTextToint(Txt_Myaddr.Text, myaddr) Then
            MsgBox("未输入正确的发送地址！")
            Btn_Upgrade.PerformClick()
            Return bootcode
        End If
        Dim DevType As Integer
        If Not GetinputTextToint(l_DeviceType.Text, DevType) Then
            MsgBox("设备类型输入错误！")
            Btn_Upgrade.PerformClick()
            Return False
        End If

        If m_CommunicationFlow.IsCreateProtocol() Then
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始升级设备!", Color.Black), 1)

            ' Timing is hard-coded here: timeout 2, zero resends and interval 10 for every
            ' command.
            Dim timeout As Integer = 2
            Dim ProtocolSwitch As List(Of (procotolCode As Integer, conf As Cmdconfig)) = New List(Of (Integer, Cmdconfig))() From {}
            For type As PELRETIA_Bootloader.CmdType = PELRETIA_Bootloader.CmdType.SearchCommand To CType(201, PELRETIA_Bootloader.CmdType)

                Dim conf As Cmdconfig = New Cmdconfig(New Integer() {type, 1, 0, 10, timeout})
                Select Case type
                    '流程
                    Case PELRETIA_Bootloader.CmdType.SearchCommand '握手 搜索Boot
                        conf.CmdArgs.Add(Boottimeout)
                        conf.CmdArgs.Add(boottime)
                    Case PELRETIA_Bootloader.CmdType.skipCommand
                        conf.CmdArgs.Add(1)

                    Case PELRETIA_Bootloader.CmdType.SetUpParameters
                        ' Unlike the click handlers, the setup command here gets a fixed 10 after
                        ' the new baud instead of the boot timeout.
                        conf.CmdArgs.AddRange(New Object() {newbaud, 10})

                    Case PELRETIA_Bootloader.CmdType.WriteFlashData
                        conf.CmdArgs.Add(resultli)
                        ' The write command alone gets a receive timeout of 3.
                        conf.CmdReceiveTimeout = 3
                    Case PELRETIA_Bootloader.CmdType.EraseFlashData
                        conf.CmdArgs.AddRange(New Object() {2, resultli.SendAddr, resultli.SendLen})
                    Case PELRETIA_Bootloader.CmdType.CheckCommand
                        conf.CmdArgs.Add(resultli)
                    Case Else
                        Continue For
                End Select
                conf.SetProtocol(m_CommunicationFlow.m_Receiver)
                ProtocolSwitch.Add((type, conf))
            Next
            Dim Count As Integer = 0
            Dim upaddr As Integer
            ' Only cell 2 is read here; uid and version are not used on this path.
            For Each uprow As DataGridViewRow In GetSelectedDeviceRows()
                If Not Integer.TryParse(uprow.Cells(2).Value, upaddr) Then
                    MsgBox("未输入正确的发送地址！")
                    Btn_Upgrade.PerformClick()
                    Return bootcode
                End If
                If Not Integer.TryParse(uprow.Cells(2).Value, upaddr) Then
                    MsgBox("未输入正确的发送地址！")
                    Btn_Upgrade.PerformClick()
                    Return bootcode
                End If
                ' Every row reuses the same command list; the object array is positional (output
                ' box, own address, device address, current baud, new baud, button, device type),
                ' so reordering it changes what each slot carries.
                m_CommunicationFlow.m_Receiver.MainProcess(195, ProtocolSwitch, New Object() {RText_OutputText, myaddr, upaddr, upbaud, newbaud, Btn_Upgrade, DevType})
                Count += 1
            Next
            ' An empty selection only shows a message and leaves the caption and thread flag
            ' untouched.
            If Count = 0 Then
                MsgBox("未选择升级设备！！")
            End If



        Else
            MsgBox("请先选择通信协议")
            Btn_Upgrade.PerformClick()
            Return bootcode
        End If

        Return bootcode

    End Function

    ''' <summary>
    ''' Detaches the log sink, stops the communication thread and saves the settings when the form
    ''' closes.
    ''' </summary>
    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        '解除订阅
        RuningLog.Detach
        m_CommunicationFlow.StopThread()
        SaveSettings()

    End Sub

    ''' <summary>
    ''' Works like Btn_Upgrade_Click with its own caption pair, but it reads no grid rows, does no
    ''' version check, passes Nothing as the device list and 199 as the second code.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Button1.Text.Equals("群组升级") Then
            If SelectUpgradeProfile() Then
                Button1.Text = "停止升级"
                Dim fileconig As SendFileconig = ParsSelectedUpgradeFile(Tb_HexFilePath.Text)
                If Not fileconig.IsFileAnalysis Then
                    MsgBox(fileconig.Analysis)
                    Button1.Text = "群组升级"
                    Return
                End If
                Dim timeout As Integer
                If Not Integer.TryParse(Sendtimeout.Text, timeout) Then
                    MsgBox("未输入正确的超时时间！")
                    Button1.PerformClick()
                    Return
                End If
                Dim boottime As Integer
                If Not GetinputTextToint(EffTime.Text, boottime) Then
                    MsgBox("未输入正确的有效时间！")
                    Button1.PerformClick()
                    Return
                End If
                If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
                    MsgBox("发送器未打开，请先打开发送器！")
                    Button1.PerformClick()
                    Return
                End If
                Dim Boottimeout As Integer
                If Not GetinputTextToint(txt_BootTimeout.Text, Boottimeout) Then
                    MsgBox("未输入正确的超时时间！")
                    Button1.PerformClick()
                    Return
                End If

                Dim upbaud As Integer
                If Not Integer.TryParse(c_UpBaud.Text, upbaud) Then
                    MsgBox("未输入正确的波特率！")
                    Button1.PerformClick()
                    Return
                End If
                Dim resendnum As Integer
                If Not Integer.TryParse(ResendNumber.Text, resendnum) Then
                    MsgBox("未输入正确的重发次数！")
                    Button1.PerformClick()
                    Return
                End If
                Dim resendinterval As Integer
                If Not Integer.TryParse(ResendIntervalr.Text, resendinterval) Then
                    MsgBox("未输入正确的发送间隔！")
                    Button1.PerformClick()
                    Return
                End If

                '检查协议是否生成
                If IsNothing(m_CommunicationFlow.m_Receiver) Then
                    MsgBox("请先选择通信协议")
                    Button1.PerformClick()
                    Return
                End If
                If m_CommunicationFlow.IsCreateProtocol() Then
                    RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始群发升级设备!", Color.Black), 1)

                    Dim ProtocolSwitch As List(Of (procotolCode As Integer, conf As Cmdconfig)) = New List(Of (Integer, Cmdconfig))() From {}
                    For type As PELRETIA_Bootloader.CmdType = PELRETIA_Bootloader.CmdType.SearchCommand To CType(201, PELRETIA_Bootloader.CmdType)
                        Dim conf As Cmdconfig = New Cmdconfig(New Integer() {type, 1, resendnum, resendinterval, timeout})
                        Select Case type
                            '流程
                            Case PELRETIA_Bootloader.CmdType.SearchCommand '握手 搜索Boot
                                conf.CmdArgs.Add(Boottimeout)
                                conf.CmdArgs.Add(boottime)
                            Case PELRETIA_Bootloader.CmdType.skipCommand
                                conf.CmdArgs.Add(1)

                            Case PELRETIA_Bootloader.CmdType.SetUpParameters
                                conf.CmdArgs.AddRange(New Object() {upbaud, Boottimeout})
                            Case PELRETIA_Bootloader.CmdType.WriteFlashData
                                conf.CmdArgs.Add(fileconig)
                                ' The write command gets a receive timeout of 3 here, which the
                                ' per-device click handler does not set.
                                conf.CmdReceiveTimeout = 3
                            Case PELRETIA_Bootloader.CmdType.EraseFlashData
                                conf.CmdArgs.AddRange(New Object() {2, fileconig.SendAddr, fileconig.SendLen})
                            Case PELRETIA_Bootloader.CmdType.CheckCommand
                                conf.CmdArgs.Add(fileconig)
                            Case Else
                                Continue For
                        End Select
                        conf.SetProtocol(m_CommunicationFlow.m_Receiver)
                        ProtocolSwitch.Add((type, conf))
                    Next


                    ' On a False result the handler logs the red line and returns, leaving the
                    ' stop caption in place.
                    If mtest(192, 199, ProtocolSwitch, Button1, Nothing) = False Then
                        RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
                        Return
                    End If
                Else
                    MsgBox("请先选择通信协议")
                    Button1.PerformClick()
                    Return
                End If

            End If
        Else
            ' Stop branch: it restores the group caption and clears the thread flag when a
            ' receiver exists.
            Button1.Text = "群组升级"
            If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
                m_CommunicationFlow.SetThreadFlag(False)
            End If

            If Not IsNothing(sender) Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止升级群组设备!", Color.Black), 1)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Toggles the boot search on the caption; the start branch switches the caption to stop first
    ''' so that a failing check's PerformClick reaches the stop branch.
    ''' </summary>
    Private Sub btn_Reload_Click(sender As Object, e As EventArgs) Handles btn_Reload.Click

        If btn_Reload.Text = "停止Boot搜索" Then
            If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
                Dim receiver As PELRETIA_Bootloader = m_CommunicationFlow.m_Receiver
                ' The search switch is turned off on the receiver before the shared thread flag is
                ' cleared.
                m_CommunicationFlow.m_Receiver.SetSearchEquipmentProcessSwitch(False)
                m_CommunicationFlow.SetThreadFlag(False)
            End If

            ' The caption is restored only when sender is set, so a direct call with Nothing stops
            ' the search but keeps the stop caption.
            If Not IsNothing(sender) Then
                btn_Reload.Text = "Boot搜索"
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止搜索设备!", Color.Black), 1)

            End If
        Else
            btn_Reload.Text = "停止Boot搜索"
            If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
                MsgBox("发送器未打开，请先打开发送器！")
                btn_Reload.PerformClick()
                Return
            End If
            '检查协议是否生成
            If IsNothing(m_CommunicationFlow.m_Receiver) Then
                MsgBox("请先选择通信协议")
                btn_Reload.PerformClick()
                Return
            End If
            Dim Boottimeout As Integer
            If Not GetinputTextToint(txt_BootTimeout.Text, Boottimeout) Then
                MsgBox("未输入正确的超时时间！")
                btn_Reload.PerformClick()
                Return
            End If
            Dim boottime As Integer
            If Not GetinputTextToint(EffTime.Text, boottime) Then
                MsgBox("未输入正确的有效时间！")
                btn_Reload.PerformClick()
                Return
            End If
            Dim timeout As Integer
            If Not Integer.TryParse(Sendtimeout.Text, timeout) Then
                MsgBox("未输入正确的超时时间！")
                btn_Reload.PerformClick()
                Return
            End If
            ' Rows are cleared before the protocol check, so the grid empties even when the search
            ' does not start.
            DataGridView1.Rows.Clear()
            If m_CommunicationFlow.IsCreateProtocol() Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始搜索设备!", Color.Black), 1)
                Dim ProtocolSwitch As List(Of (procotolCode As Integer, conf As Cmdconfig)) = New List(Of (Integer, Cmdconfig))() From {}


                ' A single search config with code 192, zero resends, interval 10 and the send
                ' timeout, followed by the boot timeout and valid time as arguments.
                Dim sendconfig As Cmdconfig = New Cmdconfig(New Integer() {192, 1, 0, 10, timeout})
                sendconfig.CmdArgs.Add(Boottimeout)
                sendconfig.CmdArgs.Add(boottime)
                sendconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
                ' setCmdSendcontinueTime(60) is applied only to this search config and not to the
                ' upgrade lists.
                sendconfig.setCmdSendcontinueTime(60)
                ProtocolSwitch.Add((192, sendconfig))
                ' Pending transmitter data is cleared before the search list is handed to mtest.
                m_CommunicationFlow.m_Transmitter.ClearSendData()

                If mtest(192, 200, ProtocolSwitch, btn_Reload, Nothing) = False Then
                    RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
                    Return
                End If
            Else
                MsgBox("请先选择通信协议")

            End If
        End If

    End Sub

    ''' <summary>
    ''' The two IP combo boxes share this empty handler, so text changes trigger nothing.
    ''' </summary>
    Private Sub CboLocalIp_TextChanged(sender As Object, e As EventArgs) Handles CboLocalIp.TextChanged, CboLongIP.TextChanged

    End Sub

    ''' <summary>
    ''' Both port controls share this empty handler, so value changes trigger nothing.
    ''' </summary>
    Private Sub NudLocalPort_ValueChanged(sender As Object, e As EventArgs) Handles NudLocalPort.ValueChanged, NudRemotePort.ValueChanged


    End Sub

    Private Sub txt_cdataleng_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txt_cdataleng.KeyPress, txt_BlockLength.KeyPress

        ' Accepts only the digits 0 to 9 and Chr(8) (backspace); for example '7' and backspace go
        ' through, while 'a' or '-' is dropped.
        e.Handled = Not String.Format("0123456789{0}", Chr(8)).Contains(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Reads a memory block with one config (code 196, zero resends, interval 10, send timeout)
    ''' whose arguments are the address and then the length; validation failures return directly
    ''' because this button has no toggle state.
    ''' </summary>
    Private Sub ReadDevbtn_Click(sender As Object, e As EventArgs) Handles ReadDevbtn.Click
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Return
        End If
        '检查协议是否生成
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Return
        End If
        Dim readaddr As Integer
        If Not GetinputTextToint(TextBox1.Text, readaddr) Then
            MsgBox("未输入正确的读取地址！")
            Return
        End If
        Dim readlen As Integer
        If Not Integer.TryParse(TextBox2.Text, readlen) Then
            MsgBox("未输入正确的读取长度！")
            Return
        End If
        Dim timeout As Integer
        If Not Integer.TryParse(Sendtimeout.Text, timeout) Then
            MsgBox("未输入正确的超时时间！")
            Return
        End If
        If m_CommunicationFlow.IsCreateProtocol() Then

            Dim ProtocolSwitch As List(Of (procotolCode As Integer, conf As Cmdconfig)) = New List(Of (Integer, Cmdconfig))() From {}


            Dim sendconfig As Cmdconfig = New Cmdconfig(New Integer() {196, 1, 0, 10, timeout})
            sendconfig.CmdArgs.Add(readaddr)
            sendconfig.CmdArgs.Add(readlen)
            sendconfig.SetProtocol(m_CommunicationFlow.m_Receiver)
            ProtocolSwitch.Add((196, sendconfig))
            m_CommunicationFlow.m_Transmitter.ClearSendData()

            ' mtest is called with 196 and 0, and a False result is logged in red.
            If mtest(196, 0, ProtocolSwitch, ReadDevbtn, Nothing) = False Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
                Return
            End If
        Else
            MsgBox("请先选择通信协议")
            Return
        End If
    End Sub


End Class
