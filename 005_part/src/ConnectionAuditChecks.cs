/*
 * Drives the connection screen of Form1 through reflection with a simulated transmitter, running
 * scenarios in a fixed order where each step relies on the fake's state left by the one before.
 * Run puts a FakeTransmitter into the form's protocol entity and sets the port and baud text. It
 * then calls the private open routine through the open delegate and checks the button caption and
 * control enablement. Check throws on the first failed condition, which Main catches and reports
 * with exit code 1.
 */
using System;
using System.IO;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using _485_BurningTool;

/// <summary>
/// Sequential UI regression: every parse/open return is checked and the button
/// reflects the actual transmitter state, including failures and an exception.
/// </summary>
internal class ConnectionAuditChecks
{
    private static readonly BindingFlags flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
    /// <summary>
    /// Public flags choose the outcome of each call, and the counters let steps prove whether an
    /// open or close was attempted; Opened is the port state that both status queries report.
    /// </summary>
    private sealed class FakeTransmitter : Transmitter
    {
        public bool ParametersSucceed = true; public bool OpenSucceeds = true; public bool ThrowOpen;
        public bool Opened; public int OpenCalls, CloseCalls;
        public override bool SetTransmitterParameter(params object[] args) { return ParametersSucceed; }
        /// <summary>
        /// The counter rises before the throw, so an open that throws still counts as an attempt.
        /// </summary>
        public override bool OpenTransmitter() { OpenCalls++; if (ThrowOpen) throw new IOException("simulated occupied port"); Opened = OpenSucceeds; return OpenSucceeds; }
        public override void CloseTransmitter() { CloseCalls++; Opened = false; }
        public override bool GetTransmitterStatus() { return Opened; } public override bool IsTransmitter() { return Opened; }
        public override void ClearReadData() {} public override void ClearSendData() {}
        public override void SendData(Cmdconfig x) {} public override bool SendData(byte[] x) { return true; }
        public override Cmdconfig ReceiveData(Cmdconfig x) { return x; }
    }
    /// <summary>
    /// Exceptions raised inside methods called through Invoke arrive wrapped in
    /// TargetInvocationException, so unwrapping reports the real failure.
    /// </summary>
    [STAThread] private static void Main() { try { Run(); } catch (Exception ex) { if (ex is TargetInvocationException) ex = ex.InnerException; Console.WriteLine(ex.GetType().FullName + ": " + ex.Message); Environment.ExitCode = 1; } }
    private static void Check(bool ok, string label) { if (!ok) throw new Exception(label); Console.WriteLine("PASS " + label); }
    private static Control C(Form1 form, string n) { return (Control)typeof(Form1).GetProperty(n, flags).GetValue(form, null); }
    private static void Run()
    {
        Form1 form = new Form1();
        try
        {
            // The constructor is skipped, so no field is set apart from the transmitter assigned
            // next.
            CommunicationProtocolEntity cp = (CommunicationProtocolEntity)FormatterServices.GetUninitializedObject(typeof(CommunicationProtocolEntity));
            FakeTransmitter fake = new FakeTransmitter(); cp.m_Transmitter = fake;
            typeof(Form1).GetField("m_CommunicationFlow", flags).SetValue(form, cp);
            ComboBox port = (ComboBox)C(form, "Cbo_Port"); port.Items.Add("COM1"); port.Text = "COM1";
            ComboBox baud = (ComboBox)C(form, "Cbo_Baud"); baud.Text = "512000"; Button button = (Button)C(form, "Btn_OpenPort");
            // The reason comes back through the out parameter, read from a[0] after Invoke.
            Func<bool> open = delegate { object[] a = new object[]{null}; bool ok = (bool)typeof(Form1).GetMethod("TryOpenConfiguredConnection", flags).Invoke(form, a); Check(ok || !string.IsNullOrWhiteSpace((string)a[0]), "failed connection supplies one reason"); return ok; };

            fake.ParametersSucceed=false; Check(!open() && fake.OpenCalls==0 && button.Text=="打开连接" && port.Enabled, "parameter failure does not open or claim a connected state");
            fake.ParametersSucceed=true; fake.OpenSucceeds=false; Check(!open() && button.Text=="打开连接" && port.Enabled, "open failure leaves controls disconnected");
            fake.OpenSucceeds=true; Check(open() && button.Text=="关闭连接" && !port.Enabled && !baud.Enabled, "success updates controls from actual open state");
            // The caption is stale while the fake is still open from the previous step, so the
            // handler must close rather than open.
            button.Text="打开连接"; int opens=fake.OpenCalls; typeof(Form1).GetMethod("Btn_OpenPort_Click", flags).Invoke(form, new object[]{button, EventArgs.Empty});
            Check(fake.CloseCalls==1 && !fake.Opened && fake.OpenCalls==opens && button.Text=="打开连接", "close action uses actual port status even if caption is stale");
            // An unchanged open count proves the port was never touched.
            baud.Text="invalid"; opens=fake.OpenCalls; Check(!open() && fake.OpenCalls==opens, "invalid baud is rejected without touching a port");
            baud.Text="512000"; fake.ThrowOpen=true; Check(!open() && button.Text=="打开连接" && port.Enabled, "open exception leaves truthful disconnected controls");
            // Clearing ThrowOpen shows a later open succeeds after every earlier failure.
            fake.ThrowOpen=false; Check(open(), "connection recovers after previous failures");
        }
        finally { if (form != null) form.Dispose(); }
    }
}
