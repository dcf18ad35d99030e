' Arranges the main window's workspace: it shows or collapses the settings sidebar, the device
' list and the communication pane, keeps the device/log column split steady while the user drags
' the window edges, and paints a light or dark theme over every control. Shared flags stop
' handlers from re-entering when they are fired by their own property changes: updatingWorkspace,
' adjustingColumns, themeReady and selectionBatch. ConfigureWorkspaceViews wires the view buttons,
' mirrors buttons into menu items, applies the saved theme and, on Shown, applies the starting
' visibility. layoutReady is set in ConfigureResizeBehavior, and until then WndProc and OnResize
' leave the columns alone. Each theme change ends by refreshing the connection border, the device
' count and upgrade availability, then stores the choice under "ui:theme".
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Rebuilds the select-all tri-state, the count label and the upgrade buttons' enabled state
    ''' from the grid; returns at once while selectionBatch is set. Example: 5 rows with 2 ticked
    ''' gives Indeterminate, the label "已发现 5 台设备，已勾选 2 台" in SeaGreen, and both upgrade buttons
    ''' enabled.
    ''' </summary>
    Private Sub RefreshDeviceSelection()
        If selectionBatch Then Exit Sub
        Dim rowCount = DataGridView1.Rows.Count
        Dim selectedCount = GetSelectedDeviceRows().Count
        Chk_UpgradeAllSel.Enabled = rowCount > 0
        Chk_UpgradeAllSel.CheckState = If(selectedCount = 0, CheckState.Unchecked, If(selectedCount = rowCount, CheckState.Checked, CheckState.Indeterminate))
        deviceCountLabel.Text = $"已发现 {rowCount} 台设备，已勾选 {selectedCount} 台"
        deviceCountLabel.ForeColor = If(selectedCount > 0, Color.SeaGreen, If(workspaceDark, Color.Silver, Color.DimGray))
        ' Disabled only while the caption is exactly "升级设备" and nothing is ticked; any other
        ' caption keeps it enabled whatever the count. Button1 follows the same rule with "群组升级".
        Btn_Upgrade.Enabled = Btn_Upgrade.Text <> "升级设备" OrElse selectedCount > 0
        Button1.Enabled = Button1.Text <> "群组升级" OrElse selectedCount > 0
        DataGridView1.Invalidate()
    End Sub

    ''' <summary>
    ''' Column widths are computed on Shown, but layoutReady is set immediately, so drag handling is
    ''' active from this call on.
    ''' </summary>
    Private Sub ConfigureResizeBehavior()
        AddHandler Shown, AddressOf InitializeColumnWidths
        layoutReady = True
    End Sub

    ''' <summary>
    ''' Example at 144 DPI (scale 1.5): the minimum size becomes 2040×1140 and the sidebar 645 px.
    ''' With 1500 px available, the log width is min(1020, 900) = 900, so the device column gets
    ''' 600, as long as the panel minimums allow it.
    ''' </summary>
    Private Sub InitializeColumnWidths(sender As Object, e As EventArgs)
        Dim scale As Double = DeviceDpi / 96.0
        MinimumSize = New Size(CInt(1360 * scale), CInt(760 * scale))
        Dim sidebarWidth = CInt(430 * scale)
        If Not SplitContainer6.Panel1Collapsed Then SplitContainer6.SplitterDistance = sidebarWidth
        If Not splitContainer1.Panel1Collapsed AndAlso Not splitContainer1.Panel2Collapsed Then
            Dim availableWidth = splitContainer1.ClientSize.Width - splitContainer1.SplitterWidth
            ' The log pane takes 60% of the width, capped at 680 px scaled and never below
            ' Panel2MinSize.
            Dim logWidth = Math.Max(splitContainer1.Panel2MinSize, Math.Min(CInt(680 * scale), CInt(availableWidth * 0.6)))
            splitContainer1.SplitterDistance = Math.Max(splitContainer1.Panel1MinSize, availableWidth - logWidth)
            ResizeActionPanel(Nothing, EventArgs.Empty)
            PositionDeviceSelector()
        End If
    End Sub

    ''' <summary>
    ''' Runs only while both columns are visible. Records pane widths when a drag starts, clamps
    ''' each proposed rectangle so the shrinking column cannot go below its minimum, and stores the
    ''' dragged edge for OnResize.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef message As Message)
        If layoutReady AndAlso Not splitContainer1.Panel1Collapsed AndAlso Not splitContainer1.Panel2Collapsed Then
            Select Case message.Msg
                ' Start of a drag: snapshot the window width, device column width and log width.
                ' Every clamp is measured against these values, not against live sizes.
                Case &H231
                    dragOuterWidth = Width
                    centerAtDrag = splitContainer1.SplitterDistance
                    logAtDrag = splitContainer1.Panel2.Width
                    resizeEdge = 0
                ' WParam carries the edge code and LParam points at the proposed window rectangle,
                ' which is read, adjusted and written back.
                Case &H214
                    resizeEdge = message.WParam.ToInt32()
                    Dim bounds = Marshal.PtrToStructure(Of SizingBounds)(message.LParam)
                    If resizeEdge = 2 OrElse resizeEdge = 5 OrElse resizeEdge = 8 Then
                        ' For codes 2, 5 and 8 only the log pane may shrink. Example: window 1600,
                        ' log 700, Panel2MinSize 300 gives a minimum of 1200, so a drag to 1100 is
                        ' held at 1200.
                        Dim minimumOuterWidth = dragOuterWidth - logAtDrag + splitContainer1.Panel2MinSize
                        bounds.Right = Math.Max(bounds.Right, bounds.Left + minimumOuterWidth)
                    ElseIf resizeEdge = 1 OrElse resizeEdge = 4 OrElse resizeEdge = 7 Then
                        ' For codes 1, 4 and 7 only the device column may shrink, down to
                        ' Panel1MinSize. The left bound is pulled back so the right side stays
                        ' put.
                        Dim minimumOuterWidth = dragOuterWidth - centerAtDrag + splitContainer1.Panel1MinSize
                        bounds.Left = Math.Min(bounds.Left, bounds.Right - minimumOuterWidth)
                    End If
                    ' Without this write-back the clamped rectangle would be discarded and the
                    ' window could shrink past the minimums.
                    Marshal.StructureToPtr(bounds, message.LParam, False)
                Case &H232
                    ' Clearing the edge makes OnResize ignore any resize outside a user drag.
                    resizeEdge = 0
            End Select
        End If
        ' The base handler always runs, so default sizing proceeds with the adjusted rectangle.
        MyBase.WndProc(message)
    End Sub

    ''' <summary>
    ''' Holds a resize from code to MinimumSize, as Windows Forms does; Mono's Form applies the
    ''' minimum only to user drags.
    ''' </summary>
    Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
        MyBase.SetBoundsCore(x, y, Math.Max(width, MinimumSize.Width), Math.Max(height, MinimumSize.Height), specified)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Acts only during a drag with both columns visible. adjustingColumns blocks re-entry
        ' caused by moving the splitter.
        If Not layoutReady OrElse adjustingColumns OrElse resizeEdge = 0 OrElse splitContainer1.Panel1Collapsed OrElse splitContainer1.Panel2Collapsed Then Exit Sub
        adjustingColumns = True
        Try
            Dim preferredDistance As Integer
            ' On these edges the device column keeps its drag-start width, so the log pane absorbs
            ' the change. On the other edges the log keeps its width and the device column absorbs
            ' it.
            If resizeEdge = 2 OrElse resizeEdge = 5 OrElse resizeEdge = 8 Then
                preferredDistance = centerAtDrag
            Else
                ' Example: client width 1400, splitter 6, logAtDrag 700 gives a distance of 694.
                preferredDistance = splitContainer1.ClientSize.Width - splitContainer1.SplitterWidth - logAtDrag
            End If
            Dim maximumDistance = splitContainer1.ClientSize.Width - splitContainer1.SplitterWidth - splitContainer1.Panel2MinSize
            ' When the client is narrower than both minimums combined, no distance fits, so the
            ' assignment is skipped.
            If maximumDistance >= splitContainer1.Panel1MinSize Then
                splitContainer1.SplitterDistance = Math.Max(splitContainer1.Panel1MinSize, Math.Min(maximumDistance, preferredDistance))
            End If
        Finally
            ' Cleared in Finally so a failed assignment cannot leave OnResize disabled for good.
            adjustingColumns = False
        End Try
    End Sub

    Private Sub ConfigureWorkspaceViews()
        ConfigureReadingLayout()
        AddHandler FullViewButton.Click, Sub() ShowFullWorkspace()
        AddHandler CommunicationViewButton.Click, Sub() ShowCommunicationFocus()
        AddHandler UpgradeViewButton.Click, Sub() ShowUpgradeFocus()
        AddHandler SettingsViewButton.CheckedChanged, AddressOf WorkspaceVisibilityChanged
        AddHandler DevicesViewButton.CheckedChanged, AddressOf WorkspaceVisibilityChanged
        AddHandler LogViewButton.CheckedChanged, AddressOf WorkspaceVisibilityChanged
        AddHandler AdvancedSettingsToggle.Click, Sub() ToggleAdvancedSettings()
        AddHandler HideSettingsButton.Click, Sub() HideSettingsArea()
        AddHandler HideDevicesButton.Click, Sub() HideDevicesArea()
        AddHandler HideCommunicationButton.Click, Sub() HideCommunicationArea()
        AddHandler SettingsActivityButton.Click, Sub() ToggleSettingsArea()
        AddHandler DevicesActivityButton.Click, Sub() ToggleDevicesArea()
        AddHandler CommunicationActivityButton.Click, Sub() ToggleCommunicationArea()
        ' Each menu item mirrors its button. The third argument opens the device view on click;
        ' the fourth opens the settings section that holds the button.
        BindWorkspaceCommand(OpenFirmwareMenu, Button3, True, False)
        BindWorkspaceCommand(ReloadFirmwareMenu, Button9, True, False)
        BindWorkspaceCommand(ConnectionCommandMenu, Btn_OpenPort, False, True)
        BindWorkspaceCommand(SearchMenu, Btn_Search, True, False)
        BindWorkspaceCommand(BootSearchMenu, btn_Reload, True, False)
        BindWorkspaceCommand(UpgradeMenu, Btn_Upgrade, True, False)
        BindWorkspaceCommand(GroupUpgradeMenu, Button1, True, False)
        ' Opens the device profile editor.
        AddHandler ManageProfilesMenu.Click, Sub() OpenDeviceProfileEditor()
        AddHandler ExitMenu.Click, Sub() Close()
        AddHandler WorkspaceHelpMenu.Click, Sub() MessageBox.Show("接入一台 485 设备：确认固件、连接串口、先搜索后升级。" & vbCrLf & "接入多台设备：批量搜索返回后在设备列表勾选目标，再开始升级。", "操作建议", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ConfigureWorkspaceTheme()
        AddHandler Shown, Sub()
                              ' The settings pane starts visible only when employeeMode is 0. This
                              ' runs on Shown, after sizes are real, followed by the selector
                              ' position and the selection and availability refreshes.
                              ApplyWorkspaceVisibility(employeeMode = 0, initialWindowsExpanded, initialCommunicationExpanded)
                              PositionDeviceSelector()
                              RefreshDeviceSelection()
                              PaintGroupUpgradeAvailability()
                          End Sub
    End Sub

    Private Sub ConfigureReadingLayout()
        RText_OutputText.Font = New Font("Microsoft YaHei UI", 10.0!)
        RText_OutputText.ScrollBars = RichTextBoxScrollBars.Vertical
        RText_OutputText.WordWrap = True
        Dim listFont As New Font("微软雅黑", 9.5!)
        DataGridView1.DefaultCellStyle.Font = listFont
        DataGridView1.RowsDefaultCellStyle.Font = listFont
        DataGridView1.AlternatingRowsDefaultCellStyle.Font = listFont
        DataGridView1.ColumnHeadersDefaultCellStyle.Font = DeviceSectionTitle.Font
        DataGridView1.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        DataGridView1.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        DataGridView1.DefaultCellStyle.Padding = New Padding(4, 2, 4, 2)
        ' Row height never drops below the designer value. Otherwise it is the font height plus 12
        ' px scaled for DPI.
        DataGridView1.RowTemplate.Height = Math.Max(DataGridView1.RowTemplate.Height, listFont.Height + CInt(12 * DeviceDpi / 96.0))
        TextBox7.Font = RText_OutputText.Font
        CommunicationPanes.Panel1.Padding = New Padding(CInt(6 * DeviceDpi / 96.0))
        ' Wide enough for the longest option text plus a vertical scrollbar and 12 px of scaled
        ' padding.
        SerialDisplayMode.Width = TextRenderer.MeasureText("流程日志＋串口文本", SerialDisplayMode.Font).Width + SystemInformation.VerticalScrollBarWidth + CInt(12 * DeviceDpi / 96.0)
        Btn_Upgrade.TextAlign = ContentAlignment.MiddleCenter
        ' The ToolTip is registered with the form's components container, which is created here if
        ' the designer did not make one.
        If components Is Nothing Then components = New System.ComponentModel.Container
        Dim hints As New ToolTip(components) With {.ShowAlways = True}
        AddHandler Cbo_Port.SelectedIndexChanged, Sub() hints.SetToolTip(Cbo_Port, Cbo_Port.Text)
        hints.SetToolTip(Cbo_Port, Cbo_Port.Text)
        hints.SetToolTip(TextBox7, "输入十六进制字节，支持空格和换行；Ctrl+Enter 发送")
        hints.SetToolTip(Button10, "发送输入内容（Ctrl+Enter）")
        hints.SetToolTip(SerialDisplayMode, "选择流程日志、串口文本或原始 HEX")
        hints.SetToolTip(Tb_HexFilePath, "当前固件文件完整路径")
    End Sub

    ''' <summary>
    ''' Keeps a menu item's Enabled and Text equal to a button's, and runs the button's own Click
    ''' logic through PerformClick, so both paths share one handler.
    ''' </summary>
    Private Sub BindWorkspaceCommand(command As ToolStripItem, source As Button, Optional showDevices As Boolean = False, Optional showSettings As Boolean = False)
        Dim synchronize As EventHandler = Sub()
                                              command.Enabled = source.Enabled
                                              command.Text = source.Text
                                          End Sub
        AddHandler source.EnabledChanged, synchronize
        AddHandler source.TextChanged, synchronize
        ' Called once now so the item matches the button before either event fires.
        synchronize(Nothing, EventArgs.Empty)
        AddHandler command.Click, Sub()
                                      If showDevices Then ApplyWorkspaceVisibility(Not SplitContainer6.Panel1Collapsed, True, Not splitContainer1.Panel2Collapsed)
                                      ' Only when the button's direct parent is a section inside
                                      ' the settings panel; buttons nested deeper are not found
                                      ' here.
                                      If showSettings AndAlso source.Parent IsNot Nothing AndAlso SettingsPane.Panel2.Controls.Contains(source.Parent) Then OpenSettingsSection(source.Parent)
                                      source.PerformClick()
                                  End Sub
    End Sub

    ''' <summary>
    ''' Rejects the state where both the device and the communication panes are off. Example:
    ''' unchecking Devices while Log is already off turns Log back on; unchecking Log turns Devices
    ''' on.
    ''' </summary>
    Private Sub WorkspaceVisibilityChanged(sender As Object, e As EventArgs)
        If updatingWorkspace Then Exit Sub
        Dim showDevices = DevicesViewButton.Checked
        Dim showCommunication = LogViewButton.Checked
        If Not showDevices AndAlso Not showCommunication Then
            If sender Is DevicesViewButton Then showCommunication = True Else showDevices = True
        End If
        ApplyWorkspaceVisibility(SettingsViewButton.Checked, showDevices, showCommunication)
    End Sub

    ''' <summary>
    ''' Re-entry is blocked by updatingWorkspace, because the Checked assignments below raise
    ''' CheckedChanged. A request with neither pane falls back to showing communication.
    ''' </summary>
    Private Sub ApplyWorkspaceVisibility(showSettings As Boolean, showDevices As Boolean, showCommunication As Boolean)
        If updatingWorkspace Then Exit Sub
        If Not showDevices AndAlso Not showCommunication Then showCommunication = True
        updatingWorkspace = True
        Dim scale As Double = DeviceDpi / 96.0
        ' Example: devices plus communication gives 1360 wide with or without settings; devices
        ' alone with settings gives 820 + 430 = 1250; communication alone without settings gives
        ' 650. Height is 760 with settings, else 500, all scaled by DPI.
        Dim minimumWidth = If(showDevices AndAlso showCommunication, 1360, (If(showDevices, 820, 650) + If(showSettings, 430, 0)))
        MinimumSize = New Size(CInt(minimumWidth * scale), CInt(If(showSettings, 760, 500) * scale))
        SuspendLayout()
        Try
            ' Widths are saved before anything collapses, so a pane reopened later returns to its
            ' last width.
            If Not SplitContainer6.Panel1Collapsed Then savedSidebarWidth = SplitContainer6.SplitterDistance
            If Not splitContainer1.Panel1Collapsed AndAlso Not splitContainer1.Panel2Collapsed Then savedDeviceWidth = splitContainer1.SplitterDistance
            ' Panels to be shown are expanded first, so the collapse assignments that follow never
            ' ask splitContainer1 to collapse both panels at once.
            If showSettings Then SplitContainer6.Panel1Collapsed = False
            If showDevices Then splitContainer1.Panel1Collapsed = False
            If showCommunication Then splitContainer1.Panel2Collapsed = False
            SplitContainer6.Panel1Collapsed = Not showSettings
            splitContainer1.Panel1Collapsed = Not showDevices
            splitContainer1.Panel2Collapsed = Not showCommunication
            ' The saved sidebar width is reused but capped so Panel2 keeps its minimum. If even
            ' the minimums do not fit, it is left alone.
            If showSettings AndAlso savedSidebarWidth > 0 Then
                Dim preferred = SplitContainer6.ClientSize.Width - SplitContainer6.SplitterWidth - SplitContainer6.Panel2MinSize
                If preferred >= SplitContainer6.Panel1MinSize Then SplitContainer6.SplitterDistance = Math.Max(SplitContainer6.Panel1MinSize, Math.Min(preferred, savedSidebarWidth))
            End If
            If showDevices AndAlso showCommunication Then
                Dim available = splitContainer1.ClientSize.Width - splitContainer1.SplitterWidth - splitContainer1.Panel2MinSize
                If available >= splitContainer1.Panel1MinSize Then
                    ' Without a saved width the device column takes 65%. Example: 1000 px
                    ' available gives 650.
                    Dim preferred = If(savedDeviceWidth > 0, savedDeviceWidth, CInt(available * 0.65))
                    splitContainer1.SplitterDistance = Math.Max(splitContainer1.Panel1MinSize, Math.Min(available, preferred))
                End If
            End If
            SettingsViewButton.Checked = showSettings
            DevicesViewButton.Checked = showDevices
            LogViewButton.Checked = showCommunication
            ' Each preset button shows checked only for its exact combination. Any other mix
            ' leaves all three unchecked.
            FullViewButton.Checked = showSettings AndAlso showDevices AndAlso showCommunication
            CommunicationViewButton.Checked = Not showSettings AndAlso Not showDevices AndAlso showCommunication
            UpgradeViewButton.Checked = Not showSettings AndAlso showDevices AndAlso Not showCommunication
            SettingsActivityButton.Checked = showSettings
            DevicesActivityButton.Checked = showDevices
            CommunicationActivityButton.Checked = showCommunication
        Finally
            ' In Finally so layout is never left suspended and the guard flag is always cleared.
            ResumeLayout(True)
            updatingWorkspace = False
        End Try
        ' Runs after ResumeLayout so these sizing routines see the final panel sizes.
        If showDevices Then ResizeActionPanel(Nothing, EventArgs.Empty) : PositionDeviceSelector()
        If showCommunication Then ResizeCommunicationPanel(Nothing, EventArgs.Empty)
        SplitContainer6.PerformLayout()
        splitContainer1.PerformLayout()
        If showCommunication Then
            groupBox1.PerformLayout()
            CommunicationSectionLayout.PerformLayout()
        End If
        ' Invalidate(True) plus Update repaints the whole tree synchronously instead of waiting
        ' for queued paints.
        Invalidate(True)
        Update()
    End Sub

    Private Sub PaintWindowChrome(dark As Boolean)
        ' Needs a window handle. If called earlier, the title bar keeps its current look until a
        ' later call.
        If Not IsHandleCreated Then Exit Sub
        Try
            Dim enabled = If(dark, 1, 0)
            ' Tries attribute 20 first and retries with 19 only when that call returns a nonzero
            ' result.
            If DwmSetWindowAttribute(Handle, 20, enabled, 4) <> 0 Then
                DwmSetWindowAttribute(Handle, 19, enabled, 4)
            End If
        Catch ex As DllNotFoundException
        Catch ex As EntryPointNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' themeReady is set first so RefreshConnectionAppearance, which checks it, runs during the
    ''' first theme pass. Any stored value other than "dark" (case-insensitive) gives the light
    ''' theme.
    ''' </summary>
    Private Sub ConfigureWorkspaceTheme()
        AddHandler LightThemeMenu.Click, Sub() ApplyWorkspaceTheme(False)
        AddHandler DarkThemeMenu.Click, Sub() ApplyWorkspaceTheme(True)
        themeReady = True
        ApplyWorkspaceTheme(String.Equals(GetConfigValue("ui:theme"), "dark", StringComparison.OrdinalIgnoreCase))
    End Sub

    Private Sub ApplyWorkspaceTheme(dark As Boolean)
        ' Stored before painting because PaintWorkspaceControls, RefreshDeviceSelection and
        ' RefreshConnectionAppearance read workspaceDark, not the argument.
        workspaceDark = dark
        Dim surface = If(dark, Color.FromArgb(30, 34, 40), SystemColors.Window)
        Dim canvas = If(dark, Color.FromArgb(23, 27, 33), SystemColors.Control)
        Dim text = If(dark, Color.FromArgb(222, 228, 238), Color.FromArgb(40, 51, 68))
        Dim muted = If(dark, Color.FromArgb(157, 170, 188), Color.FromArgb(101, 114, 132))
        Dim input = If(dark, Color.FromArgb(39, 45, 54), Color.White)
        Dim line = If(dark, Color.FromArgb(65, 75, 91), Color.FromArgb(211, 219, 229))
        SuspendLayout()
        Try
            ' Walks every control from the form down. The strips and grid styles below are then
            ' set explicitly, overriding what the walk gave them.
            PaintWorkspaceControls(Me, surface, canvas, text, muted, input, line)
            For Each strip As ToolStrip In New ToolStrip() {WorkspaceMenu, WorkspaceActivityBar, DeviceStatusStrip}
                strip.Renderer = New WorkspaceStripRenderer(dark)
                strip.BackColor = If(strip Is WorkspaceActivityBar, canvas, surface)
                strip.ForeColor = text
                PaintStripItems(strip.Items, surface, text)
            Next
            WorkspaceActivityBar.BackColor = canvas
            With DataGridView1
                .BackgroundColor = surface
                .GridColor = If(dark, Color.FromArgb(46, 54, 66), Color.FromArgb(230, 235, 242))
                .EnableHeadersVisualStyles = False
                ' All four styles get the same colours first. The alternate-row and header
                ' backgrounds are overridden right after.
                For Each style In {.DefaultCellStyle, .RowsDefaultCellStyle, .AlternatingRowsDefaultCellStyle, .ColumnHeadersDefaultCellStyle}
                    style.BackColor = surface
                    style.ForeColor = text
                    style.SelectionBackColor = If(dark, Color.FromArgb(43, 69, 102), Color.FromArgb(220, 234, 253))
                    style.SelectionForeColor = text
                Next
                .AlternatingRowsDefaultCellStyle.BackColor = If(dark, Color.FromArgb(34, 39, 47), SystemColors.Window)
                .ColumnHeadersDefaultCellStyle.BackColor = If(dark, Color.FromArgb(39, 46, 56), SystemColors.Control)
                Chk_UpgradeAllSel.BackColor = .ColumnHeadersDefaultCellStyle.BackColor
            End With
            LightThemeMenu.Checked = Not dark
            DarkThemeMenu.Checked = dark
            ' Icons are redrawn in the text colour so they stay visible on the new background.
            SetActivityIcon(SettingsActivityButton, 0, text)
            SetActivityIcon(DevicesActivityButton, 1, text)
            SetActivityIcon(CommunicationActivityButton, 2, text)
            RefreshConnectionAppearance()
            PaintWindowChrome(dark)
            RuningLog.SetDisplayTheme(dark)
            PaintUpgradeAvailability()
            RefreshDeviceSelection()
            PaintGroupUpgradeAvailability()
            ' Written on every call, including the startup call that applies the stored value.
            SetConfigValue("ui:theme", If(dark, "dark", "light"))
        Finally
            ResumeLayout(True)
        End Try
    End Sub

    ''' <summary>
    ''' Colours follow a fixed precedence: a base colour by control type, then overrides for named
    ''' controls, then button-specific styling, then the same treatment for every child,
    ''' depth-first.
    ''' </summary>
    Private Sub PaintWorkspaceControls(root As Control, surface As Color, canvas As Color, text As Color, muted As Color, input As Color, line As Color)
        If TypeOf root Is Form OrElse TypeOf root Is SplitContainer OrElse TypeOf root Is SplitterPanel Then
            root.BackColor = canvas
        ElseIf TypeOf root Is TextBoxBase Then
            root.BackColor = input
            ' The output box keeps its border style. Three named fields become borderless; every
            ' other text box gets a single line.
            If root IsNot RText_OutputText Then DirectCast(root, TextBoxBase).BorderStyle = If(ReferenceEquals(root, txt_cdataleng) OrElse ReferenceEquals(root, txt_BlockLength) OrElse root.Name = "FirmwarePathDisplay", BorderStyle.None, BorderStyle.FixedSingle)
        ElseIf TypeOf root Is ComboBox Then
            root.BackColor = input
            Dim combo = DirectCast(root, ComboBox)
            combo.FlatStyle = FlatStyle.Flat
            ' Puts the caret at the end with no selection, so editable combos do not show their
            ' text highlighted after the restyle.
            If combo.DropDownStyle <> ComboBoxStyle.DropDownList Then combo.Select(combo.Text.Length, 0)
        ElseIf TypeOf root Is Label Then
            root.BackColor = Color.Transparent
        Else
            root.BackColor = surface
        End If
        If root Is SidebarLayout OrElse root Is AdvancedSettingsLayout Then root.BackColor = canvas
        If root Is DeviceSectionHeader OrElse root Is CommunicationSectionHeader OrElse root Is SidebarSectionHeader Then root.BackColor = If(workspaceDark, Color.FromArgb(35, 43, 54), SystemColors.Control)
        ' Controls whose Name starts with "Hide" use the muted colour, like the hint labels
        ' listed.
        root.ForeColor = If(root Is profileInfo OrElse root Is SerialInputHint OrElse root Is BinStartLabel OrElse root.Name.StartsWith("Hide", StringComparison.Ordinal), muted, text)
        If root.Name = "ProfilePlaceholder" Then root.ForeColor = Color.Gray
        Dim button = TryCast(root, Button)
        If button IsNot Nothing Then
            button.UseVisualStyleBackColor = False
            button.FlatAppearance.BorderColor = line
            button.FlatAppearance.MouseOverBackColor = If(workspaceDark, Color.FromArgb(48, 62, 81), Color.FromArgb(235, 242, 251))
            button.FlatAppearance.MouseDownBackColor = If(workspaceDark, Color.FromArgb(56, 78, 108), Color.FromArgb(219, 232, 249))
            If button Is Btn_Upgrade OrElse button Is Button10 Then
                button.BackColor = Color.FromArgb(37, 99, 180)
                button.ForeColor = Color.White
                button.FlatAppearance.BorderColor = button.BackColor
                button.FlatAppearance.MouseOverBackColor = Color.FromArgb(49, 115, 200)
            ElseIf button Is ClearCommunicationLog Then
                button.ForeColor = If(workspaceDark, Color.Salmon, Color.Firebrick)
            ElseIf button Is Btn_Search OrElse button Is Button1 Then
                button.BackColor = surface
                button.ForeColor = text
            ElseIf button Is Button5 OrElse button Is Button6 Then
                button.BackColor = If(workspaceDark, Color.FromArgb(86, 41, 44), Color.FromArgb(255, 237, 235))
                button.ForeColor = If(workspaceDark, Color.FromArgb(255, 156, 151), Color.FromArgb(170, 62, 58))
                button.FlatAppearance.BorderColor = If(workspaceDark, Color.FromArgb(161, 82, 83), Color.FromArgb(207, 126, 120))
                ' Creating a bold font only when the current one isn't bold keeps repeated theme
                ' switches from rebuilding it each time.
                If Not button.Font.Bold Then button.Font = New Font(button.Font, FontStyle.Bold)
                button.TextAlign = ContentAlignment.MiddleCenter
            ElseIf button Is ReadDevbtn OrElse button Is Button8 OrElse button Is Button2 OrElse button Is Button7 OrElse button Is Button4 Then
                button.BackColor = Color.FromArgb(37, 99, 180)
                button.ForeColor = Color.White
                button.FlatAppearance.BorderColor = button.BackColor
                button.FlatAppearance.MouseOverBackColor = Color.FromArgb(49, 115, 200)
                button.FlatAppearance.MouseDownBackColor = Color.FromArgb(28, 78, 145)
                If Not button.Font.Bold Then button.Font = New Font(button.Font, FontStyle.Bold)
                button.TextAlign = ContentAlignment.MiddleCenter
            ElseIf button Is ManageDeviceProfiles Then
                button.BackColor = If(workspaceDark, Color.FromArgb(37, 55, 79), Color.FromArgb(235, 243, 255))
                button.ForeColor = If(workspaceDark, Color.FromArgb(155, 196, 255), Color.FromArgb(37, 99, 180))
            End If
        End If
        For Each child As Control In root.Controls
            PaintWorkspaceControls(child, surface, canvas, text, muted, input, line)
        Next
    End Sub

    ''' <summary>
    ''' Recurses into drop-down items so submenu entries get the theme colours too.
    ''' </summary>
    Private Shared Sub PaintStripItems(items As ToolStripItemCollection, surface As Color, text As Color)
        For Each item As ToolStripItem In items
            item.BackColor = surface
            item.ForeColor = text
            Dim parent = TryCast(item, ToolStripDropDownItem)
            If parent IsNot Nothing Then PaintStripItems(parent.DropDownItems, surface, text)
        Next
    End Sub

    Private Sub RefreshConnectionAppearance()
        ' Does nothing until ConfigureWorkspaceTheme has run. The border turns SeaGreen while a
        ' connection is open, otherwise it uses the theme's line colour.
        If Not themeReady Then Exit Sub
        Dim connected = HasOpenConnection()
        Btn_OpenPort.BackColor = If(workspaceDark, Color.FromArgb(30, 34, 40), Color.White)
        Btn_OpenPort.ForeColor = If(workspaceDark, Color.FromArgb(222, 228, 238), Color.FromArgb(40, 51, 68))
        Btn_OpenPort.FlatAppearance.BorderColor = If(connected, Color.SeaGreen, If(workspaceDark, Color.FromArgb(65, 75, 91), Color.FromArgb(211, 219, 229)))
    End Sub

    ''' <summary>
    ''' Draws a 28×28 icon in the given colour: kind 0 and 1 have their own shapes, and any other
    ''' value draws the third. The old image is disposed only after the new one is assigned.
    ''' </summary>
    Private Shared Sub SetActivityIcon(button As ToolStripButton, kind As Integer, color As Color)
        Dim previous = button.Image
        Dim bitmap As New Bitmap(28, 28)
        Using iconGraphics As Graphics = Graphics.FromImage(bitmap), pen As New Pen(color, 1.8F)
            iconGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            If kind = 0 Then
                iconGraphics.DrawRectangle(pen, 6, 8, 16, 12)
                iconGraphics.DrawLine(pen, 10, 3, 10, 8)
                iconGraphics.DrawLine(pen, 18, 3, 18, 8)
                iconGraphics.DrawLine(pen, 14, 20, 14, 25)
            ElseIf kind = 1 Then
                iconGraphics.DrawRectangle(pen, 4, 5, 20, 18)
                iconGraphics.DrawLine(pen, 4, 11, 24, 11)
                iconGraphics.DrawLine(pen, 10, 11, 10, 23)
                iconGraphics.DrawLine(pen, 4, 17, 24, 17)
            Else
                iconGraphics.DrawRectangle(pen, 3, 5, 22, 18)
                iconGraphics.DrawLines(pen, {New Point(7, 10), New Point(11, 14), New Point(7, 18)})
                iconGraphics.DrawLine(pen, 14, 18, 21, 18)
            End If
        End Using
        button.Image = bitmap
        If previous IsNot Nothing Then previous.Dispose()
    End Sub

    Private Function SelectedSerialPortName() As String
        ' Example: " com3 (USB)" gives "COM3". Text without a leading COM number is returned
        ' trimmed but otherwise unchanged.
        Dim connectedPort = Regex.Match(Cbo_Port.Text.Trim(), "^COM\d+", RegexOptions.IgnoreCase)
        Return If(connectedPort.Success, connectedPort.Value.ToUpperInvariant(), Cbo_Port.Text.Trim())
    End Function

    Private Function HasOpenConnection() As Boolean
        ' Short-circuits on a missing flow or transmitter, so false covers both "never created"
        ' and "closed".
        Return m_CommunicationFlow IsNot Nothing AndAlso m_CommunicationFlow.m_Transmitter IsNot Nothing AndAlso m_CommunicationFlow.m_Transmitter.GetTransmitterStatus()
    End Function

    Private Sub SynchronizeConnectionControls()
        Dim opened = HasOpenConnection()
        Btn_OpenPort.Text = If(opened, "断开串口", "打开串口")
        ' Port and baud are locked while open, so the settings cannot change under a live
        ' connection.
        Cbo_Port.Enabled = Not opened
        Cbo_Baud.Enabled = Not opened
        RefreshConnectionAppearance()
    End Sub

End Class
