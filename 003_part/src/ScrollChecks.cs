/*
 * Checks the RuningLog panel logic against a real RichTextBox on a hidden form. It fills the box
 * with 100 lines, selects older text, appends a line and compares the scroll position and
 * selection, then moves the caret to the end and confirms that a later append leaves it at the
 * end. Check prints PASS or throws, and Main reports the thrown message with exit code 1.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

using _485_BurningTool;

internal class ScrollChecks
{
    /// <summary>
    /// 1245 is WM_USER + 221, the rich edit message that writes the current scroll offset into the
    /// Point passed by reference.
    /// </summary>
    private const Int32 EM_GETSCROLLPOS = 1245;

    [DllImport("user32.dll", EntryPoint = "SendMessageW")]
    private static extern IntPtr SendMessage(IntPtr h, int m, IntPtr w, ref Point p);

    [STAThread]
    private static void Main()
    {
        AppDomain.CurrentDomain.AssemblyResolve += delegate(object o, ResolveEventArgs e)
        {
            String n = (new AssemblyName(e.Name)).Name;
            // Referenced assemblies are looked up in the build folder under the working directory,
            // with the tool itself as an .exe; returning null leaves the load failure in place.
            String p = Path.GetFullPath("build/" + n + (n == "485_BurningTool" ? ".exe" : ".dll"));
            return File.Exists(p) ? Assembly.LoadFrom(p) : null;
        };
        try { Run(); }
        catch (Exception x) { Console.WriteLine(x.Message); Environment.ExitCode = 1; }
    }

    private static void Check(Boolean ok, String name)
    {
        if (!ok)
        {
            throw new Exception(name);
        }

        Console.WriteLine("PASS " + name);
    }

    private static void Run()
    {
        using (Form form = new Form())
        {
            form.ShowInTaskbar = false;
            form.StartPosition = FormStartPosition.Manual;
            // Far off-screen, the form still gets a handle and layout without showing on the
            // desktop.
            form.Location = new Point(-30000, -30000);
            form.Size = new Size(500, 300);
            RichTextBox log = new RichTextBox() { Dock = DockStyle.Fill };
            form.Controls.Add(log);
            form.Show();

            RuningLog.Attach(log);
            RuningLog.SetView(1, "utf-8");
            Action<String> append = delegate(String text)
            {
                RuningLog.SerialBytes(log, Encoding.UTF8.GetBytes(text), false);
                RuningLog.Flush();
            };

            for (Int32 i = 0; i < 100; i++)
            {
                append("line " + i + "\r\n");
            }

            // Selecting near the start scrolls the view away from the tail, as a reader of history
            // would.
            log.Select(20, 6);
            log.ScrollToCaret();
            Point before = new Point();
            SendMessage(log.Handle, EM_GETSCROLLPOS, IntPtr.Zero, ref before);
            String selected = log.SelectedText;
            append("new message\r\n");
            Point after = new Point();
            SendMessage(log.Handle, EM_GETSCROLLPOS, IntPtr.Zero, ref after);
            Check(before == after, "new log preserves scroll position while reading history");
            Check(log.SelectedText == selected && log.SelectionStart == 20, "new log preserves selected text");

            log.Focus();
            log.Select(log.TextLength, 0);
            log.ScrollToCaret();
            // Pending focus and scroll messages are processed so the panel sees the bottom
            // position before the append.
            Application.DoEvents();
            append("tail message\r\n");
            Check(log.SelectionStart == log.TextLength, "scrolling to bottom resumes following");
            RuningLog.Detach();
        }
    }
}
