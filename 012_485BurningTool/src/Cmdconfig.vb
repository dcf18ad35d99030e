' Holds the state of one command as it moves through sending and reply handling: what to send and
' how often, how long to wait, and every reply matched to it. ParseReceiveData2 appends
' timestamped replies to CmdReceiveData and sets CmdReceiveStatus. To match a reply, it reads
' CmdSendData bytes 18 and 19.
Imports System.Collections.Concurrent

Public Class Cmdconfig
    Public CmdValue As Integer
    Public CmdArgs As List(Of Object) ' 参数
    Public CmdSN As Integer ' 序列号
    Public CmdSendCount As Integer ' 发送次数
    Public CmdSendCountNow As Integer ' 发送次数
    Public CmdSendcontinueTime As Integer ' 发送连续次数
    Public CmdSendInterval As Integer ' 发送间隔
    Public CmdSendData As Byte() '发送的数据
    Public CmdReceiveData As List(Of (Time As DateTime, [byte] As Byte())) ' 接收数据
    Public CmdReceiveTimeout As Integer  ' 超时时间 / 总时常
    Public CmdReceiveCheck As Boolean
    Public CmdReceiveStatus As Boolean  ' 接收是否成功
    Public CmdReceiveError As String  ' 错误信息

    Public CmdSendTime As DateTime
    Public CmdLastReceiveTime As DateTime
    Public CmdReceiveStarted As Boolean

    Public CmdWriteIndex As Integer

    Public Protocol As CommunicationProtocol

    Public NodeCreateTime As DateTime
    Public OtherProtocol As UDPCommunicationnode

    ''' <summary>
    ''' args must hold at least five values, in the order command, sequence number, send count, send
    ''' interval, receive timeout; each value goes through Integer.Parse, so it is turned into text
    ''' and back.
    ''' </summary>
    Public Sub New(ByVal ParamArray args() As Integer)
        '建立一个新命令节点
        CmdValue = Integer.Parse(args(0)) '命令
        CmdSN = Integer.Parse(args(1)) '序号
        CmdSendCount = Integer.Parse(args(2)) '发送次数
        CmdSendInterval = Integer.Parse(args(3)) '发送间隔
        CmdReceiveData = New List(Of (Time As DateTime, [byte] As Byte()))
        CmdReceiveTimeout = Integer.Parse(args(4)) '偿试接收的时间
        CmdArgs = New List(Of Object)
        CmdSendTime = DateTime.Now
        ' Assigning Nothing to a DateTime leaves it at DateTime.MinValue.
        CmdLastReceiveTime = Nothing '最后一次接收的时间
        NodeCreateTime = DateTime.Now
        CmdWriteIndex = 0 '命令键值
        CmdSendcontinueTime = 0 '连续发送完成点
        CmdSendCountNow = 0 '命令连续发送次数计数器
        CmdReceiveStarted = False '通过控制此参数，可以控制一个节点同时只能有一个end_Bootloader_Loop在执行
        OtherProtocol = New UDPCommunicationnode
    End Sub

    Public Sub setCmdSendcontinueTime(ByVal iswitch As Integer)
        Me.CmdSendcontinueTime = iswitch
    End Sub

    Public Sub setCmdReceiveStatus(ByVal iswitch As Boolean)
        Me.CmdReceiveStatus = iswitch
    End Sub

    Public Sub SetProtocol(ByVal nProtocol As CommunicationProtocol)
        Me.Protocol = nProtocol
    End Sub

    ''' <summary>
    ''' Unlike the other constructor, this one leaves OtherProtocol as Nothing and CmdSendTime and
    ''' NodeCreateTime at DateTime.MinValue, so setUDPCommunicationnode throws on a node built here
    ''' unless OtherProtocol is set first.
    ''' </summary>
    Public Sub New()
        '建立一个新命令节点
        CmdReceiveData = New List(Of (Time As DateTime, [byte] As Byte()))
        CmdArgs = New List(Of Object)
        CmdLastReceiveTime = Nothing '最后一次接收的时间
        CmdReceiveStarted = False '通过控制此参数，可以控制一个节点同时只能有一个end_Bootloader_Loop在执行

    End Sub

    Public Sub setUDPCommunicationnode()

        OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0
        OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT = 0
        OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0
        OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 0

    End Sub
End Class
