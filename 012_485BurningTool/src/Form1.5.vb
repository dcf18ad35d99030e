' Builds the form's final startup layout and keeps its control values in a string dictionary.
' Form1_Load runs the other initializers first and ConfigureRefinedLayout last. That method
' restyles fonts and the grid, rebuilds the serial connection form, and moves the upgrade buttons,
' firmware row and log filter into new containers. It also hooks refresh handlers and ends with
' the placeholder, selection and theme refreshes. The refinedLayoutReady flag keeps
' RefreshProfilePlaceholder and PaintGroupUpgradeAvailability as no-ops until the rearranged
' controls exist. SetConfigValue, GetConfigValue and SaveControlSettings share
' m_Applicationconfig, keyed by ControlSettingPrefix plus the control name.
Imports System.IO.Ports
Imports System.Windows.Forms
Imports System
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Management
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "UI 改进 - 界面重构"

    Private Sub ConfigureRefinedLayout()
        ' 标记布局已被调整（供其它 UI 初始化逻辑判断）
        resizingActionPanel = True
        resizingCommunicationPanel = True

        ' Paired with ResumeLayout(True) at the end, so the many size, dock and parent changes
        ' below are laid out in one pass instead of after each change.
        Me.SuspendLayout()
        ' The generic pass runs first over the whole form, so the explicit sizes, margins and
        ' docks set afterwards override its default 28-pixel heights and 8-pixel margins.
        NormalizeControlMetrics(Me)
        For Each toolbar In {WorkspaceMenu, WorkspaceActivityBar, DeviceStatusStrip}
            toolbar.Font = New Font("Microsoft YaHei UI", 9.0!)
        Next
        ' A single Font instance is shared by all four grid cell styles.
        Dim toolbarFont As New Font("Microsoft YaHei UI", 9.0!)
        deviceCountLabel.Font = New Font("Microsoft YaHei UI", 9.0!, FontStyle.Bold)
        For Each gridStyle In {DataGridView1.DefaultCellStyle, DataGridView1.RowsDefaultCellStyle,
                DataGridView1.AlternatingRowsDefaultCellStyle, DataGridView1.ColumnHeadersDefaultCellStyle}
            gridStyle.Font = toolbarFont
        Next
        DataGridView1.RowTemplate.Height = UiPixels(38)
        DataGridView1.ColumnHeadersHeight = UiPixels(38)
        RebuildConnectionForm()
        HideDevicesButton.Visible = False
        DeviceSectionHeader.Controls.Remove(HideDevicesButton)
        For Each headerButton In {HideSettingsButton, HideCommunicationButton}
            headerButton.Size = New Size(UiPixels(64), UiPixels(28))
            headerButton.TextAlign = ContentAlignment.MiddleCenter
        Next
        ' These four action buttons get a fixed 104 by 28 size, replacing the AutoSize and Anchor
        ' settings that NormalizeControlMetrics gave every button.
        For Each groupButton In {Btn_Search, btn_Reload, Btn_Upgrade, Button1}
            groupButton.AutoSize = False
            groupButton.MinimumSize = Size.Empty
            groupButton.Size = New Size(UiPixels(104), UiPixels(28))
            groupButton.Padding = Padding.Empty
            groupButton.TextAlign = ContentAlignment.MiddleCenter
        Next
        ' UpgradeActions is taken out of the device header and placed in its own third row of
        ' ActionLayout, leaving the header as a single full-width column.
        DeviceSectionHeader.SuspendLayout()
        DeviceSectionHeader.Controls.Remove(UpgradeActions)
        DeviceSectionHeader.ColumnCount = 1
        DeviceSectionHeader.ColumnStyles.Clear()
        DeviceSectionHeader.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        DeviceSectionHeader.RowCount = 1
        DeviceSectionHeader.RowStyles.Clear()
        DeviceSectionHeader.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ' The final ActionLayout order is header in row 0, firmware group in row 1 and upgrade
        ' buttons in row 2, with every row auto-sized.
        ActionLayout.SetRow(DeviceSectionHeader, 0)
        ActionLayout.SetRow(FirmwareGroup, 1)
        ActionLayout.RowCount = 3
        ActionLayout.RowStyles.Clear()
        ActionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ActionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ActionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ActionLayout.Controls.Add(UpgradeActions, 0, 2)
        UpgradeActions.Dock = DockStyle.Fill
        UpgradeActions.WrapContents = True
        DeviceSectionHeader.ResumeLayout(True)
        ActionLayout.Padding = New Padding(UiPixels(8))
        FirmwareGroup.Margin = New Padding(0, 0, 0, UiPixels(16))
        CurrentDeviceProfile.Margin = New Padding(0, UiPixels(16), 0, UiPixels(16))
        SidebarLayout.AutoScroll = True
        SerialSettingsGroup.Margin = New Padding(0)

        ' Both controls are searched by name through all nested containers. If either is not
        ' found, the firmware row keeps its earlier styling.
        Dim firmwarePathControl As Control = Controls.Find("FirmwarePathDisplay", True).FirstOrDefault()
        Dim clearFirmwareButton = TryCast(Controls.Find("ClearFirmware", True).FirstOrDefault(), Button)
        If firmwarePathControl IsNot Nothing AndAlso clearFirmwareButton IsNot Nothing Then
            ' DirectCast requires the path control's parent to be a Panel and the control itself
            ' to be a TextBox, otherwise an InvalidCastException is thrown.
            Dim firmwareRow As Panel = DirectCast(firmwarePathControl.Parent, Panel)
            firmwareRow.BorderStyle = BorderStyle.FixedSingle
            ' Equal minimum and maximum heights pin the row at 28 pixels, so the borderless
            ' filling text box cannot grow it.
            firmwareRow.Height = UiPixels(28)
            firmwareRow.MinimumSize = New Size(0, UiPixels(28))
            firmwareRow.MaximumSize = New Size(0, UiPixels(28))
            firmwareRow.Padding = New Padding(UiPixels(8), 0, 0, 0)
            clearFirmwareButton.FlatAppearance.BorderSize = 0
            clearFirmwareButton.Dock = DockStyle.Right
            clearFirmwareButton.Margin = Padding.Empty
            clearFirmwareButton.Padding = Padding.Empty
            clearFirmwareButton.Width = UiPixels(28)
            clearFirmwareButton.TextAlign = ContentAlignment.MiddleCenter

            firmwarePathControl.Margin = Padding.Empty
            firmwarePathControl.Dock = DockStyle.Fill
            DirectCast(firmwarePathControl, TextBox).BorderStyle = BorderStyle.None

            ' The second FirmwareLayout row switches from its previous sizing to a fixed 46
            ' pixels, enough for the 28-pixel row plus margins.
            FirmwareLayout.RowStyles(1).SizeType = SizeType.Absolute
            FirmwareLayout.RowStyles(1).Height = UiPixels(46)
        End If

        ' The width is measured from the longest display-mode caption in the current font, plus 28
        ' pixels of extra room.
        SerialDisplayMode.Width = TextRenderer.MeasureText("流程日志＋串口文本", SerialDisplayMode.Font).Width + UiPixels(28)
        ' The filter label is found by type and its exact caption. The label and box are then
        ' moved into a new two-column row: an auto-sized label column and a column that fills the
        ' rest. The clear-log button is moved next to them, so CommunicationActions is left with
        ' one column.
        Dim filterBox As TextBox = TryCast(Controls.Find("LogFilter", True).FirstOrDefault(), TextBox)
        If filterBox IsNot Nothing Then
            Dim filterLabel = CommunicationSelectors.Controls.Cast(Of Control)().FirstOrDefault(Function(control)
                                                                                                    Return TypeOf control Is Label AndAlso control.Text = "筛选"
                                                                                                End Function)
            CommunicationSelectors.Controls.Remove(filterBox)
            If filterLabel IsNot Nothing Then
                CommunicationSelectors.Controls.Remove(filterLabel)
            End If
            Dim filterRow As New TableLayoutPanel() With {
                .Name = "LogFilterRow",
                .ColumnCount = 2,
                .RowCount = 1,
                .Size = New Size(UiPixels(280), UiPixels(28)),
                .Margin = New Padding(UiPixels(8))
            }
            filterRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            filterRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
            If filterLabel IsNot Nothing Then
                filterLabel.Anchor = AnchorStyles.Left
                filterLabel.Margin = New Padding(0, 0, UiPixels(8), 0)
                filterRow.Controls.Add(filterLabel, 0, 0)
            End If
            filterBox.Margin = Padding.Empty
            filterBox.Dock = DockStyle.Fill
            filterRow.Controls.Add(filterBox, 1, 0)
            CommunicationActions.Controls.Remove(ClearCommunicationLog)
            CommunicationSelectors.Controls.Add(ClearCommunicationLog)
            CommunicationSelectors.Controls.Add(filterRow)
            CommunicationActions.ColumnCount = 1
            CommunicationActions.ColumnStyles.Clear()
            CommunicationActions.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        End If
        ' Each button in the selector strip is sized to its text plus 22 pixels. This runs after
        ' the move above, so the clear-log button is included when it was moved.
        For Each selectorControl As Control In CommunicationSelectors.Controls
            If TypeOf selectorControl Is Button Then
                selectorControl.Width = TextRenderer.MeasureText(selectorControl.Text, selectorControl.Font).Width + UiPixels(22)
            End If
        Next
        ' Repeated for the clear-log button on its own, so it is sized even when the filter box
        ' was not found and the button stayed in CommunicationActions.
        ClearCommunicationLog.Width = TextRenderer.MeasureText(ClearCommunicationLog.Text, ClearCommunicationLog.Font).Width + UiPixels(22)
        CommunicationPanes.SplitterWidth = UiPixels(2)
        CommunicationPanes.BackColor = Color.FromArgb(232, 235, 240)
        ' Button10 keeps the 8-pixel margin from NormalizeControlMetrics, so its 72-pixel width
        ' plus 8 on each side gives the 88-pixel input column set next.
        Button10.Dock = DockStyle.None
        Button10.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Button10.Size = New Size(UiPixels(72), UiPixels(28))
        CommunicationInput.ColumnStyles(1).Width = UiPixels(88)
        RText_OutputText.WordWrap = True
        RText_OutputText.ScrollBars = RichTextBoxScrollBars.Vertical
        RText_OutputText.RightMargin = 0
        ' Set before the handlers are hooked and the refreshes below run, because both refresh
        ' methods return immediately while this flag is false.
        refinedLayoutReady = True

        ' The group-upgrade colours are repainted whenever the button's text or enabled state
        ' changes.
        AddHandler Button1.TextChanged, Sub() PaintGroupUpgradeAvailability()
        AddHandler Button1.EnabledChanged, Sub() PaintGroupUpgradeAvailability()

        '选中设备变化时刷新当前配置占位状态
        AddHandler DataGridView1.SelectionChanged, Sub() RefreshProfilePlaceholder()

        ' The connection controls are synchronized again once the form is first shown, in addition
        ' to the call at the end of Form1_Load.
        AddHandler Shown, Sub() SynchronizeConnectionControls()

        RefreshProfilePlaceholder()
        RefreshDeviceSelection()
        PaintGroupUpgradeAvailability()
        ' Runs after the filter row has been built above, so it can find LogFilterRow and narrow
        ' it.
        ConfigureSingleLineToolbar()
        ApplyWorkspaceTheme(workspaceDark)
        ' Both flags are cleared before ResumeLayout, so the single layout pass it triggers runs
        ' with them false.
        resizingActionPanel = False
        resizingCommunicationPanel = False
        Me.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Depth-first over the whole control tree. Input and text controls get the 9-point font with
    ''' only Bold kept from their old style; for example, a Bold and Italic label becomes plain
    ''' Bold.
    ''' </summary>
    Private Sub NormalizeControlMetrics(root As Control)
        If TypeOf root Is Label OrElse TypeOf root Is Button OrElse TypeOf root Is ComboBox OrElse
           TypeOf root Is TextBoxBase OrElse TypeOf root Is GroupBox OrElse TypeOf root Is CheckBox OrElse
           TypeOf root Is NumericUpDown Then
            root.Font = New Font("Microsoft YaHei UI", 9.0!, CType(If(root.Font.Bold, FontStyle.Bold, FontStyle.Regular), FontStyle))
        End If
        ' TextBox is tested here rather than TextBoxBase, so a RichTextBox gets the font above but
        ' no margin or height changes.
        If TypeOf root Is Button OrElse TypeOf root Is ComboBox OrElse TypeOf root Is TextBox OrElse TypeOf root Is NumericUpDown Then
            root.Margin = New Padding(UiPixels(8))
            Dim button As Button = TryCast(root, Button)
            If button IsNot Nothing Then
                button.AutoSize = False
                button.MinimumSize = Size.Empty
                button.Padding = Padding.Empty
                button.Height = UiPixels(28)
                button.Anchor = AnchorStyles.Left
                ' A Fill dock would stretch the button and ignore the 28-pixel height, so it is
                ' undocked.
                If button.Dock = DockStyle.Fill Then
                    button.Dock = DockStyle.None
                End If
            End If

            Dim textBox As TextBox = TryCast(root, TextBox)
            ' TextBox7 and Tb_HexFilePath are skipped and keep their own sizing and docking.
            If textBox IsNot Nothing AndAlso textBox IsNot TextBox7 AndAlso textBox IsNot Tb_HexFilePath Then
                textBox.AutoSize = False
                textBox.Height = UiPixels(28)
                textBox.MinimumSize = New Size(0, UiPixels(28))
                textBox.Anchor = AnchorStyles.Left Or AnchorStyles.Right
                textBox.Dock = DockStyle.None
            End If

            Dim comboBox As ComboBox = TryCast(root, ComboBox)
            If comboBox IsNot Nothing Then
                ' OwnerDrawFixed turns off the default item drawing, so the list items are painted
                ' by ComboBox_DrawItem, attached below at a 22-pixel item height.
                comboBox.DrawMode = DrawMode.OwnerDrawFixed
                comboBox.ItemHeight = UiPixels(22)
                comboBox.IntegralHeight = False
                comboBox.FlatStyle = FlatStyle.Flat
                comboBox.Height = UiPixels(28)
                comboBox.Anchor = AnchorStyles.Left Or AnchorStyles.Right
                comboBox.Dock = DockStyle.None
                AddHandler comboBox.DrawItem, AddressOf ComboBox_DrawItem
            End If
        End If

        ' Recursion continues into every child, including children of containers that matched none
        ' of the types above.
        For Each child As Control In root.Controls
            NormalizeControlMetrics(child)
        Next
    End Sub

    ''' <summary>
    ''' Single throws if the name matches no control or more than one. The grid is then rebuilt as a
    ''' 112-pixel label column and a filling field column over six auto-sized rows.
    ''' </summary>
    Private Sub RebuildConnectionForm()
        Dim connectionButton As Button = CType(Controls.Find("RefreshPorts", True).Single, Button)
        Dim syncBaudRates As CheckBox = CType(Controls.Find("SyncBaudRates", True).Single, CheckBox)
        Dim connectionStatus As Label = CType(Controls.Find("ConnectionStatus", True).Single, Label)

        ConnectionLayout.SuspendLayout()
        ' Clear only detaches the controls. Those re-added below are reused, and any others are
        ' left off the form.
        ConnectionLayout.Controls.Clear()
        ConnectionLayout.ColumnStyles.Clear()
        ConnectionLayout.ColumnCount = 2
        ConnectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, UiPixels(112)))
        ConnectionLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ConnectionLayout.RowStyles.Clear()
        ConnectionLayout.RowCount = 6
        For rowIndex = 0 To 5
            ConnectionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Next
        ConnectionLayout.Padding = Padding.Empty

        ' Puts the port combo box and refresh button in one row: the combo fills the width and the
        ' button takes a 38-pixel column with an 8-pixel left gap.
        Dim portRow As New TableLayoutPanel() With {
            .Name = "SerialPortRow",
            .Dock = DockStyle.Fill,
            .Margin = New Padding(UiPixels(8)),
            .Height = UiPixels(28),
            .MinimumSize = New Size(0, UiPixels(28)),
            .ColumnCount = 2,
            .RowCount = 1
        }
        portRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        portRow.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, UiPixels(38)))
        portRow.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        Cbo_Port.Margin = Padding.Empty
        Cbo_Port.Dock = DockStyle.Fill
        connectionButton.Dock = DockStyle.Fill
        connectionButton.Margin = New Padding(UiPixels(8), 0, 0, 0)
        portRow.Controls.Add(Cbo_Port, 0, 0)
        portRow.Controls.Add(connectionButton, 1, 0)
        portRow.SetColumnSpan(Cbo_Port, 1)
        portRow.SetRowSpan(Cbo_Port, 1)
        portRow.SetColumnSpan(connectionButton, 1)
        portRow.SetRowSpan(connectionButton, 1)

        ' Labels and fields are paired by array index into rows 0 to 3, so both arrays must stay
        ' the same length and order. For example, index 2 places Label2 beside Cbo_Baud.
        Dim labels As Label() = {Label1, Label15, Label2, Label7}
        Dim fieldControls As Control() = {portRow, Text_BootBaud, Cbo_Baud, c_UpBaud}
        For rowIndex = 0 To 3
            labels(rowIndex).AutoSize = False
            labels(rowIndex).Dock = DockStyle.None
            labels(rowIndex).Anchor = AnchorStyles.Right
            ' A 108-pixel label in the 112-pixel column leaves a 4-pixel gap before the field.
            labels(rowIndex).Size = New Size(UiPixels(108), UiPixels(28))
            labels(rowIndex).TextAlign = ContentAlignment.MiddleRight
            labels(rowIndex).Margin = New Padding(0, UiPixels(8), 0, UiPixels(8))
            ConnectionLayout.Controls.Add(labels(rowIndex), 0, rowIndex)
            ConnectionLayout.Controls.Add(fieldControls(rowIndex), 1, rowIndex)
            fieldControls(rowIndex).Dock = DockStyle.Fill
        Next
        syncBaudRates.Margin = New Padding(UiPixels(8), UiPixels(8), 0, UiPixels(8))
        ConnectionLayout.Controls.Add(syncBaudRates, 1, 4)
        Btn_OpenPort.Dock = DockStyle.None
        Btn_OpenPort.Size = New Size(UiPixels(112), UiPixels(28))
        Btn_OpenPort.Anchor = AnchorStyles.None
        ConnectionLayout.Controls.Add(Btn_OpenPort, 1, 5)
        ' Spans are reset to 1 so any span carried over from earlier placement cannot make cells
        ' overlap in the new grid.
        For Each child As Control In ConnectionLayout.Controls
            ConnectionLayout.SetColumnSpan(child, 1)
            ConnectionLayout.SetRowSpan(child, 1)
        Next

        ' The section title and the connection status label are moved into one non-wrapping flow
        ' panel, so the status sits 16 pixels to the right of the title.
        SidebarSectionHeader.Controls.Remove(SidebarSectionTitle)
        Dim titleStatus = New FlowLayoutPanel() With {
            .Name = "SerialTitleStatus",
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty,
            .WrapContents = False
        }
        SidebarSectionTitle.Text = "串口"
        titleStatus.Controls.Add(SidebarSectionTitle)
        titleStatus.Controls.Add(connectionStatus)
        SidebarSectionHeader.Controls.Add(titleStatus, 0, 0)
        connectionStatus.Margin = New Padding(UiPixels(16), UiPixels(6), 0, 0)

        SplitContainer6.Panel1MinSize = UiPixels(430)

        ConnectionLayout.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' hasDevice is true when the grid has a current row or a task is active. The placeholder label
    ''' is created on the first call and found by name afterwards, searching only direct children.
    ''' With no device, ProfileLayout and its rows 1 to 4 are hidden, the placeholder shows, and the
    ''' section keeps a 100-pixel minimum height.
    ''' </summary>
    Private Sub RefreshProfilePlaceholder()
        If Not refinedLayoutReady Then
            Return
        End If
        Dim hasDevice As Boolean = DataGridView1.CurrentRow IsNot Nothing OrElse IsTaskActive()
        Dim placeholder As Control = CurrentDeviceProfile.Controls.Find("ProfilePlaceholder", False).FirstOrDefault()
        If placeholder Is Nothing Then
            placeholder = New Label() With {
                .Name = "ProfilePlaceholder",
                .Text = "请选择设备以查看配置",
                .Dock = DockStyle.Fill,
                .TextAlign = ContentAlignment.MiddleCenter,
                .ForeColor = Color.Gray,
                .Font = New Font("Microsoft YaHei UI", 9.0!)
            }
            CurrentDeviceProfile.Controls.Add(placeholder)
        End If

        ProfileLayout.Visible = hasDevice
        placeholder.Visible = Not hasDevice
        CurrentDeviceProfile.MinimumSize = New Size(0, If(hasDevice, 0, UiPixels(100)))
        If Not hasDevice Then
            placeholder.BringToFront()
        End If
        For Each child As Control In ProfileLayout.Controls
            Dim row As Integer = ProfileLayout.GetRow(child)
            If row >= 1 AndAlso row <= 4 Then
                child.Visible = hasDevice
            End If
        Next
        profileInfo.AutoSize = True
        profileInfo.Dock = DockStyle.Fill
        ' An empty profile text is centered with a 76-pixel minimum height. A selected device
        ' returns it to left alignment with no minimum height.
        profileInfo.TextAlign = CType(If(hasDevice, ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter), ContentAlignment)
        profileInfo.MinimumSize = New Size(0, If(hasDevice, 0, UiPixels(76)))
        ProfileLayout.PerformLayout()
    End Sub

    ''' <summary>
    ''' Picks one of four background colours from the enabled state and the theme. For example,
    ''' disabled in the dark theme gives (57, 64, 74), while disabled text is gray in both themes.
    ''' </summary>
    Private Sub PaintGroupUpgradeAvailability()
        If Not refinedLayoutReady Then
            Return
        End If

        '组合升级为参考命令：可点击时保持白色，不可点击时使用中性灰提示
        Button1.BackColor = If(Button1.Enabled,
                               If(workspaceDark, Color.FromArgb(30, 34, 40), Color.White),
                               If(workspaceDark, Color.FromArgb(57, 64, 74), Color.FromArgb(226, 231, 238)))
        Button1.ForeColor = If(Button1.Enabled,
                               If(workspaceDark, Color.WhiteSmoke, Color.FromArgb(40, 51, 68)),
                               Color.Gray)
    End Sub

    ''' <summary>
    ''' Keeps the selector strip on one line at a fixed 60-pixel height, scrolling instead of
    ''' wrapping. Margins shrink to 4 pixels and the filter row narrows from its 280-pixel creation
    ''' width to 200.
    ''' </summary>
    Private Sub ConfigureSingleLineToolbar()
        CommunicationSelectors.WrapContents = False
        CommunicationSelectors.AutoSize = False
        CommunicationSelectors.AutoScroll = True
        CommunicationSelectors.Height = UiPixels(60)
        For Each selectorControl As Control In CommunicationSelectors.Controls
            selectorControl.Margin = New Padding(UiPixels(4), UiPixels(4), UiPixels(4), UiPixels(4))
        Next
        Dim filterRow As Control = Controls.Find("LogFilterRow", True).FirstOrDefault()
        If filterRow IsNot Nothing Then
            filterRow.Width = UiPixels(200)
        End If

        FileActions.WrapContents = False
        ' The grid fills its area and its columns share the full width.
        DataGridView1.Dock = DockStyle.Fill
        DataGridView1.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    End Sub


    ''' <summary>
    ''' The title is the product name followed by "_V" and the version. SelectedIndex 4 needs at
    ''' least five display modes, otherwise it throws ArgumentOutOfRangeException. The refined
    ''' layout runs after settings and profiles are loaded, and the connection controls are
    ''' synchronized last.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = String.Format("{0}_V{1}", Application.ProductName, Application.ProductVersion)
        ConfigureDeviceTable()
        RuningLog.Attach(RText_OutputText)
        Cmb_CommunicationMode_GetProtocolList()
        Cmb_CommunicationProtocol_GetProtocolList()
        CreateCommunicationFlow()
        LoadSettings()
        InitializeDeviceProfiles()
        SerialDisplayMode.SelectedIndex = 4
        ConfigureActionLayout()
        ConfigureResizeBehavior()
        ConfigureWorkspaceViews()
        ConfigureUsability()
        ConfigureRefinedLayout()

        SynchronizeConnectionControls()
    End Sub
    ''' <summary>
    ''' If any column's Index differs from its position in the expected array, the grid's columns
    ''' are replaced in that order. DisplayIndex then sets only the on-screen order; for example,
    ''' Column5 is shown third while its Index stays 4.
    ''' </summary>
    Private Sub ConfigureDeviceTable()
        Dim expectedColumns = New DataGridViewColumn() {Column1, Column2, Column3, Column4, Column5, Column6, Column7, Column8, Column9, Column10}
        If expectedColumns.Where(Function(column, index) column.Index <> index).Any() Then
            DataGridView1.Columns.Clear()
            DataGridView1.Columns.AddRange(expectedColumns)
        End If
        Dim visualOrder = New DataGridViewColumn() {Column1, Column2, Column5, Column4, Column3, Column8, Column9, Column10, Column6, Column7}
        For index = 0 To visualOrder.Length - 1
            visualOrder(index).DisplayIndex = index
        Next
    End Sub



    ''' <summary>
    ''' SelectedIndex 0 throws if GetLocalIp returns no addresses. The local and remote ports are
    ''' reset to 5580 and 3341 on every call.
    ''' </summary>
    Public Sub LoadNetworkSettings()
        'Load local ip
        CboLocalIp.Items.Clear()
        CboLocalIp.Items.AddRange(DataProcessing.GetLocalIp().ToArray)
        CboLocalIp.SelectedIndex = 0
        NudLocalPort.Value = 5580
        NudRemotePort.Value = 3341
    End Sub
    ''' <summary>
    ''' Mode 1 returns the stored value, or Nothing for a missing key. Mode 2 overwrites an existing
    ''' key. Any mode other than 1 adds a missing key, so mode 3 adds but never overwrites. Writes
    ''' always return Nothing, and unlike SetConfigValue this never creates the dictionary.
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
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates the dictionary on first use, then inserts the key or replaces its value.
    ''' </summary>
    Private Sub SetConfigValue(key As String, value As String)
        If m_Applicationconfig Is Nothing Then
            m_Applicationconfig = New Dictionary(Of String, String)()
        End If
        If m_Applicationconfig.ContainsKey(key) Then
            m_Applicationconfig(key) = value
        Else
            m_Applicationconfig.Add(key, value)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing both for a missing dictionary and for a missing key, so callers cannot tell
    ''' these apart from a stored Nothing.
    ''' </summary>
    Private Function GetConfigValue(key As String) As String
        If m_Applicationconfig Is Nothing OrElse Not m_Applicationconfig.ContainsKey(key) Then
            Return Nothing
        End If
        Return m_Applicationconfig(key)
    End Function


    ''' <summary>
    ''' Keys are the prefix plus the control name, for example the prefix followed by "Cbo_Baud".
    ''' Check boxes store "True" or "False" and tab controls their selected index. Two controls with
    ''' the same name in different containers share one key, so the one visited later wins. Child
    ''' controls are visited after their parent in every case.
    ''' </summary>
    Private Sub SaveControlSettings(controls As Control.ControlCollection)
        For Each control As Control In controls
            If TypeOf control Is RichTextBox Then
                'No Saving!
            ElseIf TypeOf control Is TextBox Then
                SetConfigValue($"{ControlSettingPrefix}{control.Name}", CType(control, TextBox).Text)
            ElseIf TypeOf control Is ComboBox Then
                SetConfigValue($"{ControlSettingPrefix}{control.Name}", CType(control, ComboBox).Text)
            ElseIf TypeOf control Is CheckBox Then
                SetConfigValue($"{ControlSettingPrefix}{control.Name}", CType(control, CheckBox).Checked.ToString)
            ElseIf TypeOf control Is NumericUpDown Then
                SetConfigValue($"{ControlSettingPrefix}{control.Name}", CType(control, NumericUpDown).Value.ToString)
            ElseIf TypeOf control Is TabControl Then
                SetConfigValue($"{ControlSettingPrefix}{control.Name}", CType(control, TabControl).SelectedIndex.ToString)
            End If
            If control.HasChildren Then
                SaveControlSettings(control.Controls)
            End If
        Next
    End Sub

#End Region
End Class
