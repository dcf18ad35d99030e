/*
 * Drives the tool's main form through a scripted series of view presets, panel toggles, theme
 * switches and window resizes, and stops at the first broken expectation. Main points assembly
 * resolution at the build folder and then calls Run. Run shows the form off-screen and finds
 * controls and menu items by name. It seeds a device row, parameter texts and log lines, and
 * captures the reflected communication state so these can be compared after the changes. Check
 * throws on failure and prints PASS otherwise. Shot makes sure a fixed set of visible controls
 * still fit inside their parents before it saves a PNG.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using System.Windows.Forms;
using _485_BurningTool;

/// <summary>Executable workspace view regression checks.</summary>
internal class WorkspaceViewChecks
{
    /// <summary>
    /// Reaches both private and public instance members of Form1 and of its communication object,
    /// which the checks read and replace through reflection.
    /// </summary>
    private static BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

    /// <summary>
    /// Loads dependencies from the build folder relative to the working directory. The main
    /// assembly is an .exe and every other one is a .dll. For a request such as "Foo, Version=..."
    /// only the simple name is kept, giving build/Foo.dll. Returning null when the file is absent
    /// leaves the runtime's normal load failure in place.
    /// </summary>
    private static System.Reflection.Assembly Resolve(string name)
    {
        string assemblyName = new AssemblyName(name).Name;
        string path = System.IO.Path.GetFullPath("build/" + assemblyName
            + (assemblyName == "485_BurningTool" ? ".exe" : ".dll"));
        return System.IO.File.Exists(path) ? System.Reflection.Assembly.LoadFrom(path) : null;
    }

    /// <summary>
    /// Windows Forms controls such as RichTextBox need a single-threaded apartment.
    /// </summary>
    [STAThread]
    private static void Main()
    {
        // Registered before Run, so the first use of the tool's types is resolved from build/.
        AppDomain.CurrentDomain.AssemblyResolve += delegate(object o, ResolveEventArgs e)
        { return Resolve(e.Name); };
        try
        {
            // Makes exceptions raised in event handlers during DoEvents propagate to the catch
            // below instead of opening a dialog, so a failing click fails the run.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException);
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Run();
        }
        catch (Exception ex)
        {
            // A failed Check arrives here with its label as the message, and the nonzero exit code
            // marks the whole run as failed.
            Console.WriteLine(ex.GetType().FullName + ": " + ex.Message);
            Console.WriteLine(ex.StackTrace);
            Environment.ExitCode = 1;
        }
    }

    /// <summary>
    /// Fails fast: no later check runs after the first false value.
    /// </summary>
    private static void Check(bool value, string label)
    {
        if (!value) throw new Exception(label);
        Console.WriteLine("PASS " + label);
    }

    /// <summary>
    /// Single throws if a guard name is missing or duplicated. Only visible guards must lie inside
    /// their parent's client area; hidden ones are skipped.
    /// </summary>
    private static void Shot(Form f, string name)
    {
        string[] guards = { "groupBox1", "CommunicationSectionLayout", "CommunicationPanes",
            "CommunicationLayout", "CommunicationActions", "CommunicationInput",
            "ClearCommunicationLog", "Button10" };
        for (int i = 0; i < guards.Length; i++)
        {
            string name2 = guards[i];
            Control c = f.Controls.Find(name2, true).Single();
            if (c.Visible)
                Check(c.Right <= c.Parent.ClientSize.Width
                    && c.Bottom <= c.Parent.ClientSize.Height, "visible control fits: " + name2);
        }
        // Captures the whole window at its current size, including the frame. Reusing a name
        // overwrites the earlier file, as the second "full" shot does.
        using (Bitmap bmp = new Bitmap(f.Width, f.Height))
        {
            f.DrawToBitmap(bmp, new Rectangle(0, 0, bmp.Width, bmp.Height));
            bmp.Save("obj/workspace-" + name + ".png");
        }
    }

    private static void Run()
    {
        using (Form1 f = new Form1())
        {
            // Searches the entire control tree. Single throws on a missing or duplicated name, so
            // a renamed control fails immediately.
            Func<string, Control> ctrl = n => f.Controls.Find(n, true).Single();
            // Declared null first so the lambda can call itself. The search is depth-first through
            // drop-down submenus and returns the first match, or null if nothing matches.
            Func<ToolStripItemCollection, string, ToolStripItem> lookup = null;
            lookup = (items, n) =>
            {
                foreach (ToolStripItem item in items)
                {
                    if (item.Name == n) return item;
                    ToolStripDropDownItem drop = item as ToolStripDropDownItem;
                    if (drop != null)
                    {
                        ToolStripItem child = lookup(drop.DropDownItems, n);
                        if (child != null) return child;
                    }
                }
                return null;
            };
            Func<string, ToolStripItem> item = n => lookup(
                ((MenuStrip)ctrl("WorkspaceMenu")).Items, n);
            // Each click pumps pending messages and forces layout, so the checks that follow see
            // settled splitter and bounds values.
            Action<string> click = n =>
            {
                item(n).PerformClick();
                Application.DoEvents();
                f.PerformLayout();
            };

            // The form is shown far off-screen and kept out of the taskbar, so it gets real
            // handles and layout without appearing on the desktop.
            f.ShowInTaskbar = false;
            f.StartPosition = FormStartPosition.Manual;
            f.Location = new Point(-30000, -30000);
            f.Show();
            Application.DoEvents();

            // The preset checks treat SplitContainer6 Panel1 as the settings sidebar,
            // splitContainer1 Panel1 as the device area and its Panel2 as the terminal.
            SplitContainer view = (SplitContainer)ctrl("SplitContainer6");
            SplitContainer lower = (SplitContainer)ctrl("splitContainer1");
            RichTextBox log = (RichTextBox)ctrl("RText_OutputText");
            DataGridView devices = (DataGridView)ctrl("DataGridView1");
            Check(ctrl("ConnectionLayout").Parent == ctrl("SerialSettingsGroup"), "connection card owns complete table");
            foreach (string child in new[] { "Cbo_Port", "Text_BootBaud", "Cbo_Baud",
                "c_UpBaud", "Btn_OpenPort" })
                Check(ctrl(child).Parent == ctrl("ConnectionLayout"),
                    "connection field belongs to card: " + child);
            Check(ctrl("Btn_OpenPort").Height < 60, "connect button has normal height");
            Check(!ctrl("AdvancedSettingsLayout").Visible, "advanced parameters initially collapsed");

            // Seeds one device row. Cells 1 and 2 (true and 23) are the selection flag and
            // protocol index that are compared after the view changes.
            devices.Rows.Add(1, true, 23, 26, "CHECK_DEVICE", "APP", "ready", 4, 3, "ABCDEF012345");
            devices.CurrentCell = devices.Rows[0].Cells[4];
            string[] parameters = { "Txt_Myaddr", "Txt_startaddr", "Txt_stopaddr", "l_DeviceType",
                "ResendNumber", "ResendIntervalr", "Sendtimeout", "txt_BootTimeout", "EffTime", "TextBox1", "TextBox2",
                "TextBox3", "TextBox4", "TextBox5", "TextBox6", "Text_BootBaud", "Cbo_Baud", "c_UpBaud" };
            // Snapshot of every parameter text, compared element by element after the presets.
            string[] before = parameters.Select(n => ctrl(n).Text).ToArray();
            Check(((ToolStrip)ctrl("WorkspaceActivityBar")).Items.Cast<ToolStripItem>()
                .All(x => x.Image != null), "navigation icons are available");

            // References are captured before any view change. The later comparisons show that
            // presets neither replace the parameter list nor alter the run flag.
            object state = typeof(Form1).GetField("m_CommunicationFlow", flags).GetValue(f);
            FieldInfo paramField = state.GetType().GetField("m_Parameterlist", flags);
            object paramBefore = paramField.GetValue(state);
            FieldInfo flagField = state.GetType().GetField("m_RunThreadFlag", flags);
            object runBefore = flagField.GetValue(state);

            // GB2312 bytes go through the serial logging path and are flushed so the text is in
            // the control before Text is read.
            RuningLog.SerialBytes(log, Encoding.GetEncoding("gb2312").GetBytes("测试日志 / history\r\n"), false);
            RuningLog.Flush();
            string text = log.Text;
            Check(text.Contains("测试日志"), "default mixed view displays serial text");
            Shot(f, "full");

            // The communication preset collapses the sidebar and the device area, and the terminal
            // must then span the client width to within 100 pixels.
            click("CommunicationViewButton");
            Check(view.Panel1Collapsed && lower.Panel1Collapsed && !lower.Panel2Collapsed,
                "communication preset expands terminal");
            Check(log.Width > f.ClientSize.Width - 100, "terminal uses available width");
            Shot(f, "communication");

            // Starting from the communication preset, the sidebar reopens while the device area
            // stays collapsed.
            click("SettingsViewButton");
            Check(!view.Panel1Collapsed && lower.Panel1Collapsed,
                "settings can be restored beside terminal");
            click("UpgradeViewButton");
            Check(view.Panel1Collapsed && !lower.Panel1Collapsed && lower.Panel2Collapsed,
                "upgrade preset expands device area");
            // Logged while the terminal panel is collapsed, to show that output received then is
            // not lost.
            RuningLog.SerialBytes(log, Encoding.ASCII.GetBytes("received while terminal hidden\r\n"), false);
            RuningLog.Flush();
            Shot(f, "upgrade");

            // With only the device area open, hiding it must open the terminal rather than leave
            // both lower panels collapsed.
            click("DevicesViewButton");
            Check(lower.Panel1Collapsed && !lower.Panel2Collapsed,
                "hiding last work area switches to other area");
            click("FullViewButton");
            Check(!view.Panel1Collapsed && !lower.Panel1Collapsed && !lower.Panel2Collapsed,
                "full preset restores all panels");
            Check(log.Text.Contains("history") && log.Text.Contains("received while terminal hidden"),
                "hidden terminal keeps incoming data");
            Check(devices.Rows.Count == 1 && Convert.ToBoolean(devices.Rows[0].Cells[1].Value)
                && Convert.ToInt32(devices.Rows[0].Cells[2].Value) == 23,
                "device selection and protocol indices survive view changes");
            // Each parameter text must equal its snapshot after all the preset changes.
            for (int i = 0; i < parameters.Length; i++)
                Check(before[i] == ctrl(parameters[i]).Text, "parameter unchanged: " + parameters[i]);
            Check(object.ReferenceEquals(paramBefore, paramField.GetValue(state))
                && Equals(runBefore, flagField.GetValue(state)), "view changes leave communication task state untouched");

            ((Button)ctrl("AdvancedSettingsToggle")).PerformClick();
            Application.DoEvents();
            Check(ctrl("AdvancedSettingsLayout").Visible, "advanced parameters expand");
            Shot(f, "advanced");
            ((Button)ctrl("AdvancedSettingsToggle")).PerformClick();
            Check(!ctrl("AdvancedSettingsLayout").Visible, "advanced parameters collapse again");

            // Thirty-six preset switches stress repeated layout. The communication preset is then
            // forced into a 700x550 window, where the terminal must still be wider than 550
            // pixels.
            for (int i = 0; i < 12; i++)
            {
                click("CommunicationViewButton"); click("UpgradeViewButton"); click("FullViewButton");
            }
            click("CommunicationViewButton");
            f.Size = new Size(700, 550);
            Application.DoEvents();
            Check(ctrl("WorkspaceMenu").Visible && log.Width > 550, "focused terminal works in compact window");
            Shot(f, "compact");
            click("FullViewButton");
            // Restoring the full preset from the narrow window must keep the form at or above its
            // minimum width with all three panels open.
            Check(f.Width >= f.MinimumSize.Width && !view.Panel1Collapsed && !lower.Panel1Collapsed
                && !lower.Panel2Collapsed, "restoring full view expands narrow window safely");

            // Swaps in a communication object built without running its constructor and marked
            // enabled and running. This shows that presets neither stop nor replace an active
            // task. The original object is restored afterwards.
            FieldInfo commField = typeof(Form1).GetField("m_CommunicationFlow", flags);
            CommunicationProtocolEntity active = (CommunicationProtocolEntity)
                FormatterServices.GetUninitializedObject(typeof(CommunicationProtocolEntity));
            Parameterlist activeParams = new Parameterlist();
            activeParams.EnableFlag = true;
            activeParams.ActiveDeviceType = -1;
            active.m_Parameterlist = activeParams;
            active.m_RunThreadFlag = true;
            commField.SetValue(f, active);
            click("CommunicationViewButton"); click("UpgradeViewButton"); click("FullViewButton");
            Check(activeParams.EnableFlag && active.m_RunThreadFlag
                && ReferenceEquals(activeParams, active.m_Parameterlist),
                "active task remains enabled while views change");
            commField.SetValue(f, state);

            // BindWorkspaceCommand is called with a throwaway toolbar item and button. The checks
            // below require it to forward clicks, mirror Enabled and Text, and, with the flags
            // given, reveal the device area.
            using (Button dummyButton = new Button { Text = "test command", Location = new Point(500, 500) })
            {
                f.Controls.Add(dummyButton);
                ToolStripButton dummyItem = new ToolStripButton();
                int counter = 0;
                dummyButton.Click += delegate { counter++; };
                typeof(Form1).GetMethod("BindWorkspaceCommand", flags)
                    .Invoke(f, new object[] { dummyItem, dummyButton, true, false });
                // Starts from the communication preset, where the device area is collapsed, so
                // reopening it can be observed.
                click("CommunicationViewButton");
                dummyItem.PerformClick();
                Check(counter == 1 && !lower.Panel1Collapsed,
                    "toolbar command reveals area and invokes existing button once");
                dummyButton.Enabled = false;
                Check(!dummyItem.Enabled, "command mirrors source disabled state");
                dummyItem.PerformClick();
                // The counter stays at 1 because a disabled source blocks the forwarded click.
                Check(counter == 1, "disabled command cannot invoke source");
                dummyButton.Enabled = true;
                dummyButton.Text = "stop task";
                Check(dummyItem.Text == dummyButton.Text, "command mirrors stop/task label");
                // Removed from the form before the using block disposes the button.
                f.Controls.Remove(dummyButton);
            }

            // Each area pairs a local hide button with an activity icon that restores it, checked
            // in turn for the sidebar, device area and terminal.
            click("FullViewButton");
            ((Button)ctrl("HideSettingsButton")).PerformClick();
            Application.DoEvents();
            Check(view.Panel1Collapsed, "local settings button collapses sidebar");
            ToolStripItemCollection railItems = ((ToolStrip)ctrl("WorkspaceActivityBar")).Items;
            railItems["SettingsActivityButton"].PerformClick();
            Check(!view.Panel1Collapsed, "activity icon restores settings");

            ((Button)ctrl("HideDevicesButton")).PerformClick();
            Check(lower.Panel1Collapsed, "local device button collapses device area");
            railItems["DevicesActivityButton"].PerformClick();
            Check(!lower.Panel1Collapsed, "activity icon restores device area");

            ((Button)ctrl("HideCommunicationButton")).PerformClick();
            Check(lower.Panel2Collapsed, "local terminal button collapses terminal");
            railItems["CommunicationActivityButton"].PerformClick();
            Check(!lower.Panel2Collapsed, "activity icon restores terminal");
            // The separate view toolbar must no longer exist, and the split view must begin within
            // 4 pixels of the menu's bottom edge.
            Check(f.Controls.Find("ViewToolbar", true).Length == 0, "duplicate toolbar is removed");
            Check(view.Top <= ctrl("WorkspaceMenu").Bottom + 4, "workspace reclaims removed toolbar height");

            // Returns to the large window size so the theme checks run in the full layout.
            f.Size = new Size(1669, 932);
            click("FullViewButton");
            string beforeTheme = log.Text;
            // A five-character selection starting at index 3 must survive the theme switch with
            // the same text selected.
            log.Select(3, 5);
            string selected = log.SelectedText;
            click("DarkThemeMenu");
            Check(log.Text == beforeTheme && log.SelectedText == selected,
                "theme change preserves log history and selection");
            // GetBrightness ranges from 0 to 1. The dark terminal needs a background below 0.2 and
            // a foreground above 0.7, and the grid uses limits of 0.25 and 0.7.
            Check(log.BackColor.GetBrightness() < 0.2f && log.ForeColor.GetBrightness() > 0.7f,
                "terminal dark theme has readable foreground");
            Check(devices.BackgroundColor.GetBrightness() < 0.25f
                && devices.DefaultCellStyle.ForeColor.GetBrightness() > 0.7f,
                "table dark theme has readable text");
            Button primaryButton = (Button)ctrl("Btn_Upgrade");
            // Near-white text, above 0.9, on a fill whose blue component exceeds its red keeps the
            // primary action contrasting.
            Check(primaryButton.ForeColor.GetBrightness() > 0.9f
                && primaryButton.BackColor.B > primaryButton.BackColor.R,
                "primary action keeps contrasting text and background");
            ((ComboBox)ctrl("Cbo_Port")).Enabled = false;
            ((ComboBox)ctrl("Cbo_Baud")).Enabled = false;
            // Taken with both connection selectors disabled to record their dark disabled
            // appearance.
            Shot(f, "dark-disabled");
            ((ComboBox)ctrl("Cbo_Port")).Enabled = true;
            ((ComboBox)ctrl("Cbo_Baud")).Enabled = true;

            // Records are written with light-theme colours while the dark theme is active. The
            // checks then read back the displayed colours, so Black flow text must show brighter
            // than 0.7.
            RuningLog.OutputLogsToTheControl(log, new RuningLogConfig("流程正常 / flow", Color.Black), 1);
            RuningLog.OutputLogsToTheControl(log, new RuningLogConfig("发送数据 / TX", Color.DarkGreen), 1);
            RuningLog.OutputLogsToTheControl(log, new RuningLogConfig("异常信息 / error", Color.Red), 1);
            RuningLog.Flush();
            // Each selection covers the first four characters of a record, located with IndexOf in
            // the full text.
            int flowPos = log.Text.IndexOf("流程正常");
            log.Select(flowPos, 4);
            Check(log.SelectionColor.GetBrightness() > 0.7f,
                "native rich text uses light foreground for flow records");
            int txPos = log.Text.IndexOf("发送数据");
            log.Select(txPos, 4);
            Check(log.SelectionColor.G > 150, "native rich text uses readable transmit color");
            int errorPos = log.Text.IndexOf("异常信息");
            log.Select(errorPos, 4);
            Check(log.SelectionColor.R > 200 && log.SelectionColor.G > 100,
                "native rich text uses readable error color");
            Shot(f, "dark");

            string darkText = log.Text;
            click("LightThemeMenu");
            // Switching back must restore a near-white background above 0.95 brightness and
            // exactly Black for flow records, with the text unchanged.
            Check(log.Text == darkText && log.BackColor.GetBrightness() > 0.95f,
                "light theme restores colors without clearing history");
            log.Select(log.Text.IndexOf("流程正常"), 4);
            Check(log.SelectionColor.ToArgb() == Color.Black.ToArgb(),
                "light theme restores original flow foreground");
            // Three more dark and light cycles run with both selectors disabled, and the log text
            // must then match character for character.
            foreach (string name in new[] { "Cbo_Port", "Cbo_Baud" })
                ctrl(name).Enabled = false;
            string repeatedText = log.Text;
            for (int i = 0; i < 3; i++)
            {
                click("DarkThemeMenu");
                click("LightThemeMenu");
            }
            Check(log.Text == repeatedText,
                "repeated theme changes with disabled connection controls preserve native log text");
            foreach (string name in new[] { "Cbo_Port", "Cbo_Baud" })
                ctrl(name).Enabled = true;
            Check(((ComboBox)ctrl("SerialDisplayMode")).DropDownStyle == ComboBoxStyle.DropDownList,
                "theme regression covers noneditable native selectors");

            // Rechecks the sidebar fit at the normal size, then saves again as "full", replacing
            // the first screenshot.
            f.Size = new Size(1669, 932);
            click("FullViewButton");
            CheckSidebar(f, ctrl);
            Shot(f, "full");

            // Fonts are recorded for every control before scaling because AutoScaleMode is turned
            // off and Scale here only resizes bounds. Each font is then rebuilt at 1.5 times its
            // recorded size, so 9pt becomes 13.5pt.
            List<Tuple<Control, Font>> fonts = new List<Tuple<Control, Font>>();
            Action<Control> collect = null;
            collect = c =>
            {
                fonts.Add(Tuple.Create(c, c.Font));
                foreach (Control child in c.Controls) collect(child);
            };
            collect(f);
            // The sidebar splitter is set to 1.5 times its saved distance and truncated by the int
            // cast, so 301 becomes 451.
            int savedSidebarSize = view.SplitterDistance;
            f.AutoScaleMode = AutoScaleMode.None;
            f.Scale(new SizeF(1.5f, 1.5f));
            foreach (var snapshot in fonts)
                snapshot.Item1.Font = new Font(snapshot.Item2.FontFamily, snapshot.Item2.Size * 1.5f,
                    snapshot.Item2.Style);
            view.SplitterDistance = (int)(savedSidebarSize * 1.5f);
            Application.DoEvents();
            CheckSidebar(f, ctrl);
            Shot(f, "150");
        }
    }

    /// <summary>
    /// Every listed sidebar field must lie inside its parent's client area and be at least as tall
    /// as its font's line height. The serial settings card must also end above the device profile
    /// card.
    /// </summary>
    private static void CheckSidebar(Form f, Func<string, Control> ctrl)
    {
        string[] fields = { "Cbo_Port", "Text_BootBaud", "Cbo_Baud", "c_UpBaud", "Btn_OpenPort",
            "txt_cdataleng", "txt_BlockLength" };
        for (int i = 0; i < fields.Length; i++)
        {
            string name = fields[i];
            Control c = ctrl(name);
            Check(c.Left >= 0 && c.Right <= c.Parent.ClientSize.Width && c.Bottom <= c.Parent.ClientSize.Height,
                "field fits layout: " + name);
            Check(c.ClientSize.Height >= c.Font.Height, "field fits text: " + name);
        }
        Check(ctrl("SerialSettingsGroup").Bottom < ctrl("CurrentDeviceProfile").Top,
            "sidebar cards have consistent separation");
        GroupBox profile = (GroupBox)ctrl("CurrentDeviceProfile");
        Check(ctrl("ManageDeviceProfiles").Top >= 0 && profile.Contains(ctrl("ManageDeviceProfiles")),
            "manage button owned by profile content");
    }
}
