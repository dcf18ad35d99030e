/*
 * Runs three checks of RuningLog against an off-screen RichTextBox, printing PASS or FAIL for each
 * and setting the exit code from a shared failure count. Each check feeds serial bytes or log
 * entries, flushes where text must reach the control, then inspects the control's text or a
 * private static field read by reflection.
 */
using System;
using System.Text;
using System.Windows.Forms;
using _485_BurningTool;
using System.Reflection;

internal class LogAuditChecks
{
    /// <summary>
    /// Shared by every Check call; Main maps any nonzero count to exit code 1.
    /// </summary>
    private static int failures;
    private static void Check(bool ok, string label)
    {
        Console.WriteLine((ok ? "PASS " : "FAIL ") + label);
        if (!ok) failures++;
    }

    [STAThread]
    private static void Main()
    {
        try
        {
            Run();
            Environment.ExitCode = failures == 0 ? 0 : 1;
        }
        catch (Exception ex)
        {
            // An exception ends the run without a FAIL line, so only the exit code marks it.
            Console.WriteLine(ex.Message);
            Environment.ExitCode = 1;
        }
    }

    private static void Run()
    {
        using (RichTextBox rtb = new RichTextBox())
        {
            rtb.CreateControl();
            RuningLog.Attach(rtb);
            RuningLog.SetView(1, "utf-8");
            byte[] text = Encoding.UTF8.GetBytes("zero-byte followed by serial text\r\n");
            byte[] data = new byte[text.Length + 1];
            // Copying at offset 1 leaves data[0] as zero, giving a leading NUL byte.
            Array.Copy(text, 0, data, 1, text.Length);
            RuningLog.SerialBytes(rtb, data, false);
            RuningLog.Flush();
            Check(rtb.Text.Contains("zero-byte followed by serial text"), "NUL in a receive chunk does not suppress following debug text");

            RuningLog.Clear();
            RuningLog.SerialBytes(rtb, Encoding.UTF8.GetBytes("before\r\n"), false);
            RuningLog.Flush();
            RuningLog.SerialBytes(rtb, new byte[] { 0, 1, 2, 13, 10 }, false);
            RuningLog.SerialBytes(rtb, Encoding.UTF8.GetBytes("after\r\n"), false);
            RuningLog.Flush();
            Check(rtb.Text.Contains("before") && rtb.Text.Contains("after"), "mixed binary and text chunks preserve later debug text");

            RuningLog.Clear();
            RuningLog.SetView(0, "utf-8");
            // Runs 64001 times, since i goes from 0 through 64000 inclusive.
            for (int i = 0; i <= 64000; i++) RuningLog.OutputLogsToTheControl(rtb, new RuningLogConfig(new object[] { "x" }), 1);
            // If the field is absent, GetField returns null and GetValue throws, which Main
            // reports as exit code 1.
            bool rebuild = (bool)typeof(RuningLog).GetField("rebuild", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            Check(!rebuild, "history eviction does not request a full multi-megabyte redraw on every packet");
            RuningLog.Detach();
        }
    }
}
