/*
 * Launches the tool's main form filled with sample content. Main points assembly loading at a
 * local build folder, then Run shows the form; once it is shown, Run applies the theme by
 * reflection, adds a grid row and writes sample serial text and coloured log lines. Any exception
 * reaches Main, which prints it and sets exit code 1.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using _485_BurningTool;

class WorkspacePreview
{
    static Assembly Resolve(string name)
    {
        string assemblyName = new AssemblyName(name).Name;
        // The path is relative to the current directory, and only the tool itself is an .exe. For
        // example, "485_BurningTool, Version=…" maps to build/485_BurningTool.exe. Returning null
        // lets the normal load failure happen.
        string path = Path.GetFullPath("build/" + assemblyName + (assemblyName == "485_BurningTool" ? ".exe" : ".dll"));
        return File.Exists(path) ? Assembly.LoadFrom(path) : null;
    }

    [STAThread]
    static void Main()
    {
        // Registered before Run so the tool's types can be found when Run first needs them.
        AppDomain.CurrentDomain.AssemblyResolve += delegate(object o, ResolveEventArgs e) { return Resolve(e.Name); };
        try
        {
            // Exceptions on the UI thread then leave Application.Run and reach the catch below.
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException);
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Run();
        }
        catch (Exception ex)
        {
            Console.WriteLine(ex.GetType().FullName + ": " + ex.Message);
            Environment.ExitCode = 1;
        }
    }

    static void Run()
    {
        // Mock data only; no serial port is opened.
        using (Form1 form = new Form1())
        {
            form.Shown += delegate
            {
                form.Text = "485 工具界面预览 · 模拟数据，未连接串口";
                // The private method is looked up by name; if it is absent, theme is null and
                // Invoke throws.
                MethodInfo theme = typeof(Form1).GetMethod("ApplyWorkspaceTheme", BindingFlags.Instance | BindingFlags.NonPublic);
                theme.Invoke(form, new object[] { true });

                // Find searches nested controls, and [0] throws if no match exists.
                DataGridView grid = (DataGridView)form.Controls.Find("DataGridView1", true)[0];
                // The order of the values must match the grid's column order.
                grid.Rows.Add(1, true, 1, 26, "C1P_A04_261026", "APP", "待升级", 4, 3, "DC3262BDC7AC");

                RichTextBox output = (RichTextBox)form.Controls.Find("RText_OutputText", true)[0];
                RuningLog.SerialBytes(output, Encoding.GetEncoding("gb2312").GetBytes("串口文本示例 / Serial output\r\n[16:35:12] 设备运行正常，等待控制指令\r\n[16:35:13] 当前场景：16，设备数量：1\r\n[16:35:14] MQTT 状态上报成功\r\n\r\n"), false);
                RuningLog.OutputLogsToTheControl(output, new RuningLogConfig("流程：开始搜索设备", Color.Black), 1);
                RuningLog.OutputLogsToTheControl(output, new RuningLogConfig("发送：FE 01 1A 01 08 00", Color.DarkGreen), 1);
                RuningLog.OutputLogsToTheControl(output, new RuningLogConfig("接收：01 01 1A FE 09 00", Color.Blue), 1);
                RuningLog.OutputLogsToTheControl(output, new RuningLogConfig("错误提示示例：等待回复超时", Color.Red), 1);
                RuningLog.Flush();
            };
            Application.Run(form);
        }
    }
}
