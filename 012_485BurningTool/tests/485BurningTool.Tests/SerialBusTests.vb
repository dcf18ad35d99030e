' Jobs over the serial link, run against the bootloader device stand-in (stubs/BootloaderDevice)
' on one end of a socat pty pair while the main window opens the other end.
Imports System.Diagnostics
Imports _485_BurningTool

Module SerialBusTests
    Private ReadOnly StubPath As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../../stubs/BootloaderDevice/bin/Debug/net48/BootloaderDevice.exe"))

    ''' <summary>The stand-in's lines: each frame it receives ("RX ..") and each reply it sends ("TX ..").</summary>
    Private deviceOutput As Concurrent.ConcurrentQueue(Of String)

    ''' <summary>Starts socat and the stand-in with the given devices; returns the tool's end of the pair.</summary>
    Private Function StartBus(processes As List(Of Process), ParamArray devices As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "485bus-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim toolEnd = Path.Combine(folder, "tool"), deviceEnd = Path.Combine(folder, "device")
        processes.Add(Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={toolEnd} pty,raw,echo=0,link={deviceEnd}") With {.UseShellExecute = False}))
        WaitFor(Function() File.Exists(toolEnd) AndAlso File.Exists(deviceEnd), 5000)
        processes.Add(StartStandIn(StubPath, $"{deviceEnd} {String.Join(" ", devices)}", deviceOutput))
        Threading.Thread.Sleep(1000)
        Return toolEnd
    End Function

    ''' <summary>Starts a stand-in under Mono, collecting each line it prints.</summary>
    Friend Function StartStandIn(program As String, arguments As String, lines As Concurrent.ConcurrentQueue(Of String)) As Process
        Dim standIn As New Process With {.StartInfo = New ProcessStartInfo("mono", $"""{program}"" {arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        AddHandler standIn.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then lines.Enqueue(e.Data)
        standIn.Start()
        standIn.BeginOutputReadLine()
        Return standIn
    End Function

    ''' <summary>Opens the pty with device type 26 and the address range 1 and 2.</summary>
    Private Sub OpenPort(form As Form1, port As String)
        form.Show()
        Application.DoEvents()
        Find(Of ComboBox)(form, "Cbo_Port").Text = port
        OpenWithRange(form, "the pty")
    End Sub

    ''' <summary>Sets device type 26 and the address range 1 and 2, then opens the chosen link.</summary>
    Friend Sub OpenWithRange(form As Form1, link As String)
        ' Device type and address range are hexadecimal: type 1A is 26, addresses 1 and 2.
        Find(Of TextBox)(form, "l_DeviceType").Text = "1A"
        Find(Of TextBox)(form, "Txt_startaddr").Text = "1"
        Find(Of TextBox)(form, "Txt_stopaddr").Text = "2"
        Find(Of Button)(form, "Btn_OpenPort").PerformClick()
        Check(WaitFor(Function() Find(Of Button)(form, "Btn_OpenPort").Text = "断开串口", 3000), $"{link} does not open")
    End Sub

    ''' <summary>Opens the pty, runs the search of the given button and waits for the expected rows.</summary>
    Private Function OpenAndSearch(form As Form1, port As String, expectedRows As Integer, Optional searchButton As String = "Btn_Search") As DataGridView
        OpenPort(form, port)
        Find(Of Button)(form, searchButton).PerformClick()
        Dim grid = Find(Of DataGridView)(form, "DataGridView1")
        Check(WaitFor(Function() grid.Rows.Count = expectedRows, 30000), $"{searchButton} found {grid.Rows.Count} devices, not {expectedRows}")
        ' Stops the search and lets the worker finish its step.
        Find(Of Button)(form, searchButton).PerformClick()
        WaitFor(Function() False, 1000)
        Return grid
    End Function

    Private Sub RunOnBus(test As Action(Of Form1, String), ParamArray devices As String())
        Dim processes As New List(Of Process)()
        deviceOutput = New Concurrent.ConcurrentQueue(Of String)()
        Try
            Dim port = StartBus(processes, devices)
            Using form As New Form1()
                test(form, port)
                form.Close()
            End Using
        Finally
            For Each p In processes
                If Not p.HasExited Then p.Kill()
            Next
        End Try
    End Sub

    Sub SearchFindsDevices()
        RunOnBus(Sub(form, port)
                     Dim value As Integer
                     Check(Not form.GetinputTextToint("100000000", value), "a hex value past eight digits is taken as a number")
                     Dim grid = OpenAndSearch(form, port, 2)
                     Dim first = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells(2).Value) = 1)
                     Check(CInt(first.Cells(3).Value) = 26 AndAlso CStr(first.Cells(9).Value) = "DC3262BDC7AC" AndAlso CStr(first.Cells(4).Value) = "RCU_A", "the search reply is misread")
                     Check(CStr(first.Cells(5).Value) = "APP", "a device running its application is not shown as APP")
                 End Sub, "26:1:DC3262BDC7AC:RCU_A", "26:2")
    End Sub

    ''' <summary>
    ''' Upgrades one of two devices with an Intel HEX file. The run ends with the device's own CRC
    ''' check of every block and a jump back to the application, so "升级完成" means its flash
    ''' holds the file. Its lines end in a bare line feed.
    ''' </summary>
    Sub UpgradeWritesFirmware()
        RunOnBus(Sub(form, port) UpgradeAndCheck(form, OpenAndSearch(form, port, 2), vbLf), "26:1", "26:2")
    End Sub

    ''' <summary>Upgrades the device at address 2 of the two listed and checks that only it ends "升级完成".</summary>
    Friend Sub UpgradeAndCheck(form As Form1, grid As DataGridView, Optional lineEnd As String = vbCrLf)
        Dim target = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells(2).Value) = 2)
        target.Cells(1).Value = True
        Find(Of TextBox)(form, "Tb_HexFilePath").Text = WriteHexFile(5000, lineEnd)
        Find(Of Button)(form, "Btn_Upgrade").PerformClick()
        Check(WaitFor(Function() CStr(target.Cells(6).Value) = "升级完成", 60000), $"the upgrade ends at '{target.Cells(6).Value}'")
        Dim other = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells(2).Value) = 1)
        Check(other.Cells(6).Value Is Nothing, "an unselected device was upgraded")
        WaitFor(Function() Find(Of Button)(form, "Btn_Upgrade").Text = "升级设备", 5000)
    End Sub

    ''' <summary>The boot search sends at the boot baud rate, addressed and then as a group, and lists what answers.</summary>
    Sub BootSearchFindsDevices()
        RunOnBus(Sub(form, port) OpenAndSearch(form, port, 2, "btn_Reload"), "26:1", "26:2")
    End Sub

    ''' <summary>
    ''' The group upgrade broadcasts one firmware to every device of the type; each device's own
    ''' CRC check of the written blocks (its C9 reply with status 0) shows its flash holds the file.
    ''' </summary>
    Sub GroupUpgradeWritesEveryDevice()
        RunOnBus(Sub(form, port) GroupUpgradeAndCheck(form, OpenAndSearch(form, port, 2), deviceOutput), "26:1", "26:2")
    End Sub

    ''' <summary>
    ''' Ticks every row and runs the group upgrade; then each device at address 1 and 2 must have
    ''' answered its CRC check with status 0, as the stand-in's reply lines ("TX ..") show.
    ''' </summary>
    Friend Sub GroupUpgradeAndCheck(form As Form1, grid As DataGridView, standInLines As IEnumerable(Of String))
        For Each row As DataGridViewRow In grid.Rows
            row.Cells(1).Value = True
        Next
        Find(Of TextBox)(form, "Tb_HexFilePath").Text = WriteHexFile(5000)
        Find(Of Button)(form, "Button1").PerformClick()
        Check(WaitFor(Function() Find(Of Button)(form, "Button1").Text = "群组升级", 120000), "the group upgrade does not end")
        For Each address In {"01", "02"}
            Check(standInLines.Any(Function(line) line.StartsWith($"TX {address}-") AndAlso line.Split("-"c)(7) = "C9" AndAlso line.Split("-"c)(8) = "00"),
                  $"device {address} did not pass its CRC check")
        Next
    End Sub

    ''' <summary>
    ''' The advanced panel's single commands each send one frame built from their fields, and the
    ''' raw hex box sends its bytes unchanged; the device answers each.
    ''' </summary>
    Sub AdvancedCommandsReachTheDevice()
        RunOnBus(Sub(form, port)
                     OpenPort(form, port)
                     Find(Of Button)(form, "AdvancedSettingsToggle").PerformClick()
                     Application.DoEvents()
                     Find(Of TextBox)(form, "TextBox1").Text = "10"
                     Find(Of TextBox)(form, "TextBox2").Text = "4"
                     Find(Of TextBox)(form, "TextBox3").Text = "1"
                     Find(Of ComboBox)(form, "Cbo_Baud").Text = "9600"
                     ' Read flash at &H10 for 4 bytes, jump to the bootloader, set the app baud
                     ' rate 9600 (sent as 96) with wait time 10.
                     For Each sent In {("ReadDevbtn", "C4-10-00-00-00-00-04"), ("Button2", "C1-01"), ("Button4", "C2-60-00-0A-00")}
                         Find(Of Button)(form, sent.Item1).PerformClick()
                         Check(WaitFor(Function() deviceOutput.Any(Function(line) line.StartsWith("RX 00-") AndAlso line.EndsWith(sent.Item2)), 5000),
                               $"{sent.Item1} did not send {sent.Item2}")
                         WaitFor(Function() False, 500)
                     Next
                     Find(Of TextBox)(form, "TextBox7").Text = "00 22 1A 01" & vbCrLf & "09 00 F6 C1 02"
                     Find(Of Button)(form, "Button10").PerformClick()
                     Check(WaitFor(Function() deviceOutput.Contains("TX 01-02-1A-00-09-00-18-C1-00"), 5000), "the raw hex frame got no answer")
                 End Sub, "26:1")
    End Sub

    ''' <summary>Writes pseudo-random firmware of the given size as Intel HEX records of 16 bytes, each line ended by lineEnd.</summary>
    Private Function WriteHexFile(size As Integer, Optional lineEnd As String = vbCrLf) As String
        Dim random As New Random(size)
        Dim lines As New List(Of String)()
        For address = 0 To size - 1 Step 16
            Dim record As New List(Of Byte) From {CByte(Math.Min(16, size - address)), CByte(address >> 8), CByte(address And &HFF), 0}
            For i = 1 To record(0)
                record.Add(CByte(random.Next(256)))
            Next
            record.Add(CByte((256 - (record.Sum(Function(b) CInt(b)) And &HFF)) And &HFF))
            lines.Add(":" & String.Concat(record.Select(Function(b) b.ToString("X2"))))
        Next
        lines.Add(":00000001FF")
        Dim file = Path.Combine(Path.GetTempPath(), "485firmware-" & Guid.NewGuid().ToString("N") & ".hex")
        IO.File.WriteAllText(file, String.Join(lineEnd, lines) & lineEnd)
        Return file
    End Function
End Module
