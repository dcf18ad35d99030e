/*
 * Loads the tool's main form from the build folder and checks the designer-made controls and grid
 * columns before the form is shown. It then shows the form off-screen, expands the advanced
 * settings, and checks that the device action buttons stay inside their panel and that the text
 * boxes fit. Next it scales the form and every font by 1.5, restores the splitter position and
 * column widths, and rechecks the text boxes. It saves a screenshot at each size, and any failed
 * check ends the run with exit code 1.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

internal class DesignerLayoutChecks {
    static System.Reflection.Assembly Resolve(string name) {
        var simple = new System.Reflection.AssemblyName(name).Name;
        // The tool's own assembly is an .exe and the others are .dll files; a missing file returns
        // null, so loading fails as usual.
        var path = Path.GetFullPath("build/" + simple + (simple == "485_BurningTool" ? ".exe" : ".dll"));
        return File.Exists(path) ? Assembly.LoadFrom(path) : null;
    }

    [STAThread]
    static void Main() {
        // Main never names Form1 itself, so this handler is attached before Run needs the tool's
        // assembly.
        AppDomain.CurrentDomain.AssemblyResolve += (o,e)=>Resolve(e.Name);
        try {
            // Exceptions on the UI thread reach the catch below instead of opening the default
            // error dialog.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException);
            Run();
        } catch (Exception ex) {
            Console.WriteLine(ex.GetType().FullName + ": " + ex.Message);
            Environment.ExitCode = 1;
        }
    }

    /// <summary>
    /// The first failed check throws and stops every later check.
    /// </summary>
    static void Check(bool ok, string msg) { if (!ok) throw new Exception(msg); Console.WriteLine("PASS " + msg); }

    static void CheckFields(Control root) {
        foreach (Control c in root.Controls) {
            var box = c as TextBox;
            // The two named boxes are skipped, but their children are still searched.
            if (box != null && box.Name != "TextBox7" && box.Name != "Tb_HexFilePath") {
                // For example, a font height of 15 needs a client height of at least 17.
                Check(box.ClientSize.Height >= box.Font.Height + 2, "input text has vertical clearance: " + box.Name);
                Check(box.Bottom <= box.Parent.ClientSize.Height, "input fits parent: " + box.Name);
            }
            CheckFields(c);
        }
    }

    static void Run() {
        var f = new _485_BurningTool.Form1();
        try {
            Func<string, Control> by = n => { var cs = f.Controls.Find(n, true); return cs.Length == 0 ? null : cs[0]; };
            Check(by("CurrentDeviceProfile") != null, "profile panel exists before Load");
            Check(by("SerialDisplayMode") != null && by("SerialTextEncoding") != null, "display selectors exist before Load");
            Check(by("BinStartAddress") != null && by("ClearCommunicationLog") != null, "file and communication controls exist before Load");
            Check(by("ActionLayout").Controls.Count == 3, "action and firmware sections owned by designer");
            // Columns must be named Column1 to Column10 in order; fewer than ten columns throws.
            var grid = (DataGridView)by("DataGridView1"); for (int i = 0; i < 10; i++) Check(grid.Columns[i].Name == "Column" + (i + 1), "protocol column index " + i);

            // The far-off location gives the form real handles and layout without it appearing on
            // screen.
            f.ShowInTaskbar = false; f.StartPosition = FormStartPosition.Manual; f.Location = new System.Drawing.Point(-30000, -30000); f.Show(); Application.DoEvents();
            f.PerformLayout();
            ((Button)by("AdvancedSettingsToggle")).PerformClick(); Application.DoEvents();
            var panel = by("DeviceActions");
            foreach (Control b in panel.Controls) Check(b.Left >= 0 && b.Right <= panel.ClientSize.Width && b.Bottom <= panel.ClientSize.Height, "wrapped device action remains accessible: " + b.Name);
            foreach (Control b in panel.Controls) Check(((Button)b).AutoSizeMode == AutoSizeMode.GrowAndShrink, "button can shrink: " + b.Name);
            using (var bmp = new System.Drawing.Bitmap(f.Width, f.Height)) { f.DrawToBitmap(bmp, new System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height)); bmp.Save("obj/designer-layout.png"); }
            CheckFields(f);
            // The original fonts are stored first, so each size grows once, for example from 9 to
            // 13.5 points.
            var fonts = new List<Tuple<Control, System.Drawing.Font>>();
            Action<Control> collect = null;
            collect = c => { fonts.Add(Tuple.Create(c, c.Font)); foreach (Control child in c.Controls) collect(child); };
            collect(f);
            var split = (SplitContainer)by("SplitContainer6");
            int distance = split.SplitterDistance;
            // With no automatic scaling, the font changes below do not rescale the layout a second
            // time.
            f.AutoScaleMode = AutoScaleMode.None;
            f.Scale(new System.Drawing.SizeF(1.5f, 1.5f));
            foreach (var pair in fonts) pair.Item1.Font = new System.Drawing.Font(pair.Item2.FontFamily, pair.Item2.Size * 1.5f, pair.Item2.Style);
            // For example, a distance of 200 becomes 300.
            split.SplitterDistance = (int)(distance * 1.5f);
            // The private handler is called with an event-handler's arguments and a null sender.
            typeof(_485_BurningTool.Form1).GetMethod("InitializeColumnWidths", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(f, new object[] { null, EventArgs.Empty });
            f.PerformLayout(); Application.DoEvents(); CheckFields(f);
            using (var bmp = new System.Drawing.Bitmap(f.Width, f.Height)) { f.DrawToBitmap(bmp, new System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height)); bmp.Save("obj/designer-layout-150.png"); }
            Check(by("ActionLayout").Controls.Count == 3, "runtime wiring does not recreate controls");
            Console.WriteLine("PASS designer constructor and event wiring");
        } finally { f.Dispose(); }
    }
}
