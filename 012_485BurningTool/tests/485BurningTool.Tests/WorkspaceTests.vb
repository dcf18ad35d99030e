' The main window's own commands without a bus: the device profile editor, the view commands and
' the log tools, driven through the buttons and menus a user clicks.
Imports _485_BurningTool

Module WorkspaceTests

    ''' <summary>A control or menu item by its field name in the form, for those the designer leaves unnamed.</summary>
    Private Function Member(Of T)(form As Form1, name As String) As T
        Return DirectCast(form.GetType().GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), T)
    End Function

    ''' <summary>Shows a main window for the test and closes it afterwards, also when the test fails.</summary>
    Private Sub OnForm(test As Action(Of Form1))
        Using form As New Form1()
            Try
                form.Show()
                Application.DoEvents()
                test(form)
            Finally
                form.Close()
            End Try
        End Using
    End Sub

    ''' <summary>Clicks the profile button; once the editor is open, edits its profiles and presses the named button.</summary>
    Private Sub EditProfiles(form As Form1, edit As Action(Of BindingSource), pressed As String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog = Application.OpenForms.OfType(Of DeviceProfileForm)().FirstOrDefault()
                                   If dialog Is Nothing Then Return
                                   timer.Stop()
                                   edit(DirectCast(dialog.Controls.OfType(Of DataGridView)().Single().DataSource, BindingSource))
                                   dialog.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single(Function(b) b.Text = pressed).PerformClick()
                               End Sub
        timer.Start()
        Find(Of Button)(form, "ManageDeviceProfiles").PerformClick()
        timer.Dispose()
    End Sub

    ''' <summary>
    ''' Adds, changes and removes profiles in the editor: OK keeps them in the store beside the
    ''' program and the selected device row shows them; Cancel keeps nothing.
    ''' </summary>
    Sub ProfileEditorKeepsChanges()
        IO.File.Delete(DeviceProfileStore.FilePath)
        OnForm(Sub(form)
                   Dim grid = Find(Of DataGridView)(form, "DataGridView1")
                   grid.Rows(grid.Rows.Add()).Cells(3).Value = 26
                   grid.CurrentCell = grid.Rows(0).Cells(2)

                   EditProfiles(form, Sub(profiles)
                                          DirectCast(profiles(0), DeviceProfile).DataLength = 512
                                          Dim added = DirectCast(profiles.AddNew(), DeviceProfile)
                                          added.DeviceType = 27 : added.DataLength = 256 : added.BlockLength = 1024
                                          profiles.EndEdit()
                                      End Sub, "确定")
                   Dim stored = DeviceProfileStore.Load(Nothing)
                   Check(stored.Profiles.Count = 2 AndAlso stored.Profiles(0).DataLength = 512 AndAlso stored.Profiles(1).DeviceType = 27, "the editor's changes are not stored")
                   WaitFor(Function() False, 500)
                   Check(Find(Of TextBox)(form, "txt_cdataleng").Text = "512", "the selected device does not show its changed profile")

                   EditProfiles(form, Sub(profiles) profiles.RemoveAt(1), "确定")
                   Check(DeviceProfileStore.Load(Nothing).Profiles.Count = 1, "a removed profile is still stored")

                   EditProfiles(form, Sub(profiles) DirectCast(profiles(0), DeviceProfile).DataLength = 128, "取消")
                   WaitFor(Function() False, 500)
                   Check(DeviceProfileStore.Load(Nothing).Profiles(0).DataLength = 512, "a cancelled edit is stored")
                   Check(Find(Of TextBox)(form, "txt_cdataleng").Text = "512", "a cancelled edit is shown")
               End Sub)
        ' The next run starts again from the default profile.
        IO.File.Delete(DeviceProfileStore.FilePath)
    End Sub

    ''' <summary>The view commands show and hide the settings, devices and communication areas.</summary>
    Sub ViewCommandsShowTheirAreas()
        OnForm(Sub(form)
                   Dim sidebar = Find(Of SplitContainer)(form, "SplitContainer6")
                   Dim columns = Find(Of SplitContainer)(form, "splitContainer1")
                   Dim areas = Function() (Not sidebar.Panel1Collapsed, Not columns.Panel1Collapsed, Not columns.Panel2Collapsed)
                   Member(Of ToolStripItem)(form, "CommunicationViewButton").PerformClick()
                   Check(areas().Equals((False, False, True)), $"communication only shows {areas()}")
                   Member(Of ToolStripItem)(form, "UpgradeViewButton").PerformClick()
                   Check(areas().Equals((False, True, False)), $"device operations shows {areas()}")
                   Member(Of ToolStripItem)(form, "FullViewButton").PerformClick()
                   Check(areas().Equals((True, True, True)), $"full view shows {areas()}")
                   Member(Of ToolStripItem)(form, "DevicesActivityButton").PerformClick()
                   Check(areas().Equals((True, False, True)), $"hiding devices shows {areas()}")
                   ' Hiding the last lower area brings the other back, so one of them always shows.
                   Member(Of Button)(form, "HideCommunicationButton").PerformClick()
                   Check(areas().Equals((True, True, False)), $"hiding communication shows {areas()}")
                   Member(Of Button)(form, "HideSettingsButton").PerformClick()
                   Check(areas().Equals((False, True, False)), $"hiding settings shows {areas()}")
                   Member(Of ToolStripItem)(form, "SettingsActivityButton").PerformClick()
                   Check(areas().Equals((True, True, False)), $"opening settings shows {areas()}")

                   Member(Of ToolStripItem)(form, "DarkThemeMenu").PerformClick()
                   Check(Find(Of RichTextBox)(form, "RText_OutputText").BackColor.GetBrightness() < 0.3, "the dark theme leaves the log light")
                   Member(Of ToolStripItem)(form, "LightThemeMenu").PerformClick()
                   Check(Find(Of RichTextBox)(form, "RText_OutputText").BackColor.GetBrightness() > 0.7, "the light theme leaves the log dark")

                   Find(Of TextBox)(form, "Tb_HexFilePath").Text = "/tmp/firmware.hex"
                   Find(Of Button)(form, "ClearFirmware").PerformClick()
                   Check(Find(Of TextBox)(form, "Tb_HexFilePath").Text = "", "the firmware is not cleared")
               End Sub)
    End Sub

    ''' <summary>The filter narrows the log to matching lines; while paused the log no longer jumps to new text.</summary>
    Sub LogFilterAndPause()
        OnForm(Sub(form)
                   Dim log = Find(Of RichTextBox)(form, "RText_OutputText")
                   For Each line In {"alpha one", "beta two", "alpha three"}
                       RuningLog.OutputLogsToTheControl(log, New RuningLogConfig(line, Drawing.Color.Black), 1)
                   Next
                   WaitFor(Function() False, 300)
                   Find(Of TextBox)(form, "LogFilter").Text = "alpha"
                   WaitFor(Function() False, 300)
                   Check(log.Text.Contains("alpha three") AndAlso Not log.Text.Contains("beta"), "the filter keeps other lines")
                   Find(Of TextBox)(form, "LogFilter").Text = ""
                   WaitFor(Function() False, 300)
                   Check(log.Text.Contains("beta two"), "clearing the filter does not bring the lines back")

                   Find(Of Button)(form, "PauseLogScroll").PerformClick()
                   log.Select(0, 0)
                   RuningLog.OutputLogsToTheControl(log, New RuningLogConfig("gamma", Drawing.Color.Black), 1)
                   WaitFor(Function() False, 300)
                   Check(log.Text.Contains("gamma") AndAlso log.SelectionStart = 0, "a paused log jumps to new text")
                   Find(Of Button)(form, "PauseLogScroll").PerformClick()
                   RuningLog.OutputLogsToTheControl(log, New RuningLogConfig("delta", Drawing.Color.Black), 1)
                   WaitFor(Function() False, 300)
                   Check(log.SelectionStart = log.TextLength, "a resumed log does not follow new text")
               End Sub)
    End Sub

    ''' <summary>Fields and the theme chosen in one run are back in the next: saved on exit, restored on start.</summary>
    Sub SettingsKeptBetweenRuns()
        OnForm(Sub(form)
                   Find(Of TextBox)(form, "Sendtimeout").Text = "700"
                   Member(Of ToolStripItem)(form, "DarkThemeMenu").PerformClick()
                   Member(Of ToolStripItem)(form, "ExitMenu").PerformClick()
                   Check(Not form.Visible, "exit leaves the window open")
               End Sub)
        OnForm(Sub(form)
                   Dim restored = (Find(Of TextBox)(form, "Sendtimeout").Text, Find(Of RichTextBox)(form, "RText_OutputText").BackColor.GetBrightness() < 0.3)
                   ' Back to the designer's values for the tests that follow.
                   Find(Of TextBox)(form, "Sendtimeout").Text = "500"
                   Member(Of ToolStripItem)(form, "LightThemeMenu").PerformClick()
                   Check(restored.Equals(("700", True)), $"the next run starts with {restored}")
               End Sub)
    End Sub
End Module
