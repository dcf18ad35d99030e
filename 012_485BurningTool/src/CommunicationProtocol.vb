' Defines the abstract contract that concrete protocols implement: building command frames,
' checking and parsing replies, setting parameters, and running the main workflow over a list of
' (index, Cmdconfig) pairs. CreateAbstractObject is the only construction path shown. It picks a
' concrete protocol by ProtocolEnum and passes the communication type on to it. AddQueue lets any
' derived protocol push a log entry to a form control.
Imports System.IO.Ports
Imports System.Net.Sockets
Imports HPTLdll


''' <summary>
''' 通讯协议
''' </summary>
Public MustInherit Class CommunicationProtocol

    ''' <summary>
    ''' Transmitter instance held for derived protocols; nothing in this base class assigns or reads
    ''' it.
    ''' </summary>
    Public m_Transmitter As Transmitter
    Public UpdateUIqueue As Queue(Of (controlRT As Control, RuningLogConfig, Integer))

    ''' <summary>
    ''' 组装命令数据
    ''' </summary>
    ''' <param name="command"></param>
    ''' <param name="args"></param>
    ''' <returns></returns>
    Public MustOverride Function AssembleCommandData(ByVal command As Integer, ByVal ParamArray args() As String) As Byte()

    ''' <summary>
    ''' 检验收到的数据
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public MustOverride Function CheckData(ByVal data As Byte()) As Boolean

    ''' <summary>
    ''' 配置协议参数
    ''' </summary>
    ''' <param name="args"></param>
    Public MustOverride Sub SetProtocolParam(ByVal ParamArray args() As String)
    Public MustOverride Sub SetSearchEquipmentProcessSwitch(ByVal iswitch As Boolean)

    Public MustOverride Function MainProcess(ByVal g_WorkflowType As Integer, ByVal g_Cmdconfig As List(Of (Integer, Cmdconfig)), ByVal ParamArray args() As Object) As Boolean


    ''' <summary>
    ''' 解析接收到的数据
    ''' </summary>
    ''' <param name="gCmdconfig"></param>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public MustOverride Function ParseReceiveData(ByVal gCmdconfig As Cmdconfig, ByVal data() As Byte) As Boolean
    ''' <summary>
    ''' 全自动删除每笔数据的帧头、帧尾，CRC
    ''' 支持无序数据包查找
    ''' </summary>
    ''' <param name="gCmdconfig"></param>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public MustOverride Function ParseReceiveData2(ByVal gCmdconfig As Cmdconfig, ByVal data() As Byte) As Boolean

    ''' <summary>
    ''' Isruning is passed ByRef, so an implementation can change the caller's flag while it runs.
    ''' </summary>
    Public MustOverride Function Runing(Parameterlist As Parameterlist, ByRef Isruning As Boolean) As Boolean

    ''' <summary>
    ''' 创建抽象协议对象
    ''' </summary>
    ''' <param name="communicationType"></param>
    ''' <param name="protocolType"></param>
    ''' <returns></returns>
    Public Shared Function CreateAbstractObject(ByVal communicationType As CommunicationFlow.CommunicationType, ByVal protocolType As CommunicationFlow.ProtocolEnum) As CommunicationProtocol
        Dim m_abstractObject As CommunicationProtocol
        ' Only PELRETIA_Bootloader is recognised; every other protocol value, including one
        ' outside the enum, yields Nothing, so callers must check the result before use.
        Select Case protocolType
            Case CommunicationFlow.ProtocolEnum.PELRETIA_Bootloader
                m_abstractObject = PELRETIA_Bootloader.CreateProtocol(communicationType)
            Case Else
                m_abstractObject = Nothing
        End Select
        Return m_abstractObject
    End Function

    Public Sub AddQueue(ByVal c As System.Windows.Forms.Control, ByVal rl As RuningLogConfig, Optional lev As Integer = 0)
        ' Logging is skipped silently when either the target control or the log entry is Nothing,
        ' so callers need not guard these arguments.
        If IsNothing(c) = False Then
            If IsNothing(rl) = False Then
                RuningLog.OutputLogsToTheControl(c, rl, lev)
            End If
        End If
    End Sub

End Class
