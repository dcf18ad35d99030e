' Jobs over the network link, run against the UDP bridge stand-in (stubs/UdpBridge), which serves
' the same bus devices as the serial stand-in on 127.0.0.1.
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports _485_BurningTool

Module NetworkBusTests
    Private ReadOnly BridgePath As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../../stubs/UdpBridge/bin/Debug/net48/UdpBridge.exe"))

    ''' <summary>The bridge's lines: each frame it receives and sends, bus frames included.</summary>
    Private bridgeOutput As Concurrent.ConcurrentQueue(Of String)

    Private Function FreePort() As Integer
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return DirectCast(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    ''' <summary>Starts the bridge with the given devices, opens the network tab pointed at it, and runs the test.</summary>
    Private Sub RunOnBridge(test As Action(Of Form1), ParamArray devices As String())
        Dim bridgePort = FreePort()
        bridgeOutput = New Concurrent.ConcurrentQueue(Of String)()
        Dim bridge = SerialBusTests.StartStandIn(BridgePath, $"{bridgePort} {String.Join(" ", devices)}", bridgeOutput)
        Try
            Threading.Thread.Sleep(1000)
            Using form As New Form1()
                Try
                    form.Show()
                    Application.DoEvents()
                    Find(Of TabControl)(form, "Tab_SerialSettings").SelectedIndex = 1
                    Find(Of ComboBox)(form, "CboLocalIp").Text = "127.0.0.1"
                    Find(Of NumericUpDown)(form, "NudLocalPort").Value = FreePort()
                    Find(Of ComboBox)(form, "CboLongIP").Text = "127.0.0.1"
                    Find(Of NumericUpDown)(form, "NudRemotePort").Value = bridgePort
                    SerialBusTests.OpenWithRange(form, "the network link")
                    test(form)
                Finally
                    Find(Of TabControl)(form, "Tab_SerialSettings").SelectedIndex = 0
                    form.Close()
                End Try
            End Using
        Finally
            If Not bridge.HasExited Then bridge.Kill()
        End Try
    End Sub

    ''' <summary>Runs the search of the given button and waits for the expected rows.</summary>
    Private Function Search(form As Form1, expectedRows As Integer, Optional searchButton As String = "Btn_Search") As DataGridView
        Find(Of Button)(form, searchButton).PerformClick()
        Dim grid = Find(Of DataGridView)(form, "DataGridView1")
        Check(WaitFor(Function() grid.Rows.Count = expectedRows, 30000), $"{searchButton} found {grid.Rows.Count} devices, not {expectedRows}")
        Find(Of Button)(form, searchButton).PerformClick()
        WaitFor(Function() False, 1000)
        Return grid
    End Function

    Sub SearchFindsDevices()
        RunOnBridge(Sub(form) Search(form, 2), "26:1", "26:2")
    End Sub

    Sub BootSearchFindsDevices()
        RunOnBridge(Sub(form) Search(form, 2, "btn_Reload"), "26:1", "26:2")
    End Sub

    ''' <summary>Upgrades one of two devices; "升级完成" follows the device's own CRC check of every block.</summary>
    Sub UpgradeWritesFirmware()
        RunOnBridge(Sub(form) SerialBusTests.UpgradeAndCheck(form, Search(form, 2)), "26:1", "26:2")
    End Sub

    ''' <summary>
    ''' The group upgrade through the bridge reaches every device of the type; each device's own
    ''' CRC check of the written blocks (its C9 reply with status 0) shows its flash holds the file.
    ''' </summary>
    Sub GroupUpgradeWritesEveryDevice()
        RunOnBridge(Sub(form) SerialBusTests.GroupUpgradeAndCheck(form, Search(form, 2), bridgeOutput), "26:1", "26:2")
    End Sub
End Module
