/*
 * Runs a console self-test against the flashing tool's logging and serial code, loading its
 * assemblies from a build folder. It floods the log from many threads without a message loop, then
 * feeds a split acknowledgement frame into the serial controller's receive buffer. It goes on to
 * switch log views, encodings and levels on a single RichTextBox, and each step depends on the
 * buffer contents and view state left by the step before. A failed check throws, which prints the
 * exception and exits with code 1.
 */
using _485_BurningTool;
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;

/// <summary>
/// Throws with the check's description when the condition fails, so the run stops at the first
/// failure.
/// </summary>
internal class PerformanceChecks {
    private static void Check(bool b, string s) {
        if (!b) throw new Exception(s);
        Console.WriteLine("PASS " + s);
    }

    /// <summary>
    /// Windows Forms controls such as the RichTextBox below need a single-threaded apartment
    /// thread.
    /// </summary>
    [STAThread]
    private static void Main() {
        AppDomain.CurrentDomain.AssemblyResolve += (sender, e) => {
            var a = new AssemblyName(e.Name).Name;
            // Looks in "build" under the current working directory and expects the tool itself as
            // an .exe and every other assembly as a .dll; returning null leaves the load to fail
            // as usual.
            var p = Path.GetFullPath(Path.Combine("build", a + (a == "485_BurningTool" ? ".exe" : ".dll")));
            return File.Exists(p) ? Assembly.LoadFrom(p) : null;
        };
        try { Run(); }
        catch (Exception ex) { Console.WriteLine(ex); Environment.Exit(1); }
    }

