' Loads the saved device profiles, shows the communication settings of either the device being
' upgraded or the device in the current grid row, and turns the checked grid rows plus the
' firmware file into per-type profiles and parsed files inside a Parameterlist before an upgrade
' starts. The profile document is shared state: it is read at startup, reloaded around the edit
' dialog, and only used when profilesLoaded is True. A 250 ms timer and grid selection events both
' call DisplaySelectedProfile, so the panel follows a running task without explicit notification.
' The remaining handlers size the layout panels, guarding each one with its own flag so nested
' size events do not recurse.
Imports System.Net.Sockets
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Starts as an empty document, so a failed load leaves nothing usable; profilesLoaded records
    ''' whether it came from the store.
    ''' </summary>
    Private deviceProfiles As New DeviceProfileDocument()
    ''' <summary>
    ''' Polls DisplaySelectedProfile four times a second so the panel tracks the active device while
    ''' a task changes it.
    ''' </summary>
    Private profileTimer As New System.Windows.Forms.Timer() With {.Interval = 250}
    ''' <summary>
    ''' Cache of the last measured width and font height; -1 can never match a measured width, which
    ''' is at least 1, so the first call always measures.
    ''' </summary>
    Private advancedContentWidth As Integer = -1
    Private advancedFontHeight As Integer = -1

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' A failed load is reported and swallowed, leaving profilesLoaded False so editing and
    ''' upgrading are refused later instead of overwriting the existing file.
    ''' </summary>
    Private Sub InitializeDeviceProfiles()
        Try
            deviceProfiles = DeviceProfileStore.Load(Nothing)
            profilesLoaded = True
        Catch ex As Exception
            MessageBox.Show("设备配置加载失败，原文件已保留：" & ex.Message & vbCrLf & DeviceProfileStore.FilePath, "设备配置")
        End Try

        If m_CommunicationFlow.m_Receiver Is Nothing Then
            Cmb_CommunicationProtocol.SelectedIndex = 0
        End If
        ' The length boxes only display values copied from a profile, so they are not
        ' user-editable.
        txt_cdataleng.ReadOnly = True
        txt_BlockLength.ReadOnly = True

        AddHandler DataGridView1.SelectionChanged, AddressOf DisplaySelectedProfile
        AddHandler profileTimer.Tick, AddressOf DisplaySelectedProfile
        AddHandler FormClosed, Sub() profileTimer.Dispose()
        profileTimer.Start()
        ' Fills the panel immediately rather than waiting for the first timer tick.
        DisplaySelectedProfile(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A task counts as active only when the flow exists, has a parameter list, that list is
    ''' enabled and the run thread flag is set; any missing piece means idle.
    ''' </summary>
    Private Function IsTaskActive() As Boolean
        Return m_CommunicationFlow IsNot Nothing AndAlso m_CommunicationFlow.m_Parameterlist IsNot Nothing AndAlso m_CommunicationFlow.m_Parameterlist.EnableFlag AndAlso m_CommunicationFlow.m_RunThreadFlag
    End Function

    Private Sub EditDeviceProfiles(sender As Object, e As EventArgs)
        If IsTaskActive() Then
            MessageBox.Show("请先停止当前通信任务，再修改设备配置。")
            Return
        End If

        ' Without a successful load the dialog would start from an empty document, so editing is
        ' refused.
        If Not profilesLoaded Then
            MessageBox.Show("配置文件未成功加载，请先修复该文件，避免覆盖已有配置。" & vbCrLf & DeviceProfileStore.FilePath)
            Return
        End If

        ' Reloads before opening the dialog so it edits what is currently stored, not a stale
        ' copy.
        Try
            deviceProfiles = DeviceProfileStore.Load(Nothing)
            DisplaySelectedProfile(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show("无法读取已保存配置：" & ex.Message, "设备配置")
            Return
        End Try

        Using configForm As New DeviceProfileForm(deviceProfiles, Nothing)
            If configForm.ShowDialog(Me) = DialogResult.OK Then
                ' After OK the document is read back from the store instead of reusing the object
                ' handed to the dialog.
                deviceProfiles = DeviceProfileStore.Load(Nothing)
                DisplaySelectedProfile(Nothing, EventArgs.Empty)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Chooses what to show in priority order: the active device's copied profile while a task
    ''' runs, a plain busy message if the task has no matching profile, otherwise the profile for
    ''' the device type in column 3 of the current row.
    ''' </summary>
    Private Sub DisplaySelectedProfile(sender As Object, e As EventArgs)
        If Not profilesLoaded Then
            profileInfo.Text = "配置加载失败，请检查配置文件"
            Return
        End If

        Dim parameters = If(m_CommunicationFlow Is Nothing, Nothing, m_CommunicationFlow.m_Parameterlist)
        If IsTaskActive() AndAlso parameters IsNot Nothing AndAlso parameters.ActiveDeviceType >= 0 Then
            Dim activeType = parameters.ActiveDeviceType
            Dim activeProfile As DeviceProfile = Nothing
            ' Uses the copy stored in the parameter list, so it reflects what the running task
            ' uses even if the saved document changed.
            If parameters.DeviceProfiles.TryGetValue(activeType, activeProfile) Then
                ShowProfileValues(activeType, activeProfile)
                ' Action 199 is the group upgrade (its button is labelled that way), so no single
                ' address is shown for it.
                profileInfo.Text = If(parameters.Action = 199UL, "群组升级中", $"正在升级：地址 {parameters.ActiveDeviceAddress}")
                Return
            End If
        End If

        If IsTaskActive() Then
            profileInfo.Text = "通信任务执行中"
            Return
        End If

        Dim selectedRow = DataGridView1.CurrentRow
        If selectedRow Is Nothing OrElse selectedRow.Cells(3).Value Is Nothing Then
            ShowProfileValues(Nothing, Nothing)
            profileInfo.Text = "请选择设备以查看配置"
            Return
        End If

        ' Column 3 holds the device type; a type with no profile still shows its number with empty
        ' values.
        Dim selectedType = Convert.ToInt32(selectedRow.Cells(3).Value)
        Dim selectedProfile = deviceProfiles.Profiles.FirstOrDefault(Function(c) c.DeviceType = selectedType)
        ShowProfileValues(selectedType, selectedProfile)
        Dim selectedCount = GetSelectedDeviceRows.Count
        profileInfo.Text = If(selectedProfile Is Nothing, "未配置，请点击管理", "当前行设备的通信配置")
        ' Several checked rows can have different types, so the note reminds that each device uses
        ' its own profile.
        If selectedCount > 1 Then
            profileInfo.Text &= vbCrLf & $"已选 {selectedCount} 台，逐台使用各自配置"
        End If
    End Sub

    ''' <summary>
    ''' Passing Nothing for both clears the display to dashes and empty boxes.
    ''' </summary>
    Private Sub ShowProfileValues(kind As Integer?, profile As DeviceProfile)
        profileTypeValue.Text = If(kind.HasValue, kind.ToString(), "—")
        profileProtocolValue.Text = If(profile Is Nothing, "—", profile.Protocol)
        txt_cdataleng.Text = If(profile Is Nothing, "", profile.DataLength.ToString())
        txt_BlockLength.Text = If(profile Is Nothing, "", profile.BlockLength.ToString())
        RefreshProfilePlaceholder()
    End Sub

    ''' <summary>
    ''' Returns True without work for any action other than 195 (single-device upgrade) and 199
    ''' (group upgrade). On failure it shows the message, clears EnableFlag, restores the button
    ''' caption and returns False; the Finally refresh runs on both paths.
    ''' </summary>
    Private Function PrepareDeviceFiles(parameters As Parameterlist) As Boolean
        If parameters.Action <> 195UL AndAlso parameters.Action <> 199UL Then
            Return True
        End If

        Try
            If Not profilesLoaded Then Throw New InvalidOperationException("设备配置未成功加载。")
            Dim selectedTypes As New List(Of Integer)()
            If parameters.Action = 195UL Then
                If parameters.addtypeli IsNot Nothing Then
                    ' For single-device upgrade the types come from the second item of each
                    ' addtypeli entry, not from the grid.
                    selectedTypes.AddRange(parameters.addtypeli.Select(Function(t) t.Item2))
                End If
            Else
                For Each device In GetSelectedDeviceRows()
                    selectedTypes.Add(Convert.ToInt32(device.Cells(3).Value))
                Next
                If selectedTypes.Count = 0 Then Throw New InvalidOperationException("请先搜索并勾选参与群组升级的设备。")
                ' A group command carries one device type, so checked rows of mixed types are
                ' rejected; for example types 5, 5, 7 give two distinct values and throw, while 5,
                ' 5 set DeviceType to 5.
                If selectedTypes.Distinct().Count() <> 1 Then
                    Throw New InvalidOperationException("群组命令包含设备类型，只能对同一设备类型执行；不同类型请使用逐台升级。")
                End If
                parameters.DeviceType = CUInt(selectedTypes(0))
            End If
            If selectedTypes.Count = 0 Then Throw New InvalidOperationException("未选择升级设备。")
            DeviceProfileStore.Validate(deviceProfiles)
            Dim selectedProfiles As New List(Of DeviceProfile)()
            ' Every distinct type must have a profile before any file is parsed, so a missing one
            ' fails early without partial entries.
            For Each Kind In selectedTypes.Distinct()
                Dim profile = deviceProfiles.Profiles.FirstOrDefault(Function(c) c.DeviceType = Kind)
                If profile Is Nothing Then
                    Throw New InvalidOperationException($"设备类型 {Kind} 未配置，请先打开设备配置。")
                End If
                selectedProfiles.Add(profile)
            Next

            ' The firmware file is parsed once per distinct type, each parse right after that
            ' type's lengths are written into the two boxes, so every entry in DeviceFiles is its
            ' own parse.
            For Each profile In selectedProfiles
                txt_cdataleng.Text = profile.DataLength.ToString()
                txt_BlockLength.Text = profile.BlockLength.ToString()
                Dim deviceFile As SendFileconig

                Dim extension As String = Path.GetExtension(Tb_HexFilePath.Text).ToLowerInvariant()
                If extension = ".hex" OrElse extension = ".ihex" Then
                    deviceFile = ParsHexFile(Tb_HexFilePath.Text)
                ElseIf extension = ".bin" OrElse extension = ".dat" Then
                    Dim binStartValue As Integer
                    ' The start address text is kept in step with BinStartAddress by the handler
                    ' set in ConfigureActionLayout.
                    If Not GetinputTextToint(ToolStripTextBox1.Text, binStartValue) Then
                        Throw New InvalidOperationException("BIN 起始地址无效。")
                    End If
                    deviceFile = ParsbinFile(binStartValue, Tb_HexFilePath.Text)
                Else
                    Throw New InvalidOperationException("不支持的固件文件类型。")
                End If

                If Not deviceFile.IsFileAnalysis Then Throw New InvalidOperationException(deviceFile.Analysis)
                ' Both collections are keyed by device type; an Add on a type already present
                ' throws and is reported through the Catch.
                parameters.DeviceFiles.Add(profile.DeviceType, deviceFile)
                ' A fresh copy is stored so later reloads of the document cannot alter the profile
                ' a running task uses.
                parameters.DeviceProfiles.Add(profile.DeviceType, New DeviceProfile With {
                    .DeviceType = profile.DeviceType,
                    .DataLength = profile.DataLength,
                    .BlockLength = profile.BlockLength,
                    .Protocol = profile.Protocol
                })
            Next
            If parameters.Action = 199UL Then
                ' Group upgrade has exactly one type, the first entry.
                parameters.ApplyDeviceFile(selectedTypes(0), -1)
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, "无法启动升级", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            parameters.EnableFlag = False
            parameters.btn.Text = If(parameters.Action = 195UL, "升级设备", "群组升级")
            Return False
        Finally
            DisplaySelectedProfile(Nothing, EventArgs.Empty)
        End Try
    End Function

    ''' <summary>
    ''' Pre-check before an upgrade: refuses while a task runs, when nothing is checked, or when any
    ''' checked row's type has no profile, then shows the first checked row's lengths.
    ''' </summary>
    Private Function SelectUpgradeProfile() As Boolean
        If IsTaskActive() Then
            MessageBox.Show("请先停止当前任务。")
            Return False
        End If

        Dim selectedDeviceRows = GetSelectedDeviceRows()
        If selectedDeviceRows.Count = 0 Then
            MessageBox.Show("请先搜索并勾选升级设备。")
            Return False
        End If

        For Each deviceRow In selectedDeviceRows
            Dim deviceType = Convert.ToInt32(deviceRow.Cells(3).Value)
            If deviceProfiles.Profiles.FirstOrDefault(Function(c) c.DeviceType = deviceType) Is Nothing Then
                MessageBox.Show($"设备类型 {deviceType} 未配置，请先打开设备配置。")
                Return False
            End If
        Next

        ' First cannot fail here because the loop above confirmed a profile exists for every
        ' checked row.
        Dim firstProfile = deviceProfiles.Profiles.First(Function(c) c.DeviceType = CInt(selectedDeviceRows(0).Cells(3).Value))
        txt_cdataleng.Text = firstProfile.DataLength.ToString()
        txt_BlockLength.Text = firstProfile.BlockLength.ToString()
        Return True
    End Function

    ''' <summary>
    ''' Wires the action area once: table selection, the profile dialog, firmware mode, the serial
    ''' input box, the log view and all resize triggers. Each UpdateX call right after its handler
    ''' applies the current state without waiting for an event.
    ''' </summary>
    Private Sub ConfigureActionLayout()
        ConfigureTableSelection()
        AddHandler ManageDeviceProfiles.Click, AddressOf EditDeviceProfiles
        BinStartAddress.Text = If(String.IsNullOrWhiteSpace(ToolStripTextBox1.Text), "0", ToolStripTextBox1.Text)
        ' Mirrors the visible start address into ToolStripTextBox1, which PrepareDeviceFiles
        ' reads.
        AddHandler BinStartAddress.TextChanged, Sub() ToolStripTextBox1.Text = BinStartAddress.Text
        AddHandler Tb_HexFilePath.TextChanged, AddressOf UpdateFirmwareMode
        UpdateFirmwareMode(Nothing, EventArgs.Empty)

        AddHandler ClearCommunicationLog.Click, Sub() RuningLog.Clear()
        AddHandler TextBox7.TextChanged, AddressOf UpdateSerialInputHint
        AddHandler TextBox7.GotFocus, AddressOf UpdateSerialInputHint
        AddHandler TextBox7.LostFocus, AddressOf UpdateSerialInputHint
        AddHandler SerialInputHint.Click, Sub() TextBox7.Focus()
        UpdateSerialInputHint(Nothing, EventArgs.Empty)
        ' Enter without Shift triggers Button10 and is suppressed so it is not typed; Shift+Enter
        ' is left to the text box.
        AddHandler TextBox7.KeyDown, Sub(sender As Object, e As KeyEventArgs)
            If Not e.Shift AndAlso e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                e.Handled = True
                Button10.PerformClick()
            End If
        End Sub
        ' Defaults to index 4 before the handler is attached, so the first view is applied by the
        ' explicit call below.
        If SerialDisplayMode.SelectedIndex < 0 Then SerialDisplayMode.SelectedIndex = 4
        AddHandler SerialDisplayMode.SelectedIndexChanged, AddressOf UpdateCommunicationView
        AddHandler SerialTextEncoding.SelectedIndexChanged, AddressOf UpdateCommunicationView
        UpdateCommunicationView(Nothing, EventArgs.Empty)
        AddHandler ActionLayout.SizeChanged, AddressOf ResizeActionPanel
        AddHandler splitContainer2.SizeChanged, AddressOf ResizeActionPanel
        AddHandler FirmwareLayout.SizeChanged, AddressOf ResizeActionPanel
        AddHandler AdvancedScrollPanel.ClientSizeChanged, AddressOf ResizeAdvancedOperationPanel
        AddHandler AdvancedSettingsLayout.SizeChanged, AddressOf ResizeAdvancedOperationPanel
        AddHandler OtherOperationsLayout.FontChanged, AddressOf ResizeAdvancedOperationPanel
        AddHandler Shown, AddressOf ResizeActionPanel
        AddHandler Shown, AddressOf ResizeCommunicationPanel
        AddHandler Shown, AddressOf ResizeConnectionRows
        For Each connectionControl As Control In New Control() {Cbo_Port, Text_BootBaud, Cbo_Baud, c_UpBaud, Label1, Label15, Label2, Label7}
            AddHandler connectionControl.FontChanged, AddressOf ResizeConnectionRows
        Next
        AddHandler CommunicationSelectors.SizeChanged, AddressOf ResizeCommunicationPanel
        AddHandler CommunicationPanes.SizeChanged, AddressOf ResizeCommunicationPanel
        ' Uses a lambda because SizeChanged handlers here take the shared signature and
        ' ResizeActionPanel ignores its arguments.
        AddHandler CurrentDeviceProfile.SizeChanged, Sub() ResizeActionPanel(Nothing, EventArgs.Empty)
    End Sub

    Private Sub UpdateFirmwareMode(sender As Object, e As EventArgs)
        Dim extension As String = Path.GetExtension(Tb_HexFilePath.Text).ToLowerInvariant()
        ' Only BIN and DAT files use a start address; HEX files carry their own addresses.
        BinStartAddress.Enabled = extension = ".bin" OrElse extension = ".dat"
        BinStartLabel.Enabled = True
    End Sub

    Private Sub UpdateSerialInputHint(sender As Object, e As EventArgs)
        ' The hint acts as a placeholder: visible only when the box is empty and unfocused.
        SerialInputHint.Visible = TextBox7.TextLength = 0 AndAlso Not TextBox7.Focused
    End Sub

    Private Sub UpdateCommunicationView(sender As Object, e As EventArgs)
        ' Maps list position to view number: index 0→0, 1→4, 2→1, 3→2, 4→3, so the default index 4
        ' gives view 3; view 4 also selects log level 0, every other view level 1.
        Dim viewMode As Integer = (New Integer() {0, 4, 1, 2, 3})(SerialDisplayMode.SelectedIndex)
        RuningLog.SetLevel(If(viewMode = 4, 0, 1))
        RuningLog.SetView(viewMode, SerialTextEncoding.Text)
    End Sub

    Private IsUpgradeAllSel As Boolean = False
    ''' <summary>
    ''' Sets each of the four connection rows to an absolute height equal to the taller of its input
    ''' control and its label, margins included; for example a 23 px combo with 6 px margins against
    ''' a 15 px label with 6 px margins gives 29.
    ''' </summary>
    Private Sub ResizeConnectionRows(sender As Object, e As EventArgs)
        If resizingConnectionRows Then Return
        resizingConnectionRows = True

        Try
            Dim rowControls As Control() = {
            If(refinedLayoutReady, ConnectionLayout.GetControlFromPosition(1, 0), Cbo_Port), Text_BootBaud, Cbo_Baud, c_UpBaud
        }
            Dim labels As Control() = {Label1, Label15, Label2, Label7}
            For row = 0 To rowControls.Length - 1
                Dim rowHeight = Math.Max(rowControls(row).Height + rowControls(row).Margin.Vertical, labels(row).PreferredSize.Height + labels(row).Margin.Vertical)
                With ConnectionLayout.RowStyles(row)
                    ' Writes only when the style differs, avoiding an extra layout pass when
                    ' nothing changed.
                    If .SizeType <> SizeType.Absolute OrElse .Height <> rowHeight Then
                        .SizeType = SizeType.Absolute
                        .Height = rowHeight
                    End If
                End With
            Next
        Finally
            resizingConnectionRows = False
        End Try
    End Sub

    ''' <summary>
    ''' Skipped when the communication panel is collapsed or the form handle does not exist yet,
    ''' since sizes are meaningless then.
    ''' </summary>
    Private Sub ResizeCommunicationPanel(sender As Object, e As EventArgs)
        If resizingCommunicationPanel OrElse splitContainer1.Panel2Collapsed OrElse Not IsHandleCreated Then
            Return
        End If

        resizingCommunicationPanel = True
        Try
            If CommunicationActions.Parent Is CommunicationSectionLayout Then
                Dim actionsWidth = Math.Max(100, CommunicationSectionLayout.ClientSize.Width - If(ClearCommunicationLog.Parent Is CommunicationSelectors, 0, ClearCommunicationLog.Width + ClearCommunicationLog.Margin.Horizontal))
                ' The refined layout uses a fixed action row; otherwise the row must fit the
                ' taller of the clear button and the selectors wrapped to the available width.
                Dim requiredActionsHeight = If(refinedLayoutReady, UiPixels(60), Math.Max(ClearCommunicationLog.Height + ClearCommunicationLog.Margin.Vertical, CommunicationSelectors.GetPreferredSize(New Size(actionsWidth, 0)).Height))
                CommunicationSectionLayout.RowStyles(1).SizeType = SizeType.Absolute
                CommunicationSectionLayout.RowStyles(1).Height = requiredActionsHeight
            End If

            Dim selectorHeight = If(CommunicationActions.Parent Is CommunicationLayout, CommunicationActions.PreferredSize.Height, 0)
            Dim requiredInputHeight = UiPixels(80) + TextBox7.Margin.Vertical
            Dim requiredPanelHeight = selectorHeight + requiredInputHeight + CommunicationLayout.Padding.Vertical
            Dim availablePanelHeight = CommunicationPanes.ClientSize.Height - CommunicationPanes.SplitterWidth
            ' The bottom pane gets the larger of Panel2MinSize and the required height, but only
            ' if the top pane keeps its minimum; for example 400 available, 150 required, minimums
            ' 25 and 100 set the distance to 250.
            If availablePanelHeight >= requiredPanelHeight + CommunicationPanes.Panel1MinSize Then
                CommunicationPanes.SplitterDistance = availablePanelHeight - Math.Max(CommunicationPanes.Panel2MinSize, requiredPanelHeight)
            End If
        Finally
            resizingCommunicationPanel = False
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes the minimum height of the other-operations group from the layout's preferred
    ''' height at the current width, returning early when width and font height are unchanged.
    ''' </summary>
    Private Sub ResizeAdvancedOperationPanel(sender As Object, e As EventArgs)
        If resizingAdvancedOperationPanel OrElse Not AdvancedSettingsLayout.Visible Then Return

        Dim contentWidth = Math.Max(1, OtherOperationsGroup.ClientSize.Width - OtherOperationsGroup.Padding.Horizontal)
        If contentWidth = advancedContentWidth AndAlso OtherOperationsLayout.Font.Height = advancedFontHeight Then Return

        resizingAdvancedOperationPanel = True
        Try
            advancedContentWidth = contentWidth
            advancedFontHeight = OtherOperationsLayout.Font.Height
            ' Clears the old minimum first so it cannot inflate the preferred height being
            ' measured.
            OtherOperationsLayout.MinimumSize = Size.Empty
            Dim requiredHeight = OtherOperationsLayout.GetPreferredSize(New Size(contentWidth, 0)).Height
            OtherOperationsLayout.MinimumSize = New Size(0, requiredHeight)
            ' DisplayRectangle.Top accounts for the group's caption area above the content.
            OtherOperationsGroup.MinimumSize = New Size(0, OtherOperationsGroup.DisplayRectangle.Top + requiredHeight + OtherOperationsGroup.Padding.Bottom)
            AdvancedSettingsLayout.PerformLayout()
        Finally
            resizingAdvancedOperationPanel = False
        End Try
    End Sub

    ''' <summary>
    ''' Sizes the device header for three arrangements: single row (title, actions and toggle side
    ''' by side), wrapped (two rows, actions under the title) or stacked (actions moved into
    ''' ActionLayout as their own row). It then fixes the firmware row and moves the splitter. It is
    ''' skipped below 160 px of container height.
    ''' </summary>
    Private Sub ResizeActionPanel(sender As Object, e As EventArgs)
        If resizingActionPanel OrElse splitContainer1.Panel1Collapsed OrElse splitContainer2.Height < 160 Then Return

        resizingActionPanel = True
        Try
            Dim contentWidth = Math.Max(1, ActionLayout.ClientSize.Width - ActionLayout.Padding.Horizontal - DeviceSectionHeader.Margin.Horizontal)
            Dim titleWidth = DeviceSectionTitle.PreferredSize.Width + DeviceSectionTitle.Margin.Horizontal
            Dim toggleWidth = HideDevicesButton.PreferredSize.Width + HideDevicesButton.Margin.Horizontal
            Dim actionsWrapped = DeviceSectionHeader.RowCount = 2
            Dim actionsStacked = UpgradeActions.Parent Is ActionLayout
            ' Only the single-row arrangement shares width with the title and toggle, so the
            ' actions wrap into less space there.
            Dim actionsWidth = Math.Max(1, If(actionsWrapped OrElse actionsStacked, contentWidth, contentWidth - titleWidth - toggleWidth))
            Dim actionsHeight = UpgradeActions.GetPreferredSize(New Size(actionsWidth, 0)).Height + UpgradeActions.Margin.Vertical
            Dim headerHeight = Math.Max(actionsHeight, Math.Max(DeviceSectionTitle.PreferredSize.Height + DeviceSectionTitle.Margin.Vertical, HideDevicesButton.PreferredSize.Height + HideDevicesButton.Margin.Vertical))
            Dim titleHeight = DeviceSectionTitle.PreferredSize.Height + DeviceSectionTitle.Margin.Vertical
            If actionsWrapped Then headerHeight = titleHeight + actionsHeight
            ' When stacked the header holds just the title; the actions height is added separately
            ' below.
            If actionsStacked Then headerHeight = titleHeight
            DeviceSectionHeader.RowStyles(0).SizeType = SizeType.Absolute
            DeviceSectionHeader.RowStyles(0).Height = If(actionsWrapped, titleHeight, headerHeight)
            If actionsWrapped Then
                DeviceSectionHeader.RowStyles(1).SizeType = SizeType.Absolute
                DeviceSectionHeader.RowStyles(1).Height = actionsHeight
            End If
            DeviceSectionHeader.Height = headerHeight

            If actionsStacked Then
                ActionLayout.RowStyles(ActionLayout.GetRow(UpgradeActions)).SizeType = SizeType.Absolute
                ActionLayout.RowStyles(ActionLayout.GetRow(UpgradeActions)).Height = actionsHeight
            End If

            ActionLayout.RowStyles(ActionLayout.GetRow(DeviceSectionHeader)).SizeType = SizeType.AutoSize
            ActionLayout.RowStyles(ActionLayout.GetRow(FirmwareGroup)).SizeType = SizeType.AutoSize
            Dim firmwareContentWidth = Math.Max(1, FirmwareGroup.ClientSize.Width - FirmwareGroup.Padding.Horizontal)
            Dim firmwareHeight = FirmwareLayout.GetPreferredSize(New Size(firmwareContentWidth, 0)).Height
            ' The group minimum is the caption offset plus the firmware layout's preferred height
            ' at the current width plus the bottom padding.
            FirmwareGroup.MinimumSize = New Size(0, FirmwareGroup.DisplayRectangle.Top + firmwareHeight + FirmwareGroup.Padding.Bottom)
            With ActionLayout.RowStyles(ActionLayout.GetRow(FirmwareGroup))
                .SizeType = SizeType.Absolute
                .Height = FirmwareGroup.MinimumSize.Height + FirmwareGroup.Margin.Vertical
            End With
            ActionLayout.PerformLayout()
            ' Sums firmware row, header, margins, padding, the stacked actions row if any, and 6;
            ' for example 120+30+6+8+0+6 = 170.
            Dim preferredActionHeight = CInt(ActionLayout.RowStyles(ActionLayout.GetRow(FirmwareGroup)).Height) + headerHeight + DeviceSectionHeader.Margin.Vertical + ActionLayout.Padding.Vertical + If(actionsStacked, actionsHeight, 0) + 6
            ' At least 100 px always stays below the splitter; with a 250 px container the 170
            ' above becomes 150.
            splitContainer2.SplitterDistance = Math.Min(preferredActionHeight, splitContainer2.Height - 100)
        Finally
            resizingActionPanel = False
        End Try
    End Sub
    ''' <summary>
    ''' The select-all box uses Click, which fires on user action and not when Checked is set in
    ''' code. Column 1 is the check column, so only its edits and row additions or removals refresh
    ''' selection, and any header geometry change repositions the box.
    ''' </summary>
    Private Sub ConfigureTableSelection()
        AddHandler Chk_UpgradeAllSel.Click, Sub() SetAllDevicesSelected(Chk_UpgradeAllSel.Checked)
        AddHandler DataGridView1.SizeChanged, Sub() PositionDeviceSelector()
        AddHandler DataGridView1.Scroll, Sub() PositionDeviceSelector()
        AddHandler DataGridView1.ColumnWidthChanged, Sub() PositionDeviceSelector()
        AddHandler DataGridView1.ColumnDisplayIndexChanged, Sub() PositionDeviceSelector()
        AddHandler DataGridView1.ColumnHeadersHeightChanged, Sub() PositionDeviceSelector()
        AddHandler DataGridView1.CellValueChanged, Sub(sender, e)
                                                       If e.ColumnIndex = 1 Then
                                                           RefreshDeviceSelection()
                                                       End If
                                                   End Sub
        AddHandler DataGridView1.RowsAdded, Sub() RefreshDeviceSelection()
        AddHandler DataGridView1.RowsRemoved, Sub() RefreshDeviceSelection()
        RefreshDeviceSelection()
        PositionDeviceSelector()
    End Sub

    ''' <summary>
    ''' Places the select-all box centred over the header cell of column 1 (row -1 is the header
    ''' row), sized to the check glyph plus 4 px; it is hidden when the header is narrower than the
    ''' box or not visible.
    ''' </summary>
    Private Sub PositionDeviceSelector()
        Dim headerRect = DataGridView1.GetCellDisplayRectangle(1, -1, True)
        Using glyphGraphics = DataGridView1.CreateGraphics()
            Dim glyphSize = CheckBoxRenderer.GetGlyphSize(glyphGraphics, System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal)
            Chk_UpgradeAllSel.Size = New Size(glyphSize.Width + 4, glyphSize.Height + 4)
        End Using
        Chk_UpgradeAllSel.Visible = headerRect.Width >= Chk_UpgradeAllSel.Width AndAlso headerRect.Height > 0
        ' Integer division centres it; for a header starting at 40 and 30 wide with a 17 px box,
        ' Left is 40 + 13 \ 2 = 46.
        Chk_UpgradeAllSel.Location = New Point(headerRect.Left + (headerRect.Width - Chk_UpgradeAllSel.Width) \ 2, headerRect.Top + (headerRect.Height - Chk_UpgradeAllSel.Height) \ 2)
        Chk_UpgradeAllSel.BringToFront()
    End Sub

    Private Sub SetAllDevicesSelected(selected As Boolean)
        selectionBatch = True
        Try
            For Each device As DataGridViewRow In DataGridView1.Rows
                device.Cells(1).Value = selected
            Next
        Finally
            selectionBatch = False
            RefreshDeviceSelection()
        End Try
    End Sub


    ''' <summary>
    ''' A row counts as selected when it is not the new-row placeholder and its column 1 value
    ''' converts to True; an empty cell converts to False.
    ''' </summary>
    Private Function GetSelectedDeviceRows() As List(Of DataGridViewRow)
        Return DataGridView1.Rows.Cast(Of DataGridViewRow)().Where(Function(row) Not row.IsNewRow AndAlso Convert.ToBoolean(row.Cells(1).Value)).ToList()
    End Function

End Class
