' Routes the main window's menu, activity-bar and section-header commands to shared helpers in the
' partial class, chiefly ApplyWorkspaceVisibility and ApplyWorkspaceTheme. Each visibility command
' builds three show flags for settings, devices and communication, in that order. The flags come
' from the current collapsed state of SplitContainer6.Panel1 and the two panels of
' splitContainer1, so one area changes and the others keep their state. The exception is that
' devices and communication are never both hidden by these commands. Other commands blank the
' loaded firmware file's fields, save the log to a text file, show help and re-run the layout
' helpers.
Imports System.IO
Imports System.Text

Partial Public Class Form1
    Inherits Form

    Private Sub Form1_FormClosed()
        profileTimer.Stop()
        profileTimer.Dispose()
    End Sub

    ''' <summary>
    ''' The copy is one-way: text typed into ToolStripTextBox1 is not copied back into
    ''' BinStartAddress.
    ''' </summary>
    Private Sub BinStartAddress_TextChanged()
        ToolStripTextBox1.Text = BinStartAddress.Text
    End Sub

    Private Sub FocusTextBox7()
        TextBox7.Focus()
    End Sub

    Private Sub ResizeProfileInfo()
        ' The label may be at most 28 pixels narrower than the panel, but never under 100
        ' pixels wide. A height of 0 leaves the height unlimited. For example, a panel width
        ' of 300 gives 272, and a width of 110 gives 82, which is raised to 100.
        profileInfo.MaximumSize = New Size(Math.Max(100, CurrentDeviceProfile.ClientSize.Width - 28), 0)
    End Sub

    Private Sub ToggleAllDevicesSelected()
        ' Unchecked or Indeterminate passes True and selects every device; only a fully
        ' Checked box passes False and clears them all.
        SetAllDevicesSelected(Not (Chk_UpgradeAllSel.CheckState = CheckState.Checked))
    End Sub

    ''' <summary>
    ''' The numbered reposition and selection handlers are separate entry points that funnel
    ''' into the same two helpers, so changing a helper affects all of them.
    ''' </summary>
    Private Sub RepositionDeviceSelector1()
        PositionDeviceSelector()
    End Sub

    Private Sub RepositionDeviceSelector2()
        PositionDeviceSelector()
    End Sub

    Private Sub RepositionDeviceSelector3()
        PositionDeviceSelector()
    End Sub

    Private Sub RepositionDeviceSelector4()
        PositionDeviceSelector()
    End Sub

    Private Sub RepositionDeviceSelector5()
        PositionDeviceSelector()
    End Sub

    Private Sub UpdateDeviceSelection1()
        RefreshDeviceSelection()
    End Sub

    Private Sub UpdateDeviceSelection2()
        RefreshDeviceSelection()
    End Sub

    ''' <summary>
    ''' The arguments are (settings, devices, communication). Both focus views hide settings and
    ''' keep exactly one of the other two areas.
    ''' </summary>
    Private Sub ShowFullWorkspace()
        ApplyWorkspaceVisibility(True, True, True)
    End Sub

    Private Sub ShowCommunicationFocus()
        ApplyWorkspaceVisibility(False, False, True)
    End Sub

    Private Sub ShowUpgradeFocus()
        ApplyWorkspaceVisibility(False, True, False)
    End Sub

    Private Sub ToggleAdvancedSettings()
        ' The sidebar is laid out before the advanced operation panel is resized, so the
        ' resize works against the new sidebar layout.
        AdvancedScrollPanel.Visible = Not AdvancedScrollPanel.Visible
        AdvancedSettingsToggle.Text = If(AdvancedScrollPanel.Visible, "高级参数  ▾", "高级参数  ▸")
        SidebarLayout.PerformLayout()
        ResizeAdvancedOperationPanel(Nothing, EventArgs.Empty)
    End Sub

    Private Sub HideSettingsArea()
        ' Only settings is hidden; the device and communication flags are read back from their
        ' panels, so those areas keep their current state.
        ApplyWorkspaceVisibility(False, Not splitContainer1.Panel1Collapsed, Not splitContainer1.Panel2Collapsed)
    End Sub

    Private Sub HideDevicesArea()
        ' Communication is forced to show rather than read back, so hiding devices never
        ' leaves both lower areas hidden. HideCommunicationArea mirrors this by forcing
        ' devices to show.
        ApplyWorkspaceVisibility(Not SplitContainer6.Panel1Collapsed, False, True)
    End Sub

    Private Sub HideCommunicationArea()
        ApplyWorkspaceVisibility(Not SplitContainer6.Panel1Collapsed, True, False)
    End Sub

    Private Sub ToggleSettingsArea()
        ' Passing the collapsed state itself as the show flag flips settings: a collapsed
        ' panel (True) becomes shown, and a shown one becomes hidden.
        ApplyWorkspaceVisibility(SplitContainer6.Panel1Collapsed, Not splitContainer1.Panel1Collapsed, Not splitContainer1.Panel2Collapsed)
    End Sub

    Private Sub ToggleDevicesArea()
        ' Devices flips, and communication shows whenever either area is currently shown. For
        ' example, with devices shown and communication hidden, the result is devices hidden
        ' and communication True OrElse False, which is shown.
        ApplyWorkspaceVisibility(Not SplitContainer6.Panel1Collapsed, splitContainer1.Panel1Collapsed, Not splitContainer1.Panel1Collapsed OrElse Not splitContainer1.Panel2Collapsed)
    End Sub

    Private Sub ToggleCommunicationArea()
        ' This is the mirror of ToggleDevicesArea. With communication shown and devices
        ' hidden, communication becomes hidden and devices becomes True OrElse False, which is
        ' shown.
        ApplyWorkspaceVisibility(Not SplitContainer6.Panel1Collapsed, Not splitContainer1.Panel2Collapsed OrElse Not splitContainer1.Panel1Collapsed, splitContainer1.Panel2Collapsed)
    End Sub

    Private Sub OpenDeviceProfileEditor()
        EditDeviceProfiles(Nothing, EventArgs.Empty)
    End Sub

    Private Sub CloseMainWindow()
        Close()
    End Sub

    Private Sub ShowWorkspaceHelp()
        MessageBox.Show(Me, "使用视图菜单选择完整界面、专注通信或专注升级。" & vbCrLf & vbCrLf & "点击区域标题右侧的收起隐藏区域；点击左侧图标或视图菜单可恢复。" & vbCrLf & "收起区域不会关闭串口、停止任务或清空日志。" & vbCrLf & vbCrLf & "视图 → 主题可切换浅色和深色。", "界面使用说明", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    End Sub

    Private Sub ResetWorkspaceView()
        ' This passes the same flags as ShowFullWorkspace.
        ApplyWorkspaceVisibility(True, True, True)
    End Sub

    Private Sub UseLightTheme()
        ApplyWorkspaceTheme(False)
    End Sub

    Private Sub UseDarkTheme()
        ApplyWorkspaceTheme(True)
    End Sub

    Private Sub RefreshPortsWhenIdle()
        ' The port list is re-enumerated only while no connection is open. The dropdown
        ' handler is called directly with no sender.
        If Not HasOpenConnection() Then
            Cbo_Port_DropDown(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub UpdateDeviceSelection3()
        RefreshDeviceSelection()
    End Sub

    Private Sub UpdateUpgradeAvailability()
        PaintUpgradeAvailability()
    End Sub

    Private Sub RelayoutActionPanel()
        ResizeActionPanel(Nothing, EventArgs.Empty)
    End Sub

    Private Sub ClearHexFile()
        Tb_HexFilePath.Clear()
        ' These six labels show details of the selected file, and they are blanked together
        ' with the path.
        Dim metadataLabels As Label() = {Label22, Label23, lab_HexDataLenght, lab_HexDataCks, lab_HexLastModifyDate, Label27}
        For Each metadataLabel In metadataLabels
            metadataLabel.Text = ""
        Next
    End Sub

    Private Sub ExportOutputLog()
        ' The default name uses the local time to the second, for example
        ' serial-yyyyMMdd-140509.txt at 14:05:09. The Using block disposes the dialog, and
        ' Cancel writes nothing.
        Using dialog As New SaveFileDialog() With {.Filter = "文本日志 (*.txt)|*.txt", .FileName = "serial-" & Now.ToString("yyyyMMdd-HHmmss") & ".txt"}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' UTF8Encoding(True) writes a byte-order mark, and the whole log text is
                    ' written in one call, replacing any existing file.
                    File.WriteAllText(dialog.FileName, RText_OutputText.Text, New UTF8Encoding(True))
                Catch ex As IOException
                    MessageBox.Show(Me, ex.Message, "导出失败")
                Catch ex As UnauthorizedAccessException
                    MessageBox.Show(Me, ex.Message, "导出失败")
                End Try
            End If
        End Using
    End Sub

    Private Sub UpdateDeviceSelection4()
        RefreshDeviceSelection()
    End Sub

    Private Sub UpdateGroupUpgradeAvailability()
        PaintGroupUpgradeAvailability()
    End Sub

    Private Sub UpdateProfilePlaceholder()
        RefreshProfilePlaceholder()
    End Sub

    Private Sub RelayoutWorkspace()
        ' This re-runs the connection rows, action panel and communication panel layouts in
        ' that order, then refreshes the profile placeholder last.
        ResizeConnectionRows(Nothing, EventArgs.Empty)
        ResizeActionPanel(Nothing, EventArgs.Empty)
        ResizeCommunicationPanel(Nothing, EventArgs.Empty)
        RefreshProfilePlaceholder()
    End Sub

    ''' <summary>
    ''' The sidebar starts visible for employeeMode 0, beside the device and communication areas.
    ''' </summary>
    Private employeeMode As Integer
    Private initialWindowsExpanded As Boolean = True
    Private initialCommunicationExpanded As Boolean = True

    ''' <summary>
    ''' The split container whose first panel holds the settings sidebar.
    ''' </summary>
    Private ReadOnly Property SettingsPane As SplitContainer
        Get
            Return SplitContainer6
        End Get
    End Property

    ''' <summary>
    ''' Shows the settings sidebar, keeping the other two areas as they are, and brings the section
    ''' into view.
    ''' </summary>
    Private Sub OpenSettingsSection(section As Control)
        ApplyWorkspaceVisibility(True, Not splitContainer1.Panel1Collapsed, Not splitContainer1.Panel2Collapsed)
        If section IsNot Nothing Then section.Focus()
    End Sub

    ''' <summary>
    ''' Paints an owner-drawn combo item: the selection background, then the item text centred
    ''' vertically.
    ''' </summary>
    Private Sub ComboBox_DrawItem(sender As Object, e As DrawItemEventArgs)
        e.DrawBackground()
        Dim comboBox = DirectCast(sender, ComboBox)
        If e.Index >= 0 Then
            TextRenderer.DrawText(e.Graphics, comboBox.GetItemText(comboBox.Items(e.Index)), e.Font, e.Bounds, e.ForeColor, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter)
        End If
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' The form's dots per inch. Mono's Windows Forms has no Control.DeviceDpi, so this reads the
    ''' same value from the form's graphics.
    ''' </summary>
    Private Shadows ReadOnly Property DeviceDpi As Integer
        Get
            Using graphics = CreateGraphics()
                Return CInt(graphics.DpiX)
            End Using
        End Get
    End Property

End Class
