' Declares the state and control references of a Windows Forms window as part of the partial Form1
' class. Private Boolean flags, Integer measurements, profile and protocol objects, and a
' string-keyed settings dictionary hold state for the form's handlers to share. WithEvents fields
' hold each control so that handlers can attach to them with Handles clauses. Two public fields
' let any code holding the form read or set an upgrade-all flag and a file start address. A
' P/Invoke declaration gives the class the Desktop Window Manager's DwmSetWindowAttribute
' function. No field has an initializer, so each Boolean starts False, each Integer starts 0 and
' each reference starts as Nothing until other code of the class assigns it.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports _485_BurningTool.CommunicationProtocol
Imports System.Management

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private profilesLoaded As Boolean
    ''' <summary>
    ''' These four flags are independent Booleans that start False; the declarations alone do not
    ''' stop more than one from being True at the same time.
    ''' </summary>
    Private resizingCommunicationPanel As Boolean
    Private resizingConnectionRows As Boolean
    Private resizingActionPanel As Boolean
    Private resizingAdvancedOperationPanel As Boolean
    Private selectionBatch As Boolean
    ''' <summary>
    ''' These drag-related Integers start at 0, so a value of 0 cannot be told apart from one that
    ''' was never recorded unless a flag is checked alongside it.
    ''' </summary>
    Private resizeEdge As Integer
    Private centerAtDrag As Integer
    Private logAtDrag As Integer
    Private dragOuterWidth As Integer
    Private layoutReady As Boolean
    Private adjustingColumns As Boolean
    Private updatingWorkspace As Boolean
    Private savedDeviceWidth As Integer
    Private savedSidebarWidth As Integer
    Private workspaceDark As Boolean
    Private themeReady As Boolean
    Private usabilityHints As ToolTip
    Private syncingBaud As Boolean
    Private refinedLayoutReady As Boolean
    Private m_CommunicationFlow As CommunicationProtocolEntity
    ''' <summary>
    ''' Holds Nothing until a dictionary is created. Dictionary(Of String, String) uses ordinal,
    ''' case-sensitive key comparison by default, its indexer throws KeyNotFoundException for a
    ''' missing key, and Add throws on a duplicate key, so lookups that may miss need TryGetValue or
    ''' ContainsKey.
    ''' </summary>
    Private m_Applicationconfig As Dictionary(Of String, String)
    ''' <summary>
    ''' These are Const, so their literal values are fixed at compile time and cannot be changed at
    ''' run time. The two prefixes differ in their first character, so a key that starts with one
    ''' can never start with the other.
    ''' </summary>
    Private Const ControlSettingPrefix As String = "control:"
    Private Const ToolStripSettingPrefix As String = "tool:"

    Public filestartaddr As Integer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ResendNumber As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    ''' <summary>
    ''' Cells in this column are DataGridViewCheckBoxCell instances, so their Value is a check state
    ''' rather than text; code that reads the grid row by row must convert it differently from the
    ''' other columns.
    ''' </summary>
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column8 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column9 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column10 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Sendtimeout As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents DevNumber As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    ''' <summary>
    ''' NumericUpDown.Value is a Decimal held between Minimum and Maximum, so a port taken from it
    ''' must be converted to Integer, for example with CInt. Setting Value outside that range throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Friend WithEvents NudRemotePort As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblPort1 As System.Windows.Forms.Label
    Friend WithEvents NudLocalPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents LbllongPort1 As System.Windows.Forms.Label
    Friend WithEvents LblIP As System.Windows.Forms.Label
    Friend WithEvents CboLocalIp As System.Windows.Forms.ComboBox
    Friend WithEvents LblLongIP As System.Windows.Forms.Label
    Friend WithEvents CboLongIP As System.Windows.Forms.ComboBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Text_BootBaud As System.Windows.Forms.ComboBox
    Friend WithEvents SplitContainer5 As System.Windows.Forms.SplitContainer
    ''' <summary>
    ''' Despite its prefix, this field is a TextBox, not a NumericUpDown, so its Text must be parsed
    ''' and checked before it is used as a number. An empty or non-numeric entry will fail
    ''' Integer.Parse, while Integer.TryParse returns False for it.
    ''' </summary>
    Friend WithEvents NudTimeOut1 As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Throughport As System.Windows.Forms.ComboBox
    Friend WithEvents TransmissionDuration As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents txt_BlockLength As System.Windows.Forms.TextBox
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents txt_cdataleng As System.Windows.Forms.TextBox
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    ''' <summary>
    ''' This is a third ToolStripComboBox alongside the mode and protocol selectors; being ToolStrip
    ''' items, they are laid out by their owning ToolStrip rather than by a container's Controls
    ''' collection.
    ''' </summary>
    Friend WithEvents ToolStripComboBox1 As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents ReadDevbtn As System.Windows.Forms.Button
    Friend WithEvents SplitContainer6 As System.Windows.Forms.SplitContainer
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents LightThemeMenu As ToolStripMenuItem
    Friend WithEvents DarkThemeMenu As ToolStripMenuItem
    Friend WithEvents HelpMenu As ToolStripMenuItem
    Friend WithEvents WorkspaceHelpMenu As ToolStripMenuItem
    ''' <summary>
    ''' The activity bar holds three ToolStripButton items; CheckOnClick and Checked can give each
    ''' button a toggle state that is separate from the matching menu items.
    ''' </summary>
    Friend WithEvents WorkspaceActivityBar As ToolStrip
    Friend WithEvents SettingsActivityButton As ToolStripButton
    Friend WithEvents DevicesActivityButton As ToolStripButton
    Friend WithEvents CommunicationActivityButton As ToolStripButton
    Friend WithEvents SidebarSectionHeader As TableLayoutPanel
    Friend WithEvents SidebarSectionTitle As Label
    Friend WithEvents HideSettingsButton As Button
    Friend WithEvents DeviceSectionHeader As TableLayoutPanel
    Friend WithEvents DeviceSectionTitle As Label
    Friend WithEvents HideDevicesButton As Button
    Friend WithEvents CommunicationSectionLayout As TableLayoutPanel
    Friend WithEvents CommunicationSectionHeader As TableLayoutPanel
    Friend WithEvents CommunicationSectionTitle As Label
    Friend WithEvents HideCommunicationButton As Button
    Friend WithEvents ReadOperationActions As FlowLayoutPanel
    Friend WithEvents OtherOperationsGroup As GroupBox
    Friend WithEvents OtherOperationsLayout As TableLayoutPanel
    Friend WithEvents OperationScopeHint As Label
    Friend WithEvents AdvancedScrollPanel As BufferedScrollPanel
    Friend WithEvents ProfileHeader As TableLayoutPanel
    Friend WithEvents ProfileTitle As Label

    ''' <summary>
    ''' This declaration binds to DwmSetWindowAttribute in dwmapi.dll. The value parameter is passed
    ''' ByRef so that a pointer to the Integer is marshalled, and size should be its byte count, 4
    ''' for an Integer. The call returns an HRESULT, where 0 means success and a negative value
    ''' means failure. P/Invoke resolves the DLL on the first call, so a system without dwmapi.dll
    ''' raises DllNotFoundException at that call, not when the form is loaded.
    ''' </summary>
    <DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")> _
    Private Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attribute As Integer, ByRef value As Integer, size As Integer) As Integer
    End Function

End Class
