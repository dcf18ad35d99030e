/*
 * Runs a fixed sequence of self-checks against the flashing tool's assembly: the device profile
 * store, the profile editor, firmware parsing and packetizing, per-device step switching in the
 * parameter list, and the main window's layout, selection header and status bar. Each passing
 * check prints its label; the first failure throws, and Main prints the exception type, message
 * and stack and exits with code 1. Later checks reuse earlier state (the one Form1 instance, the
 * small and large parse results, and the Parameterlist), so the order of steps matters. Private
 * members of the forms are reached through reflection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using _485_BurningTool;
using Newtonsoft.Json.Linq;

internal class Checks
{
    /// <summary>
    /// Prints PASS only when the condition holds; otherwise it throws with the label as message,
    /// which ends Run at the first failing check.
    /// </summary>
    static void Require(bool value, string label)
    {
        if (!value) throw new Exception(label);
        Console.WriteLine("PASS " + label);
    }
    /// <summary>
    /// Passes only when the action throws InvalidDataException. Any other exception type is not
    /// caught and propagates out of Run, and an action that returns normally is reported as a
    /// failure with the label.
    /// </summary>
    static void Reject(Action action, string label)
    {
        try { action(); }
        catch (InvalidDataException) { Console.WriteLine("PASS " + label); return; }
        throw new Exception(label);
    }
    /// <summary>
    /// Windows Forms expects a single-threaded apartment on the thread that creates the forms and
    /// controls used below.
    /// </summary>
    [STAThread]
    static void Main()
    {
        // For an assembly the runtime cannot find, looks in the "build" folder under the current
        // directory, for example "Newtonsoft.Json, Version=..." becomes build/Newtonsoft.Json.dll.
        // Only the tool itself is probed as an .exe. Returning null lets the normal load failure
        // happen.
        AppDomain.CurrentDomain.AssemblyResolve += delegate(object sender, System.ResolveEventArgs e)
        {
            string short_name = new AssemblyName(e.Name).Name;
            string candidate = Path.GetFullPath(Path.Combine("build", short_name + (short_name == "485_BurningTool" ? ".exe" : ".dll")));
            return File.Exists(candidate) ? Assembly.LoadFrom(candidate) : null;
        };
        try { Run(); }
        catch (Exception ex)
        {
            // Exceptions raised inside methods called through reflection arrive wrapped in
            // TargetInvocationException, so one level is unwrapped to report the real failure.
            if (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
            Console.WriteLine(ex.GetType().FullName);
            // The inner try keeps a throwing Message or StackTrace getter from hiding the failure;
            // exit code 1 marks the run as failed.
            try { Console.WriteLine(ex.Message); Console.WriteLine(ex.StackTrace); } catch { }
            Environment.Exit(1);
        }
    }
    static void Run()
    {
        // All scratch files go under obj/checks, resolved against the current working directory.
        string root = Path.GetFullPath("obj/checks"); Directory.CreateDirectory(root);
        // The trailing separator is trimmed on both sides because BaseDirectory normally ends with
        // one and GetDirectoryName does not.
        Require(Path.GetDirectoryName(DeviceProfileStore.FilePath).TrimEnd(Path.DirectorySeparatorChar) == AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar), "configuration path is EXE directory");
        // A GUID-named file cannot already exist, so Load takes its first-start path.
        string first = Path.Combine(root, "first-start-" + Guid.NewGuid().ToString("N") + ".json"); var created = DeviceProfileStore.Load(first);
        // Load must both write the file and seed exactly one default profile with type 26, data
        // length 1024 and block length 4096.
        Require(File.Exists(first) && created.Profiles.Count == 1 && created.Profiles[0].DeviceType == 26 && created.Profiles[0].DataLength == 1024 && created.Profiles[0].BlockLength == 4096 && created.Profiles[0].Name == "RCU", "first start creates RCU default on disk");

        created.Profiles[0].DataLength = 512; DeviceProfileStore.Save(created, first);
        Require(DeviceProfileStore.Load(first).Profiles[0].DataLength == 512, "existing custom profile preserved");
        // Saving an empty list and reloading must give zero profiles, so defaults are seeded only
        // when the file is absent, not whenever the list is empty.
        created.Profiles.Clear(); DeviceProfileStore.Save(created, first); Require(DeviceProfileStore.Load(first).Profiles.Count == 0, "intentional deletion does not reinsert defaults");
        // Only checks that Load with a null path does not throw; the result is discarded.
        DeviceProfileStore.Load(null);
        // Extra carries JSON properties the profile type does not model; the "Future" value 42
        // must survive a save and load.
        var data = new DeviceProfileDocument(); data.Profiles.Add(new DeviceProfile { DeviceType = 6, DataLength = 256, BlockLength = 512, Name = "test", Extra = new Dictionary<string, JToken> { { "Future", new JValue(42L) } } });
        string path = Path.Combine(root, "profiles.json"); DeviceProfileStore.Save(data, path); var loaded = DeviceProfileStore.Load(path);
        Require(loaded.Profiles.Count == 1 && loaded.Profiles[0].Extra["Future"].Value<int>() == 42, "JSON persistence and future fields");
        loaded.Profiles[0].DataLength = 1024; loaded.Profiles[0].BlockLength = 4096; DeviceProfileStore.Save(loaded, path);
        // The second save over an existing file must leave a copy at path plus ".bak".
        Require(DeviceProfileStore.Load(path).Profiles[0].DataLength == 1024 && File.Exists(path + ".bak"), "modify and atomic replacement backup");
        // A second profile with DeviceType 6 must make Validate throw InvalidDataException.
        loaded.Profiles.Add(new DeviceProfile { DeviceType = 6 }); Reject(() => DeviceProfileStore.Validate(loaded), "duplicate type rejected");
        // After the duplicate is removed, the profile has data length 1024 (set above) with block
        // length 512, and Validate must reject that pairing.
        loaded.Profiles.RemoveAt(1); loaded.Profiles[0].BlockLength = 512; Reject(() => DeviceProfileStore.Validate(loaded), "invalid block geometry rejected");
        loaded.Profiles.Clear(); DeviceProfileStore.Save(loaded, path); Require(DeviceProfileStore.Load(path).Profiles.Count == 0, "deletion persists");

        string editor_path = Path.Combine(root, "editor-profiles.json"); var form = new DeviceProfileForm(new DeviceProfileDocument(), editor_path);
        // Adding to the private BindingSource stands in for a user typing a new row into the
        // editor grid.
        BindingFlags flags = BindingFlags.Instance | BindingFlags.NonPublic; BindingSource binding = (BindingSource)typeof(DeviceProfileForm).GetField("binding", flags).GetValue(form);
        binding.Add(new DeviceProfile { DeviceType = 26, Name = "RCU", DataLength = 1024, BlockLength = 4096 });
        // SaveChanges is private and returns true when the edit was committed; reloading from the
        // editor's own path confirms it.
        Require((bool)typeof(DeviceProfileForm).GetMethod("SaveChanges", flags).Invoke(form, null), "editor commits new record to disk");
        var persisted_editor = DeviceProfileStore.Load(editor_path); Require(persisted_editor.Profiles.Count == 1 && persisted_editor.Profiles[0].DeviceType == 26 && persisted_editor.Profiles[0].BlockLength == 4096, "editor record survives reopening");
        form.Dispose();

        // The main form is never shown; parsing and layout methods are called directly on it.
        var main = new Form1();
        // Each expected failure reason is matched by a fragment of the tool's own message text,
        // and no dialog may block the run.
        var missing = main.ParsSelectedUpgradeFile(Path.Combine(root, "missing-firmware.hex"));
        Require(!missing.IsFileAnalysis && missing.Analysis.Contains("文件不存在"), "missing firmware returns a specific reason without dialog");
        // ":01" is a truncated Intel HEX record.
        string malformed = Path.Combine(root, "invalid-firmware.hex"); File.WriteAllText(malformed, ":01");
        var invalid = main.ParsSelectedUpgradeFile(malformed);
        Require(!invalid.IsFileAnalysis && !string.IsNullOrEmpty(invalid.Analysis), "malformed HEX returns failure without throwing or dialog");
        string unsupported = Path.Combine(root, "firmware.txt"); File.WriteAllText(unsupported, "test");
        Require(main.ParsSelectedUpgradeFile(unsupported).Analysis.Contains("不支持"), "unsupported extension returns a specific reason");
        // Writes the Text of a TextBox property on Form1, public or not. The two ParsbinFile calls
        // below differ only in these two boxes.
        Action<string, string> set = (name, value) => ((TextBox)typeof(Form1).GetProperty(name, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic).GetValue(main, null)).Text = value;
        // 0x1000 = 4096 bytes, each holding its index modulo 256.
        byte[] bin_data = new byte[0x1000]; for (int index = 0; index < bin_data.Length; index++) bin_data[index] = (byte)index;
        string binary = Path.Combine(root, "firmware.bin"); File.WriteAllBytes(binary, bin_data);
        set("txt_cdataleng", "256"); set("txt_BlockLength", "512"); var small = main.ParsbinFile(0x2800, binary);
        set("txt_cdataleng", "1024"); set("txt_BlockLength", "4096"); var large = main.ParsbinFile(0x2800, binary);
        // The same 4096-byte image gives 4096 / 256 = 16 packets and 4096 / 1024 = 4 packets.
        Require(small.Sendlist.Count == 16 && large.Sendlist.Count == 4, "same image independently packetized per device");
        // Each result keeps its own block length while the total send length stays equal, since
        // the image is the same.
        Require(small.BlockLength == 512 && large.BlockLength == 4096 && small.SendLen == large.SendLen, "independent checksum block configuration");
        // Builds four steps in order 193, 195, 197, 201. Step 193 gets argument 2, step 197 gets
        // 2, 0, 0, and steps 195 and 201 get the small parse result.
        var list = new Parameterlist { ProcessList = new List<(int, Cmdconfig)>() };
        foreach (int value in new[] { 193, 195, 197, 201 })
        {
            var config = new Cmdconfig(); config.CmdArgs.Add(value == 193 ? (object)2 : small);
            if (value == 197) { config.CmdArgs[0] = 2; config.CmdArgs.Add(0); config.CmdArgs.Add(0); }
            list.ProcessList.Add((value, config));
        }
        list.DeviceFiles.Add(6, small); list.DeviceFiles.Add(7, large);
        // Switching to device 7 must replace the file argument of both steps 195 and 201 (indexes
        // 1 and 3) with the large result.
        list.ApplyDeviceFile(7, -1);
        Require(ReferenceEquals(list.ProcessList[1].Item2.CmdArgs[0], large) && ReferenceEquals(list.ProcessList[3].Item2.CmdArgs[0], large), "write and verify switch together");
        // Arguments are stored as object, so Convert reads the step 193 value; it must now be 1.
        Require(Convert.ToInt32(list.ProcessList[0].Item2.CmdArgs[0]) == 1, "next device resets jump to Boot");
        list.ApplyDeviceFile(6, -1);
        Require(ReferenceEquals(list.ProcessList[1].Item2.CmdArgs[0], small), "switch back to first profile");

        var userFlags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
        Action<string> call = name => typeof(Form1).GetMethod(name, userFlags).Invoke(main, null);
        Func<string, Control> field = name => (Control)typeof(Form1).GetProperty(name, userFlags).GetValue(main, null);
        // These private setup methods are invoked directly because the form is never loaded.
        call("ConfigureActionLayout"); call("ConfigureResizeBehavior"); var left = (SplitContainer)field("SplitContainer6"); var right = (SplitContainer)field("splitContainer1");
        Require(left.IsSplitterFixed && left.FixedPanel == FixedPanel.Panel1, "left information divider is locked");
        int leftDistance = left.SplitterDistance, rightDistance = right.SplitterDistance;
        // Sets the private drag state a right-edge resize reads. Widening by 80 must leave both
        // splitter distances unchanged.
        typeof(Form1).GetField("centerAtDrag", userFlags).SetValue(main, rightDistance); typeof(Form1).GetField("resizeEdge", userFlags).SetValue(main, 2); main.Width += 80;
        Require(left.SplitterDistance == leftDistance && right.SplitterDistance == rightDistance, "right edge changes only communication width");
        // With a left-edge drag and the serial panel width recorded, the left divider and serial
        // panel must keep their size, so the 80 pixels go to the middle panel.
        int serialWidth = right.Panel2.Width; typeof(Form1).GetField("logAtDrag", userFlags).SetValue(main, serialWidth); typeof(Form1).GetField("resizeEdge", userFlags).SetValue(main, 1); main.Width += 80;
        Require(left.SplitterDistance == leftDistance && right.Panel2.Width == serialWidth, "left edge changes only middle device width");
        // Clears the drag state so later width changes are not treated as a drag.
        typeof(Form1).GetField("resizeEdge", userFlags).SetValue(main, 0);
        var header = (CheckBox)field("Chk_UpgradeAllSel");
        // The select-all checkbox is hosted inside the grid; with no rows it is disabled and
        // unchecked.
        Require(ReferenceEquals(header.Parent, field("DataGridView1")) && !header.Enabled && header.CheckState == CheckState.Unchecked, "empty table header disabled");
        Require(!main.Contains(field("GroupBox2")), "unused search settings removed");
        Require(field("groupBox1").Contains(field("TextBox7")), "raw HEX sender belongs to communication panel");
        var rawHex = (TextBox)field("TextBox7");
        Require(rawHex.Multiline && rawHex.AcceptsReturn && rawHex.ScrollBars == ScrollBars.Vertical, "HEX input accepts multiple lines and scrolls");
        // Slots 1 and 2 receive the method's out values after Invoke. "FE 01" and "FF 0a" across
        // two lines must join into FE 01 FF 0A, with lowercase accepted.
        object[] hexArgs = { "FE 01\r\nFF 0a", null, null };
        bool parsed = (bool)typeof(Form1).GetMethod("TryParseCustomHexCommand", userFlags).Invoke(main, hexArgs);
        byte[] parsedBytes = (byte[])hexArgs[1];
        Require(parsed && parsedBytes.Length == 4 && parsedBytes[0] == 0xFE && parsedBytes[2] == 0xFF && parsedBytes[3] == 0x0A, "multiple HEX lines form one raw packet");
        // A single-digit "0" and the non-hex "Z0" must make the parse return false.
        object[] badHexArgs = { "FE 0\r\nZ0", null, null };
        Require(!(bool)typeof(Form1).GetMethod("TryParseCustomHexCommand", userFlags).Invoke(main, badHexArgs), "invalid multiline HEX rejected");
        Require(field("groupBox1").Contains(field("SerialDisplayMode")) && field("groupBox1").Contains(field("ClearCommunicationLog")), "log mode and clear controls belong to communication panel");
        // Find searches all nested children, and indexing [0] throws if the panel is absent.
        var profilePanel = main.Controls.Find("CurrentDeviceProfile", true)[0];
        Require(profilePanel.Contains(field("txt_cdataleng")) && profilePanel.Contains(field("txt_BlockLength")), "length fields moved into current profile panel");
        var startAddress = main.Controls.Find("BinStartAddress", true)[0];
        // Only the path's extension is changed: .hex must disable the start address, while .bin
        // and .dat enable it.
        field("Tb_HexFilePath").Text = "sample.hex"; Require(!startAddress.Enabled, "HEX uses addresses from file");
        field("Tb_HexFilePath").Text = "sample.bin"; Require(startAddress.Enabled, "BIN start address enabled");
        field("Tb_HexFilePath").Text = "sample.dat"; Require(startAddress.Enabled, "DAT start address enabled");
        // Only type 6 gets a profile, so the type-7 row later shows as unconfigured.
        var profilesForTable = new DeviceProfileDocument(); profilesForTable.Profiles.Add(new DeviceProfile { DeviceType = 6, DataLength = 1024, BlockLength = 4096 });
        typeof(Form1).GetField("deviceProfiles", userFlags).SetValue(main, profilesForTable);
        // Marks profiles as loaded so the form uses this injected document.
        typeof(Form1).GetField("profilesLoaded", userFlags).SetValue(main, true);
        var grid = (DataGridView)field("DataGridView1");
        // Column 1 holds the selection flag and column 3 the device type (6 and 7), which later
        // checks rely on.
        grid.Rows.Add(1, true, 1, 6, "device", "APP", "", 1, 1, "UUID");
        grid.Rows.Add(2, true, 2, 7, "other", "APP", "", 1, 1, "UUID2");
        // Adding two checked rows must update the header to Checked without any explicit call.
        Require(header.Enabled && header.CheckState == CheckState.Checked, "header checked when all rows selected");
        Func<int> selectedFeed = () => ((IList)typeof(Form1).GetMethod("GetSelectedDeviceRows", userFlags).Invoke(main, null)).Count;
        Require(selectedFeed() == 2, "upgrade collection accepts checked Boolean rows");
        // The selection cell may hold integer 1 or 0 as well as Boolean values.
        grid.Rows[0].Cells[1].Value = 1; grid.Rows[1].Cells[1].Value = true; Require(selectedFeed() == 2, "upgrade collection accepts mixed legacy integer and Boolean");
        grid.Rows[0].Cells[1].Value = 0; grid.Rows[1].Cells[1].Value = false; Require(selectedFeed() == 0, "upgrade collection excludes unchecked rows");
        typeof(Form1).GetMethod("SetAllDevicesSelected", userFlags).Invoke(main, new object[] { true });
        Require(selectedFeed() == 2, "header select-all feeds upgrade collection");
        // One of two rows unchecked must leave the header Indeterminate.
        grid.Rows[1].Cells[1].Value = false; Require(header.CheckState == CheckState.Indeterminate, "header reflects partial selection");
        typeof(Form1).GetMethod("SetAllDevicesSelected", userFlags).Invoke(main, new object[] { false }); Require(header.CheckState == CheckState.Unchecked && !Convert.ToBoolean(grid.Rows[0].Cells[1].Value), "header clears all selections");
        typeof(Form1).GetMethod("SetAllDevicesSelected", userFlags).Invoke(main, new object[] { true }); Require(header.CheckState == CheckState.Checked && Convert.ToBoolean(grid.Rows[1].Cells[1].Value), "header selects all devices");
        grid.CurrentCell = grid.Rows[0].Cells[2];
        // The handler is invoked as an event with a null sender.
        Action display = () => typeof(Form1).GetMethod("DisplaySelectedProfile", userFlags).Invoke(main, new object[] { null, EventArgs.Empty });
        display();
        Require(field("txt_cdataleng").Text == "1024" && field("txt_BlockLength").Text == "4096", "selected device profile displayed");
        var profileInfo = (Label)typeof(Form1).GetProperty("profileInfo", userFlags).GetValue(main, null);
        // Both rows are still selected from the select-all above, so the text must mention the
        // count 2.
        Require(profileInfo.Text.Contains("2") && profileInfo.Text.Contains("各自配置"), "multi selection explains per-device configuration");
        grid.CurrentCell = grid.Rows[1].Cells[2]; display();
        Require(profileInfo.Text.Contains("未配置") && field("txt_cdataleng").Text == "", "unknown device has no stale lengths");
        // Creating the object without running its constructor avoids setting up any communication;
        // only the fields assigned below are read.
        var running = (CommunicationProtocolEntity)FormatterServices.GetUninitializedObject(typeof(CommunicationProtocolEntity));
        // Device 7 has no profile in the form's document, so showing 256 can only come from the
        // running task's own profile list.
        list.Action = 195; list.EnableFlag = true; list.DeviceProfiles.Add(7, new DeviceProfile { DeviceType = 7, DataLength = 256, BlockLength = 512 });
        list.ActiveDeviceType = 7; list.ActiveDeviceAddress = 23; running.m_Parameterlist = list; running.m_RunThreadFlag = true;
        typeof(Form1).GetField("m_CommunicationFlow", userFlags).SetValue(main, running); display();
        Require(profileInfo.Text.Contains("23") && field("txt_cdataleng").Text == "256", "running task snapshot displayed instead of clicked row");
        // Cleared so the remaining steps do not see a running task.
        running.m_RunThreadFlag = false;
        grid.Rows.Clear();
        Require(!header.Enabled && header.CheckState == CheckState.Unchecked, "clear rows resets header");
        var status = (ToolStripStatusLabel)typeof(Form1).GetProperty("deviceCountLabel", userFlags).GetValue(main, null);
        // After clearing the rows, both counts in the status bar must show zero.
        Require(status.Text.Contains("0 台设备") && Regex.Matches(status.Text, @"\d+ 台").Count >= 2 && !Regex.IsMatch(status.Text, @"[1-9]\d* 台"), "status bar resets counts");
        main.Dispose();
    }
}
