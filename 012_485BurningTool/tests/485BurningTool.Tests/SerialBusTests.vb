' Jobs over the serial link, run against the bootloader device stand-in (stubs/BootloaderDevice)
' on one end of a socat pty pair while the main window opens the other end.
Imports System.Diagnostics
Imports System.Reflection
Imports _485_BurningTool

Module SerialBusTests
    Private ReadOnly StubPath As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../../stubs/BootloaderDevice/bin/Debug/net48/BootloaderDevice.exe"))

    ''' <summary>Starts socat and the stand-in with the given devices; returns the tool's end of the pair.</summary>
    Private Function StartBus(processes As List(Of Process), ParamArray devices As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "485bus-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim toolEnd = Path.Combine(folder, "tool"), deviceEnd = Path.Combine(folder, "device")
        processes.Add(Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={toolEnd} pty,raw,echo=0,link={deviceEnd}") With {.UseShellExecute = False}))
        WaitFor(Function() File.Exists(toolEnd) AndAlso File.Exists(deviceEnd), 5000)
        processes.Add(Process.Start(New ProcessStartInfo("mono", $"""{StubPath}"" {deviceEnd} {String.Join(" ", devices)}") With {.UseShellExecute = False}))
        Threading.Thread.Sleep(1000)
        Return toolEnd
    End Function

    Private Function WaitFor(condition As Func(Of Boolean), milliseconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    Private Function Find(Of T As Control)(form As Form, name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    Sub SearchFindsDevices()
        Dim processes As New List(Of Process)()
        Try
            Dim port = StartBus(processes, "26:1:DC3262BDC7AC:RCU_A", "26:2")
            Using form As New Form1()
                form.Show()
                Application.DoEvents()
                Find(Of ComboBox)(form, "Cbo_Port").Text = port
                ' Device type and address range are hexadecimal: type 1A is 26, addresses 1 and 2.
                Find(Of TextBox)(form, "l_DeviceType").Text = "1A"
                Find(Of TextBox)(form, "Txt_startaddr").Text = "1"
                Find(Of TextBox)(form, "Txt_stopaddr").Text = "2"
                Find(Of Button)(form, "Btn_OpenPort").PerformClick()
                Check(WaitFor(Function() Find(Of Button)(form, "Btn_OpenPort").Text = "断开串口", 3000), "the pty does not open")
                Find(Of Button)(form, "Btn_Search").PerformClick()
                Dim grid = Find(Of DataGridView)(form, "DataGridView1")
                Check(WaitFor(Function() grid.Rows.Count = 2, 30000), $"search found {grid.Rows.Count} devices, not 2")
                Dim first = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells(2).Value) = 1)
                Check(CInt(first.Cells(3).Value) = 26 AndAlso CStr(first.Cells(9).Value) = "DC3262BDC7AC" AndAlso CStr(first.Cells(4).Value) = "RCU_A", "the search reply is misread")
                Find(Of Button)(form, "Btn_Search").PerformClick()
                ' Lets the worker finish its step, which may update the window, before it closes.
                WaitFor(Function() False, 1000)
                form.Close()
            End Using
        Finally
            For Each p In processes
                If Not p.HasExited Then p.Kill()
            Next
        End Try
    End Sub
End Module
