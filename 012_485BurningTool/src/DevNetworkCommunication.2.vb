' Sends and receives over UDP for the Transmitter base. SetTransmitterParameter builds the local
' and target endpoints in m_SerialComfig, and OpenTransmitter binds and connects a UDP socket to
' them and starts a thread running UdpRecviveData. Each datagram is logged, then
' ReceivingDataProcessing splits it into frames and checks each for header, system id, length and
' CRC16. DealData then writes reply results into the Cmdconfig entries of m_ReceiveQueue, which
' are shared with the sending side under SyncLock. CloseTransmitter shuts the socket, which also
' ends the receive loop, and all messages go through RuningLog to m_Control.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation


Public Class DevNetworkCommunication
    Inherits Transmitter


    ''' <summary>
    ''' Stays Nothing until OpenTransmitter runs; the receive thread keeps looping only while this
    ''' socket is bound.
    ''' </summary>
    Public m_Serial As Socket
    Public m_SerialComfig As UDPComfig                     '串口配置参数
    Public m_Control As Control
    ''' <summary>
    ''' DealData updates these entries from newest to oldest; ClearSendData and the command-112
    ''' reply path lock on this list.
    ''' </summary>
    Public m_ReceiveQueue As New List(Of Cmdconfig)                 '接收队列
    Public m_SpecialReceiveFlag As Integer                  '特殊接收标志 0:按触摸屏数据处理，1：配置helloMe搜索串口
    Public recvBufferli As List(Of Byte)
    ''' <summary>
    ''' A frame must start with these two bytes at offsets 0 and 1.
    ''' </summary>
    Public _fixedHead As Byte() = {&HAA, &H55}
    ''' <summary>
    ''' Must match frame bytes 4 to 7 exactly, or the rest of the datagram is discarded.
    ''' </summary>
    Public _fixeSystemId As Byte() = {&H54, 51, &H53, &H41} '("T3SA")
    Public _fixeRoomInfo As Byte() = {&HFF, &HFF, &HFF, &HFF} '房间号

    Private _receiveThread As Threading.Thread
    ''' <summary>
    ''' The UDPComfig constructor takes the first IPv4 address of the host as LocalIP, so
    ''' construction throws when the host has none.
    ''' </summary>
    Public Sub New(gControl As Control)
        m_SerialComfig = New UDPComfig
        m_ReceiveQueue = New List(Of Cmdconfig)
        m_ReceiveQueue.Clear()
        m_Control = gControl
        recvBufferli = New List(Of Byte)
        m_SpecialReceiveFlag = -1
        CommunicationTypeindex = 2
    End Sub

    Public Overrides Sub SendData(data As Cmdconfig)
        ' The send time is stamped before the socket check, so commands that fail to send are
        ' still timed.
        data.CmdSendTime = DateTime.Now
        If IsNothing(m_Serial) OrElse Not m_Serial.IsBound Then
            RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("发送器未连接!", Color.Red), 1)
            Return
        End If
        ' SendTo uses the stored target endpoint even though the socket is also connected to it.
        m_Serial.SendTo(data.CmdSendData, m_SerialComfig.TargetEndPoint)

    End Sub

    Public Overrides Sub CloseTransmitter()
        If Not IsNothing(m_Serial) Then
            ' Closing the socket makes the pending ReceiveFrom throw, which ends UdpRecviveData
            ' even before the thread is aborted.
            m_Serial.Shutdown(SocketShutdown.Both)
            m_Serial.Close()
            m_Serial = Nothing
        End If
        If Not IsNothing(_receiveThread) Then
            If _receiveThread.IsAlive Then
                _receiveThread.Abort()
            End If
        End If
    End Sub

    Public Overrides Sub ClearSendData()
        If IsNothing(m_ReceiveQueue) Then Return
        SyncLock m_ReceiveQueue
            ' Clearing can race with DealData's walk over the queue, which is why that walk
            ' rechecks the index against the current count.
            m_ReceiveQueue.Clear()
        End SyncLock
    End Sub

    Public Overrides Sub ClearReadData()
    End Sub

    Public Overrides Function ReceiveData(g_comfig As Cmdconfig) As Cmdconfig

    End Function

    Private Sub UdpRecviveData()
        Dim recvByteLen As Byte()
        ' Bounds 0 to 1024 give a 1025-byte buffer that is reused for every datagram.
        Dim recvBuffer(1024) As Byte
        Dim recvBufferlen As Integer
        ' A local copy keeps the loop on the socket it started with, even if OpenTransmitter later
        ' replaces m_Serial.
        Dim sock As Socket = m_Serial

        Do While sock IsNot Nothing AndAlso sock.IsBound
            Try
                ' ReceiveFrom writes the sender's endpoint back through its endpoint argument.
                recvBufferlen = sock.ReceiveFrom(recvBuffer, m_SerialComfig.TargetEndPoint)
                ReDim recvByteLen(recvBufferlen - 1)
                Array.Copy(recvBuffer, recvByteLen, recvBufferlen)
                RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig($"RX:{DataProcessing.ByteToString2(recvByteLen)}", Color.Blue), 1)
            Catch ex As Exception
                Console.WriteLine($"Udp Recv Error:{ex.Message}")
                ' Any receive error, including the socket being closed, ends the thread.
                Exit Do
            End Try
            ' The whole reused buffer is passed, but the parser reads only the first recvBufferlen
            ' bytes, so leftovers from earlier datagrams are never parsed.
            ReceivingDataProcessing(recvBuffer, recvBufferlen)
        Loop
    End Sub

    ''' <summary>
    ''' 接收数据处理
    ''' </summary>
    ''' <param name="recvBuffer"></param>
    ''' <param name="recvLength"></param>
    Private Sub ReceivingDataProcessing(recvBuffer As Byte(), recvLength As Integer)
        Dim rclength As Integer
        Dim cmdrecvlength As Integer

        ' Frames are consumed back to back within one datagram; the first bad frame stops parsing
        ' of the rest.
        While rclength < recvLength
            ' Nine bytes are needed before the header, length, system id and command byte at
            ' offset 8 can be read.
            If rclength + 9 > recvLength Then
                RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("数据包长校验失败！", Color.Red), 1)
                Exit While
            End If
            If recvBuffer(rclength) = _fixedHead(0) AndAlso
            recvBuffer(rclength + 1) = _fixedHead(1) Then            '查找头文件
                If Not (recvBuffer(rclength + 4) = _fixeSystemId(0) AndAlso
                    recvBuffer(rclength + 5) = _fixeSystemId(1) AndAlso
                    recvBuffer(rclength + 6) = _fixeSystemId(2) AndAlso
                    recvBuffer(rclength + 7) = _fixeSystemId(3)) Then
                    RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("数据校验失败！", Color.Red), 1)
                    Exit While
                End If
                ' The length is little-endian and covers the whole frame including header and CRC,
                ' e.g. bytes 0x13 0x00 give 19.
                cmdrecvlength = recvBuffer(rclength + 2) + recvBuffer(rclength + 3) * 256
                ' Eleven is the minimum: nine header bytes plus the two CRC bytes.
                If cmdrecvlength < 11 OrElse (cmdrecvlength + rclength) > recvLength Then
                    RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("数据包长校验失败！", Color.Red), 1)
                    Exit While
                End If
                Dim Cmddata(cmdrecvlength - 1) As Byte
                Array.Copy(recvBuffer, rclength, Cmddata, 0, cmdrecvlength)
                ' The CRC covers everything except the final two bytes, which hold the CRC itself.
                If Not CheckCRC16Sucess(Cmddata, Cmddata.Length) Then
                    RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("CRC16校验失败！", Color.Red), 1)
                    Exit While
                End If
                DealData(Cmddata, cmdrecvlength)
                ' Advances to where the next frame in the same datagram would start.
                rclength += Cmddata.Length
            Else
                RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("非RCU主机发送的数据！", Color.Red), 1)
                Exit While
            End If
        End While
    End Sub

    '检验CRC16校验和
    Private Function CheckCRC16Sucess(dataBuff As Byte(), length As Integer) As Boolean
        Dim crcsum As Byte()
        ' The computed checksum comes back low byte first, matching the order the frame stores it
        ' in.
        crcsum = GetCRC16CheckSum(dataBuff, length - 2)
        If Not crcsum(0) = dataBuff(length - 2) OrElse
                   Not crcsum(1) = dataBuff(length - 1) Then
            Return False
        End If
        Return True
    End Function

    '数据体处理
    Private Function DealData(dataBuff As Byte(), length As Integer) As Boolean
        ' Byte 8 is the command code; codes other than 112 and 113 are ignored, and the function
        ' still returns True.
        Select Case dataBuff(8)
            Case 112
                ' A frame of at least 17 bytes is needed so that bytes 15 and 16 exist.
                If length < 17 OrElse dataBuff.Length < length Then Exit Select
                Dim qcount As Integer = m_ReceiveQueue.Count
                Dim cmddata As Cmdconfig
                Dim readlivebuff(length - 17 - 1) As Byte
                Array.Copy(dataBuff, 15, readlivebuff, 0, readlivebuff.Length)
                SyncLock m_ReceiveQueue
                ' Every queued command receives the reply, not only the one that matches it.
                For index = 0 To qcount - 1             '从尾部遍历队列
                    ' Skips indexes past the current count, because the queue can be cleared by
                    ' ClearSendData after qcount is read.
                    If qcount - 1 - index >= m_ReceiveQueue.Count Then Continue For
                    cmddata = m_ReceiveQueue(qcount - 1 - index)
                    ' Byte 15 chooses which reply pair to fill, and byte 16 is the result; setting
                    ' the status to 1 marks that the reply has arrived.
                    If dataBuff(15) = 2 Then
                        cmddata.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 1
                        cmddata.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT = dataBuff(16)
                    End If
                    If dataBuff(15) = 1 Then
                        cmddata.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 1
                        cmddata.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = dataBuff(16)
                    End If
                Next
                End SyncLock
            Case 113
                ' The payload runs from offset 17 up to the CRC, so length - 19 bytes: a 25-byte
                ' frame gives 6 bytes at offsets 17 to 22, and a 19-byte frame gives none.
                If length < 19 Then Exit Select
                Dim qcount As Integer = m_ReceiveQueue.Count
                Dim cmddata As Cmdconfig
                Dim readlivebuff(length - 17 - 1 - 2) As Byte
                If 17 + readlivebuff.Length < dataBuff.Length Then
                    Array.Copy(dataBuff, 17, readlivebuff, 0, readlivebuff.Length)

                    For index = 0 To qcount - 1             '从尾部遍历队列
                        If qcount - 1 - index >= m_ReceiveQueue.Count Then Continue For
                        cmddata = m_ReceiveQueue(qcount - 1 - index)
                        ' Each queued command parses the same payload through its own Protocol
                        ' object.
                        cmddata.Protocol.ParseReceiveData2(cmddata, readlivebuff)
                    Next
                End If

        End Select
        Return True
    End Function

    Private Function GetCRC16CheckSum(dataBuff As Byte(), length As Integer) As Byte()
        ' Same algorithm as DataProcessing.GetCRC16, run over the first length bytes; masking to
        ' 16 bits keeps the value within UInt16 for the parse.
        Dim crc As UInt32 = &HFFFF
        For i = 0 To length - 1
            crc = crc And &HFFFF
            crc = crc Xor dataBuff(i)
            For j = 0 To 7
                crc = IIf(crc And &H1, (crc >> 1) Xor &HA001&, crc >> 1)
            Next
        Next
        crc = crc And &HFFFF
        ' BitConverter gives machine order, low byte first on little-endian hosts, so 0xABCD
        ' becomes CD AB.
        Return BitConverter.GetBytes(UInt16.Parse(crc))
    End Function

    Public Overrides Function IsTransmitter() As Boolean
        ' True only when the socket exists and reports Connected; GetTransmitterStatus checks
        ' existence alone.
        If IsNothing(m_Serial) OrElse
             Not m_Serial.Connected Then
            Return False
        Else
            Return True
        End If
    End Function

    '打开发送器，成功返回true, 失败返回false
    Public Overrides Function OpenTransmitter() As Boolean

        ' Any earlier socket and receive thread are torn down first, so calling this twice leaves
        ' only one receiver running.
        If Not IsNothing(m_Serial) Then
            m_Serial.Shutdown(SocketShutdown.Both)
            m_Serial.Close()
        End If
        If Not IsNothing(_receiveThread) Then
            If _receiveThread.IsAlive Then
                _receiveThread.Abort()
            End If
        End If
        m_Serial = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        ' Bind and Connect need the endpoints that SetTransmitterParameter builds; if those
        ' endpoints are missing, the call throws here instead of returning False.
        m_Serial.Bind(m_SerialComfig.LocalEndPoint)
        m_Serial.Connect(m_SerialComfig.TargetEndPoint)
        ' Threads start in the foreground by default, so this one keeps running until the socket
        ' is closed or the thread aborted.
        _receiveThread = New Threading.Thread(AddressOf UdpRecviveData)
        _receiveThread.Start()
        Return True
    End Function

    '获取发送器状态，成功返回true, 失败返回false
    Public Overrides Function GetTransmitterStatus() As Boolean
        If IsNothing(m_Serial) Then
            Return False

        End If
        Return True
    End Function

    '设置发送器参数，成功返回true, 失败返回false
    Public Overrides Function SetTransmitterParameter(ParamArray params() As Object) As Boolean
        Dim ip As IPAddress
        Dim port As Integer
        If IsNothing(m_SerialComfig) Then
            Return False
        End If

        '如果提供了ip地址，则将ip写入ipconfig中
        If params.Length > 0 Then
            If IPAddress.TryParse(params(0), ip) Then
                m_SerialComfig.LocalIP = ip
            End If
            If params.Length > 1 Then
                If Integer.TryParse(params(1), port) Then
                    m_SerialComfig.LocalPort = port
                End If
            End If

            ' Target values are read only when at least three arguments are given.
            If params.Length > 2 Then
                If IPAddress.TryParse(params(2), ip) Then
                    m_SerialComfig.TargetIP = ip
                End If
                If params.Length > 3 Then
                    If Integer.TryParse(params(3), port) Then
                        m_SerialComfig.TargetPort = port
                    End If
                End If
            End If
        End If

        '打印调试信息
        If IsNothing(m_SerialComfig.LocalIP) OrElse
            IsNothing(m_SerialComfig.LocalPort) Then
            MsgBox("本地ip或端口无效")
        Else
            ' The endpoints are rebuilt from the stored parts on every call, so a new socket from
            ' OpenTransmitter uses the latest values.
            m_SerialComfig.LocalEndPoint = New IPEndPoint(m_SerialComfig.LocalIP, m_SerialComfig.LocalPort)
        End If

        If IsNothing(m_SerialComfig.TargetIP) OrElse
            IsNothing(m_SerialComfig.TargetPort) Then
            MsgBox("目标ip或端口无效")
        Else
            m_SerialComfig.TargetEndPoint = New IPEndPoint(m_SerialComfig.TargetIP, m_SerialComfig.TargetPort)
        End If
        ' Only the two IP addresses decide the result; ports are not checked.
        Return Not (IsNothing(m_SerialComfig.LocalIP) OrElse IsNothing(m_SerialComfig.TargetIP))
    End Function

    Private Function IsPort(port As String) As Boolean
        Dim _Port As Integer
        If Integer.TryParse(port, _Port) Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function IsIP(ip As String) As Boolean
        Dim vIP As IPAddress
        If IPAddress.TryParse(ip, vIP) Then
            Return True
        Else
            Return False
        End If
    End Function

    '发送数据,成功返回true, 失败返回false
    Public Overrides Function SendData(data() As Byte) As Boolean
        ' Unlike the Cmdconfig overload, this one checks only for Nothing, not IsBound, and
        ' returns True as soon as SendTo returns.
        If IsNothing(m_Serial) Then
            RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("发送器未连接!", Color.Red), 1)
            Return False
        End If
        m_Serial.SendTo(data, m_SerialComfig.TargetEndPoint)
        Return True
    End Function


End Class

''' <summary>
''' Holds the separate address parts and the endpoints built from them; changing a part has no
''' effect until SetTransmitterParameter rebuilds the endpoints.
''' </summary>
Public Class UDPComfig
    Public LocalIP As IPAddress
    Public LocalPort As Integer
    Public TargetIP As IPAddress
    Public TargetPort As Integer

    Public LocalEndPoint As IPEndPoint
    Public TargetEndPoint As IPEndPoint
    Public Sub New()
        ' Takes the first IPv4 address of the host; an empty list makes this index throw.
        LocalIP = GetLocalIP()(0)
    End Sub

    Public Shared Function GetLocalIP() As List(Of IPAddress)
        Dim ret As IPAddress()
        Dim reti As New List(Of IPAddress)
        ret = Dns.GetHostEntry(Dns.GetHostName()).AddressList
        For Each i In ret
            If i.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                reti.Add(i)
            End If
        Next
        Return reti
    End Function
End Class
