Imports System.Timers
Imports System.Windows.Forms
Imports TimersTimer = System.Timers.Timer

Public Class CommunicationProtocolController
    Private m_CommunicationProtocol As CommunicationProtocol
End Class

''' <summary>
''' 各个协议继承此类
''' </summary>
Public MustInherit Class CommunicationProtocol
    Public m_Transmitter As Transmitter
    ''' <summary>
    ''' 文本框显示Text队列
    ''' </summary>

    ''' <summary>
    ''' 拼接命令数据   
    ''' </summary>
    ''' <param name="command"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    Public MustOverride Function AssembleCommandData(command As Integer, ParamArray args As String()) As Byte()

    ''' <summary>
    ''' 数据校验     true 成功 false 失败
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public MustOverride Function CheckData(data As Byte()) As Boolean
    ''' <summary>
    ''' 设置协议相关参数
    ''' </summary>
    ''' <param name="args"></param>
    Public MustOverride Sub SetProtocolParam(ParamArray args As String())
    ''' <summary>
    ''' 设置搜索房间主机设备流程开关
    ''' </summary>
    ''' <param name="iswitch"></param>
    Public MustOverride Sub SetSearchEquipmentProcessSwitch(iswitch As Boolean)
    ''' <summary>
    ''' 协议主流程
    ''' </summary>
    ''' <param name="g_WorkflowType"></param>
    ''' <param name="g_Cmdconfig"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    Public MustOverride Function MainProcess(g_WorkflowType As Integer, g_Cmdconfig As List(Of (Integer, Cmdconfig)), ParamArray args As Object()) As Boolean

    ''' <summary>
    ''' 启动决定是否发送true发送 false 丢弃
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public MustOverride Function ParseReceiveData(gCmdconfig As Cmdconfig, data As Byte()) As Boolean

    ''' <summary>
    ''' 结果返回
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public MustOverride Function ParseReceiveData2(gCmdconfig As Cmdconfig, data As Byte()) As Boolean
    ''' <summary>
    ''' 运行
    ''' </summary>
    ''' <param name="Parameterlist"></param>
    ''' <returns></returns>
    Public MustOverride Function Runing(Parameterlist As Parameterlist, ByRef Isruning As Boolean) As Boolean

    ''' <summary>
    ''' Only the PELRETIA bootloader protocol is handled, and any other protocolType returns
    ''' Nothing, so callers must check the result. DirectCast throws InvalidCastException if
    ''' CreateProtocol returns something that is not a CommunicationProtocol.
    ''' </summary>
    Public Shared Function CreateAbstractObject(communicationType As CommunicationFlow.CommunicationType, protocolType As CommunicationFlow.ProtocolEnum) As CommunicationProtocol

        Select Case protocolType
            Case CommunicationFlow.ProtocolEnum.PELRETIA_Bootloader
                Return DirectCast(PELRETIA_Bootloader.CreateProtocol(communicationType), CommunicationProtocol)
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' 加入到队列
    ''' </summary>
    Public Sub AddQueue(c As Control, rl As RuningLogConfig, Optional lev As Integer = 0)
        ' The entry is dropped silently when the queue has not been created or when the
        ' control or log config is Nothing.
        If Not IsNothing(UpdateUIqueue) AndAlso Not IsNothing(c) AndAlso Not IsNothing(rl) Then
            UpdateUIqueue.Enqueue((c, rl, lev))
        End If
    End Sub


End Class

''' <summary>
''' 命令配置
''' </summary>
Public Class Cmdconfig
    Public CmdValue As Integer '命令控制标识
    Public CmdArgs As List(Of Object)
    Public CmdSN As Integer '序列号
    Public CmdSendCount As Integer '发送次数
    Public CmdSendCountNow As Integer '当前已发送次数
    Public CmdSendcontinueTime As Integer '发送连续时间 s
    Public CmdSendInterval As Integer '发送间隔时间  ms
    Public CmdSendData As Byte() '命令发送数据
    Public CmdReceiveData As List(Of (DateTime, Byte())) '命令返回数据
    Public CmdReceiveTimeout As Integer '应答超时时间
    Public CmdReceiveCheck As Boolean '返回检查
    Public CmdReceiveStatus As Boolean '应答状态

    Public CmdReceiveError As String '返回错误原因
    Public CmdSendTime As DateTime '命令发送时间
    Public CmdWriteIndex As Integer '写索引
    Public Protocol As CommunicationProtocol
    Public NodeCreateTime As DateTime '节点创建时间
    Public OtherProtocol As UDPCommunicationnode
    ''' <summary>
    ''' 命令配置
    ''' </summary>
    ''' <param name="args"></param>
    Public Sub New(args As Integer())
        ' args must hold at least five values in this order: command value, serial number,
        ' send count, send interval in ms, receive timeout. Fewer elements throw
        ' IndexOutOfRangeException.
        CmdValue = Integer.Parse(args(0))
        CmdSN = Integer.Parse(args(1))
        CmdSendCount = Integer.Parse(args(2))
        CmdSendInterval = Integer.Parse(args(3))
        ' The receive list is created in both constructors, so replies can be added to it
        ' without a null check.
        CmdReceiveData = New List(Of (DateTime, Byte()))
        CmdReceiveTimeout = Integer.Parse(args(4))
        CmdArgs = New List(Of Object)()
        ' Send time and creation time both start at construction, and the counters and write
        ' index start at zero.
        CmdSendTime = DateTime.Now
        NodeCreateTime = DateTime.Now
        CmdWriteIndex = 0
        CmdSendcontinueTime = 0
        CmdSendCountNow = 0
        ' Only this constructor creates OtherProtocol.
        OtherProtocol = New UDPCommunicationnode
    End Sub
    Public Sub setCmdSendcontinueTime(iswitch As Integer)
        CmdSendcontinueTime = iswitch
    End Sub
    Public Sub setCmdReceiveStatus(iswitch As Boolean)
        CmdReceiveStatus = iswitch
    End Sub

    Public Sub SetProtocol(nProtocol As CommunicationProtocol)
        Protocol = nProtocol
    End Sub
    ''' <summary>
    ''' This constructor leaves OtherProtocol as Nothing, so setUDPCommunicationnode throws
    ''' NullReferenceException unless OtherProtocol is assigned first. Numeric fields keep their
    ''' default of zero.
    ''' </summary>
    Public Sub New()
        CmdReceiveData = New List(Of (DateTime, Byte()))
        CmdArgs = New List(Of Object)()
    End Sub
    ''' <summary>
    ''' Sets all four reply fields back to 0, which is the initial value in both the status and
    ''' the result codes.
    ''' </summary>
    Public Sub setUDPCommunicationnode()
        OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0
        OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT = 0
        OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0
        OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 0
    End Sub
End Class
Public Class UDPCommunicationnode
    Public UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS As Integer = 0   '透传模式命令应答状态 0 初始化 1 应答成功 2 应答失败
    Public UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT As Integer = 0   '透传模式命令应答状态 0 初始化 1 应答失败 2 未找到设备 3 应答成功（0510~05FF）4 成功进入透明模式
    Public UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS As Integer = 0   '透传模式命令应答状态 0 初始化 1 应答成功 2 应答失败
    Public UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT As Integer = 0   '透传模式命令应答状态 0 初始化 1 应答失败 2 未找到设备 3 应答成功（0510~05FF）4 成功进入透明模式

    Public Sub New()
        UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0
        UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT = 0
        UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0
        UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 0

        UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0
        UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT = 0
        UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0
        UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 0
    End Sub
End Class
