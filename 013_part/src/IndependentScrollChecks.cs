/*
 * Shows the main window off-screen and runs a chain of layout assertions against its controls,
 * found by name. For two window sizes it expands the advanced section, scrolls each listed control
 * into view, replays 100 wheel events and collapses the section again. It then cycles the
 * workspace theme light, dark, light to check button colours and profile-card placement. Last, it
 * confirms that the captured parameter texts are unchanged and saves a screenshot. The first
 * failed assertion ends the run with FAIL and exit code 1.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using _485_BurningTool;

internal class IndependentScrollChecks
{
    /// <summary>
    /// Throws at the first failure, with the label as the message, so no later check runs; Main's
    /// catch turns that into FAIL output.
    /// </summary>
    static void Check(bool ok, string label)
    {
        if (!ok) throw new Exception(label);
        Console.WriteLine("PASS " + label);
    }

    [STAThread]
    static void Main()
    {
        try
        {
            Application.EnableVisualStyles();
            // Makes exceptions raised in event handlers during DoEvents reach the catch below
            // instead of opening an error dialog.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException);

            using (Form1 f = new Form1())
            {
                f.ShowInTaskbar = false;
                f.StartPosition = FormStartPosition.Manual;
                // Places the form far off-screen so it is created and laid out without appearing;
                // the DoEvents after Show lets pending layout finish before geometry is read.
                f.Location = new Point(-30000, -30000);
                f.Show();
                Application.DoEvents();
                // Single throws if a name matches no control or more than one, so a wrong or
                // duplicated name fails the run.
                Func<string, Control> C = n => f.Controls.Find(n, true).Single();

                var profilePanel = ((SplitContainer)C("SplitContainer6")).Panel1;
                var scroll = (Panel)C("AdvancedScrollPanel");
                var toggle = (Button)C("AdvancedSettingsToggle");
                var profileHint = C("profileInfo");
                var manage = C("ManageDeviceProfiles");
                Check(!profilePanel.AutoScroll && scroll.AutoScroll, "only advanced region owns scrolling");
                Check(C("SidebarLayout").Dock == DockStyle.Fill, "sidebar uses fixed available height");
                Check(manage.Parent == C("ProfileHeader"), "manage action belongs to profile header");
                Check(profileHint.Parent == C("ProfileLayout"), "profile hint has its own row");

                string[] names = { "TextBox1", "TextBox2", "TextBox3", "TextBox4", "TextBox5", "TextBox6", "Txt_Myaddr", "Sendtimeout" };
                // Captured before any resizing, toggling or theming; compared again after the
                // theme loop.
                string[] values = names.Select(n => C(n).Text).ToArray();

                foreach (Size size in new[] { new Size(1160, 660), new Size(1500, 850) })
                {
                    f.Size = size; Application.DoEvents();
                    // Baseline bounds for this size; every later stillness check compares against
                    // these.
                    var serialBefore = C("SerialSettingsGroup").Bounds;
                    var profileBefore = C("CurrentDeviceProfile").Bounds;
                    // Expects the section collapsed here; the click near the loop's end collapses
                    // it again, so both sizes start in the same state.
                    toggle.PerformClick(); Application.DoEvents();
                    Console.WriteLine("GEOMETRY " + size + " viewport=" + scroll.ClientSize +
                        " fixed=" + C("SerialSettingsGroup").Bounds + " profile=" + C("CurrentDeviceProfile").Bounds);
                    Check(scroll.Visible && scroll.ClientSize.Height >= 90, "advanced viewport has usable height " + size);
                    Check(C("SerialSettingsGroup").Bounds == serialBefore && C("CurrentDeviceProfile").Bounds == profileBefore,
                        "expanding advanced leaves connection and profile fixed");

                    foreach (string name in new[] { "Txt_Myaddr", "EffTime", "TextBox1", "ReadDevbtn", "Button8", "TextBox3", "Button2", "TextBox4", "TextBox6", "Button7", "Button5", "Button6", "Button4" })
                    {
                        Control c = C(name);
                        scroll.ScrollControlIntoView(c); Application.DoEvents();
                        // Maps the control's rectangle through screen coordinates into the panel's
                        // client space, so 0 to ClientSize.Height is the visible viewport. The
                        // left edge is not checked.
                        var rc = scroll.RectangleToClient(c.RectangleToScreen(c.ClientRectangle));
                        Check(rc.Top >= 0 && rc.Bottom <= scroll.ClientSize.Height &&
                            rc.Right <= scroll.ClientSize.Width, "advanced control fully reachable: " + name);
                        // Walks the containers between the control and the panel, checking only
                        // vertical containment, to catch clipping by a nested container.
                        for (Control p = c.Parent; p != null && p != scroll; p = p.Parent)
                        {
                            var pc = p.RectangleToClient(c.RectangleToScreen(c.ClientRectangle));
                            Check(pc.Top >= 0 && pc.Bottom <= p.ClientSize.Height,
                                "control not clipped inside " + p.Name + ": " + name);
                        }
                        Check(C("SerialSettingsGroup").Bounds == serialBefore &&
                            C("CurrentDeviceProfile").Bounds == profileBefore,
                            "fixed cards stay still while scrolling to " + name);
                    }

                    // OnMouseWheel is protected, so reflection calls it on the panel directly,
                    // with no real mouse input or focus needed.
                    MethodInfo wheel = typeof(ScrollableControl).GetMethod("OnMouseWheel", BindingFlags.Instance | BindingFlags.NonPublic);
                    int fixedLayouts = 0;
                    LayoutEventHandler countLayout = (o, e) => fixedLayouts++;
                    // Counts SidebarLayout layout passes only while the wheel loop runs; the
                    // handler is removed right after it.
                    C("SidebarLayout").Layout += countLayout;
                    var operationMinimum = C("OtherOperationsLayout").MinimumSize;
                    var timer = System.Diagnostics.Stopwatch.StartNew();
                    for (int i = 0; i < 100; i++)
                    {
                        // Alternates -120 and +120 (one notch down, then one up), so i=0 scrolls
                        // down and i=1 back up; the 100 events cancel out.
                        wheel.Invoke(scroll, new object[] { new MouseEventArgs(MouseButtons.None, 0, 10, 10, i % 2 == 0 ? -120 : 120) });
                        Application.DoEvents();
                    }
                    timer.Stop(); C("SidebarLayout").Layout -= countLayout;
                    Console.WriteLine("WHEEL 100 ticks=" + timer.ElapsedMilliseconds +
                        "ms fixed-card layouts=" + fixedLayouts);
                    Check(fixedLayouts <= 2, "wheel scrolling does not repeatedly lay out fixed cards");
                    Check(C("OtherOperationsLayout").MinimumSize == operationMinimum, "wheel does not reset operation minimum size");
                    // 3000 ms over 100 events allows about 30 ms per event on average.
                    Check(timer.ElapsedMilliseconds < 3000, "wheel processing remains responsive");
                    Check(C("SerialSettingsGroup").Bounds == serialBefore && C("CurrentDeviceProfile").Bounds == profileBefore,
                        "wheel keeps connection and profile stationary");

                    toggle.PerformClick(); Application.DoEvents();
                    Check(!scroll.Visible, "advanced region collapses independently");
                }

                // Non-public theme method; the bool passed is the loop's dark flag. Ending on
                // light checks that leaving dark restores the light styling.
                MethodInfo theme = typeof(Form1).GetMethod("ApplyWorkspaceTheme", BindingFlags.Instance | BindingFlags.NonPublic);
                foreach (bool dark in new[] { false, true, false })
                {
                    theme.Invoke(f, new object[] { dark });
                    // Opens the advanced section for this pass; the click at the loop's end closes
                    // it without a DoEvents.
                    toggle.PerformClick(); Application.DoEvents();
                    foreach (string name in new[] { "ReadDevbtn", "Button8", "Button2", "Button7", "Button4" })
                    {
                        Button b = (Button)C(name);
                        // Standing out means a background with more blue than red, a foreground
                        // brightness above 0.9, and a bold font. For example, a background of
                        // (30,100,200) passes because 200 > 30.
                        Check(b.BackColor.B > b.BackColor.R && b.ForeColor.GetBrightness() > 0.9f && b.Font.Bold,
                            "operation button stands out: " + name + " dark=" + dark);
                    }
                    foreach (string name in new[] { "Button5", "Button6" })
                    {
                        Button b = (Button)C(name);
                        // Danger colouring requires red above blue in both the background and the
                        // text colour.
                        Check(b.BackColor.R > b.BackColor.B && b.ForeColor.R > b.ForeColor.B,
                            "erase action uses distinct danger colors: " + name);
                    }
                    Check(manage.Right <= manage.Parent.ClientSize.Width && manage.Top >= 0, "profile header action fits");
                    Check(profileHint.Top >= C("txt_BlockLength").Bottom && profileHint.Bottom <= profileHint.Parent.ClientSize.Height,
                        "profile hint sits below values without overlapping action");
                    Check(C("ProfileHeader").Top + C("ProfileHeader").Height <= C("LayoutLabel3").Top,
                        "profile header is separated from values");
                    toggle.PerformClick();
                }
                for (int i = 0; i < names.Length; i++)
                    Check(C(names[i]).Text == values[i], "scroll and style preserve parameter " + names[i]);

                // Leave the visual check in the open, advanced state.
                toggle.PerformClick();
                // Resets the scroll position to the top so the screenshot shows the start of the
                // advanced area.
                scroll.AutoScrollPosition = Point.Empty; Application.DoEvents();
                using (Bitmap bmp = new Bitmap(f.Width, f.Height))
                {
                    f.DrawToBitmap(bmp, new Rectangle(Point.Empty, bmp.Size));
                    // The relative path resolves against the working directory. If obj is missing,
                    // Save throws and the run reports FAIL.
                    bmp.Save(@"obj/independent-advanced-layout.png");
                }
            }
        }
        catch (Exception ex)
        {
            // Prints the whole exception, so a failed check shows its label plus a stack trace.
            Console.WriteLine("FAIL " + ex);
            Environment.ExitCode = 1;
        }
    }
}
