' Handles the buttons and switches of a bootloader upgrade form, sending commands to devices over
' a shared m_CommunicationFlow. Each command handler checks that m_Transmitter is open and
' m_Receiver exists, parses the text fields it needs, and builds a list of (command code,
' Cmdconfig) pairs. Each Cmdconfig is bound to the receiver protocol, and the list is handed to
' mtest together with a button. Button1 and btn_Reload act as start/stop toggles keyed on their
' own caption, and a failed check clicks the button again so that the stop branch undoes the
' caption change. Progress and errors go to RText_OutputText through RuningLog, whose level is set
' by CheckBox1.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Windows 窗体设计器所必需的

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' The caption is the only toggle state: "群组升级" means idle, so this click starts an
        ' upgrade, and any other caption runs the stop branch at the end of the handler.
        If Button1.Text.Equals("群组升级") Then
            ' The caption is switched before validation so that each later PerformClick re-enters
            ' this handler in the stop branch. That branch restores "群组升级" and clears the thread
            ' flag, which is how every early exit below is rolled back.
            Button1.Text = "停止升级"
            ' The parsed upgrade file is used later in three places: the write-flash step, the
            ' check step, and the erase step, which takes its SendAddr and SendLen.
            Dim tSendFileconig = ParsSelectedUpgradeFile(Tb_HexFilePath.Text)
            If IsNothing(tSendFileconig) Then
                MsgBox("文件解析失败")
                Button1.PerformClick()
                Exit Sub
            End If
            ' The file can parse into an object yet still be rejected; its Analysis text is shown
            ' to the user as the reason.
            If tSendFileconig.IsFileAnalysis = False Then
                MsgBox(tSendFileconig.Analysis)
                Button1.PerformClick()
                Exit Sub
            End If
            Dim waittime As Integer    '用于校验多的超时时间
            If Not Integer.TryParse(Sendtimeout.Text, waittime) Then
                MsgBox("未输入正确的超时时间！")
                Button1.PerformClick()
                Exit Sub
            End If
            Dim effectiveTime As Integer    '用于校验比较多的有效时间
            ' Effective time and boot timeout go through GetinputTextToint, while the send
            ' timeout, baud, resend count and interval use plain Integer.TryParse.
            If Not GetinputTextToint(EffTime.Text, effectiveTime) Then
                MsgBox("未输入正确的有效时间！")
                Button1.PerformClick()
                Exit Sub
            End If
            If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
                MsgBox("发送器未打开，请先打开发送器！")
                Button1.PerformClick()
                Exit Sub
            End If
            Dim UpgradeAllSelTimeout As Integer   '超时范围
            If Not GetinputTextToint(txt_BootTimeout.Text, UpgradeAllSelTimeout) Then
                MsgBox("未输入正确的超时时间！")
                Button1.PerformClick()
                Exit Sub
            End If
            Dim UpgradeAllSelUpBaud As Integer
            If Not Integer.TryParse(c_UpBaud.Text, UpgradeAllSelUpBaud) Then
                MsgBox("未输入正确的波特率！")
                Button1.PerformClick()
                Exit Sub
            End If
            '   应答次数和发送间隔
            Dim Resendn As Integer
            If Not Integer.TryParse(ResendNumber.Text, Resendn) Then
                MsgBox("未输入正确的重发次数！")
                Button1.PerformClick()
                Exit Sub
            End If
            Dim Resendijg As Integer
            If Not Integer.TryParse(ResendIntervalr.Text, Resendijg) Then
                MsgBox("未输入正确的发送间隔！")
                Button1.PerformClick()
                Exit Sub
            End If
            If IsNothing(m_CommunicationFlow.m_Receiver) Then   'false 未初始化
                MsgBox("请先选择通信协议")
                Button1.PerformClick()
                Exit Sub
            End If
            ' With IsCreateProtocol False this block is skipped and execution falls through to the
            ' "请先选择通信协议" message and the rollback click after it.
            If m_CommunicationFlow.IsCreateProtocol Then
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始群发升级设备!", Color.Black), 1)
                '开始升级设备
                Dim cmdList = New List(Of (Integer, Cmdconfig))
                ' The loop runs over every enum value from SearchCommand to CheckCommand in
                ' numeric order, so the list is built in that order. Values in that range with no
                ' Case below are dropped by Case Else and are neither given a protocol nor queued.
                For i As PELRETIA_Bootloader.CmdType = PELRETIA_Bootloader.CmdType.SearchCommand _
                    To PELRETIA_Bootloader.CmdType.CheckCommand
                    ' Each step is built from the resend count, send interval and timeout read
                    ' above; the Case below then appends only the arguments that step needs.
                    Dim cmd = New Cmdconfig(i, 1, Resendn, Resendijg, waittime)

                    Select Case i
                        Case PELRETIA_Bootloader.CmdType.SearchCommand
                            ' The search step uses the same boot timeout that SetUpParameters
                            ' sends below, followed by the effective time.
                            cmd.CmdArgs.Add(UpgradeAllSelTimeout)
                            cmd.CmdArgs.Add(effectiveTime)
                        Case PELRETIA_Bootloader.CmdType.skipCommand
                            cmd.CmdArgs.Add(1) '跳转到BOOT
                        Case PELRETIA_Bootloader.CmdType.SetUpParameters
                            ' The order is baud during upgrade, then timeout range; both come from
                            ' the validated fields above.
                            cmd.CmdArgs.AddRange(New Object() {UpgradeAllSelUpBaud, UpgradeAllSelTimeout})   '升级期间的波特率   '超时范围

                        Case PELRETIA_Bootloader.CmdType.WriteFlashData
                            ' The write step receives the whole parsed file object, not an
                            ' address/length pair.
                            cmd.CmdArgs.Add(tSendFileconig)
                            ' This fixed receive timeout is set only on the write step,
                            ' independent of the Sendtimeout field used to build every other step.
                            cmd.CmdReceiveTimeout = 3  'sec

                        Case PELRETIA_Bootloader.CmdType.EraseFlashData
                            ' The erase range is taken from the parsed file, so it always matches
                            ' what the write step sends.
                            cmd.CmdArgs.AddRange(New Object() {2, tSendFileconig.SendAddr, tSendFileconig.SendLen}) '重新写下具体地址和具体长度
                        Case PELRETIA_Bootloader.CmdType.CheckCommand
                            cmd.CmdArgs.Add(tSendFileconig)
                        Case Else
                            Continue For
                    End Select

                    ' Binding happens after the Select so that only steps that passed the Case
                    ' filter are tied to the receiver.
                    cmd.SetProtocol(m_CommunicationFlow.m_Receiver)
                    cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(i, cmd))
                Next i
                ' The whole list is passed with SearchCommand as the starting code. A True result
                ' ends the click with the button left in its stop caption; on False a parameter
                ' error is logged.
                If mtest(PELRETIA_Bootloader.CmdType.SearchCommand, 199, cmdList, Button1, Nothing) Then
                    Exit Sub
                End If
                RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
                Exit Sub
            End If
            MsgBox("请先选择通信协议")
            Button1.PerformClick()
            Exit Sub
        End If
        ' The stop branch is reached from a user click on "停止升级" or from a rollback PerformClick
        ' above, and it resets the caption in both cases.
        Button1.Text = "群组升级"
        If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
            ' Clearing the thread flag is skipped when no receiver exists, so a stop before any
            ' protocol is chosen only resets the caption.
            m_CommunicationFlow.SetThreadFlag(False)
        End If
        ' A Nothing sender stops the run silently, without the stop log line; PerformClick and
        ' user clicks both pass the button as sender and are logged.
        If IsNothing(sender) Then
            Exit Sub
        End If
        RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止升级群组设备!", Color.Black), 1)
    End Sub

    Private Sub btn_Reload_Click(sender As Object, e As EventArgs) Handles btn_Reload.Click
        ' Same caption-driven toggle as Button1: "停止Boot搜索" means a search is running and this
        ' click stops it.
        If btn_Reload.Text = "停止Boot搜索" Then
            If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
                ' The receiver must be a PELRETIA_Bootloader here, because CType throws an
                ' InvalidCastException for any other type.
                Dim protocolbl = CType(m_CommunicationFlow.m_Receiver, PELRETIA_Bootloader)
                ' The device-search switch is turned off before the shared thread flag, both
                ' through the receiver.
                m_CommunicationFlow.m_Receiver.SetSearchEquipmentProcessSwitch(False)
                m_CommunicationFlow.SetThreadFlag(False)
            End If
            ' Unlike Button1, a Nothing sender returns before the caption is restored, so such a
            ' call stops the search but leaves "停止Boot搜索" shown.
            If IsNothing(sender) Then
                Exit Sub
            End If
            btn_Reload.Text = "Boot搜索"
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止搜索设备!", Color.Black), 1)
            Exit Sub
        End If

        ' The caption is set first so that each PerformClick below lands in the stop branch, which
        ' restores "Boot搜索" and logs the stop.
        btn_Reload.Text = "停止Boot搜索"

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            btn_Reload.PerformClick()
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            btn_Reload.PerformClick()
            Exit Sub
        End If
        Dim SearchEquipmentTimeout As Integer
        If Not GetinputTextToint(txt_BootTimeout.Text, SearchEquipmentTimeout) Then
            MsgBox("未输入正确的超时时间！")
            btn_Reload.PerformClick()
            Exit Sub
        End If
        Dim waittime As Integer    '用于校验多的超时时间
        Dim effectiveTime As Integer    '用于校验比较多的有效时间
        If Not GetinputTextToint(EffTime.Text, effectiveTime) Then
            MsgBox("未输入正确的有效时间！")
            btn_Reload.PerformClick()
            Exit Sub
        End If

        If Not Integer.TryParse(Sendtimeout.Text, waittime) Then
            MsgBox("未输入正确的超时时间！")
            btn_Reload.PerformClick()
            Exit Sub
        End If

        ' Old search results are cleared only after every field has passed validation, so a
        ' rejected click keeps the previous grid.
        DataGridView1.Rows.Clear()

        If m_CommunicationFlow.IsCreateProtocol Then

            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始搜索设备!", Color.Black), 1)

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' Unlike the group upgrade, the search is built with fixed values 0 and 10 in the
            ' positions where Button1 passes the resend count and interval; only the timeout comes
            ' from the form.
            Dim cmd = New Cmdconfig(PELRETIA_Bootloader.CmdType.SearchCommand, 1, 0, 10, waittime)
            cmd.CmdArgs.Add(SearchEquipmentTimeout)
            cmd.CmdArgs.Add(effectiveTime)
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)
            ' The search command is kept sending for 60 seconds.
            cmd.setCmdSendcontinueTime(60)  '设置持续发送秒数
            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(PELRETIA_Bootloader.CmdType.SearchCommand, cmd))

            ' Pending send data on the transmitter is discarded before the new list is passed to
            ' mtest; all single-command handlers below do the same.
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            ' The same start code as Button1 is used with a different second argument and with
            ' btn_Reload as the button.
            If mtest(PELRETIA_Bootloader.CmdType.SearchCommand, 200, cmdList, btn_Reload, Nothing) Then
                Exit Sub
            End If
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")

    End Sub

    Private Sub Chk_UpgradeAllSel_CheckedChanged(sender As Object, e As EventArgs) Handles Chk_UpgradeAllSel.CheckedChanged
        ' While IsUpgradeAllSel is True a change of the checkbox is ignored and the grid is left
        ' as it is.
        If IsUpgradeAllSel Then
            Exit Sub
        End If
        For i = 0 To DataGridView1.Rows.Count - 1
            ' Column 1 of every row is set to the checkbox state; with an empty grid the loop body
            ' never runs.
            DataGridView1.Rows(i).Cells(1).Value = Chk_UpgradeAllSel.Checked
        Next
    End Sub

    Private Sub CboLocalIp_TextChanged(sender As Object, e As EventArgs) Handles CboLocalIp.TextChanged, CboLongIP.TextChanged

    End Sub

    Private Sub NudLocalPort_ValueChanged(sender As Object, e As EventArgs) _
          Handles NudLocalPort.ValueChanged, NudRemotePort.ValueChanged
    End Sub


    Private Sub txt_cdataleng_KeyPress(sender As Object, e As KeyPressEventArgs) _
         Handles txt_cdataleng.KeyPress, txt_BlockLength.KeyPress
        ' The allowed set is the ten digits plus backspace, shared by both text boxes.
        Dim [cstr] As String = String.Format("0123456789{0}", vbBack)
        ' Setting Handled drops the key: "7" or backspace reaches the box, while "a", "-" or "."
        ' is discarded.
        e.Handled = Not [cstr].Contains(e.KeyChar)
    End Sub

    '读取设备信息

    Private Sub ReadDevbtn_Click(sender As Object, e As EventArgs) Handles ReadDevbtn.Click

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim readaddress As Integer
        ' The address is parsed with GetinputTextToint and the length with Integer.TryParse; both
        ' must succeed before anything is sent.
        If Not GetinputTextToint(TextBox1.Text, readaddress) Then
            MsgBox("未输入正确的读取地址！")
            Exit Sub
        End If
        Dim readlen As Integer
        If Not Integer.TryParse(TextBox2.Text, readlen) Then
            MsgBox("未输入正确的读取长度！")
            Exit Sub
        End If
        Dim Sendtimeo As Integer    '超时时间
        If Not Integer.TryParse(Sendtimeout.Text, Sendtimeo) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' Command code 196 is used both as the Cmdconfig type and as the list key; its
            ' arguments are the address and then the length.
            Dim cmd = New Cmdconfig(196, 1, 0, 10, Sendtimeo)
            cmd.CmdArgs.Add(readaddress)
            cmd.CmdArgs.Add(readlen)
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)

            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(196, cmd))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            ' The code 196 is also passed as the start code, so the list holds just this one step.
            If mtest(196, 0, cmdList, ReadDevbtn, Nothing) Then
                Exit Sub
            End If
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")
        ' With IsCreateProtocol False, ReadDevbtn is clicked again, which reruns this handler from
        ' the top.
        ReadDevbtn.PerformClick()
    End Sub
    ' 设置校验地址

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim startadd As Integer
        If Not GetinputTextToint(TextBox4.Text, startadd) Then
            MsgBox("未输入正确的校验起始地址！")
            Exit Sub
        End If
        Dim endadd As Integer
        If Not GetinputTextToint(TextBox5.Text, endadd) Then
            MsgBox("未输入正确的校验结束地址！")
            Exit Sub
        End If
        Dim verify As Integer = 0
        If Not GetinputTextToint(TextBox6.Text, verify) Then
            MsgBox("未输入正确的校验值！")
            Exit Sub
        End If
        Dim Sendtimeo As Integer    '超时时间
        ' Here the send timeout goes through GetinputTextToint, while the other single-command
        ' handlers use Integer.TryParse for the same field.
        If Not GetinputTextToint(Sendtimeout.Text, Sendtimeo) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' Code 194 carries three arguments in this order: start address, end address and check
            ' value.
            Dim cmd = New Cmdconfig(194, 1, 0, 10, Sendtimeo)
            cmd.CmdArgs.Add(startadd)
            cmd.CmdArgs.Add(endadd)
            cmd.CmdArgs.Add(verify)
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(194, cmd))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            ' ReadDevbtn is passed to mtest here rather than Button7, as in every single-command
            ' handler after ReadDevbtn_Click.
            If mtest(194, 0, cmdList, ReadDevbtn, Nothing) Then Exit Sub
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")
        ReadDevbtn.PerformClick()

    End Sub
    '设置波特率

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim baud As Integer
        If Not Integer.TryParse(Cbo_Baud.Text, baud) Then
            MsgBox("未输入正确的APP波特率！")
            Exit Sub
        End If
        Dim Sendtimeo As Integer    '超时时间
        If Not Integer.TryParse(Sendtimeout.Text, Sendtimeo) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' This handler uses the same code 194 as the check-address handler but sends a single
            ' argument, the baud parsed from Cbo_Baud.
            Dim cmd = New Cmdconfig(194, 1, 0, 10, Sendtimeo)
            cmd.CmdArgs.Add(baud)
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)

            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(194, cmd))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If mtest(194, 0, cmdList, ReadDevbtn, Nothing) Then
                Exit Sub
            End If
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")
        ReadDevbtn.PerformClick()


    End Sub
    '升级复位
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim Sendtimeo As Integer    '超时时间
        If Not Integer.TryParse(Sendtimeout.Text, Sendtimeo) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        Dim address As Integer
        ' Only "1" or "2" are accepted, after trimming: " 2 " gives 2, while "3" or an empty box
        ' shows the address error and sends nothing.
        If TextBox3.Text.Trim.Equals("1") Then
            address = 1
        ElseIf TextBox3.Text.Trim.Equals("2") Then
            address = 2
        Else
            MsgBox("未输入正确的地址！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' Code 193 takes the single address argument chosen above.
            Dim cmd = New Cmdconfig(193, 1, 0, 10, Sendtimeo)
            cmd.CmdArgs.Add(address)   '不循环继续的话。Boot设备号，直接设置为默认值，，，
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(193, cmd))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If mtest(193, 0, cmdList, ReadDevbtn, Nothing) Then
                Exit Sub
            End If
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")
        ReadDevbtn.PerformClick()
    End Sub
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        ' Sendtimeo is never read from the form here, so the command is built with Integer's
        ' default of 0.
        Dim Sendtimeo As Integer    '超时时间
        If m_CommunicationFlow.IsCreateProtocol Then

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' Code 197 is sent with three fixed arguments, 2, 0 and 0, with no input from the
            ' form.
            Dim cmd = New Cmdconfig(197, 1, 0, 10, Sendtimeo)
            cmd.CmdArgs.Add(2)
            cmd.CmdArgs.Add(0)
            cmd.CmdArgs.Add(0)
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(197, cmd))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If mtest(197, 0, cmdList, ReadDevbtn, Nothing) Then
                Exit Sub
            End If
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")
        ReadDevbtn.PerformClick()
    End Sub
    ' 设置上报时间
    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        Dim readaddress As Integer
        ' The address and length come from TextBox1 and TextBox2, the same fields used by
        ' ReadDevbtn_Click, so both buttons send the same values.
        If Not GetinputTextToint(TextBox1.Text, readaddress) Then
            MsgBox("未输入正确的读取地址！")
            Exit Sub
        End If
        Dim readlen As Integer
        If Not Integer.TryParse(TextBox2.Text, readlen) Then
            MsgBox("未输入正确的读取长度！")
            Exit Sub
        End If
        Dim Sendtimeo As Integer    '超时时间
        If Not Integer.TryParse(Sendtimeout.Text, Sendtimeo) Then
            MsgBox("未输入正确的超时时间！")
            Exit Sub
        End If
        If m_CommunicationFlow.IsCreateProtocol Then

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' Code 199 is built with the address and then the length, in the same layout as the
            ' 196 read command.
            Dim cmd = New Cmdconfig(199, 1, 0, 10, Sendtimeo)
            cmd.CmdArgs.Add(readaddress)
            cmd.CmdArgs.Add(readlen)
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)

            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(199, cmd))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If mtest(199, 0, cmdList, ReadDevbtn, Nothing) Then
                Exit Sub
            End If
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")
        ReadDevbtn.PerformClick()
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click

        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Exit Sub
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Exit Sub
        End If
        ' As in Button5_Click, Sendtimeo keeps its default 0 because no field is parsed into it.
        Dim Sendtimeo As Integer    '超时时间
        If m_CommunicationFlow.IsCreateProtocol Then

            Dim cmdList = New List(Of (Integer, Cmdconfig))

            ' Code 200 gets the same fixed 2, 0, 0 arguments as the 197 command.
            Dim cmd = New Cmdconfig(200, 1, 0, 10, Sendtimeo)
            cmd.CmdArgs.Add(2)
            cmd.CmdArgs.Add(0)
            cmd.CmdArgs.Add(0)
            cmd.SetProtocol(m_CommunicationFlow.m_Receiver)
            cmdList.Add(New ValueTuple(Of Integer, Cmdconfig)(200, cmd))
            m_CommunicationFlow.m_Transmitter.ClearSendData()
            If mtest(200, 0, cmdList, ReadDevbtn, Nothing) Then
                Exit Sub
            End If
            RuningLog.OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,结束!", Color.Red), 1)
            Exit Sub
        End If
        MsgBox("请先选择通信协议")
        ReadDevbtn.PerformClick()
    End Sub

    '输出模式切换  开关
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked Then
            ' Checked selects level 0 and unchecked level 1; every log call in this file passes 1
            ' as its last argument.
            RuningLog.SetLevel(0)
        Else
            RuningLog.SetLevel(1)
        End If
    End Sub

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only the designer's components container is released here, and only during an
            ' explicit dispose.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Inside Finally, the base form is disposed even if releasing components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
