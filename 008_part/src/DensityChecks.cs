/*
 * Opens the main window off-screen and looks up controls by name anywhere in its tree. It checks
 * grid placement once, then checks heights, gaps, fit, title alignment and clipping at two window
 * sizes. Each check prints PASS or throws, so the first failure ends the run; the catch prints it
 * and sets exit code 1. A last height check and a PNG of the form follow the larger size.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using _485_BurningTool;
class DensityChecks {
    /// <summary>
    /// Throwing rather than returning means a failed rule skips every later check and the
    /// screenshot.
    /// </summary>
    static void Check(bool ok, string text) { if (!ok) throw new Exception(text); Console.WriteLine("PASS " + text); }
    [STAThread]
    static void Main() {
        try {
            Application.EnableVisualStyles();
            // ThrowException sends errors raised on the UI thread during DoEvents to the catch
            // below instead of a dialog.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException);
            using (Form1 f = new Form1()) {
                f.ShowInTaskbar = false; f.StartPosition = FormStartPosition.Manual;
                // The far negative location keeps the shown window out of sight while layout still
                // runs. DoEvents lets the first layout finish.
                f.Location = new Point(-30000, -30000); f.Show(); Application.DoEvents();
                // Single throws if a name is missing or matches twice, so a renamed or duplicated
                // control also fails the run.
                Func<string, Control> C = n => f.Controls.Find(n, true).Single();
                var root = (TableLayoutPanel)C("ConnectionLayout");
                Check(root.GetRowSpan(C("Btn_OpenPort")) == 3 && root.GetColumn(C("Btn_OpenPort")) == 2, "connection button shares the baud rows");
                Check(root.GetColumnSpan(C("Cbo_Port")) == 2, "port selector uses the full top row");
                Check(C("UpgradeActions").Parent == C("DeviceSectionHeader"), "device actions share the section header strip");
                foreach (Size s in new[] { new Size(1160,660), new Size(1500,850) }) {
                    // Pumping messages before and after PerformLayout lets the resize and nested
                    // layouts settle before measuring.
                    f.Size = s; Application.DoEvents(); f.PerformLayout(); Application.DoEvents();
                    Console.WriteLine("SIZE " + s + " connection=" + C("SerialSettingsGroup").Height + " profile=" + C("CurrentDeviceProfile").Height + " actions=" + C("ActionLayout").Height);
                    Check(C("SerialSettingsGroup").Height <= 180, "connection card uses less height " + s);
                    Check(C("CurrentDeviceProfile").Top - C("SerialSettingsGroup").Bottom <= 4, "cards have a small consistent gap");
                    foreach (string name in new[] { "Cbo_Port", "Text_BootBaud", "Cbo_Baud", "c_UpBaud", "Btn_OpenPort" }) {
                        Control c = C(name);
                        Check(c.Right <= c.Parent.ClientSize.Width && c.Bottom <= c.Parent.ClientSize.Height, "connection field fits: " + name);
                        ComboBox combo = c as ComboBox;
                        if (combo != null) {
                            // The width needed is the rendered width of a sample value plus the
                            // scroll bar width, which stands in for the drop-down arrow.
                            int valueWidth = TextRenderer.MeasureText(combo.Name == "Cbo_Port" ? "COM123" : "1000000", combo.Font).Width;
                            Check(combo.Width >= valueWidth + SystemInformation.VerticalScrollBarWidth, "selector fits port or full baud value: " + name);
                        }
                    }
                    // Screen coordinates make the two titles comparable even though they sit in
                    // different parents.
                    int deviceTitleY = C("DeviceSectionTitle").PointToScreen(Point.Empty).Y;
                    int serialTitleY = C("CommunicationSectionTitle").PointToScreen(Point.Empty).Y;
                    Console.WriteLine("TITLE device=" + deviceTitleY + " communication=" + serialTitleY);
                    Check(Math.Abs(deviceTitleY - serialTitleY) <= 1, "device and communication titles align");
                    foreach (string name in new[] { "Btn_Search", "btn_Reload", "Btn_Upgrade", "Button1" }) {
                        Control c = C(name);
                        // Walks every ancestor up to the form, so a button in nested panels must
                        // fit inside each one, not just its direct parent.
                        for (Control p = c.Parent; p != null && p != f; p = p.Parent) {
                            Rectangle r = p.RectangleToClient(c.RectangleToScreen(c.ClientRectangle));
                            Check(r.Top >= 0 && r.Bottom <= p.ClientSize.Height && r.Right <= p.ClientSize.Width, "compact command is not clipped: " + name + " / " + p.Name);
                        }
                    }
                    Control firmwareDetails = C("FirmwareDetails");
                    Check(firmwareDetails.RectangleToScreen(firmwareDetails.ClientRectangle).Bottom <= C("ActionLayout").RectangleToScreen(C("ActionLayout").ClientRectangle).Bottom, "firmware details remain visible");
                    Check(((DataGridView)C("DataGridView1")).Height >= 100, "device grid retains usable height");
                }
                // Runs after the loop, so it measures only at 1500x850.
                Check(C("ActionLayout").Height < 230, "wide command area has no extra title row or stale blank height");
                // The path is relative to the working directory. If the obj folder is missing,
                // Save throws and the run reports FAIL.
                using (Bitmap bmp = new Bitmap(f.Width, f.Height)) { f.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size)); bmp.Save("obj/compact-density-layout.png"); }
            }
        } catch (Exception e) { Console.WriteLine("FAIL " + e); Environment.ExitCode = 1; }
    }
}
