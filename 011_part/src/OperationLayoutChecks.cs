/*
 * Opens the main form off-screen, finds its controls by name, and asserts on their parent chains,
 * sidebar scroll state, on-screen bounds, preserved values and theme brightness, printing a PASS
 * line for each passing assertion. Every assertion goes through Check, which throws on the first
 * failure. The one catch in Main turns that into a FAIL line and a nonzero exit code, so no later
 * check runs. The form and its controls are shared state for every step, so each check sees what
 * earlier resizes, toggle clicks and theme calls left behind.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using _485_BurningTool;

internal class OperationLayoutChecks
{
    /// <summary>
    /// Throwing stops the run at the first false condition, which prints no PASS line for it; the
    /// text then appears inside the FAIL output.
    /// </summary>
    private static void Check(bool ok, string text)
    {
        if (!ok) {
            throw new Exception(text);
        }
        Console.WriteLine("PASS " + text);
    }

    /// <summary>
    /// Windows Forms controls need a single-threaded apartment on the UI thread.
    /// </summary>
    [STAThread]
    private static void Main()
    {
        try {
            Application.EnableVisualStyles();
            // Exceptions raised by event handlers while DoEvents runs reach the catch below
            // instead of the default error dialog.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException);
            using (Form1 form = new Form1()) {
                form.ShowInTaskbar = false;
                form.StartPosition = FormStartPosition.Manual;
                // Showing the window far off-screen keeps it out of view, while Show plus DoEvents
                // still creates handles and runs layout before any bounds are measured.
                form.Location = new Point(-30000, -30000);
                form.Show();
                Application.DoEvents();
                // Searches the whole control tree; Single throws when a name matches no control or
                // several, so a missing or duplicated name fails the run.
                Func<string, Control> find = (name) => form.Controls.Find(name, true).Single();
                SplitterPanel actionHost = ((SplitContainer)find("SplitContainer6")).Panel1;
                Panel sidebar = (Panel)find("AdvancedScrollPanel");
                DataGridView grid = (DataGridView)find("DataGridView1");
                Check(form.Controls.Find("DeviceWorkspaceTabs", true).Length == 0,
                    "no new workspace tabs");
                Check(find("ActionLayout").Parent == ((SplitContainer)find("splitContainer2")).Panel1,
                    "original center layout remains");
                Check(find("AdvancedSettingsLayout").Controls.Count == 5,
                    "advanced sidebar owns all operation and parameter cards");
                Check(find("DeviceActions").Parent == find("OtherOperationsLayout"),
                    "erase and baud actions are grouped separately");
                Check(find("ReadDevbtn").Parent == find("ReadOperationActions")
                    && find("Button8").Parent == find("ReadOperationActions"),
                    "read buttons beside read parameters");
                Check(find("Button2").Parent == find("JumpSettingsLayout")
                    && find("Button7").Parent == find("VerifySettingsLayout"),
                    "jump and verify beside corresponding parameters");
                string[] operations = { "ReadDevbtn", "Button8", "Button2", "Button7",
                    "Button5", "Button6", "Button4" };
                foreach (string operation in operations) {
                    Control parent = find(operation).Parent;
                    // Climbs parents until it meets the sidebar or runs out; ending at null means
                    // the button lies outside the sidebar.
                    while (parent != null && parent != sidebar) {
                        parent = parent.Parent;
                    }
                    Check(parent == sidebar, "device operation belongs to original advanced sidebar: " + operation);
                }
                // The second cell is set to true so that the check after the loop can confirm this
                // selection survived every resize and toggle.
                grid.Rows.Add(1, true, 23, 26, "CHECK_DEVICE", "APP", "ready", 4, 3, "ABCDEF012345");

                string[] parameters = { "TextBox1", "TextBox2", "TextBox3", "TextBox4",
                    "TextBox5", "TextBox6", "Txt_Myaddr", "Sendtimeout" };
                // Texts captured before any resize, compared index by index after the loop.
                string[] originalValues = parameters.Select((name) => find(name).Text).ToArray();
                Size[] sizes = { new Size(1160, 660), new Size(1500, 850) };
                foreach (Size size in sizes) {
                    form.Size = size;
                    Application.DoEvents();
                    ((Button)find("AdvancedSettingsToggle")).PerformClick();
                    Application.DoEvents();
                    Check(sidebar.AutoScroll && sidebar.VerticalScroll.Visible,
                        "expanded sidebar scrolls at " + size);
                    string[] focusable = {
                        "Txt_Myaddr", "EffTime", "TextBox1", "TextBox2", "ReadDevbtn", "Button8",
                        "TextBox3", "Button2", "TextBox4", "TextBox5", "TextBox6", "Button7",
                        "Button5", "Button6", "Button4" };
                    foreach (string name in focusable) {
                        Control control = find(name);
                        // Scrolling first means only controls that cannot be brought fully into
                        // view fail the next check.
                        sidebar.ScrollControlIntoView(control);
                        Application.DoEvents();
                        // Maps the control's client area through screen coordinates into the
                        // sidebar's client coordinates; for example, a control at sidebar-relative
                        // top 10 and height 20 spans 10 to 30 and passes only when the sidebar's
                        // client height is at least 30.
                        Rectangle bounds = sidebar.RectangleToClient(control.RectangleToScreen(control.ClientRectangle));
                        Check(bounds.Top >= 0 && bounds.Bottom <= sidebar.ClientSize.Height && bounds.Left >= 0
                            && bounds.Right <= sidebar.ClientSize.Width,
                            "sidebar field reachable without clipping: " + name + " " + size);
                        // A nested container that is too short can cut a control off even when it
                        // lies inside the sidebar's visible area, so each ancestor is checked too,
                        // vertically only.
                        Control parent = control.Parent;
                        while (parent != null && parent != sidebar) {
                            Rectangle parentBounds = parent.RectangleToClient(control.RectangleToScreen(control.ClientRectangle));
                            Check(parentBounds.Top >= 0 && parentBounds.Bottom <= parent.ClientSize.Height,
                                "operation is not clipped by parent: " + name + " / " + parent.Name);
                            parent = parent.Parent;
                        }
                        if (control is TextBox) {
                            // Needs two pixels beyond the font height, so a 13-pixel font needs a
                            // client height of 15 or more.
                            Check(control.ClientSize.Height >= control.Font.Height + 2,
                                "parameter text has readable height: " + name);
                        }
                    }
                    Check(grid.Visible, "device selection remains visible with expanded sidebar");
                    ((Button)find("AdvancedSettingsToggle")).PerformClick();
                    Application.DoEvents();
                    Check(actionHost.AutoScrollPosition.Y == 0, "fixed sidebar remains at origin");
                }
                Check(Convert.ToBoolean(grid.Rows[0].Cells[1].Value),
                    "expanding sidebar preserves selected devices");
                for (int i = 0; i < parameters.Length; i++) {
                    Check(find(parameters[i]).Text == originalValues[i],
                        "expanding sidebar preserves parameter " + parameters[i]);
                }
                // Reflection is needed because the method is non-public; if it is not found,
                // GetMethod returns null and the Invoke call throws, which is reported as FAIL.
                MethodInfo applyTheme = typeof(Form1).GetMethod("ApplyWorkspaceTheme",
                    BindingFlags.Instance | BindingFlags.NonPublic);
                ((Button)find("AdvancedSettingsToggle")).PerformClick();
                applyTheme.Invoke(form, new object[] { true });
                Application.DoEvents();
                // GetBrightness returns HSL lightness from 0 to 1, so these thresholds compare
                // dark card backgrounds against light button text.
                Check(find("GroupBox4").BackColor.GetBrightness() < 0.25
                    && find("ReadDevbtn").ForeColor.GetBrightness() > 0.7,
                    "operation cards and buttons use readable dark colors");
                applyTheme.Invoke(form, new object[] { false });
                Application.DoEvents();
                Check(find("GroupBox4").BackColor.GetBrightness() > 0.9,
                    "operation cards restore light colors");
                // Scrolling here sets which part of the sidebar the screenshot shows.
                sidebar.ScrollControlIntoView(find("TextBox1"));
                Application.DoEvents();
                using (Bitmap image = new Bitmap(form.Width, form.Height)) {
                    form.DrawToBitmap(image, new Rectangle(Point.Empty, image.Size));
                    // The relative path resolves against the working directory; saving throws if
                    // no obj folder exists there, which is reported as a failure.
                    image.Save("obj/sidebar-operations-layout.png");
                }
            }
        } catch (Exception ex) {
            Console.WriteLine("FAIL " + ex);
            // A calling process sees 1 on any failure; a full pass leaves the default of 0.
            Environment.ExitCode = 1;
        }
    }
}