    private static void Run() {
        var box = new RichTextBox();
        // CreateControl gives the box a window handle on this thread, even though no form is shown
        // and no message loop ever runs.
        box.CreateControl();
        RuningLog.Attach(box);
        RuningLog.SetView(0, "utf-8");
        RuningLog.SetLevel(0);

        var flags = BindingFlags.NonPublic | BindingFlags.Static;
        // These read the logger's private pending queue and character count, which have no public
        // accessor.
        Func<int> displayCount = () => ((System.Collections.ICollection)typeof(RuningLog).GetField("pending", flags).GetValue(null)).Count;
        Func<int> displayBytes = () => (int)typeof(RuningLog).GetField("pendingChars", flags).GetValue(null);
        string payload = new string('X', 1000);

        var producerWatch = Stopwatch.StartNew();
        // Twelve thousand 1000-character messages (12 million characters) come from pool threads;
        // with no message pump they can only complete in 10 s if logging enqueues and returns.
        var producer = Task.Run(() => Parallel.For(0, 12000, _ => RuningLog.OutputLogsToTheControl(box, new RuningLogConfig(payload, Color.Black), 1)));
        Check(producer.Wait(10000), "log producers do not wait for UI rendering");
        Console.WriteLine("Producer elapsed ms: " + producerWatch.ElapsedMilliseconds);
        // 8 << 20 is 8,388,608 characters, and the queue may hold at most 64,000 records.
        Check(displayCount() <= 64000 && displayBytes() <= 8 << 20, "display backlog is bounded under concurrent load");

        var protocol = new SerialPort_PELRETIA_Bootloader();
        var serial = new SerialController(box);
        var item = new Cmdconfig(195, 1, 3, 1500, 1500);
        item.Protocol = protocol;
        item.CmdSendData = new byte[] { 0xFE, 0x01, 0x1A, 0x01, 8, 0, 0, 195 };
        var ack = new byte[] { 0x01, 0x01, 0x1A, 0xFE, 9, 0, 0, 195, 0 };
        int ackSum = ack.Sum(b => b);
        // Byte 6 is still zero when summed, so the sum of all nine bytes is 1+1+26+254+9+0+0+195+0
        // = 486, and (255 − 486) & 0xFF gives 25.
        ack[6] = (byte)((255 - ackSum) & 0xFF);
        serial.recvBufferli.AddRange(ack.Take(4));
        var process = typeof(SerialController).GetMethod("TryProcessNormalReceiveBuffer", BindingFlags.Instance | BindingFlags.NonPublic);
        // At this point only the first four of the nine bytes are in the buffer.
        process.Invoke(serial, new object[] { item });
        Check(!item.CmdReceiveStatus, "fragmented ACK waits for complete frame");
        serial.recvBufferli.AddRange(ack.Skip(4));
        // This runs on a pool thread with a 2 s limit, so matching must not wait on the unpumped
        // UI thread or the full log queue.
        var asyncResult = Task.Run(() => process.Invoke(serial, new object[] { item }));
        Check(asyncResult.Wait(2000) && item.CmdReceiveStatus, "ACK matches while UI is not pumping and log queue is saturated");

        // This command differs from the first only in its second byte, so the same acknowledgement
        // must not satisfy it.
        var wrong = new Cmdconfig(195, 2, 3, 1500, 1500);
        wrong.Protocol = protocol;
        wrong.CmdSendData = new byte[] { 0xFE, 0x02, 0x1A, 0x01, 8, 0, 0, 195 };
        serial.recvBufferli.AddRange(ack);
        process.Invoke(serial, new object[] { wrong });
        Check(!wrong.CmdReceiveStatus, "wrong sequence remains rejected");

        RuningLog.Clear();
        int value = -1, calls = 0;
        for (int i = 0; i < 1000; i++) {
            // The for loop shares one i across iterations, so each lambda needs its own copy;
            // without it every closure would see 1000.
            int snapshot = i;
            RuningLog.PostLatest("progress", () => { value = snapshot; calls++; });
        }
        RuningLog.Flush();
        Check(value == 999 && calls == 1, "progress updates coalesce to latest value");

        RuningLog.SetView(1, "utf-8");
        const string Mixed = "设备启动\r\nMQTT RTC\r\n";
        var bytes = Encoding.UTF8.GetBytes(Mixed);
        // A CJK character takes three bytes in UTF-8, so this two-byte cut falls inside the first
        // character.
        RuningLog.SerialBytes(box, bytes.Take(2).ToArray(), false);
        RuningLog.SerialBytes(box, bytes.Skip(2).ToArray(), false);
        RuningLog.Flush();
        // RichTextBox stores line breaks as "\n", so carriage returns are removed before
        // comparing.
        Check(box.Text.Replace("\r", "") == Mixed.Replace("\r", ""), "UTF8 decoder preserves split Chinese and line breaks");

        RuningLog.Clear();
        RuningLog.SetView(1, "gb18030");
        bytes = Encoding.GetEncoding("gb18030").GetBytes(Mixed);
        // Each GB18030 character here is two bytes, so feeding one byte at a time splits every
        // character.
        for (int i = 0; i < bytes.Length; i++) RuningLog.SerialBytes(box, new[] { bytes[i] }, false);
        RuningLog.Flush();
        Check(box.Text.Replace("\r", "") == Mixed.Replace("\r", ""), "GBK decoder handles byte-wise receive chunks");

        RuningLog.SetView(3, "gb2312");
        bytes = Encoding.GetEncoding("gb2312").GetBytes("RTC时间：星期三\r\n");
        for (int i = 0; i < bytes.Length; i++) RuningLog.SerialBytes(box, new[] { bytes[i] }, false);
        RuningLog.OutputLogsToTheControl(box, new RuningLogConfig("开始升级"), 1);
        RuningLog.Flush();
        Check(box.Text.Contains("RTC时间：星期三") && box.Text.Contains("开始升级"), "mixed mode preserves GB2312 Chinese across byte boundaries and flow logs");
        RuningLog.SetView(0, "gb2312");
        Check(box.Text.Contains("开始升级") && !box.Text.Contains("RTC时间"), "flow view hides serial history");
        RuningLog.SetView(3, "gb2312");
        Check(box.Text.Contains("RTC时间：星期三") && box.Text.Contains("开始升级"), "mixed view restores hidden history");

        RuningLog.Clear();
        RuningLog.SetView(2, "utf-8");
        RuningLog.OutputLogsToTheControl(box, new RuningLogConfig("FLOW-A"), 1);
        RuningLog.SerialBytes(box, Encoding.UTF8.GetBytes("设备\r\n"), false);
        RuningLog.OutputLogsToTheControl(box, new RuningLogConfig("FLOW-B"), 1);
        RuningLog.Flush();
        RuningLog.SetView(3, "utf-8");
        Check(box.Text.IndexOf("FLOW-A") < box.Text.IndexOf("设备") && box.Text.IndexOf("设备") < box.Text.IndexOf("FLOW-B"), "hidden flow and serial data replay in original order");
        // ASCII cannot represent these characters, and redisplaying them in ASCII shows that the
        // stored history is decoded again from its raw bytes.
        RuningLog.SetView(1, "ascii");
        Check(!box.Text.Contains("设备"), "encoding change re-decodes history");
        RuningLog.SetView(1, "utf-8");
        Check(box.Text.Contains("设备"), "encoding switch back restores original text");

        RuningLog.SetView(3, "utf-8");
        RuningLog.SetLevel(1);
        RuningLog.OutputLogsToTheControl(box, new RuningLogConfig("hidden detail"), 0);
        RuningLog.Flush();
        Check(!box.Text.Contains("hidden detail"), "mixed mode hides detailed logs");
        RuningLog.SetView(2, "utf-8");
        RuningLog.SerialBytes(box, new byte[] { 0, 10, 255 }, false);
        RuningLog.SerialBytes(box, new byte[] { 0xFE, 0xC3 }, true);
        RuningLog.Flush();
        Check(box.Text.Contains("RX: 00 0A FF") && box.Text.Contains("TX: FE C3"), "raw HEX shows both directions");
        RuningLog.SetView(0, "utf-8");
        RuningLog.SetLevel(1);
        RuningLog.OutputLogsToTheControl(box, new RuningLogConfig("hidden"), 0);
        RuningLog.Flush();
        // The record logged at level 0 earlier must still be absent when view 0 is shown at level
        // 1.
        Check(!box.Text.Contains("hidden detail"), "normal flow view hides detailed logs");
        RuningLog.SetLevel(0);
        RuningLog.SetView(4, "utf-8");
        // After the level returns to 0, view 4 shows the level-0 record again, so it was kept even
        // while hidden.
        Check(box.Text.Contains("hidden detail"), "detailed flow restores retained detail records");

        // 400,000 characters exceeds 262,144; the upper bound 4 << 20 is 4,194,304.
        RuningLog.OutputLogsToTheControl(box, new RuningLogConfig(new string('Z', 400000)), 1);
        RuningLog.Flush();
        Check(box.TextLength > 262144 && box.TextLength <= 4 << 20, "display retains more than old text capacity");
        for (int i = 0; i < 2000; i++) RuningLog.OutputLogsToTheControl(box, new RuningLogConfig(payload), 1);
        while (displayCount() > 0) RuningLog.Flush();
        Check(box.TextLength > 262144 && box.TextLength <= 4 << 20, "long-running rendered text uses expanded capacity");
        // 5 << 20 is 5,242,880 characters, larger than the display cap by itself.
        RuningLog.OutputLogsToTheControl(box, new RuningLogConfig(new string('L', 5 << 20)), 1);
        while (displayCount() > 0) RuningLog.Flush();
        Check(box.TextLength <= 4 << 20, "oversized render remains bounded by expanded cap");

        RuningLog.Clear();
        Check(displayCount() == 0 && box.TextLength == 0, "clear removes both displayed and pending records");
        // Each byte is written as a space followed by two uppercase hex digits.
        Check((string)DataProcessing.ByteToString2(new byte[] { 0, 10, 255 }) == " 00 0A FF", "HEX formatting remains compatible");

        RuningLog.Detach();
        ((System.Threading.Timer)typeof(SerialController).GetField("m_NormalReceiveTimer", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(serial)).Dispose();
        box.Dispose();
    }
}
