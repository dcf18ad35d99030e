' Drives the main window of a firmware burning tool. Loading fills the mode and protocol lists
' from enums, creates the shared m_CommunicationFlow object and restores saved settings. Closing
' writes those settings back to My.Settings, with the port and baud indexes kept in a dictionary
' stored as a JSON string. The open button configures and opens the flow's transmitter for the
' serial or network tab. The search button checks the form fields, builds a command list and a
' Parameterlist, and hands them to the flow through SetThreadParameter. Picking an upgrade file
' parses it as Intel hex or raw binary and shows its address range, length, checksum and version.
Imports System.IO
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports System.Net.Sockets

Partial Public Class Form1
    Inherits Form

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。


    End Sub
    ''' <summary>
    ''' Order matters here: the protocol list must be filled and m_CommunicationFlow created before
    ''' LoadSettings runs. LoadSettings restores the protocol text and then calls the protocol
    ''' handler, which calls ChangeProtocol on m_CommunicationFlow.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Text = $"{Application.ProductName}_V{Application.ProductVersion}"
        DataGridView1.ColumnHeadersDefaultCellStyle.Font = New Font("宋体", 12, FontStyle.Bold)
        ' Each entry is built as "value|description".
        ' Cmb_CommunicationProtocol_SelectedIndexChanged later splits on the bar to recover the
        ' description.
        Cmb_CommunicationMode_GetProtocolList()
        Cmb_CommunicationProtocol_GetProtocolList()

        CreateCommunicationFlow()
        LoadNetworkSettings()
        LoadSettings()
    End Sub
    ''' <summary>
    ''' Refills the local IP list and selects its first entry. The two port numbers are reset to
    ''' these fixed defaults on every load, because SaveSettings does not store them.
    ''' </summary>
    Public Sub LoadNetworkSettings()
        CboLocalIp.Items.Clear()
        CboLocalIp.Items.AddRange(GetLocalIp.ToArray)
        CboLocalIp.SelectedIndex = 0

        NudLocalPort.Value = 5580
        NudRemotePort.Value = 3341
    End Sub

    ''' <summary>
    ''' Reads or writes one key of m_Applicationconfig. With mode 1 it returns the stored value, or
    ''' Nothing when the key is absent. With mode 2 it overwrites an existing key. Any mode other
    ''' than 1 adds a missing key with val. Write calls always return Nothing.
    ''' </summary>
    Private Function m_ApplicationconfigContainsKey(key As String, Optional val As String = Nothing, Optional mode As Integer = 1) As String
        If m_Applicationconfig.ContainsKey(key) Then
            If mode = 1 Then
                Return m_Applicationconfig(key)
            ElseIf mode = 2 Then
                m_Applicationconfig(key) = val
            End If
        Else
            If mode = 1 Then
                Return Nothing
            Else
                m_Applicationconfig.Add(key, val)
            End If
        End If
    End Function
    ''' <summary>
    ''' Stores the port and baud combo positions as indexes, not as text. The integers are converted
    ''' to strings implicitly on the way into the dictionary.
    ''' </summary>
    Private Sub SaveSettings()
        m_ApplicationconfigContainsKey("Cbo_Port", Cbo_Port.SelectedIndex, 2)
        m_ApplicationconfigContainsKey("cbo_Baud", Cbo_Baud.SelectedIndex, 2)

        ' The whole dictionary is kept as one JSON string setting. LoadSettings turns it back into
        ' a Dictionary(Of String, String).
        My.Settings.m_Applicationconfig = JsonConvert.SerializeObject(m_Applicationconfig)
        My.Settings.BootBaud = Text_BootBaud.Text
        My.Settings.UpBaud = c_UpBaud.Text
        My.Settings.ProtocolName = Cmb_CommunicationProtocol.Text
        My.Settings.HexFilePath = Tb_HexFilePath.Text
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Creates the flow object once. Every handler below reads m_CommunicationFlow and its
    ''' m_Transmitter and m_Receiver without checking it for Nothing.
    ''' </summary>
    Private Sub CreateCommunicationFlow()
        If m_CommunicationFlow Is Nothing Then
            m_CommunicationFlow = New CommunicationProtocolEntity
        End If
    End Sub
    Private Sub Cmb_CommunicationMode_GetProtocolList()
        Cmb_CommunicationMode.Items.Clear()
        Dim li As List(Of String) = GetProtocolList(GetType(CommunicationFlow.CommunicationType))
        Cmb_CommunicationMode.Items.AddRange(li.ToArray)
    End Sub
    Private Sub Cmb_CommunicationProtocol_GetProtocolList()
        Cmb_CommunicationProtocol.Items.Clear()
        Dim li As List(Of String) = GetProtocolList(GetType(CommunicationFlow.ProtocolEnum))
        Cmb_CommunicationProtocol.Items.AddRange(li.ToArray)
    End Sub
    ''' <summary>
    ''' Casts the enum values to Integer and takes their minimum and maximum. It then adds
    ''' "i|description" for each integer from the minimum up to one below the maximum. For values 0
    ''' through 3 this yields entries for 0, 1 and 2, so the largest value itself is not listed.
    ''' </summary>
    Private Function GetProtocolList(enumValue As Type) As List(Of String)
        Dim li As New List(Of String)
        Dim enums As Array = [Enum].GetValues(enumValue)
        Dim min As Integer = enums.Cast(Of Integer)().Min()
        Dim max As Integer = enums.Cast(Of Integer)().Max()
        For i As Integer = min To max - 1
            li.Add($"{i.ToString}|{GetEnumDescription(DirectCast(System.[Enum].Parse(enumValue, i.ToString()), [Enum]))}")
        Next
        Return li
    End Function

    ''' <summary>
    ''' Returns False and leaves every control untouched if reloading settings or parsing the JSON
    ''' throws. Otherwise it restores the controls and returns True.
    ''' </summary>
    Private Function LoadSettings() As Boolean
        Try
            My.Settings.Reload()
            m_Applicationconfig = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Settings.m_Applicationconfig)
        Catch ex As Exception
            Return False
        End Try

        Dim str_Cbo_Port As Integer = 0
        Dim str_cbo_Baud As Integer = 0


        Dim str_BootBaud As Integer = 0
        ' A stored baud text that is not a whole number leaves the value at 0, and 0 is what the
        ' baud box then shows.
        Integer.TryParse(My.Settings.BootBaud, str_BootBaud)
        Dim str_UpBaud As Integer = 0
        Integer.TryParse(My.Settings.UpBaud, str_UpBaud)

        ' Deserializing can give Nothing, so a fresh dictionary is created for SaveSettings to
        ' write into.
        If Not IsNothing(m_Applicationconfig) Then
            Try
                ' A missing "Cbo_Port" key throws KeyNotFoundException, which the empty Catch
                ' swallows. When that happens the "cbo_Baud" line is skipped too, and both indexes
                ' stay 0.
                Integer.TryParse(m_Applicationconfig("Cbo_Port"), str_Cbo_Port)
                Integer.TryParse(m_Applicationconfig("cbo_Baud"), str_cbo_Baud)
            Catch ex As Exception
            End Try
        Else
            m_Applicationconfig = New Dictionary(Of String, String)
        End If

        ' The port list must be filled before the saved index can pick an entry. The index means a
        ' position in the current list of ports, so it is range-checked against Items.Count.
        Cbo_Port_DropDown(Nothing, Nothing)
        If str_Cbo_Port < 0 Then str_Cbo_Port = 0
        If str_Cbo_Port < Cbo_Port.Items.Count Then
            Cbo_Port.Text = Cbo_Port.Items(str_Cbo_Port)
        End If

        Text_BootBaud.Text = str_BootBaud
        c_UpBaud.Text = str_UpBaud

        If str_cbo_Baud >= 0 AndAlso str_cbo_Baud < Cbo_Baud.Items.Count Then
            Cbo_Baud.Text = Cbo_Baud.Items(str_cbo_Baud)
        End If
        If Not String.IsNullOrEmpty(My.Settings.HexFilePath) Then
            Tb_HexFilePath.Text = My.Settings.HexFilePath
        End If
        ' The handler is called directly so the saved protocol is applied to m_CommunicationFlow
        ' at startup, with or without a user selection.
        Cmb_CommunicationProtocol.Text = My.Settings.ProtocolName
        Cmb_CommunicationProtocol_SelectedIndexChanged(Nothing, Nothing)
        Return True
    End Function

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveSettings()
    End Sub
    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs)
        RText_OutputText.Clear()
    End Sub

    Private Sub RText_OutputText_TextChanged(sender As Object, e As EventArgs) Handles RText_OutputText.TextChanged
        If RText_OutputText.Lines.Length > 10000 Then
            Dim allArray As String() = RText_OutputText.Lines
            ' VB array bounds are inclusive, so an upper bound of Length - 1001 gives Length -
            ' 1000 elements.
            Dim afterArray(allArray.Length - 1001) As String
            Array.Copy(allArray, 1000, afterArray, 0, afterArray.Length)
            RText_OutputText.Lines = afterArray
            RText_OutputText.SelectionStart = RText_OutputText.TextLength
        End If
        RText_OutputText.ScrollToCaret()
    End Sub
    Private Sub Btn_Search_Click(sender As Object, e As EventArgs)

    End Sub
    Private Sub Cbo_Port_DropDown(sender As Object, e As EventArgs) Handles Cbo_Port.DropDown
        Cbo_Port.Items.Clear()
        Cbo_Port.Items.AddRange(SerialPort.GetPortNames)
    End Sub
    ''' <summary>
    ''' Toggles the 0/1 value in column 1 and keeps Chk_UpgradeAllSel in step with the rows.
    ''' IsUpgradeAllSel is True only while this handler sets Checked. Any exception, such as one
    ''' from a bad row index, is ignored.
    ''' </summary>
    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
        Try
            If e.ColumnIndex = 1 Then
                If DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 1 Then
                    DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 0
                    IsUpgradeAllSel = True
                    Chk_UpgradeAllSel.Checked = False
                    IsUpgradeAllSel = False
                Else
                    DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = 1

                    ' The select-all box is checked only when no row holds 0. The first unselected
                    ' row ends the handler and leaves the box as it is.
                    For i As Integer = 0 To DataGridView1.Rows.Count - 1
                        If DataGridView1.Rows(i).Cells(1).Value = 0 Then
                            Return
                        End If
                    Next
                    IsUpgradeAllSel = True
                    Chk_UpgradeAllSel.Checked = True
                    IsUpgradeAllSel = False
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The caption holds the connection state. The close caption means a connection is open, so a
    ''' click closes it and re-enables the port and baud boxes.
    ''' </summary>
    Private Sub Btn_OpenPort_Click(sender As Object, e As EventArgs) Handles Btn_OpenPort.Click

        If Btn_OpenPort.Text = "关闭连接" Then
            Btn_OpenPort.Text = "打开连接"
            Btn_OpenPort.BackColor = Color.Transparent

            Cbo_Port.Enabled = True
            Cbo_Baud.Enabled = True

            m_CommunicationFlow.m_Transmitter.CloseTransmitter()
        Else

            Cbo_Port.Enabled = False
            Cbo_Baud.Enabled = False
            ' When no transmitter exists yet, the tab-change handler runs first, before
            ' RefreshTransmitter and SetTransmitterParameter use m_Transmitter.
            If IsNothing(m_CommunicationFlow.m_Transmitter) Then
                Me.Tab_SerialSettings_SelectedIndexChanged(Nothing, Nothing)
            End If
            m_CommunicationFlow.RefreshTransmitter()

            Btn_OpenPort.Text = "关闭连接"
            Btn_OpenPort.BackColor = Color.Red

            ' Tab 0 passes the serial port name and baud rate. Tab 1 passes the local IP and port
            ' followed by the remote IP and port.
            Select Case Me.Tab_SerialSettings.SelectedIndex
                Case 0
                    m_CommunicationFlow.m_Transmitter.SetTransmitterParameter(New Object() {Cbo_Port.Text, CInt(Cbo_Baud.Text)})
                Case 1
                    m_CommunicationFlow.m_Transmitter.SetTransmitterParameter(New Object() {CboLocalIp.Text, NudLocalPort.Value, CboLongIP.Text, NudRemotePort.Value})
            End Select


            m_CommunicationFlow.m_Transmitter.OpenTransmitter()
            If m_CommunicationFlow.m_Transmitter.IsTransmitter() AndAlso m_CommunicationFlow.m_Transmitter.GetTransmitterStatus Then

            Else
                MsgBox("创建连接失败！")
                ' The caption already reads close at this point. Calling the handler again
                ' therefore takes the close branch, which restores the caption, the colour and the
                ' enabled boxes.
                Btn_OpenPort_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    Private Sub Cbo_Port_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cbo_Port.SelectedIndexChanged

    End Sub

    Private Sub Cmb_CommunicationProtocol_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cmb_CommunicationProtocol.SelectedIndexChanged
        If String.IsNullOrEmpty(Cmb_CommunicationProtocol.Text) Then
            Return
        End If
        ' Sends only the part after the bar. For example, "0|Name" passes "Name" to
        ' ChangeProtocol.
        Dim str As String() = Cmb_CommunicationProtocol.Text.Split("|")
        m_CommunicationFlow.ChangeProtocol(str(1))
    End Sub

    ''' <summary>
    ''' Toggles searching by caption. The stop branch turns off the receiver's search, clears the
    ''' thread flag and empties the transmitter's read buffer. A call with sender Nothing stops
    ''' without resetting the caption or logging.
    ''' </summary>
    Private Sub Btn_Search_Click_1(sender As Object, e As EventArgs) Handles Btn_Search.Click
        If Btn_Search.Text = "停止搜索" Then
            If Not IsNothing(m_CommunicationFlow.m_Receiver) Then
                Dim Receiver As PELRETIA_Bootloader = m_CommunicationFlow.m_Receiver
                m_CommunicationFlow.m_Receiver.SetSearchEquipmentProcessSwitch(False)
                m_CommunicationFlow.SetThreadFlag(False)
                m_CommunicationFlow.m_Transmitter.ClearReadData()
            End If
            If IsNothing(sender) Then
                Return
            End If
            Btn_Search.Text = "搜索"
            OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("停止搜索设备!", Color.Black), 1)
            Return
        End If
        ' The caption is switched to stop before validation. Each failure then calls PerformClick,
        ' which re-enters this handler on the stop branch and resets the caption to search.
        Btn_Search.Text = "停止搜索"
        If IsNothing(m_CommunicationFlow.m_Transmitter) OrElse Not m_CommunicationFlow.m_Transmitter.IsTransmitter() Then
            MsgBox("发送器未打开，请先打开发送器！")
            Btn_Search.PerformClick()
            Return
        End If
        If IsNothing(m_CommunicationFlow.m_Receiver) Then
            MsgBox("请先选择通信协议")
            Btn_Search.PerformClick()
            Return
        End If

        Dim BootTimeout As Integer
        ' The boot timeout and effective time are read as hexadecimal, so "1A" means 26. The send
        ' timeout below is read as decimal.
        If Not GetinputTextToint(txt_BootTimeout.Text, BootTimeout) Then
            MsgBox("未输入正确的超时时间！")
            Btn_Search.PerformClick()
            Return
        End If

        Dim EffectTime As Integer
        If Not GetinputTextToint(EffTime.Text, EffectTime) Then
            MsgBox("未输入正确的有效时间！")
            Btn_Search.PerformClick()
            Return
        End If

        Dim Sendtime As Integer
        If Not Integer.TryParse(Sendtimeout.Text, Sendtime) Then
            MsgBox("未输入正确的超时时间！")
            Btn_Search.PerformClick()
            Return
        End If
        DataGridView1.Rows.Clear()
        If m_CommunicationFlow.IsCreateProtocol() Then
            OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("开始搜索设备!", Color.Black), 1)
            Dim li As New List(Of (Integer, Cmdconfig))
            ' Builds the single search command, keyed &HC0 in the process list, with the boot
            ' timeout and effective time added as extra arguments. The same &HC0 is passed to
            ' mtest as both the command type and the workflow type.
            Dim Cc As New Cmdconfig({&HC0, 1, 0, 10, Sendtime})
            Cc.CmdArgs.Add(BootTimeout)
            Cc.CmdArgs.Add(EffectTime)
            Cc.SetProtocol(m_CommunicationFlow.m_Receiver)
            Cc.setCmdSendcontinueTime(60)
            li.Add((&HC0, Cc))

            m_CommunicationFlow.m_Transmitter.ClearSendData()

            ' If CreateParameterlist rejects a field, it has already clicked Btn_Search, which
            ' stops the search and resets the caption. Only the failure log is written here.
            If mtest(&HC0, &HC0, li, Btn_Search) Then

            Else
                OutputLogsToTheControl(RText_OutputText, New RuningLogConfig("参数异常,搜索结束!", Color.Red), 1)
            End If
        Else
            MsgBox("请先选择通信协议")
        End If
    End Sub
    ''' <summary>
    ''' Builds the parameter list with NextAction 0 and returns False if any field is rejected.
    ''' Otherwise it clears the log box, attaches the optional addtypeli, and hands the list to the
    ''' communication flow. An exception from SetThreadParameter is written to the console and
    ''' reported as False.
    ''' </summary>
    Public Function mtest(gCmdType As Integer, gWorkflowType As Integer, li As List(Of (Integer, Cmdconfig)), btn As Button, Optional addtypeli As List(Of (Integer, Integer)) = Nothing) As Boolean
        Dim PList As Parameterlist
        PList = CreateParameterlist(gCmdType, li, gWorkflowType, btn, 0)
        If IsNothing(PList) Then
            Return False
        Else
            RText_OutputText.Clear()
            PList.addtypeli = addtypeli
            Try
                m_CommunicationFlow.SetThreadParameter(PList)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                Return False
            End Try
            Return True
        End If
    End Function
    ''' <summary>
    ''' Checks the form fields in a fixed order and stops at the first bad one. It shows a message,
    ''' clicks btn so the caller's toggle returns to idle, and returns Nothing. Addresses, timeouts
    ''' and device type are read as hexadecimal; baud rates, pass-through settings and the device
    ''' count are read as decimal.
    ''' </summary>
    Public Function CreateParameterlist(CurrentStep As Integer, li As List(Of (Integer, Cmdconfig)), Action As Integer, btn As Button, NextAction As Integer) As Parameterlist
        Dim PList As New Parameterlist

        Dim NTimeOut As Integer
        Dim EffectTime As Integer
        Dim sendaddr As Integer
        Dim recaddr As Integer
        Dim recaddrend As Integer
        Dim DeviceType As Integer

        Dim AppBaudRate As Integer
        Dim BootBaudRate As Integer
        Dim CUpBaudRate As Integer

        Dim ThroughportNo As Integer
        Dim TransnDuion As Integer
        Dim TransTimeOut As Integer

        Dim devnum As Integer = 1
        If Not GetinputTextToint(txt_BootTimeout.Text, NTimeOut) Then
            MsgBox("未输入正确的超时时间！")
            btn.PerformClick()
            Return Nothing
        End If
        If Not GetinputTextToint(EffTime.Text, EffectTime) Then
            MsgBox("未输入正确的有效时间！")
            btn.PerformClick()
            Return Nothing
        End If
        If Not GetinputTextToint(Txt_Myaddr.Text, sendaddr) Then
            MsgBox("未输入正确的本机地址！")
            btn.PerformClick()
            Return Nothing
        End If
        If Not GetinputTextToint(Txt_startaddr.Text, recaddr) Then
            MsgBox("未输入正确的起始地址或结束地址！")
            btn.PerformClick()
            Return Nothing
        End If
        If Not GetinputTextToint(Txt_stopaddr.Text, recaddrend) Then
            MsgBox("未输入正确的发送范围！")
            btn.PerformClick()
            Return Nothing
        End If
        If Not GetinputTextToint(l_DeviceType.Text, DeviceType) Then
            MsgBox("设备类型输入错误！")
            btn.PerformClick()
            Return Nothing
        End If

        If Not Integer.TryParse(Cbo_Baud.Text, AppBaudRate) Then
            MsgBox("未输入正确的APP波特率！")
            btn.PerformClick()
            Return Nothing
        End If
        If Not Integer.TryParse(Text_BootBaud.Text, BootBaudRate) Then
            MsgBox("未输入正确的Boot波特率！")
            btn.PerformClick()
            Return Nothing
        End If
        ' An upgrade baud rate is needed only for actions &HC7 and &HC3. For any other action,
        ' UpgradeBaudRate is left at 0.
        If Action = &HC7 OrElse Action = &HC3 Then
            If Not Integer.TryParse(c_UpBaud.Text, CUpBaudRate) Then
                MsgBox("未输入正确的升级波特率！")
                btn.PerformClick()
                Return Nothing
            End If
        End If
        ' The pass-through port, duration and timeout are checked only on the network tab (index
        ' 1). On the serial tab all three stay 0.
        If Me.Tab_SerialSettings.SelectedIndex = 1 Then
            If String.IsNullOrEmpty(Throughport.Text) OrElse Not Integer.TryParse(Throughport.Text, ThroughportNo) Then
                MsgBox("未选择透传串口！")
                btn.PerformClick()
                Return Nothing
            End If
            If String.IsNullOrEmpty(TransmissionDuration.Text) OrElse Not Integer.TryParse(TransmissionDuration.Text, TransnDuion) Then
                MsgBox("未输入透传超时时间！")
                btn.PerformClick()
                Return Nothing
            End If
        End If


        If Me.Tab_SerialSettings.SelectedIndex = 1 Then

            If Not Integer.TryParse(NudTimeOut1.Text, TransTimeOut) Then
                MsgBox("未输入正确的透传超时时间！")
                btn.PerformClick()
                Return Nothing
            End If
        End If
        ' The start address is parsed as hexadecimal, so this branch is taken for the text "FF".
        ' Only then is a device count read; otherwise DevNumber stays 1.
        If recaddr = 255 Then
            If Not Integer.TryParse(DevNumber.Text, devnum) Then
                MsgBox("未输入正确的设备数量！")
                btn.PerformClick()
                Return Nothing
            End If
        End If

        ' NTimeOut gets the pass-through timeout from NudTimeOut1, not the boot timeout parsed
        ' above. The boot timeout and effective time are only checked here and are not copied into
        ' PList.
        PList.NTimeOut = TransTimeOut
        PList.Throughport = ThroughportNo
        PList.TransnDuion = TransnDuion
        PList.DevNumber = devnum
        PList.EnableFlag = True
        PList.Action = Action
        PList.StartAddress = sendaddr
        PList.ReceiveAddress = recaddr
        PList.ReceiveAddressRangeLength = recaddrend

        PList.DeviceType = DeviceType

        PList.AppBaudRate = AppBaudRate
        PList.btn = btn
        PList.DataGrid = DataGridView1
        PList.RText_OutputText = RText_OutputText

        PList.BootBaudRate = BootBaudRate
        PList.ProcessList = li

        PList.CurrentStep = CurrentStep
        PList.NextAction = NextAction
        PList.UpgradeBaudRate = CUpBaudRate

        Return PList
    End Function
    ''' <summary>
    ''' Accepts only plain hexadecimal digits: "10" gives 16. An empty string and a "0x" prefix both
    ''' fail the regex. Eight digits such as "FFFFFFFF" wrap to -1, and more than eight digits makes
    ''' Convert.ToInt32 throw OverflowException.
    ''' </summary>
    Public Function GetinputTextToint(ByVal str As String, ByRef result As Integer) As Boolean
        If IsHexStr(str) Then
            result = Convert.ToInt32(str, 16)
            Return True
        Else
            Return False
        End If
    End Function
    Public Function IsHexStr(str As String) As Boolean
        Dim regex As New Regex("^[0-9A-Fa-f]+$")
        Return regex.IsMatch(str)
    End Function
    ''' <summary>
    ''' Opens the dialog in the folder of the current file and preselects that file if it still
    ''' exists. Otherwise it starts in the application folder. The parsed result is not kept here;
    ''' ParsSelectedUpgradeFile fills the info labels itself.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        Dim fileDialog As New OpenFileDialog
        fileDialog.InitialDirectory = System.Windows.Forms.Application.StartupPath
        fileDialog.Filter = "Logic File|*.dat;*.ihex;*.hex;*.bin;"
        Dim oldFilePath = Tb_HexFilePath.Text
        If IO.File.Exists(oldFilePath) Then
            fileDialog.InitialDirectory = IO.Path.GetDirectoryName(oldFilePath)
            fileDialog.FileName = oldFilePath
        Else
            fileDialog.InitialDirectory = System.Windows.Forms.Application.StartupPath
        End If
        If fileDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            Tb_HexFilePath.Text = fileDialog.FileName
            ParsSelectedUpgradeFile(Tb_HexFilePath.Text)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the parser by lower-cased extension. The result is returned even when parsing fails,
    ''' so callers must check IsFileAnalysis. Extensions other than the four handled here return
    ''' Nothing without a message.
    ''' </summary>
    Public Function ParsSelectedUpgradeFile(filepath As String) As SendFileconig
        If Not File.Exists(filepath) Then
            MsgBox("文件不存在！")
            Return Nothing
        End If
        If System.IO.Path.GetExtension(filepath).ToLower = ".ihex" OrElse System.IO.Path.GetExtension(filepath).ToLower = ".hex" Then
            Dim sendfileconfig As SendFileconig = ParsHexFile(filepath)
            Dim CheckSum As String = ""
            If sendfileconfig.IsFileAnalysis Then

                ' The length is the end address minus the start address. For example, 0x8000 to
                ' 0x10000 gives 32768 bytes, which the "###,###" format shows as "32,768". A
                ' length of 0 formats as an empty string.
                Dim dwSize As UInteger = sendfileconfig.EndAddr - sendfileconfig.SendAddr
                MsgBox($"Hex 装载成功！
起始偏移地址 ：0x{Hex(sendfileconfig.SendAddr)}
    结束地址 ：0x{Hex(sendfileconfig.EndAddr)}
    文件长度 ：{dwSize.ToString}
    文件版本 ：{sendfileconfig.NVersions}
")
                Dim SumBy = New Byte(3) {}
                CalcCheckSum(sendfileconfig.Sendlist, sendfileconfig.SendLen, SumBy)

                ' Shows the four checksum bytes from the most significant down. For example, SumBy
                ' {&H78, &H56, &H34, &H12} displays as "12 34 56 78".
                CheckSum = HexByte2Str(SumBy(3))
                CheckSum &= " " & HexByte2Str(SumBy(2))
                CheckSum &= " " & HexByte2Str(SumBy(1))
                CheckSum &= " " & HexByte2Str(SumBy(0))
                If String.IsNullOrEmpty(sendfileconfig.NVersions) Then
                    Label27.Text = "未识别"
                Else
                    Label27.Text = sendfileconfig.NVersions.Replace("_", " ")
                End If
                ' Reads the date from Tb_HexFilePath.Text, not from filepath. The two are the same
                ' only when this is called from Button3_Click.
                lab_HexLastModifyDate.Text = IO.File.GetLastWriteTime(Tb_HexFilePath.Text) ' 获取文件最后修改时间
                lab_HexDataLenght.Text = Format(dwSize, "###,###") & " Bytes" ' 文件长度
                lab_HexDataCks.Text = CheckSum ' 校验和
                Label22.Text = "0x" & Hex(sendfileconfig.SendAddr) ' hex起始
                Label23.Text = "0x" & Hex(sendfileconfig.EndAddr) 'hex结束
            Else
                MsgBox(sendfileconfig.Analysis)
            End If
            Return sendfileconfig
        ElseIf System.IO.Path.GetExtension(filepath).ToLower = ".dat" OrElse System.IO.Path.GetExtension(filepath).ToLower = ".bin" Then
            ' 输入起始地址 
            Dim param1 As Integer
            ' Raw binary files carry no address, so the load address comes from ToolStripTextBox1
            ' and is read as hexadecimal.
            If GetinputTextToint(ToolStripTextBox1.Text, param1) Then

            Else
                MsgBox("bin文件起始地址输入有误！")
                Return Nothing
            End If
            Dim sendfileconfig As SendFileconig = ParsbinFile(param1, filepath)
            Dim CheckSum As String = ""
            If sendfileconfig.IsFileAnalysis Then

                Dim dwSize As UInteger = sendfileconfig.EndAddr - sendfileconfig.SendAddr
                MsgBox($"Hex 装载成功！
起始偏移地址 ：0x{Hex(sendfileconfig.SendAddr)}
    结束地址 ：0x{Hex(sendfileconfig.EndAddr)}
    文件长度 ：{dwSize.ToString}
    文件版本 ：{sendfileconfig.NVersions}
")
                Dim SumBy = New Byte(3) {}
                CalcCheckSum(sendfileconfig.Sendlist, sendfileconfig.SendLen, SumBy)

                CheckSum = HexByte2Str(SumBy(3))
                CheckSum &= " " & HexByte2Str(SumBy(2))
                CheckSum &= " " & HexByte2Str(SumBy(1))
                CheckSum &= " " & HexByte2Str(SumBy(0))
                If String.IsNullOrEmpty(sendfileconfig.NVersions) Then
                    Label27.Text = "未识别"
                Else
                    Label27.Text = sendfileconfig.NVersions.Replace("_", " ")
                End If
                lab_HexLastModifyDate.Text = IO.File.GetLastWriteTime(Tb_HexFilePath.Text) ' 获取文件最后修改时间
                lab_HexDataLenght.Text = Format(dwSize, "###,###") & " Bytes" ' 文件长度
                lab_HexDataCks.Text = CheckSum ' 校验和
                Label22.Text = "0x" & Hex(sendfileconfig.SendAddr) ' hex起始
                Label23.Text = "0x" & Hex(sendfileconfig.EndAddr) 'hex结束
            Else
                MsgBox(sendfileconfig.Analysis)
            End If
            Return sendfileconfig
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Pads to two hex digits: 10 gives "0A" and 171 gives "AB".
    ''' </summary>
    Private Function HexByte2Str(hexByte As Byte) As String
        If hexByte < 16 Then
            Return "0" & Hex(hexByte)
        Else
            Return Hex(hexByte)
        End If
    End Function
End Class
