' Defines the PELRETIA bootloader protocol as an abstract base. Subclasses supply a packet builder
' for each command type and the workflow procedures, while this class keeps the rolling sequence
' number, the factory that picks an implementation for a link type, and the Runing dispatcher. The
' worker thread calls Runing with the shared Parameterlist, and Runing chooses a serial or UDP
' workflow from the job's link type and Action code. On any exception it logs the error, clicks
' the start button again and clears EnableFlag, so the worker stops calling it.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Newtonsoft.Json

Public MustInherit Class PELRETIA_Bootloader
    Inherits CommunicationProtocol
    '升级项目枚举
#Region "升级项目枚举"

    ''' <summary>
    ''' These values are the Action codes that Runing dispatches on: 192 search, 195 flash write,
    ''' 199 group flash write, 200 boot search, and 201, which is handled on the serial path only.
    ''' Code 198 is listed but leads to no workflow.
    ''' </summary>
    Public Enum WorkflowType
        none
        <Description("搜索设备")> SearchEquipment = 192
        <Description("写入Flash")> FlashWrite = 195
        <Description("写入EEPROM")> EEPROMWrite = 198
        <Description("群写入Flash")> FlashGroupUpgrade = 199
        <Description("Boot搜索")> BootSearchEquipment = 200
        <Description("Boot搜索")> ReadingFlashData = 201
    End Enum
#End Region

#Region "命令类型枚举"
    '命令类型枚举
    Public Enum CmdType
        ''' <summary>
        ''' WaitReply and ProcessReply take the values 0 and 1. From SearchCommand = 192 the values
        ''' count up, so skipCommand is 193, WriteFlashData 195, EraseFlashData 197, WriteEEPROMData
        ''' 198 and CheckCommand 201. ApplyDeviceFile matches these same codes in a ProcessList.
        ''' </summary>
        <Description("等待回复")> WaitReply
        <Description("处理回复")> ProcessReply
        <Description("搜索命令")> SearchCommand = 192
        <Description("跳转命令")> skipCommand
        <Description("设置参数")> SetUpParameters
        <Description("写入Flash数据")> WriteFlashData
        <Description("读取Flash数据")> ReadingFlashData
        <Description("擦除Flash数据")> EraseFlashData
        <Description("写入EEPROM数据")> WriteEEPROMData
        <Description("读取EEPROM数据")> ReadingEEPROMData
        <Description("擦除EEPROM数据")> EraseEEPROMData
        <Description("校验命令")> CheckCommand
    End Enum
