' Carries one burning job between the form, the worker thread and the protocol. It holds the UI
' controls used for feedback, the current action and step, baud rates and timing, per-device-type
' files and profiles, and the ordered command list. ApplyDeviceFile points that command list at
' one device type's file before a run.
Imports System.Windows.Forms

Public Class Parameterlist
    Public ReadOnly DeviceFiles As New Dictionary(Of Integer, SendFileconig)
    Public ReadOnly DeviceProfiles As New Dictionary(Of Integer, DeviceProfile)
    Public ActiveDeviceType As Integer = -1
    Public ActiveDeviceAddress As Integer = -1

    ''' <summary>
    ''' Patches ProcessList in place by command code. Code 193 gets argument 1; 195 and 201 receive
    ''' the file configuration, with their write index reset to 0 so writing restarts from the
    ''' beginning; 197 receives the file's address and length; 194 and 196 are left unchanged. These
    ''' codes equal the CmdType values skipCommand, WriteFlashData, CheckCommand, EraseFlashData,
    ''' SetUpParameters and ReadingFlashData. An unknown device type throws before any field
    ''' changes, and ProcessList must already be set.
    ''' </summary>
    Public Sub ApplyDeviceFile(deviceType As Integer, Optional deviceAddress As Integer = -1)
        If Not DeviceFiles.ContainsKey(deviceType) Then
            Throw New InvalidOperationException($"设备类型 {deviceType} 缺少任务配置。")
        End If

        ActiveDeviceAddress = deviceAddress
        ActiveDeviceType = deviceType
        Dim fileConfig = DeviceFiles(deviceType)
        For Each cmdPair In ProcessList
            Select Case cmdPair.Item1
                Case 193
                    cmdPair.Item2.CmdArgs(0) = 1
                Case 195, 201
                    cmdPair.Item2.CmdArgs(0) = fileConfig
                    cmdPair.Item2.CmdWriteIndex = 0
                Case 197
                    cmdPair.Item2.CmdArgs(1) = fileConfig.SendAddr
                    cmdPair.Item2.CmdArgs(2) = fileConfig.SendLen
                Case 194
                Case 196
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Polled by the worker loop, which calls Runing only while this is True; Runing sets it to
    ''' False when a run throws.
    ''' </summary>
    Public EnableFlag As Boolean
    Public Action As UInt32
    Public NextAction As UInt32
    Public StartAddress As UInt32
    Public ReceiveAddress As UInt32
    Public ReceiveAddressRangeLength As UInt32

    Public DeviceType As UInt32             '设备类型
    Public BootloaderTimeout As UInt32      '接收boot超时时间
    Public ValidTime As UInt32              '接收有效时间，有效时间是指距离上一帧有效命令的时长
    Public BootBaudRate As UInt32 = 2400    '引导初始波特率
    Public AppBaudRate As UInt32            '应用初始波特率
    Public UpgradeBaudRate As UInt32        '升级波特率
    Public CurrentStep As Int32             '当前步骤
    Public SuccessJump As Int32             '成功跳转
    Public FailureJump As Int32             '失败跳转

    Public btn As Button
    Public DataGrid As DataGridView
    Public RText_OutputText As RichTextBox
    Public CommunicationTypeIndex As Integer
    Public ProcessList As List(Of ValueTuple(Of Integer, Cmdconfig))

    Public addtypeli As List(Of ValueTuple(Of Integer, Integer))
    Public addtypeliindx As Integer

    Public DevNumber As Integer = 1

    Public NTimeOut As Integer = 10

    Public Throughport As Integer

    Public TransnDuion As Integer

End Class
