' Opens the serial or network connection chosen in the form and rebuilds parts of the designer
' layout at runtime. TryOpenConfiguredConnection builds a parameter array from the selected
' connection tab and hands it to the communication controller's transmitter. It reports failure
' through a ByRef message rather than by throwing. ConfigureUsability runs the rest of the runtime
' setup: it re-parents designer controls into new panels, adds helper buttons, baud-rate syncing
' and grid formatting, then calls the firmware, log and layout setup in a fixed order. Several
' indicators listen to Btn_OpenPort.TextChanged, so they refresh whenever that button's caption
' changes. In the device grid, column 1 holds the tick box and column 6 the upgrade state text,
' and several handlers depend on those indices.
Imports System.IO.Ports
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Management
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns True when a connection was already open or has just been opened; otherwise returns
    ''' False with a user-facing reason. Tab index 0 means serial and sends
    ''' {SelectedSerialPortName(), baud}; any other tab sends {local IP, local port, remote IP,
    ''' remote port}.
    ''' </summary>
    Private Function TryOpenConfiguredConnection(ByRef reason As String) As Boolean
        ' Cleared first, so a True result always leaves reason as Nothing.
        reason = Nothing

        Try
            ' This early return skips re-parameterising, but the Finally block still runs
            ' SynchronizeConnectionControls.
            If HasOpenConnection() Then Return True

            If m_CommunicationFlow Is Nothing Then
                reason = "通信控制器尚未初始化。"
                Return False
            End If

            If m_CommunicationFlow.m_Transmitter Is Nothing Then
                ' The tab-change handler is called directly with Nothing for both arguments before
                ' RefreshTransmitter, so that handler must cope with null sender and args.
                Tab_SerialSettings_SelectedIndexChanged(Nothing, Nothing)
            End If
            m_CommunicationFlow.RefreshTransmitter()

            Dim parameter As Object()
            If Tab_SerialSettings.SelectedIndex = 0 Then
                If String.IsNullOrWhiteSpace(Cbo_Port.Text) Then
                    reason = "请选择串口。"
                    Return False
                End If

                Dim appBaud As Integer
                ' TryParse rejects text such as "abc" and values beyond Integer range; the extra
                ' check also rejects "0" and "-9600".
                If Not Integer.TryParse(Cbo_Baud.Text, appBaud) OrElse appBaud <= 0 Then
                    reason = "请输入有效的 APP 波特率。"
                    Return False
                End If

                parameter = {SelectedSerialPortName(), appBaud}
            Else
                ' NumericUpDown values are Decimal, so Convert.ToInt32 rounds them. The IP texts
                ' are passed exactly as typed, with no validation here.
                parameter = {CboLocalIp.Text, Convert.ToInt32(NudLocalPort.Value), CboLongIP.Text, Convert.ToInt32(NudRemotePort.Value)}
            End If

            With m_CommunicationFlow.m_Transmitter
                If Not .SetTransmitterParameter(parameter) Then
                    reason = "连接参数设置失败，端口可能已被占用或参数无效。"
                    Return False
                End If
                ' OrElse short-circuits, so the status is queried only after OpenTransmitter
                ' returns True; both calls must succeed.
                If Not .OpenTransmitter() OrElse Not .GetTransmitterStatus() Then
                    reason = "打开连接失败，请检查端口是否被占用及设备是否已连接。"
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            ' Any exception, including one from the called tab handler, becomes a reason with the
            ' exception message appended to the prefix.
            reason = "打开连接失败：" & ex.Message
            Return False
        Finally
            ' Runs on every exit path, including the early True and the caught exception.
            SynchronizeConnectionControls()
        End Try
    End Function

    ''' <summary>
    ''' Must run after designer initialisation, because it re-parents designer controls. components
    ''' must not be Nothing, since the ToolTip(IContainer) constructor adds the tooltip to that
    ''' container.
    ''' </summary>
    Private Sub ConfigureUsability()
        usabilityHints = New ToolTip(components)

        ApplyReadableFonts(Me)
        deviceCountLabel.Font = New Font("Microsoft YaHei UI", 10.0F, FontStyle.Bold)

        ' The two length boxes lose their border and tab stop, so they read as display text rather
        ' than inputs.
        For Each lengthBox In {txt_cdataleng, txt_BlockLength}
            lengthBox.BorderStyle = BorderStyle.None
            lengthBox.TabStop = False
        Next

        ' The shell inherits the combo's margin and height, so the cell keeps its size. It takes
        ' Cbo_Port's place at column 1, row 0, spanning two columns.
        Dim portSelectorShell As New Panel With {.Dock = DockStyle.Fill, .Margin = Cbo_Port.Margin, .Height = Cbo_Port.Height}
        ConnectionLayout.Controls.Remove(Cbo_Port)
        ConnectionLayout.Controls.Add(portSelectorShell, 1, 0)
        ConnectionLayout.SetColumnSpan(portSelectorShell, 2)

        ' Width is 32 pixels at 96 DPI and scales with the device; at 144 DPI it becomes 48.
        Dim refreshPortsButton As New Button With {
            .Name = "RefreshPorts",
            .Text = ChrW(&H21BB),
            .Dock = DockStyle.Right,
            .Width = CInt(32 * DeviceDpi / 96.0),
            .FlatStyle = FlatStyle.Flat
        }
        Cbo_Port.Dock = DockStyle.Fill
        Cbo_Port.Margin = Padding.Empty
        ' The Fill-docked combo is added before the Right-docked button, so WinForms docks the
        ' button first and the combo takes the remaining width.
        portSelectorShell.Controls.Add(Cbo_Port)
        portSelectorShell.Controls.Add(refreshPortsButton)
        AddHandler refreshPortsButton.Click, Sub() RefreshPortsWhenIdle()
        usabilityHints.SetToolTip(refreshPortsButton, "刷新串口列表（先断开连接）")

        ' Enablement is re-evaluated only when the open button's caption changes, which keeps
        ' refreshing disabled while a connection is open.
        AddHandler Btn_OpenPort.TextChanged, Sub() refreshPortsButton.Enabled = Not HasOpenConnection()

        Dim syncBaudRatesCheckBox As New CheckBox With {
            .Name = "SyncBaudRates",
            .Text = "同步波特率",
            .AutoSize = True,
            .Margin = New Padding(3, 6, 3, 6)
        }

        ' Adds a fifth, auto-sized row; index 4 is the new row used below.
        ConnectionLayout.RowCount = 5
        ConnectionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        ConnectionLayout.Controls.Add(syncBaudRatesCheckBox, 0, 4)
        ConnectionLayout.SetColumnSpan(syncBaudRatesCheckBox, 3)

        Dim connectionStatusLabel As New Label With {
            .Name = "ConnectionStatus",
            .AutoSize = True,
            .Margin = New Padding(8, 6, 3, 6),
            .Font = New Font("Microsoft YaHei UI", 9.5F)
        }
        Dim connectionOptionBar As New FlowLayoutPanel With {
            .Name = "ConnectionOptions",
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Margin = Padding.Empty
        }
        ' The checkbox is moved into a flow bar in the same cell, so the status label can sit
        ' beside it.
        ConnectionLayout.Controls.Remove(syncBaudRatesCheckBox)
        ConnectionLayout.Controls.Add(connectionOptionBar, 0, 4)
        ConnectionLayout.SetColumnSpan(connectionOptionBar, 3)
        connectionOptionBar.Controls.Add(syncBaudRatesCheckBox)
        connectionOptionBar.Controls.Add(connectionStatusLabel)
        ' The label text is recomputed from HasOpenConnection on each caption change. The handler
        ' is invoked once immediately so the label is not blank at start.
        Dim updateConnectionStatus As New EventHandler(
            Sub()
                connectionStatusLabel.Text = If(HasOpenConnection(), "已连接", "已断开")
            End Sub)
        AddHandler Btn_OpenPort.TextChanged, updateConnectionStatus
        updateConnectionStatus(Nothing, EventArgs.Empty)

        ' While sync is ticked, an edit in any of the three baud combos is copied to the other
        ' two. The inequality test ends the chain of TextChanged events: if Cbo_Baud becomes 9600,
        ' setting Text_BootBaud raises its handler, which copies 9600 to c_UpBaud. c_UpBaud's
        ' handler then finds everything equal, and the outer loop skips c_UpBaud.
        For Each syncCandidate In {Text_BootBaud, Cbo_Baud, c_UpBaud}
            AddHandler syncCandidate.TextChanged,
                Sub(sender As Object, e As EventArgs)
                    If Not syncBaudRatesCheckBox.Checked Then Return

                    Dim baudSelector = syncCandidate
                    For Each candidate In {Text_BootBaud, Cbo_Baud, c_UpBaud}
                        If candidate IsNot baudSelector AndAlso candidate.Text <> baudSelector?.Text Then
                            candidate.Text = baudSelector.Text
                        End If
                    Next
                End Sub
        Next
        AddHandler syncBaudRatesCheckBox.CheckedChanged,
            Sub()
                If syncBaudRatesCheckBox.Checked Then
                    ' On ticking, the source is whichever of the boot or upgrade combos has focus,
                    ' otherwise Cbo_Baud. Its text is then written to all three, including itself.
                    Dim baudSelector = If(Text_BootBaud.Focused, Text_BootBaud, If(c_UpBaud.Focused, c_UpBaud, Cbo_Baud))
                    For Each candidate In {Text_BootBaud, Cbo_Baud, c_UpBaud}
                        candidate.Text = baudSelector.Text
                    Next
                End If
            End Sub

        usabilityHints.SetToolTip(Btn_Upgrade, "请先搜索并勾选需要升级的设备")
        AddHandler Btn_Upgrade.TextChanged, Sub() UpdateUpgradeAvailability()
        AddHandler Btn_Upgrade.EnabledChanged, Sub() UpdateUpgradeAvailability()
        ' A disabled button raises no mouse events, so hover is detected on the parent panel.
        ' Btn_Upgrade.Bounds and e.Location are both in the panel's coordinates. The tip shows 20
        ' pixels below the cursor for 2500 ms.
        AddHandler UpgradeActions.MouseMove,
            Sub(sender As Object, e As MouseEventArgs)
                If Not Btn_Upgrade.Enabled AndAlso Btn_Upgrade.Bounds.Contains(e.Location) Then
                    usabilityHints.Show("请先搜索并勾选需要升级的设备", UpgradeActions, e.Location.X, e.Location.Y + 20, 2500)
                End If
            End Sub

        AddHandler DataGridView1.CellValueChanged, AddressOf ShowPendingUpgrade
        AddHandler DataGridView1.CellFormatting,
            Sub(sender As Object, e As DataGridViewCellFormattingEventArgs)
                ' Only column 6, the state column, is styled. Formatting changes only the
                ' displayed value and colour, not the stored cell value.
                If e.ColumnIndex <> 6 OrElse e.Value Is Nothing Then Return

                Dim state = e.Value.ToString()
                ' For example, "3/10" or "45%" displays as "升级中 3/10". The colour checks are
                ' independent, so a text containing both success and failure words ends red,
                ' because the failure check runs last.
                If state.Contains("/") OrElse state.Contains("%") Then
                    e.Value = "升级中 " & state
                End If
                If state.Contains("成功") Then
                    e.CellStyle.ForeColor = Color.SeaGreen
                End If
                If state.Contains("失败") OrElse state.Contains("错误") Then
                    e.CellStyle.ForeColor = Color.Firebrick
                End If
            End Sub
        DataGridView1.AllowUserToResizeColumns = True
        DataGridView1.ShowCellToolTips = True
        AddHandler DataGridView1.CellToolTipTextNeeded,
            Sub(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs)
                ' Header cells have index -1 and are skipped. Each data cell's tooltip shows its
                ' full value, which helps when a column truncates the text.
                If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
                e.ToolTipText = Convert.ToString(DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)
            End Sub
        AddHandler DataGridView1.Paint,
            Sub(sender As Object, e As PaintEventArgs)
                ' The placeholder is drawn only while the grid has no rows, centred in the area
                ' below the header band.
                If DataGridView1.Rows.Count <> 0 Then Return

                Dim area = DataGridView1.ClientRectangle
                area.Y += DataGridView1.ColumnHeadersHeight
                area.Height -= DataGridView1.ColumnHeadersHeight
                TextRenderer.DrawText(
                    e.Graphics,
                    "暂无设备，请点击上方【搜索】按钮",
                    DataGridView1.Font,
                    area,
                    Color.Gray,
                    TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            End Sub

        ' Order matters. ConfigureLogTools needs usabilityHints, created above.
        ' ConfigureBalancedLayout then resizes every button in CommunicationSelectors, including
        ' the pause and export buttons that ConfigureLogTools adds.
        ConfigureFirmwarePath()
        ConfigureLogTools()
        ConfigureBalancedLayout()
        RefreshDeviceSelection()
        ApplyWorkspaceTheme(workspaceDark)

        txt_cdataleng.BorderStyle = BorderStyle.None
        txt_BlockLength.BorderStyle = BorderStyle.None

        ' Runs last, so connection-dependent controls reflect the fully built layout.
        SynchronizeConnectionControls()

    End Sub

    ''' <summary>
    ''' Walks the whole control tree recursively, visiting children even of controls whose own type
    ''' is not restyled. Matching controls get the 9.5 pt font; their bold weight is kept, but
    ''' family and size are replaced. TextBoxBase also covers rich text boxes.
    ''' </summary>
    Private Sub ApplyReadableFonts(root As Control)
        If TypeOf root Is Label OrElse TypeOf root Is Button OrElse TypeOf root Is ComboBox OrElse TypeOf root Is TextBoxBase OrElse TypeOf root Is GroupBox Then
            root.Font = New Font("Microsoft YaHei UI", 9.5F, If(root.Font.Bold, FontStyle.Bold, FontStyle.Regular))
        End If
        For Each child As Control In root.Controls
            ApplyReadableFonts(child)
        Next
    End Sub

    Private Sub ConfigureBalancedLayout()
        CurrentDeviceProfile.BorderStyle = BorderStyle.None
        splitContainer1.IsSplitterFixed = False
        SplitContainer6.IsSplitterFixed = False

        ' Places the firmware group above the device section header in the action column.
        ActionLayout.SetRow(FirmwareGroup, 0)
        ActionLayout.SetRow(DeviceSectionHeader, 1)

        For Each connectionLabel In {Label1, Label15, Label2, Label7}
            connectionLabel.AutoSize = False
            connectionLabel.Dock = DockStyle.Fill
            connectionLabel.TextAlign = ContentAlignment.MiddleRight
            ' Labels fill their cells and align right. The right gap is 8 pixels at 96 DPI and is
            ' scaled for the device.
            connectionLabel.Margin = New Padding(0, 4, CInt(8 * DeviceDpi / 96.0), 4)
        Next
        ConnectionLayout.ColumnStyles(0).SizeType = SizeType.Absolute
        ' The first column gets a fixed width: the measured width of "Boot 波特率" in Label15's font
        ' plus 16 scaled pixels.
        ConnectionLayout.ColumnStyles(0).Width = System.Windows.Forms.TextRenderer.MeasureText("Boot 波特率", Label15.Font).Width + CInt(16 * DeviceDpi / 96.0)
        AdvancedSettingsToggle.TextAlign = ContentAlignment.MiddleLeft
        AdvancedSettingsToggle.Font = New Font("Microsoft YaHei UI", 9.5F, FontStyle.Bold)
        AdvancedSettingsToggle.MinimumSize = New Size(0, CInt(34 * DeviceDpi / 96.0))

        ' Keep upgrade actions in the workflow column, but give raw
        ' communication its own complete-width work surface.
        CommunicationLayout.Controls.Remove(CommunicationActions)
        ' CommunicationActions moves to row 1 of the section layout and the panes to row 2. Row 2
        ' is the only percentage row, so it takes all remaining height.
        CommunicationSectionLayout.Controls.Remove(CommunicationPanes)
        CommunicationSectionLayout.RowCount = 3
        CommunicationSectionLayout.RowStyles.Clear()
        CommunicationSectionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        CommunicationSectionLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        CommunicationSectionLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        CommunicationSectionLayout.Controls.Add(CommunicationActions, 0, 1)
        CommunicationSectionLayout.Controls.Add(CommunicationPanes, 0, 2)
        ' CommunicationLayout collapses to a single full-height row that holds only the input
        ' area.
        CommunicationLayout.SetRow(CommunicationInput, 0)
        CommunicationLayout.RowCount = 1
        CommunicationLayout.RowStyles.Clear()
        CommunicationLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        ' Every selector gets a 4-pixel margin. Buttons get a fixed size: the combo's height, and
        ' a width of text width plus 18, so the whole bar lines up with SerialDisplayMode.
        For Each selector As Control In CommunicationSelectors.Controls
            selector.Margin = New Padding(4)
            If TypeOf selector Is Button Then
                selector.AutoSize = False
                selector.Height = SerialDisplayMode.Height
                selector.Width = TextRenderer.MeasureText(selector.Text, selector.Font).Width + 18
            End If
        Next
        ClearCommunicationLog.AutoSize = False
        ClearCommunicationLog.Height = SerialDisplayMode.Height
        ClearCommunicationLog.Width = TextRenderer.MeasureText(ClearCommunicationLog.Text, ClearCommunicationLog.Font).Width + 18
        ClearCommunicationLog.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        CommunicationSelectors.Anchor = AnchorStyles.Left Or AnchorStyles.Right
        CommunicationSelectors.Dock = DockStyle.Fill
        CommunicationActions.RowStyles.Clear()
        CommunicationActions.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Button10.Dock = DockStyle.None
        Button10.AutoSize = False
        Button10.MinimumSize = Nothing
        Button10.Padding = Padding.Empty
        Button10.TextAlign = ContentAlignment.MiddleCenter
        Button10.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' Width is 60 scaled pixels. Height is the larger of the combo's height and the font
        ' height plus 10 scaled pixels. At 96 DPI with a 17-pixel font and a 23-pixel combo, that
        ' is max(23, 27) = 27.
        Button10.Size = New Size(CInt(60 * DeviceDpi / 96.0), Math.Max(SerialDisplayMode.Height, Button10.Font.Height + CInt(10 * DeviceDpi / 96.0)))
        SerialInputHint.Text = "输入 HEX；Enter 发送，Shift+Enter 换行"

        FirmwareGroup.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' The communication panel sizing is deferred to the Shown event, which a form raises only on
        ' its first display.
        AddHandler Shown, Sub() ResizeCommunicationPanel(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Ticking column 1 writes the "待升级" marker only into an empty state cell. Unticking clears
    ''' only that exact marker, so result or progress texts survive.
    ''' </summary>
    Private Sub ShowPendingUpgrade(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Return

        Dim row As DataGridViewRow = DataGridView1.Rows(e.RowIndex)
        If Convert.ToBoolean(row.Cells(1).Value) AndAlso String.IsNullOrWhiteSpace(Convert.ToString(row.Cells(6).Value)) Then
            row.Cells(6).Value = "待升级"
        End If
        If Not Convert.ToBoolean(row.Cells(1).Value) AndAlso Convert.ToString(row.Cells(6).Value) = "待升级" Then
            row.Cells(6).Value = ""
        End If
    End Sub

    ''' <summary>
    ''' Uses a blue fill when enabled, and a theme-dependent grey when disabled. The border copies
    ''' the back colour so a flat border blends in.
    ''' </summary>
    Private Sub PaintUpgradeAvailability()
        Btn_Upgrade.BackColor = If(Btn_Upgrade.Enabled, Color.FromArgb(37, 99, 180), If(workspaceDark, Color.FromArgb(57, 64, 74), Color.FromArgb(226, 231, 238)))
        Btn_Upgrade.ForeColor = If(Btn_Upgrade.Enabled, Color.White, Color.Gray)
        Btn_Upgrade.FlatAppearance.BorderColor = Btn_Upgrade.BackColor
    End Sub

    ''' <summary>
    ''' Tb_HexFilePath stays the data source but is hidden inside a new shell placed at its original
    ''' cell and span. A read-only box mirrors its text, and a clear button sits beside it.
    ''' </summary>
    Private Sub ConfigureFirmwarePath()
        Dim pathShell As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = Tb_HexFilePath.Margin,
            .Height = Tb_HexFilePath.Height
        }
        Dim pathCell = FirmwareLayout.GetPositionFromControl(Tb_HexFilePath)
        Dim pathSpan As Integer = FirmwareLayout.GetColumnSpan(Tb_HexFilePath)
        FirmwareLayout.Controls.Remove(Tb_HexFilePath)
        FirmwareLayout.Controls.Add(pathShell, pathCell.Column, pathCell.Row)
        FirmwareLayout.SetColumnSpan(pathShell, pathSpan)

        Dim pathDisplay As New TextBox With {
            .Name = "FirmwarePathDisplay",
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AutoSize = False,
            .BorderStyle = BorderStyle.None
        }
        Dim clearPathButton As New Button With {
            .Name = "ClearFirmware",
            .Text = ChrW(&HD7),
            .Dock = DockStyle.Right,
            .Width = CInt(30 * DeviceDpi / 96.0),
            .FlatStyle = FlatStyle.Flat
        }
        pathShell.Controls.Add(pathDisplay)
        pathShell.Controls.Add(clearPathButton)
        ' Keep the existing firmware-detail code compatible with its designer
        ' control while rendering a cleaner, clearable path row.
        Tb_HexFilePath.Visible = False
        ' The hidden box is kept inside the shell, so code that reads or writes
        ' Tb_HexFilePath.Text still drives the visible display through TextChanged.
        pathShell.Controls.Add(Tb_HexFilePath)

        Dim synchronizePath As New EventHandler(
            Sub()
                pathDisplay.Text = Tb_HexFilePath.Text
                ' The clear button is shown only while a non-blank path is set.
                clearPathButton.Visible = Not String.IsNullOrWhiteSpace(Tb_HexFilePath.Text)
            End Sub)
        AddHandler Tb_HexFilePath.TextChanged, synchronizePath
        AddHandler clearPathButton.Click, Sub() ClearHexFile()
        ' Invoked once so the display matches any path that was present before the handler was
        ' attached.
        synchronizePath(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ConfigureLogTools()
        ' These controls are appended after the existing selectors in the flow bar.
        ' ConfigureBalancedLayout later gives the buttons fixed sizes.
        Dim pauseButton As New Button With {.Name = "PauseLogScroll", .Text = "暂停滚动", .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        Dim exportButton As New Button With {.Name = "ExportLog", .Text = "导出日志", .AutoSize = True, .FlatStyle = FlatStyle.Flat}
        Dim logFilterBox As New TextBox With {.Name = "LogFilter", .Width = CInt(130 * DeviceDpi / 96.0)}
        CommunicationSelectors.Controls.Add(pauseButton)
        CommunicationSelectors.Controls.Add(exportButton)
        CommunicationSelectors.Controls.Add(New Label With {.Text = "筛选", .AutoSize = True, .Anchor = AnchorStyles.Left})
        CommunicationSelectors.Controls.Add(logFilterBox)

        AddHandler pauseButton.Click,
            Sub(sender As Object, e As EventArgs)
                ' Each click flips the caption between the pause and resume texts, and the log
                ' stops following its tail while the caption offers to resume.
                pauseButton.Text = If(pauseButton.Text = "暂停滚动", "继续滚动", "暂停滚动")
                RuningLog.PauseScrolling = pauseButton.Text = "继续滚动"
            End Sub
        AddHandler logFilterBox.TextChanged, Sub() RuningLog.SetFilter(logFilterBox.Text)
        AddHandler exportButton.Click, Sub() ExportOutputLog()

        usabilityHints.SetToolTip(exportButton, "导出当前筛选后的可见日志")
        usabilityHints.SetToolTip(logFilterBox, "按关键字筛选显示；清空恢复历史记录")
        usabilityHints.SetToolTip(TextBox7, "Enter 发送；Shift+Enter 换行；Ctrl+Enter 也可发送")

        ' Fixes the input area's second column at 64 pixels at 96 DPI, scaled for the device.
        CommunicationInput.ColumnStyles(1).Width = CInt(64 * DeviceDpi / 96.0)
        AddHandler CommunicationActions.SizeChanged, AddressOf ResizeCommunicationPanel
    End Sub

    ''' <summary>
    ''' Converts a 96-DPI pixel count to device pixels; for example, 30 at 144 DPI gives 45. CInt
    ''' rounds any fractional result to the nearest integer.
    ''' </summary>
    Private Function UiPixels(value As Integer) As Integer
        Return CInt(value * DeviceDpi / 96.0)
    End Function

End Class