#End Region
    ''' <summary>
    ''' Step values of the network upgrade: ERRORSTEP is the NextAction that ends the run, the
    ''' others are the CurrentStep codes (CmdType values) whose ProcessList node a phase uses.
    ''' </summary>
    Public Const ERRORSTEP As Integer = 70
    Public Const DEVICEDISCOVERYSTEP As Integer = CmdType.SearchCommand
    Public Const DEVICESUCCESSSSTEP As Integer = CmdType.skipCommand
    Public Const FLASHWRITE As Integer = CmdType.WriteFlashData
    Public Const FLASHERASE As Integer = CmdType.EraseFlashData
    Public Const CHECKUPGRADEDATA As Integer = CmdType.CheckCommand
    Public m_config As PELRETIA_Bootloaderconfig
    ''' <summary>
    ''' Each builder turns its string arguments into one outgoing frame for the matching CmdType.
    ''' </summary>
    Public MustOverride Function PacketDataSearchCommand(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataSkipCommand(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataSetUpParameters(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataWriteFlashData(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataReadingFlashData(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataEraseFlashData(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataWriteEEPROMData(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataReadingEEPROMData(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataEraseEEPROMData(ParamArray args As String()) As Byte()
    Public MustOverride Function PacketDataCheckCommand(ParamArray args As String()) As Byte()
    Public MustOverride Sub SetUpgradeProgressProgressbar(gTable As DataGridView, addr As String, devtype As String, val As String, bcolor As System.Drawing.Color, Optional RText_OutputText As RichTextBox = Nothing)
    Public MustOverride Sub NewSearchEquipmentProcess(Parameterlist As Parameterlist)
    Public MustOverride Sub NewBootSearchEquipmentProcess(Parameterlist As Parameterlist)
    Public MustOverride Sub OrdinaryOccurrenceCommand(Parameterlist As Parameterlist)
    Public MustOverride Sub WorkflowTypeNone(Parameterlist As Parameterlist, ByRef isRuning As Boolean)
    Public MustOverride Sub NewUpgradeProcess(Parameterlist As Parameterlist)

    Public MustOverride Sub NewFlashGroupUpgrade(Parameterlist As Parameterlist)
    Public MustOverride Sub NewSearchEquipmentProcess2(Parameterlist As Parameterlist)
    Public MustOverride Sub NewBootSearchEquipmentProcess2(Parameterlist As Parameterlist)
    Public MustOverride Sub NewUpgradeProcess2(Parameterlist As Parameterlist)

    Public MustOverride Sub NewFlashGroupUpgrade2(Parameterlist As Parameterlist)


    Public MustOverride Function UpgradeProcess(ByVal g_Cmdconfig As List(Of ValueTuple(Of Integer, Cmdconfig)), ByVal ParamArray args As Object()) As String

    Public MustOverride Function SearchEquipmentProcess(ByVal g_Cmdconfig As Cmdconfig, ByVal ParamArray args As Object()) As Boolean

    ''' <summary>
    ''' Protected, so only concrete transport subclasses can be created.
    ''' </summary>
    Protected Sub New()

    End Sub
    Delegate Sub delResetButton(btn As Button)
    ''' <summary>
    ''' A rolling 4-bit sequence number shared by every command that this instance builds.
    ''' </summary>
    Private SN As Integer

    ''' <summary>
    ''' Advances the counter before returning it, so the first call yields 1, and after 15 it wraps
    ''' to 0: for example, 14 then 15 then 0 then 1. This 0 to 15 range is what SetReceiverType
    ''' accepts for SN.
    ''' </summary>
    Public Function GetSN() As Integer
        If SN < 15 Then
            SN += 1
        Else
            SN = 0
        End If
        Console.WriteLine("SN:" & SN)
        Return SN
    End Function
    ''' <summary>
    ''' Serial and UDP both map to SerialPort_PELRETIA_Bootloader, and Runing then steers by link
    ''' type; TCP and None give Nothing. The result is typed Object, so callers must cast it.
    ''' </summary>
    Public Shared Function CreateProtocol(communicationType As CommunicationFlow.CommunicationType) As Object
        Dim protocol As Object
        Select Case communicationType
            Case CommunicationFlow.CommunicationType.SerialPort
                protocol = New SerialPort_PELRETIA_Bootloader()
            Case CommunicationFlow.CommunicationType.Udp
                protocol = New SerialPort_PELRETIA_Bootloader()

            Case Else
                protocol = Nothing
        End Select
        Return protocol
    End Function

    Public m_flowdic As Dictionary(Of String, List(Of ValueTuple(Of Integer, Cmdconfig)))
    ''' <summary>
    ''' Uses the workflow's description as the dictionary key, and an existing key makes the
    ''' function return False at once. Each Cmdconfig takes a fresh GetSN value, so the seven flash
    ''' or EEPROM steps get consecutive sequence numbers that wrap after 15. m_flowdic must be
    ''' created before this is called.
    ''' </summary>
    Public Function GetImmobilizationWorkflow(g_WorkflowType As PELRETIA_Bootloader.WorkflowType) As Boolean
        Dim Flow_Cmdlist As List(Of ValueTuple(Of Integer, Cmdconfig)) = New List(Of ValueTuple(Of Integer, Cmdconfig))

        Dim WorkflowTypeStr = DataProcessing.GetEnumDescription(g_WorkflowType)

        If m_flowdic.ContainsKey(WorkflowTypeStr) Then
            Exit Function
        End If

        Select Case g_WorkflowType

            Case PELRETIA_Bootloader.WorkflowType.SearchEquipment
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(0, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
            Case PELRETIA_Bootloader.WorkflowType.FlashWrite, PELRETIA_Bootloader.WorkflowType.EEPROMWrite
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(0, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(1, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(2, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(3, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(4, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(5, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
                Flow_Cmdlist.Add(New ValueTuple(Of Integer, Cmdconfig)(6, New Cmdconfig(192, GetSN(), 0, 0, 10, 1)))
        End Select
        m_flowdic.Add(WorkflowTypeStr, Flow_Cmdlist)
        Return True
    End Function

    Public Function FlashWriteProcess(ParamArray args As String()) As Boolean

    End Function

    Public Function EEPROMWriteProcess(ParamArray args As String()) As Boolean

    End Function
    ''' <summary>
    ''' The transmitter's back-reference is set on every call, so it always refers to the protocol
    ''' that is currently running.
    ''' </summary>
    Public Overrides Function Runing(Parameterlist As Parameterlist, ByRef isRuning As Boolean) As Boolean
        Try
            m_Transmitter.mCommunicationFlow = Me
            If Parameterlist.CommunicationTypeIndex = CommunicationFlow.CommunicationType.SerialPort Then
                Select Case Parameterlist.Action
                    Case 192
                        NewSearchEquipmentProcess(Parameterlist)
                    ' These step codes have no workflow of their own and do nothing, so the worker
                    ' simply calls again after its 5 ms pause.
                    Case 193, 194, 196, 197, 198
                    Case 195

                        NewUpgradeProcess(Parameterlist)

                    Case 199
                        NewFlashGroupUpgrade(Parameterlist)
                    Case 200
                        NewBootSearchEquipmentProcess(Parameterlist)
                    Case 201
                        OrdinaryOccurrenceCommand(Parameterlist)
                    ' Action 0 receives the worker's run flag by reference, which lets
                    ' WorkflowTypeNone end the worker loop.
                    Case 0
                        WorkflowTypeNone(Parameterlist, isRuning)
                    Case Else
                End Select
            ElseIf Parameterlist.CommunicationTypeIndex = CommunicationFlow.CommunicationType.Udp Then

                ' The UDP branch mirrors the serial one through the workflows ending in 2, but it
                ' has no case for 201, so that Action does nothing over UDP.
                Select Case Parameterlist.Action
                    Case 192
                        NewSearchEquipmentProcess2(Parameterlist)
                    Case 193, 194, 196, 197, 198
                    Case 195

                        NewUpgradeProcess2(Parameterlist)
                    Case 199
                        NewFlashGroupUpgrade2(Parameterlist)
                    Case 200
                        NewBootSearchEquipmentProcess2(Parameterlist)
                    Case 0
                        WorkflowTypeNone(Parameterlist, isRuning)
                    Case Else

                End Select
            End If

        Catch ex As Exception
            ' Queues the error message in red, followed by an end-of-upgrade line in black.
            AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig($"线程运行错误：{ex.Message}", Color.Red), 0)
            AddQueue(Parameterlist.RText_OutputText, New RuningLogConfig("结束升级设备!", Color.Black), 1)
            ' Clicking the start button again lets its own handler restore the idle UI, and
            ' clearing EnableFlag stops the worker from calling Runing with the same job.
            ResetButton(Parameterlist.btn)
            Parameterlist.EnableFlag = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' May be called from the worker thread. In that case it calls itself again on the UI thread
    ''' through Invoke and waits until the click has been handled there.
    ''' </summary>
    Public Sub ResetButton(btn As Button)
        If btn.InvokeRequired Then
            Dim d As New delResetButton(AddressOf ResetButton)
            btn.Invoke(d, btn)
        Else
            btn.PerformClick()
        End If
    End Sub

End Class

''' <summary>
''' The named commands of the production group upgrade; each CommandCode is the command byte of
''' the frame and the ProcessList code of the node that carries its arguments.
''' </summary>
Public NotInheritable Class ProcessCommand1
    Public Shared ReadOnly 搜索 As New ProcessCommand1(PELRETIA_Bootloader.CmdType.SearchCommand)
    Public Shared ReadOnly 跳转BootLoader As New ProcessCommand1(PELRETIA_Bootloader.CmdType.skipCommand)
    Public Shared ReadOnly 设置升级波特率 As New ProcessCommand1(PELRETIA_Bootloader.CmdType.SetUpParameters)
    Public Shared ReadOnly 发送升级数据 As New ProcessCommand1(PELRETIA_Bootloader.CmdType.WriteFlashData)
    Public Shared ReadOnly 擦除FLASH As New ProcessCommand1(PELRETIA_Bootloader.CmdType.EraseFlashData)
    Public Shared ReadOnly 结束升级 As New ProcessCommand1(PELRETIA_Bootloader.CmdType.CheckCommand)

    Public ReadOnly CommandCode As Integer

    Private Sub New(commandCode As Integer)
        Me.CommandCode = commandCode
    End Sub
End Class
