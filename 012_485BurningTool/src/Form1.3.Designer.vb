Imports System.Reflection
Imports System.Runtime.CompilerServices

Partial Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates every control that the Designer files declare, names it after its field and builds
    ''' the window's first tree: the settings sidebar, the device area and the communication area
    ''' in their split containers. The layout code of Form1_Load then arranges much of it.
    ''' </summary>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ' Each WithEvents field is set through its property, so the Handles clauses attach.
        For Each field In GetType(Form1).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim accessor = field.GetCustomAttribute(Of AccessedThroughPropertyAttribute)()
            If accessor Is Nothing Then Continue For
            Dim created = Activator.CreateInstance(field.FieldType)
            If TypeOf created Is Control Then DirectCast(created, Control).Name = accessor.PropertyName
            If TypeOf created Is ToolStripItem Then DirectCast(created, ToolStripItem).Name = accessor.PropertyName
            If TypeOf created Is DataGridViewColumn Then DirectCast(created, DataGridViewColumn).Name = accessor.PropertyName
            GetType(Form1).GetProperty(accessor.PropertyName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(Me, created)
        Next
        Me.SuspendLayout()

        ' Menu, activity bar and status bar.
        FileMenu.Text = "文件"
        OpenFirmwareMenu.Text = "打开固件"
        ReloadFirmwareMenu.Text = "重新加载固件"
        ExitMenu.Text = "退出"
        FileMenu.DropDownItems.AddRange(New ToolStripItem() {OpenFirmwareMenu, ReloadFirmwareMenu, ExitMenu})
        ConnectionMenu.Text = "连接"
        ConnectionCommandMenu.Text = "打开连接"
        ManageProfilesMenu.Text = "设备配置"
        ConnectionMenu.DropDownItems.AddRange(New ToolStripItem() {ConnectionCommandMenu, ManageProfilesMenu})
        DeviceMenu.Text = "设备"
        SearchMenu.Text = "搜索设备"
        BootSearchMenu.Text = "Boot搜索"
        UpgradeMenu.Text = "升级设备"
        GroupUpgradeMenu.Text = "群组升级"
        DeviceMenu.DropDownItems.AddRange(New ToolStripItem() {SearchMenu, BootSearchMenu, UpgradeMenu, GroupUpgradeMenu})
        ViewMenu.Text = "视图"
        FullViewButton.Text = "完整界面"
        CommunicationViewButton.Text = "专注通信"
        UpgradeViewButton.Text = "专注升级"
        SettingsViewButton.Text = "设置"
        DevicesViewButton.Text = "设备"
        LogViewButton.Text = "通信"
        For Each areaItem In {SettingsViewButton, DevicesViewButton, LogViewButton}
            areaItem.CheckOnClick = True
            areaItem.Checked = True
        Next
        ThemeMenu.Text = "主题"
        LightThemeMenu.Text = "浅色"
        DarkThemeMenu.Text = "深色"
        ThemeMenu.DropDownItems.AddRange(New ToolStripItem() {LightThemeMenu, DarkThemeMenu})
        ViewMenu.DropDownItems.AddRange(New ToolStripItem() {FullViewButton, CommunicationViewButton, UpgradeViewButton, ViewSeparator, SettingsViewButton, DevicesViewButton, LogViewButton, ThemeMenu})
        HelpMenu.Text = "帮助"
        WorkspaceHelpMenu.Text = "界面使用说明"
        HelpMenu.DropDownItems.Add(WorkspaceHelpMenu)
        WorkspaceMenu.Items.AddRange(New ToolStripItem() {FileMenu, ConnectionMenu, DeviceMenu, ViewMenu, HelpMenu})
        WorkspaceMenu.Dock = DockStyle.Top
        SettingsActivityButton.Text = "设置"
        DevicesActivityButton.Text = "设备"
        CommunicationActivityButton.Text = "通信"
        WorkspaceActivityBar.Items.AddRange(New ToolStripItem() {SettingsActivityButton, DevicesActivityButton, CommunicationActivityButton})
        WorkspaceActivityBar.Dock = DockStyle.Left
        WorkspaceActivityBar.GripStyle = ToolStripGripStyle.Hidden
        WorkspaceActivityBar.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow
        deviceCountLabel.Text = "0 台设备 | 已选 0 台"
        DeviceStatusStrip.Items.Add(deviceCountLabel)

        ' Settings sidebar: title, link and protocol strip, connection card, current profile,
        ' and the advanced parameters that the toggle shows and hides.
        SidebarSectionTitle.Text = "连接设置"
        SidebarSectionTitle.AutoSize = True
        HideSettingsButton.Text = "收起"
        AddToTable(SidebarSectionHeader, 2, SidebarSectionTitle, HideSettingsButton)
        ToolStripLabel1.Text = "协议"
        ToolStripLabel2.Text = "BIN起始地址"
        ToolStripLabel4.Text = "通信方式"
        ToolStripButton1.Text = "刷新"
        ToolStripTextBox1.Text = "0"
        Cmb_CommunicationMode.DropDownStyle = ComboBoxStyle.DropDownList
        Cmb_CommunicationProtocol.DropDownStyle = ComboBoxStyle.DropDownList
        ToolStrip1.Items.AddRange(New ToolStripItem() {ToolStripLabel4, Cmb_CommunicationMode, ToolStripLabel1, Cmb_CommunicationProtocol, ToolStripButton1, ToolStripLabel2, ToolStripTextBox1})
        ToolStrip1.GripStyle = ToolStripGripStyle.Hidden
        ToolStrip1.Dock = DockStyle.Fill

        Label1.Text = "串口"
        Label15.Text = "Boot 波特率"
        Label2.Text = "应用波特率"
        Label7.Text = "升级波特率"
        For Each baudBox In {Text_BootBaud, Cbo_Baud, c_UpBaud}
            baudBox.Items.AddRange(SerialComfig.GetBaudRates().Cast(Of Object)().ToArray())
        Next
        Text_BootBaud.Text = "2400"
        Cbo_Baud.Text = "9600"
        c_UpBaud.Text = "115200"
        Btn_OpenPort.Text = "打开串口"
        ' Three columns: the layout code spans the port selector over columns 1 and 2.
        AddToTable(ConnectionLayout, 2, Label1, Cbo_Port, Label15, Text_BootBaud, Label2, Cbo_Baud, Label7, c_UpBaud)
        ConnectionLayout.ColumnCount = 3
        ConnectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        ConnectionLayout.Controls.Add(Btn_OpenPort, 2, 3)
        ConnectionLayout.Dock = DockStyle.Top
        LblIP.Text = "本机IP"
        LbllongPort1.Text = "本机端口"
        LblLongIP.Text = "目标IP"
        LblPort1.Text = "目标端口"
        Label17.Text = "透传端口"
        Label20.Text = "传输时长"
        Label18.Text = "超时"
        NudLocalPort.Maximum = 65535
        NudRemotePort.Maximum = 65535
        CboLongIP.Text = "127.0.0.1"
        Throughport.Items.AddRange(New Object() {"1", "2", "3", "4"})
        Throughport.Text = "1"
        TransmissionDuration.Text = "10"
        NudTimeOut1.Text = "10"
        Dim networkLayout As New TableLayoutPanel With {.Name = "NetworkLayout", .Dock = DockStyle.Fill, .AutoSize = True}
        AddToTable(networkLayout, 2, LblIP, CboLocalIp, LbllongPort1, NudLocalPort, LblLongIP, CboLongIP, LblPort1, NudRemotePort, Label17, Throughport, Label20, TransmissionDuration, Label18, NudTimeOut1)
        TabPage3.Text = "串口"
        TabPage4.Text = "网络"
        ' The network fields are taller than the tab strip gives them, so the page scrolls.
        networkLayout.Dock = DockStyle.Top
        TabPage4.AutoScroll = True
        TabPage4.Controls.Add(networkLayout)
        Tab_SerialSettings.TabPages.AddRange(New TabPage() {TabPage3, TabPage4})
        Tab_SerialSettings.Dock = DockStyle.Top
        Tab_SerialSettings.Height = 60
        SerialSettingsGroup.Text = "串口连接"
        SerialSettingsGroup.Dock = DockStyle.Fill
        SerialSettingsGroup.AutoSize = True
        SerialSettingsGroup.Controls.Add(Tab_SerialSettings)
        SerialSettingsGroup.Controls.Add(ConnectionLayout)

        ProfileTitle.Text = "当前设备配置"
        ProfileTitle.AutoSize = True
        ManageDeviceProfiles.Text = "管理"
        AddToTable(ProfileHeader, 2, ProfileTitle, ManageDeviceProfiles)
        ProfileHeader.Dock = DockStyle.Top
        LayoutLabel3.Text = "设备类型"
        LayoutLabel4.Text = "协议"
        LayoutLabel5.Text = "数据长度"
        LayoutLabel6.Text = "块长度"
        AddToTable(ProfileLayout, 2, LayoutLabel3, profileTypeValue, LayoutLabel4, profileProtocolValue, LayoutLabel5, txt_cdataleng, LayoutLabel6, txt_BlockLength)
        ProfileLayout.Controls.Add(profileInfo, 0, 4)
        ProfileLayout.SetColumnSpan(profileInfo, 2)
        profileInfo.AutoSize = True
        ProfileLayout.Dock = DockStyle.Top
        CurrentDeviceProfile.Dock = DockStyle.Fill
        CurrentDeviceProfile.AutoSize = True
        CurrentDeviceProfile.Controls.Add(ProfileLayout)
        CurrentDeviceProfile.Controls.Add(ProfileHeader)

        Label6.Text = "本机地址"
        Label3.Text = "起始地址"
        Label5.Text = "地址数量"
        Label9.Text = "设备类型"
        Label4.Text = "Boot超时"
        Label8.Text = "有效时间"
        Label10.Text = "重发次数"
        Label11.Text = "重发间隔"
        Label12.Text = "发送超时"
        Label13.Text = "设备数量"
        Txt_Myaddr.Text = "0"
        Txt_startaddr.Text = "1"
        Txt_stopaddr.Text = "32"
        l_DeviceType.Text = "1A"
        txt_BootTimeout.Text = "3000"
        EffTime.Text = "500"
        ResendNumber.Text = "3"
        ResendIntervalr.Text = "300"
        Sendtimeout.Text = "500"
        DevNumber.Text = "1"
        AddToTable(SendSettingsLayout, 2, Label6, Txt_Myaddr, Label3, Txt_startaddr, Label5, Txt_stopaddr, Label9, l_DeviceType, Label4, txt_BootTimeout, Label8, EffTime, Label10, ResendNumber, Label11, ResendIntervalr, Label12, Sendtimeout, Label13, DevNumber)
        GroupBox3.Text = "通信参数"
        Label28.Text = "读取地址"
        Label29.Text = "读取长度"
        TextBox1.Text = "0x2800"
        TextBox2.Text = "256"
        ReadDevbtn.Text = "读取设备"
        Button8.Text = "读取Flash"
        ReadOperationActions.Controls.AddRange(New Control() {ReadDevbtn, Button8})
        AddToTable(ReadSettingsLayout, 2, Label28, TextBox1, Label29, TextBox2, New Label(), ReadOperationActions)
        GroupBox4.Text = "读取"
        Label30.Text = "跳转参数"
        TextBox3.Text = "1"
        Button2.Text = "跳转"
        AddToTable(JumpSettingsLayout, 2, Label30, TextBox3, New Label(), Button2)
        GroupBox5.Text = "跳转"
        Label31.Text = "起始地址"
        Label32.Text = "结束地址"
        Label33.Text = "CRC"
        TextBox4.Text = "0x2800"
        TextBox5.Text = "0x2900"
        TextBox6.Text = "0"
        Button7.Text = "校验"
        AddToTable(VerifySettingsLayout, 2, Label31, TextBox4, Label32, TextBox5, Label33, TextBox6, New Label(), Button7)
        GroupBox6.Text = "校验"
        Button5.Text = "擦除Flash"
        Button6.Text = "设置波特率"
        Button4.Text = "其它命令"
        For Each deviceAction In New Button() {Button5, Button6, Button4}
            deviceAction.AutoSize = True
            deviceAction.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Next
        DeviceActions.Controls.AddRange(New Control() {Button5, Button6, Button4})
        DeviceActions.AutoSize = True
        DeviceActions.Dock = DockStyle.Fill
        OperationScopeHint.Text = "对通信参数中起始地址的设备执行"
        OperationScopeHint.AutoSize = True
        AddToTable(OtherOperationsLayout, 1, DeviceActions, OperationScopeHint)
        OtherOperationsGroup.Text = "其它操作"
        For Each card In {(GroupBox3, SendSettingsLayout), (GroupBox4, ReadSettingsLayout), (GroupBox5, JumpSettingsLayout), (GroupBox6, VerifySettingsLayout), (OtherOperationsGroup, OtherOperationsLayout)}
            ' The table docks to the top so the card's auto size follows the table's rows; a
            ' filling table would feed the card's size back into its own and keep growing.
            card.Item2.Dock = DockStyle.Top
            card.Item1.Controls.Add(card.Item2)
            card.Item1.Dock = DockStyle.Fill
            card.Item1.AutoSize = True
            card.Item1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Next
        AddToTable(AdvancedSettingsLayout, 1, GroupBox3, GroupBox4, GroupBox5, GroupBox6, OtherOperationsGroup)
        AdvancedSettingsLayout.Dock = DockStyle.Top
        AdvancedScrollPanel.AutoScroll = True
        AdvancedScrollPanel.Dock = DockStyle.Fill
        AdvancedScrollPanel.Visible = False
        AdvancedScrollPanel.Controls.Add(AdvancedSettingsLayout)
        AdvancedSettingsToggle.Text = "高级参数  ▸"
        AdvancedSettingsToggle.Dock = DockStyle.Fill
        AddToTable(SidebarLayout, 1, SidebarSectionHeader, ToolStrip1, SerialSettingsGroup, CurrentDeviceProfile, AdvancedSettingsToggle, AdvancedScrollPanel)
        SidebarLayout.RowStyles(5).SizeType = SizeType.Percent
        SidebarLayout.RowStyles(5).Height = 100
        SplitContainer6.Panel1.Controls.Add(SidebarLayout)

        ' Device area: section header with the device actions, firmware card, then the grid.
        DeviceSectionTitle.Text = "设备"
        DeviceSectionTitle.AutoSize = True
        HideDevicesButton.Text = "收起"
        Btn_Search.Text = "搜索设备"
        btn_Reload.Text = "Boot搜索"
        Btn_Upgrade.Text = "升级设备"
        Button1.Text = "群组升级"
        UpgradeActions.Controls.AddRange(New Control() {Btn_Search, btn_Reload, Btn_Upgrade, Button1})
        UpgradeActions.AutoSize = True
        AddToTable(DeviceSectionHeader, 2, DeviceSectionTitle, HideDevicesButton)
        Button3.Text = "打开固件"
        Button9.Text = "重新加载"
        FileActions.Controls.AddRange(New Control() {Button3, Button9})
        FileActions.AutoSize = True
        BinStartLabel.Text = "BIN起始地址"
        BinStartAddress.Text = "0"
        Tb_HexFilePath.ReadOnly = True
        Label14.Text = "数据长度"
        Label16.Text = "校验和"
        Label19.Text = "修改时间"
        FirmwareDetails.Controls.AddRange(New Control() {Label14, lab_HexDataLenght, Label16, lab_HexDataCks, Label19, lab_HexLastModifyDate, Label21, Label22, Label24, Label23, Label27})
        FirmwareDetails.AutoSize = True
        For Each detail As Control In FirmwareDetails.Controls
            detail.AutoSize = True
        Next
        AddToTable(FirmwareLayout, 2, FileActions, BinStartLabel, Tb_HexFilePath, BinStartAddress, FirmwareDetails)
        FirmwareLayout.Dock = DockStyle.Fill
        FirmwareGroup.Text = "固件"
        FirmwareGroup.Dock = DockStyle.Fill
        FirmwareGroup.AutoSize = True
        FirmwareGroup.Controls.Add(FirmwareLayout)
        AddToTable(ActionLayout, 1, DeviceSectionHeader, FirmwareGroup, UpgradeActions)
        splitContainer2.Orientation = Orientation.Horizontal
        splitContainer2.Dock = DockStyle.Fill
        splitContainer2.Panel1.Controls.Add(ActionLayout)
        Column1.HeaderText = "序号"
        Column2.HeaderText = "选择"
        Column3.HeaderText = "地址"
        Column4.HeaderText = "类型"
        Column5.HeaderText = "名称"
        Column6.HeaderText = "模式"
        Column7.HeaderText = "状态"
        Column8.HeaderText = "软件版本"
        Column9.HeaderText = "硬件版本"
        Column10.HeaderText = "ID"
        DataGridView1.Columns.AddRange(New DataGridViewColumn() {Column1, Column2, Column3, Column4, Column5, Column6, Column7, Column8, Column9, Column10})
        DataGridView1.AllowUserToAddRows = False
        DataGridView1.RowHeadersVisible = False
        DataGridView1.Dock = DockStyle.Fill
        ' The select-all box sits over the header of the check column (PositionDeviceSelector).
        DataGridView1.Controls.Add(Chk_UpgradeAllSel)
        splitContainer2.Panel2.Controls.Add(DataGridView1)
        splitContainer1.Panel1.Controls.Add(splitContainer2)
        splitContainer1.Panel1.Controls.Add(DeviceStatusStrip)

        ' Communication area: header, log and the raw input below it.
        CommunicationSectionTitle.Text = "通信"
        CommunicationSectionTitle.AutoSize = True
        HideCommunicationButton.Text = "收起"
        AddToTable(CommunicationSectionHeader, 2, CommunicationSectionTitle, HideCommunicationButton)
        SerialDisplayMode.DropDownStyle = ComboBoxStyle.DropDownList
        SerialDisplayMode.Items.AddRange(New Object() {"流程日志", "详细流程", "串口文本", "原始 HEX", "流程日志＋串口文本"})
        CommunicationSelectors.Controls.Add(SerialDisplayMode)
        SerialTextEncoding.DropDownStyle = ComboBoxStyle.DropDownList
        SerialTextEncoding.Items.AddRange(New Object() {"gb2312", "utf-8"})
        SerialTextEncoding.SelectedIndex = 0
        CommunicationSelectors.Controls.Add(SerialTextEncoding)
        CommunicationSelectors.AutoSize = True
        ClearCommunicationLog.Text = "清空"
        AddToTable(CommunicationActions, 2, CommunicationSelectors, ClearCommunicationLog)
        SerialInputHint.Text = "输入十六进制字节"
        SerialInputHint.AutoSize = True
        TextBox7.Multiline = True
        TextBox7.AcceptsReturn = True
        TextBox7.ScrollBars = ScrollBars.Vertical
        TextBox7.Dock = DockStyle.Fill
        Button10.Text = "发送"
        AddToTable(CommunicationInput, 3, SerialInputHint, TextBox7, Button10)
        CommunicationInput.RowStyles(0).SizeType = SizeType.Percent
        CommunicationInput.RowStyles(0).Height = 100
        AddToTable(CommunicationLayout, 1, CommunicationActions, CommunicationInput)
        RText_OutputText.Dock = DockStyle.Fill
        RText_OutputText.ReadOnly = True
        CommunicationPanes.Orientation = Orientation.Horizontal
        CommunicationPanes.Dock = DockStyle.Fill
        CommunicationPanes.Panel1.Controls.Add(RText_OutputText)
        CommunicationPanes.Panel2.Controls.Add(CommunicationLayout)
        AddToTable(CommunicationSectionLayout, 1, CommunicationSectionHeader, CommunicationPanes)
        CommunicationSectionLayout.RowStyles(1).SizeType = SizeType.Percent
        CommunicationSectionLayout.RowStyles(1).Height = 100
        groupBox1.Dock = DockStyle.Fill
        groupBox1.Controls.Add(CommunicationSectionLayout)
        splitContainer1.Panel2.Controls.Add(groupBox1)
        splitContainer1.Dock = DockStyle.Fill
        SplitContainer6.Panel2.Controls.Add(splitContainer1)
        SplitContainer6.Dock = DockStyle.Fill
        ' The sidebar keeps its width when the window resizes; ConfigureBalancedLayout unlocks
        ' both dividers for dragging once the layout is built.
        SplitContainer6.FixedPanel = FixedPanel.Panel1
        SplitContainer6.IsSplitterFixed = True
        splitContainer1.IsSplitterFixed = True

        ' The fill area is added first so that it docks last, inside the menu and the bars.
        Me.Controls.Add(SplitContainer6)
        Me.Controls.Add(WorkspaceActivityBar)
        Me.Controls.Add(WorkspaceMenu)
        Me.MainMenuStrip = WorkspaceMenu
        Me.ClientSize = New Size(1400, 860)
        Me.MinimumSize = New Size(900, 560)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' Fills a table row by row with the given number of columns; each row is auto-sized and the
    ''' last column takes the remaining width.
    ''' </summary>
    Private Shared Sub AddToTable(table As TableLayoutPanel, columns As Integer, ParamArray children As Control())
        table.ColumnCount = columns
        table.RowCount = (children.Length + columns - 1) \ columns
        table.AutoSize = True
        table.Dock = DockStyle.Fill
        For column = 0 To columns - 1
            table.ColumnStyles.Add(If(column = columns - 1, New ColumnStyle(SizeType.Percent, 100), New ColumnStyle(SizeType.AutoSize)))
        Next
        For row = 0 To table.RowCount - 1
            table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        For index = 0 To children.Length - 1
            children(index).Dock = If(TypeOf children(index) Is Label, DockStyle.None, DockStyle.Fill)
            table.Controls.Add(children(index), index Mod columns, index \ columns)
        Next
    End Sub
End Class
