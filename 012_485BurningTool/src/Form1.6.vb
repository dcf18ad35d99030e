' Keeps the form's serial port, baud, address, timeout and protocol fields across sessions by
' flattening them into a string dictionary, which is stored as one JSON setting; it also fills the
' port and protocol lists and opens or closes the connection. LoadSettings deserializes the
' dictionary and refreshes the port list, then restores in layers: a recursive pass over every
' control, a pass over the tool strip items, an explicit per-field pass, and last a set of
' fallbacks. The fallbacks come from unprefixed index keys and single My.Settings values, and
' apply only where no prefixed value exists. SaveSettings runs on FormClosing and writes the same
' layers back in the same order before serializing and calling My.Settings.Save. The protocol
' combo holds "value|description" strings that the selection handler splits to choose the protocol
' on m_CommunicationFlow, which must already be created.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks the control tree depth first and applies any saved "control:" value by control type. A
    ''' control with no saved value is left unchanged, but its children are still visited. Types not
    ''' listed below are skipped.
    ''' </summary>
    Private Sub RestoreControlSettings(controls As Control.ControlCollection)
        For Each ctrl As Control In controls
            Dim savedValue = GetConfigValue($"{ControlSettingPrefix}{ctrl.Name}")

            If savedValue IsNot Nothing Then
                If TypeOf ctrl Is TextBox AndAlso Not (TypeOf ctrl Is RichTextBox) Then
                    DirectCast(ctrl, TextBox).Text = savedValue

                ElseIf TypeOf ctrl Is ComboBox Then
                    Dim cbo = DirectCast(ctrl, ComboBox)
                    ' Exact text match comes first. If the text is not in the list, an editable
                    ' combo keeps the saved text, while a DropDownList combo, which cannot show
                    ' free text, is cleared. Example: saved "115200" with items 9600 and 115200
                    ' selects index 1.
                    Dim indexByText = cbo.FindStringExact(savedValue)
                    If indexByText >= 0 Then
                        cbo.SelectedIndex = indexByText
                    ElseIf cbo.DropDownStyle <> ComboBoxStyle.DropDownList Then
                        cbo.Text = savedValue
                    Else
                        cbo.SelectedIndex = -1
                        cbo.Text = String.Empty
                    End If

                ElseIf TypeOf ctrl Is CheckBox Then
                    Dim checkedState As Boolean
                    ' Text that does not parse as a Boolean is ignored, so the designer state
                    ' stays.
                    If Boolean.TryParse(savedValue, checkedState) Then
                        DirectCast(ctrl, CheckBox).Checked = checkedState
                    End If

                ElseIf TypeOf ctrl Is NumericUpDown Then
                    Dim numericValue As Decimal
                    If Decimal.TryParse(savedValue, numericValue) Then
                        Dim numeric = DirectCast(ctrl, NumericUpDown)
                        ' Clamps the value before assigning it, because NumericUpDown.Value throws
                        ' outside Minimum..Maximum. Example: saved 70000 with Maximum 65535
                        ' becomes 65535.
                        If numericValue < numeric.Minimum Then
                            numericValue = numeric.Minimum
                        End If
                        If numericValue > numeric.Maximum Then
                            numericValue = numeric.Maximum
                        End If
                        numeric.Value = numericValue
                    End If

                ElseIf TypeOf ctrl Is TabControl Then
                    Dim selectedIndex As Integer
                    ' Only an index inside the current tab count is applied, so a saved tab that
                    ' no longer exists leaves the selection as it is.
                    If Integer.TryParse(savedValue, selectedIndex) AndAlso selectedIndex >= 0 AndAlso selectedIndex < DirectCast(ctrl, TabControl).TabPages.Count Then
                        DirectCast(ctrl, TabControl).SelectedIndex = selectedIndex
                    End If
                End If
            End If

            ' Recursion reaches controls inside panels, group boxes and tab pages, which are not
            ' in the form's top-level Controls collection.
            If ctrl.HasChildren Then
                RestoreControlSettings(ctrl.Controls)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves the Text of each ToolStripComboBox and ToolStripTextBox under "tool:" plus its Name;
    ''' buttons and other item kinds are skipped. It is not recursive, so only items directly in the
    ''' given collection are covered.
    ''' </summary>
    Private Sub SaveToolStripSettings(items As ToolStripItemCollection)
        For Each item As ToolStripItem In items
            If TypeOf item Is ToolStripComboBox Then
                SetConfigValue($"{ToolStripSettingPrefix}{item.Name}", DirectCast(item, ToolStripComboBox).Text)
            ElseIf TypeOf item Is ToolStripTextBox Then
                SetConfigValue($"{ToolStripSettingPrefix}{item.Name}", DirectCast(item, ToolStripTextBox).Text)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Mirror of SaveToolStripSettings, using the same three-way combo rules as
    ''' RestoreControlSettings.
    ''' </summary>
    Private Sub RestoreToolStripSettings(items As ToolStripItemCollection)
        For Each item As ToolStripItem In items
            Dim savedValue = GetConfigValue($"{ToolStripSettingPrefix}{item.Name}")

            If savedValue IsNot Nothing Then
                If TypeOf item Is ToolStripComboBox Then
                    Dim cbo = DirectCast(item, ToolStripComboBox)
                    Dim indexByText = cbo.FindStringExact(savedValue)
                    If indexByText >= 0 Then
                        cbo.SelectedIndex = indexByText
                    ElseIf cbo.DropDownStyle <> ComboBoxStyle.DropDownList Then
                        cbo.Text = savedValue
                    Else
                        cbo.SelectedIndex = -1
                        cbo.Text = String.Empty
                    End If
                ElseIf TypeOf item Is ToolStripTextBox Then
                    DirectCast(item, ToolStripTextBox).Text = savedValue
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes a fixed list of fields under the same keys the generic passes use; SaveSettings calls
    ''' it last, so these are the final values set for those keys. The port is taken through
    ''' SelectedSerialPortName rather than Cbo_Port.Text, and the two port spinners store their
    ''' Value as text.
    ''' </summary>
    Private Sub SaveExplicitSettings()
        SetConfigValue($"{ControlSettingPrefix}Cbo_Port", SelectedSerialPortName())
        SetConfigValue($"{ControlSettingPrefix}Cbo_Baud", Cbo_Baud.Text)
        SetConfigValue($"{ControlSettingPrefix}Text_BootBaud", Text_BootBaud.Text)
        SetConfigValue($"{ControlSettingPrefix}c_UpBaud", c_UpBaud.Text)
        SetConfigValue($"{ControlSettingPrefix}Throughport", Throughport.Text)
        SetConfigValue($"{ControlSettingPrefix}TransmissionDuration", TransmissionDuration.Text)
        SetConfigValue($"{ControlSettingPrefix}txt_BootTimeout", txt_BootTimeout.Text)
        SetConfigValue($"{ControlSettingPrefix}EffTime", EffTime.Text)
        SetConfigValue($"{ControlSettingPrefix}Txt_Myaddr", Txt_Myaddr.Text)
        SetConfigValue($"{ControlSettingPrefix}Txt_startaddr", Txt_startaddr.Text)
        SetConfigValue($"{ControlSettingPrefix}Txt_stopaddr", Txt_stopaddr.Text)
        SetConfigValue($"{ControlSettingPrefix}l_DeviceType", l_DeviceType.Text)
        SetConfigValue($"{ControlSettingPrefix}NudTimeOut1", NudTimeOut1.Text)
        SetConfigValue($"{ControlSettingPrefix}DevNumber", DevNumber.Text)
        SetConfigValue($"{ControlSettingPrefix}txt_BlockLength", txt_BlockLength.Text)
        SetConfigValue($"{ControlSettingPrefix}txt_cdataleng", txt_cdataleng.Text)
        SetConfigValue($"{ControlSettingPrefix}TextBox1", TextBox1.Text)
        SetConfigValue($"{ControlSettingPrefix}TextBox2", TextBox2.Text)
        SetConfigValue($"{ControlSettingPrefix}Sendtimeout", Sendtimeout.Text)
        SetConfigValue($"{ControlSettingPrefix}ResendIntervalr", ResendIntervalr.Text)
        SetConfigValue($"{ControlSettingPrefix}CboLocalIp", CboLocalIp.Text)
        SetConfigValue($"{ControlSettingPrefix}NudLocalPort", NudLocalPort.Value.ToString())
        SetConfigValue($"{ControlSettingPrefix}NudRemotePort", NudRemotePort.Value.ToString())
        SetConfigValue($"{ToolStripSettingPrefix}Cmb_CommunicationMode", Cmb_CommunicationMode.Text)
        SetConfigValue($"{ToolStripSettingPrefix}Cmb_CommunicationProtocol", Cmb_CommunicationProtocol.Text)
    End Sub

    ''' <summary>
    ''' Re-applies the fields written by SaveExplicitSettings after the generic restore. Blank or
    ''' whitespace values are skipped, so they never wipe a default. Port, baud, pass-through port
    ''' and the two tool strip combos go through the index-matching helpers; the rest are assigned
    ''' as text.
    ''' </summary>
    Private Sub RestoreExplicitSettings()
        Dim savedValue = GetConfigValue($"{ControlSettingPrefix}Cbo_Port")
        If Not String.IsNullOrWhiteSpace(savedValue) Then RestoreComboBoxByText(Cbo_Port, savedValue)

        savedValue = GetConfigValue($"{ControlSettingPrefix}Cbo_Baud")
        If Not String.IsNullOrWhiteSpace(savedValue) Then RestoreComboBoxByText(Cbo_Baud, savedValue)

        savedValue = GetConfigValue($"{ControlSettingPrefix}Text_BootBaud")
        If Not String.IsNullOrWhiteSpace(savedValue) Then Text_BootBaud.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}c_UpBaud")
        If Not String.IsNullOrWhiteSpace(savedValue) Then c_UpBaud.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}Throughport")
        If Not String.IsNullOrWhiteSpace(savedValue) Then RestoreComboBoxByText(Throughport, savedValue)

        savedValue = GetConfigValue($"{ControlSettingPrefix}TransmissionDuration")
        If Not String.IsNullOrWhiteSpace(savedValue) Then TransmissionDuration.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}txt_BootTimeout")
        If Not String.IsNullOrWhiteSpace(savedValue) Then txt_BootTimeout.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}EffTime")
        If Not String.IsNullOrWhiteSpace(savedValue) Then EffTime.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}Txt_Myaddr")
        If Not String.IsNullOrWhiteSpace(savedValue) Then Txt_Myaddr.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}Txt_startaddr")
        If Not String.IsNullOrWhiteSpace(savedValue) Then Txt_startaddr.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}Txt_stopaddr")
        If Not String.IsNullOrWhiteSpace(savedValue) Then Txt_stopaddr.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}l_DeviceType")
        If Not String.IsNullOrWhiteSpace(savedValue) Then l_DeviceType.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}NudTimeOut1")
        If Not String.IsNullOrWhiteSpace(savedValue) Then NudTimeOut1.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}DevNumber")
        If Not String.IsNullOrWhiteSpace(savedValue) Then DevNumber.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}txt_BlockLength")
        If Not String.IsNullOrWhiteSpace(savedValue) Then txt_BlockLength.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}txt_cdataleng")
        If Not String.IsNullOrWhiteSpace(savedValue) Then txt_cdataleng.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}TextBox1")
        If Not String.IsNullOrWhiteSpace(savedValue) Then TextBox1.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}TextBox2")
        If Not String.IsNullOrWhiteSpace(savedValue) Then TextBox2.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}Sendtimeout")
        If Not String.IsNullOrWhiteSpace(savedValue) Then Sendtimeout.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}ResendIntervalr")
        If Not String.IsNullOrWhiteSpace(savedValue) Then ResendIntervalr.Text = savedValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}CboLocalIp")
        If Not String.IsNullOrWhiteSpace(savedValue) Then CboLocalIp.Text = savedValue

        ' Decimal.TryParse returns False for Nothing or non-numeric text, so a missing entry
        ' leaves the spinner unchanged.
        Dim portValue As Decimal
        savedValue = GetConfigValue($"{ControlSettingPrefix}NudLocalPort")
        If Decimal.TryParse(savedValue, portValue) Then NudLocalPort.Value = portValue

        savedValue = GetConfigValue($"{ControlSettingPrefix}NudRemotePort")
        If Decimal.TryParse(savedValue, portValue) Then NudRemotePort.Value = portValue

        savedValue = GetConfigValue($"{ToolStripSettingPrefix}Cmb_CommunicationMode")
        If Not String.IsNullOrWhiteSpace(savedValue) Then RestoreToolStripComboBoxByText(Cmb_CommunicationMode, savedValue)

        savedValue = GetConfigValue($"{ToolStripSettingPrefix}Cmb_CommunicationProtocol")
        If Not String.IsNullOrWhiteSpace(savedValue) Then RestoreToolStripComboBoxByText(Cmb_CommunicationProtocol, savedValue)
    End Sub

    ''' <summary>
    ''' Follows the generic combo rules, with one extra fallback for Cbo_Port. Port items may read
    ''' "COMn  description", and the description can change between sessions. So when the exact text
    ''' is missing, the leading COMn of the saved text is compared with the first space-separated
    ''' token of each item. Example: saved "COM5  USB Serial Port" and item "COM5  USB-SERIAL CH340"
    ''' both yield COM5, so that item is selected.
    ''' </summary>
    Private Sub RestoreComboBoxByText(combo As ComboBox, savedValue As String)
        Dim index = combo.FindStringExact(savedValue)
        If combo Is Cbo_Port AndAlso index < 0 Then
            ' The pattern is anchored and case-insensitive, so "com12 xyz" yields "com12". Text
            ' that does not start with COM gives an empty match and skips the loop.
            Dim portName = Regex.Match(savedValue, "^COM\d+", RegexOptions.IgnoreCase).Value
            If portName.Length > 0 Then
                For i As Integer = 0 To combo.Items.Count - 1
                    If String.Equals(combo.Items(i).ToString().Split(" "c)(0), portName, StringComparison.OrdinalIgnoreCase) Then
                        index = i
                        Exit For
                    End If
                Next
            End If
        End If

        If index >= 0 Then
            combo.SelectedIndex = index
        ElseIf combo.DropDownStyle <> ComboBoxStyle.DropDownList Then
            combo.Text = savedValue
        Else
            combo.SelectedIndex = -1
            combo.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Same three-way selection for tool strip combos, without the port-name fallback.
    ''' </summary>
    Private Sub RestoreToolStripComboBoxByText(combo As ToolStripComboBox, savedValue As String)
        Dim index = combo.FindStringExact(savedValue)
        If index >= 0 Then
            combo.SelectedIndex = index
        ElseIf combo.DropDownStyle <> ComboBoxStyle.DropDownList Then
            combo.Text = savedValue
        Else
            combo.SelectedIndex = -1
            combo.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Fills fields from other storage only where no prefixed entry exists: the unprefixed index
    ''' keys for port and baud, and the My.Settings values BootBaud, UpBaud, HexFilePath and
    ''' ProtocolName. It runs after the other restores, so any saved prefixed value wins.
    ''' </summary>
    Private Sub ApplyLegacySettings()
        Dim portIndex = 0
        Dim baudIndex = 0
        If m_Applicationconfig IsNot Nothing Then
            ' A failed parse, including a missing key, leaves the index at 0. In that case the
            ' first list item is used when the prefixed key is blank.
            Integer.TryParse(GetConfigValue("Cbo_Port"), portIndex)
            Integer.TryParse(GetConfigValue("cbo_Baud"), baudIndex)
        End If

        If String.IsNullOrWhiteSpace(GetConfigValue($"{ControlSettingPrefix}Text_BootBaud")) Then
            Text_BootBaud.Text = My.Settings.BootBaud.ToString()
        End If

        If String.IsNullOrWhiteSpace(GetConfigValue($"{ControlSettingPrefix}c_UpBaud")) Then
            c_UpBaud.Text = My.Settings.UpBaud.ToString()
        End If

        If String.IsNullOrWhiteSpace(GetConfigValue($"{ControlSettingPrefix}Tb_HexFilePath")) AndAlso Not String.IsNullOrEmpty(My.Settings.HexFilePath) Then
            Tb_HexFilePath.Text = My.Settings.HexFilePath
        End If

        If String.IsNullOrWhiteSpace(GetConfigValue($"{ToolStripSettingPrefix}Cmb_CommunicationProtocol")) AndAlso Not String.IsNullOrEmpty(My.Settings.ProtocolName) Then
            Cmb_CommunicationProtocol.Text = My.Settings.ProtocolName
        End If

        ' The bound check ignores a saved index beyond the current list. Example: index 3 when
        ' only two ports are present changes nothing.
        If String.IsNullOrWhiteSpace(GetConfigValue($"{ControlSettingPrefix}Cbo_Port")) AndAlso portIndex >= 0 AndAlso portIndex < Cbo_Port.Items.Count Then
            Cbo_Port.Text = Cbo_Port.Items(portIndex).ToString()
        End If

        If String.IsNullOrWhiteSpace(GetConfigValue($"{ControlSettingPrefix}Cbo_Baud")) AndAlso baudIndex >= 0 AndAlso baudIndex < Cbo_Baud.Items.Count Then
            Cbo_Baud.Text = Cbo_Baud.Items(baudIndex).ToString()
        End If
    End Sub

    ''' <summary>
    ''' Collects all settings into m_Applicationconfig and persists them. The order is: unprefixed
    ''' index keys first, then the generic control and tool strip passes, then the explicit list.
    ''' That makes the explicit values the last ones set for their keys before serialization.
    ''' </summary>
    Private Sub SaveSettings()
        If m_Applicationconfig Is Nothing Then m_Applicationconfig = New Dictionary(Of String, String)
        ' These unprefixed keys hold the selected indexes (-1 when nothing is selected) for
        ' ApplyLegacySettings to read back.
        m_ApplicationconfigContainsKey("Cbo_Port", Cbo_Port.SelectedIndex.ToString, 2)
        m_ApplicationconfigContainsKey("cbo_Baud", Cbo_Baud.SelectedIndex.ToString, 2)
        SaveControlSettings(Controls)
        SaveToolStripSettings(ToolStrip1.Items)
        SaveExplicitSettings()

        ' The whole dictionary becomes one JSON string setting; LoadSettings deserializes it
        ' again.
        My.Settings.m_Applicationconfig = JsonConvert.SerializeObject(m_Applicationconfig)

        Dim bootBaud As Integer
        ' Only numeric baud text updates the typed settings; otherwise the previously stored value
        ' is kept.
        If Integer.TryParse(Text_BootBaud.Text, bootBaud) Then
            My.Settings.BootBaud = bootBaud
        End If

        Dim upBaud As Integer
        If Integer.TryParse(c_UpBaud.Text, upBaud) Then
            My.Settings.UpBaud = upBaud
        End If

        My.Settings.ProtocolName = Cmb_CommunicationProtocol.Text
        My.Settings.HexFilePath = Tb_HexFilePath.Text

        ' Nothing above reaches disk until this call.
        My.Settings.Save()

    End Sub
    ''' <summary>
    ''' Creates the flow object once and keeps an existing one, so repeated calls do not replace it.
    ''' </summary>
    Private Sub CreateCommunicationFlow()
        If m_CommunicationFlow Is Nothing Then
            m_CommunicationFlow = New CommunicationProtocolEntity ' 通讯流程
        End If
    End Sub
    ''' <summary>
    ''' 将要编写的协议进行获取
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Cmb_CommunicationMode_GetProtocolList()
        ' Only the serial port mode is offered. DropDownList stops free text, and index 0 is valid
        ' because exactly one item was just added.
        Cmb_CommunicationMode.Items.Clear()
        Cmb_CommunicationMode.DropDownStyle = ComboBoxStyle.DropDownList
        Cmb_CommunicationMode.Items.Add(DataProcessing.GetEnumDescription(CommunicationFlow.CommunicationType.SerialPort))
        Cmb_CommunicationMode.SelectedIndex = 0
    End Sub
    Private Sub Cmb_CommunicationProtocol_GetProtocolList()
        Cmb_CommunicationProtocol.Items.Clear()

        Dim list = GetProtocolList(GetType(CommunicationFlow.ProtocolEnum))
        Cmb_CommunicationProtocol.Items.AddRange(list.ToArray)
    End Sub
    ''' <summary>
    ''' Builds "value|description" strings for consecutive integers from the enum's smallest value
    ''' up to one below its largest. Example: values 0..3 give entries for 0, 1 and 2. The protocol
    ''' handler later splits on "|" and uses the description part.
    ''' </summary>
    Private Function GetProtocolList(enumValue As Type) As List(Of String)
        Dim list As New List(Of String)

        ' The cast to Integer() requires the enum's underlying type to be Integer.
        Dim MaxIndex As Integer() = DirectCast([Enum].GetValues(enumValue), Integer()) 'GetValues() 方法用于获取指定的枚举类型中定义的所有常量
        ' 获取最小值
        Dim minValue = MaxIndex.Min()
        ' 获取最大值
        Dim maxValue = MaxIndex.Max()

        For i As Integer = minValue To maxValue - 1
            list.Add(String.Format("{0}|{1}", i.ToString, DataProcessing.GetEnumDescription(DirectCast([Enum].Parse(enumValue, CStr(i)), [Enum]))))
        Next

        Return list

    End Function

    ''' <summary>
    ''' Loads the JSON dictionary, restores settings in layers and applies the current protocol. Any
    ''' failure reading or parsing the stored JSON falls back to an empty dictionary, so the
    ''' restores below still run. m_CommunicationFlow must exist and the mode combo must have items
    ''' before this is called.
    ''' </summary>
    Private Function LoadSettings() As Boolean
        Try
            My.Settings.Reload()
            If String.IsNullOrWhiteSpace(My.Settings.m_Applicationconfig) Then
                m_Applicationconfig = New Dictionary(Of String, String)
            Else
                m_Applicationconfig = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(My.Settings.m_Applicationconfig)
            End If
        Catch ex As Exception
            m_Applicationconfig = New Dictionary(Of String, String)
        End Try

        ' Refreshes the port list first, so the port restore can find its item.
        Cbo_Port_DropDown(Nothing, Nothing)
        RestoreControlSettings(Controls)
        RestoreToolStripSettings(ToolStrip1.Items)
        RestoreExplicitSettings()
        ' The fallbacks run last because they check for prefixed values that the earlier passes
        ' restored.
        ApplyLegacySettings()

        ' Forced to the only mode, whatever value was saved.
        Cmb_CommunicationMode.SelectedIndex = 0

        If m_CommunicationFlow.m_Transmitter Is Nothing Then
            Tab_SerialSettings_SelectedIndexChanged(Nothing, Nothing)

        End If

        ' Calls the protocol handler directly, so the restored protocol text reaches
        ' m_CommunicationFlow even when no selection change event fired during restore.
        Cmb_CommunicationProtocol_SelectedIndexChanged(Nothing, Nothing)

        Return True

    End Function
    ''' <summary>
    ''' Settings are saved on FormClosing, while the controls still hold their values.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        SaveSettings()
    End Sub
    ''' <summary>
    ''' 清除输出数据的信息
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs)
        RuningLog.Clear()
    End Sub
    Private Sub RText_OutputText_TextChanged(sender As Object, e As EventArgs) Handles RText_OutputText.TextChanged
    End Sub
    Private Sub Btn_Search_Click(sender As Object, e As EventArgs)
    End Sub
    ''' <summary>
    ''' Rebuilds the port list each time the list opens and keeps the current port selected.
    ''' Descriptions come from a WMI query of Plug and Play devices whose name contains "(COM". WMI,
    ''' access and COM errors are swallowed, so the list falls back to bare port names.
    ''' </summary>
    Private Sub Cbo_Port_DropDown(sender As Object, e As EventArgs) Handles Cbo_Port.DropDown
        ' Read before Items.Clear, which would otherwise lose the current choice.
        Dim currentPortName = SelectedSerialPortName()
        Cbo_Port.Items.Clear()

        Dim portDescriptions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using searcher As New System.Management.ManagementObjectSearcher("SELECT Name FROM Win32_PnPEntity WHERE Name LIKE '%(COM%'")
                Using collection = searcher.Get()
                    For Each queryObject As System.Management.ManagementObject In collection
                        Using queryObject
                            Dim name = Convert.ToString(queryObject("Name"))
                            Dim match = Regex.Match(name, "\((COM\d+)\)", RegexOptions.IgnoreCase)
                            If match.Success Then
                                ' Example: device "USB Serial Port (COM3)" maps COM3 to "USB
                                ' Serial Port". The dictionary lookup ignores case.
                                portDescriptions(match.Groups(1).Value) = name.Replace(match.Value, "").Trim()
                            End If
                        End Using
                    Next
                End Using
            End Using
        Catch ex As System.Management.ManagementException
        Catch ex As UnauthorizedAccessException
        Catch ex As System.Runtime.InteropServices.COMException
        Catch ex As NotImplementedException
        End Try

        ' Sorts by the number at the end of the name, so COM3, COM10, COM4 become COM3, COM4, COM10
        ' rather than string order; names such as /dev/ttyUSB0 on Mono sort the same way.
        For Each port In System.IO.Ports.SerialPort.GetPortNames().OrderBy(Function(value) Val(Regex.Match(value, "\d*$").Value))
            Cbo_Port.Items.Add(If(portDescriptions.ContainsKey(port), port & "  " & portDescriptions(port), port))
        Next

        ' Matches on the leading port token, so a changed description still reselects the same
        ' port. If the port has vanished, its name stays as plain text.
        Dim matchedText = Cbo_Port.Items.Cast(Of String)().FirstOrDefault(Function(text) String.Equals(text.Split(" "c)(0), currentPortName, StringComparison.OrdinalIgnoreCase))
        Cbo_Port.Text = If(matchedText, currentPortName)

        ' Widens the drop-down to the widest item plus 28 pixels, never narrower than the box.
        ' DefaultIfEmpty keeps Max from throwing on an empty list.
        Cbo_Port.DropDownWidth = Math.Max(Cbo_Port.Width, Cbo_Port.Items.Cast(Of String)().Select(Function(value) TextRenderer.MeasureText(value, Cbo_Port.Font).Width + 28).DefaultIfEmpty(Cbo_Port.Width).Max())

    End Sub
    ''' <summary>
    ''' Toggles the check cell in column 1 by hand; RowIndex -1 is the header row. An empty cell
    ''' reads as False through Convert.ToBoolean(Nothing), so the first click checks it.
    ''' </summary>
    Private Sub DataGridView1_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex = 1 Then
            DataGridView1.Rows(e.RowIndex).Cells(1).Value = Not Convert.ToBoolean(DataGridView1.Rows(e.RowIndex).Cells(1).Value)
            RefreshDeviceSelection()
        End If
    End Sub

    ''' <summary>
    ''' Works as a toggle: an open connection is closed, otherwise the configured one is opened.
    ''' </summary>
    Private Sub Btn_OpenPort_Click(sender As Object, e As EventArgs) Handles Btn_OpenPort.Click
        If HasOpenConnection() Then
            Try
                m_CommunicationFlow.m_Transmitter.CloseTransmitter()
            Catch ex As Exception
                MessageBox.Show("关闭连接失败：" & ex.Message, "连接", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                ' Placed in Finally so the connection controls are resynchronized even when
                ' closing throws.
                SynchronizeConnectionControls()
            End Try
            ' Return keeps a close click from reopening the connection.
            Return
        End If

        Dim failureMessage As String = Nothing
        ' TryOpenConfiguredConnection reports its reason through failureMessage, which is shown
        ' only on failure.
        If Not TryOpenConfiguredConnection(failureMessage) Then
            MessageBox.Show(failureMessage, "无法打开连接", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    Private Sub Cbo_Port_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cbo_Port.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Protocol items have the form "value|description". Element 1 of the split is the description
    ''' passed to ChangeProtocol, so the text must contain a "|".
    ''' </summary>
    Private Sub Cmb_CommunicationProtocol_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Cmb_CommunicationProtocol.SelectedIndexChanged
        If String.IsNullOrEmpty(Cmb_CommunicationProtocol.Text) = False Then
            Dim SelectValue = Cmb_CommunicationProtocol.Text.Split("|"c)
            m_CommunicationFlow.ChangeProtocol(SelectValue(1))
        End If
    End Sub


End Class
