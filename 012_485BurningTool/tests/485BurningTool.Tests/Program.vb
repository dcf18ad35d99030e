' Runs each test in turn and prints PASS or FAIL with the reason; the exit code is the number of
' failures, so the test command stops on any of them.
Imports _485_BurningTool

Module Program
    ''' <summary>
    ''' Run adds one for each failed test, and Main returns the total as the exit code.
    ''' </summary>
    Private failures As Integer

    ''' <summary>
    ''' Every exception is caught here, so a failed test does not stop the later ones; ex.ToString
    ''' adds the stack trace to the reason.
    ''' </summary>
    Private Sub Run(name As String, test As Action)
        Try
            test()
            Console.WriteLine("PASS " & name)
        Catch ex As Exception
            failures += 1
            Console.WriteLine("FAIL " & name & ": " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Throws a plain Exception whose text Run prints as the reason for FAIL.
    ''' </summary>
    Friend Sub Check(ok As Boolean, text As String)
        If Not ok Then Throw New Exception(text)
    End Sub

    ''' <summary>
    ''' Polls every 20 ms and runs Application.DoEvents between checks, so timers and control events
    ''' on this thread keep running. A condition already true returns True at once.
    ''' WaitFor(Function() False, n) never succeeds and serves as an n-millisecond pause that keeps
    ''' events flowing.
    ''' </summary>
    Friend Function WaitFor(condition As Func(Of Boolean), milliseconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Searches child controls at every depth and takes the first match. With no match, index 0
    ''' throws; a control of another type fails the DirectCast.
    ''' </summary>
    Friend Function Find(Of T As Control)(form As Control, name As String) As T
        Return DirectCast(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' The test windows, dialogs and message boxes run on this thread, which Windows Forms needs in
    ''' the single-threaded apartment.
    ''' </summary>
    <STAThread>
    Function Main() As Integer
        ' The tests run in this order on one thread, each on its own new window; state a test
        ' leaves behind, such as the profile file or saved settings, is what the next test finds.
        Run("main window opens and closes", AddressOf MainWindowTests.OpensAndCloses)
        Run("profile store seeds, round-trips and keeps unknown fields", AddressOf DeviceProfileTests.SeedsAndRoundTrips)
        Run("profile store refuses duplicate types and uneven blocks", AddressOf DeviceProfileTests.RefusesInvalidDocuments)
        Run("search over the serial link lists the stand-in devices", AddressOf SerialBusTests.SearchFindsDevices)
        Run("upgrade writes the firmware to the selected device", AddressOf SerialBusTests.UpgradeWritesFirmware)
        Run("boot search lists the stand-in devices", AddressOf SerialBusTests.BootSearchFindsDevices)
        Run("group upgrade writes the firmware to every device of the type", AddressOf SerialBusTests.GroupUpgradeWritesEveryDevice)
        Run("advanced commands and raw hex reach the device", AddressOf SerialBusTests.AdvancedCommandsReachTheDevice)
        Run("search over the network link lists the bridge's devices", AddressOf NetworkBusTests.SearchFindsDevices)
        Run("boot search over the network link", AddressOf NetworkBusTests.BootSearchFindsDevices)
        Run("upgrade over the network link writes the selected device", AddressOf NetworkBusTests.UpgradeWritesFirmware)
        Run("group upgrade over the network link writes every device", AddressOf NetworkBusTests.GroupUpgradeWritesEveryDevice)
        Run("profile editor stores changes and drops cancelled ones", AddressOf WorkspaceTests.ProfileEditorKeepsChanges)
        Run("view commands show and hide their areas", AddressOf WorkspaceTests.ViewCommandsShowTheirAreas)
        Run("log filter and pause", AddressOf WorkspaceTests.LogFilterAndPause)
        Run("settings are kept between runs", AddressOf WorkspaceTests.SettingsKeptBetweenRuns)
        Run("search frame carries its length and checksum; replies are checked", AddressOf ProtocolTests.ChecksumAndHex)
        Run("reply wait and flash write end on their own", AddressOf ProtocolTests.WaitsEndOnTheirOwn)
        ' A return value of 0 means every test passed.
        Console.WriteLine($"{failures} failed")
        Return failures
    End Function
End Module
