' A UDP transmitter. OpenTransmitter binds a socket to the local endpoint, connects it to the
' target, and starts a background thread that receives datagrams, logs them and splits them into
' frames. Each frame starts with AA 55, a two-byte little-endian total length and a four-byte
' system ID, and carries a command byte at offset 8. It ends with a CRC16, low byte first. Frames
' that pass the CRC go to DealData, which writes reply results into the Cmdconfig objects held in
' m_ReceiveQueue. SetTransmitterParameter must build both endpoints before OpenTransmitter is
' called, and CloseTransmitter tears down the socket and the thread.
Imports System.Net.Sockets, System.Net
Imports System.Threading
Imports System.Collections.Generic

Public Class DevNetworkCommunication
    Inherits Transmitter
    Public m_Serial As Socket
    Public m_SerialComfig As New UDPComfig
    Public m_Control As Control
    ''' <summary>
    ''' Commands awaiting replies; the receive thread updates every entry here, so ClearSendData is
    ''' how stale commands stop receiving results.
    ''' </summary>
    Public m_ReceiveQueue As New List(Of Cmdconfig)
    Public m_SpecialReceiveFlag As Integer
    Public recvBufferli As List(Of Byte)
    ''' <summary>
    ''' Bytes 0 and 1 of every accepted frame.
    ''' </summary>
    Public _fixedHead As Byte() = {&HAA, &H55}
    ''' <summary>
    ''' Bytes 4 to 7 of every accepted frame, checked after the header.
    ''' </summary>
    Public _fixeSystemId As Byte() = {&H54, &H33, &H53, &H41}
    Public _fixeRoomInfo As Byte() = {&HFF, &HFF, &HFF, &HFF}

    Public Sub New(gControl As Control)
        m_ReceiveQueue = New List(Of Cmdconfig)
        m_ReceiveQueue.Clear()
        m_Control = gControl '记录窗体控件用于跨线程显示
        recvBufferli = New List(Of Byte)
        m_SpecialReceiveFlag = -1
        CommunicationTypeindex = 2
    End Sub
    ''' <summary>
    ''' 发送命令
    ''' </summary>
    ''' <param name="data">命令数据</param>
    Public Overrides Sub SendData(data As Cmdconfig)
        ' The send time is stamped even when there is no socket and nothing is sent.
        data.CmdSendTime = Date.Now
        ' IsBound turns true only after Bind in OpenTransmitter, so a socket that was created but
        ' never bound is refused too.
        If IsNothing(m_Serial) OrElse Not m_Serial.IsBound Then
            RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("发送器未连接!", Color.Red), 1)
        Else
            m_Serial.SendTo(data.CmdSendData, m_SerialComfig.TargetEndPoint)
        End If
    End Sub
    ''' <summary>
    ''' //关闭传输器
    ''' </summary>
    Public Overrides Sub CloseTransmitter()
        If (Not IsNothing(m_Serial)) Then
            ' Closing the socket makes a pending ReceiveFrom throw, which ends the receive loop;
            ' Abort then stops the thread if it is still running.
            m_Serial.Shutdown(SocketShutdown.Both)
            m_Serial.Close()
            m_Serial = Nothing
        End If
        If (Not (IsNothing(_receiveThread))) Then
            If _receiveThread.IsAlive Then
                _receiveThread.Abort()
            End If
        End If
    End Sub
    ''' <summary>
    ''' //清除发送队列
    ''' </summary>
    Public Overrides Sub ClearSendData()
        ' Emptying the pending-command list means later replies have no Cmdconfig left to update.
        If Not (IsNothing(m_ReceiveQueue)) Then
            SyncLock m_ReceiveQueue
                m_ReceiveQueue.Clear()
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' //清除接收队列
    ''' </summary>
    Public Overrides Sub ClearReadData()
    End Sub
    ''' <summary>
    ''' //接收数据
    ''' </summary>
    Public Overrides Function ReceiveData(g_comfig As Cmdconfig) As Cmdconfig
    End Function

    Private _receiveThread As Thread
    Private Sub UdpRecviveData()
        ' Recvbuff(1024) has 1025 slots, which caps the datagram taken in one receive; the same
        ' buffer is reused on every pass.
        Dim Recvbuff(1024) As Byte
        Dim tempbytes As Byte()
        Dim length As Integer

        ' Runs on the worker thread until the socket is unbound or a receive fails. The socket is
        ' held here because CloseTransmitter sets m_Serial to Nothing.
        Dim receiveSocket As Socket = m_Serial
        While receiveSocket IsNot Nothing AndAlso receiveSocket.IsBound
            Try
                length = receiveSocket.ReceiveFrom(Recvbuff, m_SerialComfig.TargetEndPoint)
                ReDim tempbytes(length - 1)
                ' Only the received bytes are copied, for the RX log line; processing still reads
                ' Recvbuff up to length.
                Array.Copy(Recvbuff, tempbytes, length)
                RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig($"RX:{DataProcessing.ByteToString2(tempbytes)}", Color.Blue), 1)
            Catch ex As Exception
                Console.WriteLine($"Udp Recv Error:{ex.Message}")
                ' Any exception, including the one raised when CloseTransmitter closes the socket,
                ' ends the thread.
                Exit While
            End Try

            ReceivingDataProcessing(Recvbuff, length)   ' 数据处理

        End While
    End Sub

    Private Sub ReceivingDataProcessing(recvBuffer As Byte(), recvLength As Integer)
        Dim tmpRecvBuffer As Byte()
        Dim tmpRecvLength As Integer
        Dim index As Integer = 0
        ' index walks frame by frame through one datagram, so several frames sent together are
        ' handled in order.
        While index < recvLength
            ' Eight bytes are needed to read header, length and system ID; any failure below logs
            ' in red and drops the rest of the datagram, while frames already handled stay
            ' handled.
            If index + 8 > recvLength Then
                RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("数据包长校验失败！", Color.Red), 1)
                Return
            End If
            If recvBuffer(index) = _fixedHead(0) AndAlso recvBuffer(index + 1) = _fixedHead(1) Then
                If recvBuffer(index + 4) = _fixeSystemId(0) AndAlso recvBuffer(index + 5) = _fixeSystemId(1) AndAlso recvBuffer(index + 6) = _fixeSystemId(2) AndAlso recvBuffer(index + 7) = _fixeSystemId(3) Then
                    ' The length is little-endian and counts the whole frame, header and CRC
                    ' included: bytes &H1A &H00 give 26.
                    tmpRecvLength = recvBuffer(index + 2) + recvBuffer(index + 3) * 256

                    ' Under 10 bytes leaves no room for the 8-byte prefix plus CRC; a length
                    ' running past the datagram means a truncated frame.
                    If tmpRecvLength < 10 OrElse (tmpRecvLength + index) > recvLength Then

                        RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("数据包长校验失败！", Color.Red), 1)
                        Return
                    Else
                        ReDim tmpRecvBuffer(tmpRecvLength - 1)
                        Array.Copy(recvBuffer, index, tmpRecvBuffer, 0, tmpRecvLength)

                        ' The check covers the copied frame only, so its last two bytes must be
                        ' the CRC of everything before them.
                        If CheckCRC16Sucess(tmpRecvBuffer, tmpRecvBuffer.Length) Then
                            DealData(tmpRecvBuffer, tmpRecvLength)
                            index += tmpRecvBuffer.Length
                        Else
                            RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("CRC16校验失败！", Color.Red), 1)
                            Return
                        End If
                    End If
                Else

                    RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("数据校验失败！", Color.Red), 1)
                    Return
                End If
            Else
                RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("非RCU主机发送的数据！", Color.Red), 1)
                Return
            End If
        End While
    End Sub
    '校验
    Private Function CheckCRC16Sucess(dataBuff As Byte(), length As Integer) As Boolean
        Dim lowByte As Byte
        Dim HighByte As Byte
        ' The CRC is taken over everything but the trailing two bytes, and GetCRC16CheckSum
        ' returns it low byte first, the same order the frame carries.
        Dim CRC16result = GetCRC16CheckSum(dataBuff, length - 2)
        lowByte = CRC16result(0)
        HighByte = CRC16result(1)

        If lowByte <> dataBuff(length - 2) OrElse HighByte <> dataBuff(length - 1) Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Function DealData(dataBuff As Byte(), length As Integer) As Boolean
        ' Nine bytes are the minimum to read the command byte at offset 8; a length beyond the
        ' array is also rejected.
        If dataBuff Is Nothing OrElse length < 9 OrElse length > dataBuff.Length Then
            Return False
        End If
        Dim tmpByte = dataBuff(8)
        ' The command byte at offset 8 selects the reply handling; other values fall through and
        ' still return True.
        Select Case (tmpByte)
            Case &H70
                ' 17 is the shortest length that makes bytes 15 and 16 readable.
                If length < 17 Then
                    Exit Select
                End If
                Dim queueListCount = m_ReceiveQueue.Count
                Dim cmdConfig As Cmdconfig
                Dim tmpBuffer(length - 17 - 1) As Byte
                Array.Copy(dataBuff, 15, tmpBuffer, 0, tmpBuffer.Length)
                ' Walks the queue from newest to oldest; the index check skips positions that
                ' vanished if the list was shortened after queueListCount was read.
                SyncLock m_ReceiveQueue
                For j As Integer = 0 To queueListCount - 1
                    If queueListCount - 1 - j < m_ReceiveQueue.Count Then
                        cmdConfig = m_ReceiveQueue(queueListCount - 1 - j)
                        ' Byte 15 picks the fields to set (2 the TRANSPARENT_MODE reply fields, 1
                        ' the QUERY_HOST_CURRENT_MODE ones) and byte 16 is the result; every
                        ' pending command gets the same status and result.
                        If dataBuff(15) = 2 Then
                            cmdConfig.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 1
                            cmdConfig.OtherProtocol.UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT = dataBuff(16)

                        End If
                        If dataBuff(15) = 1 Then
                            cmdConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 1
                            cmdConfig.OtherProtocol.UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = dataBuff(16)
                        End If

                    End If
                Next
                End SyncLock
            Case &H71
                If length < 19 Then
                    Exit Select
                End If
                Dim queueListCount = m_ReceiveQueue.Count
                Dim cmdConfig As Cmdconfig
                ' The payload starts at offset 17 and excludes the 17-byte prefix and the 2-byte
                ' CRC: a 25-byte frame gives 6 bytes, offsets 17 to 22.
                Dim tmpBuffer(length - 17 - 1 - 2) As Byte
                ' With length equal to the frame array, as ReceivingDataProcessing passes it, 17
                ' plus the payload length is two short of the array length, which leaves the CRC
                ' outside the copy.
                If (17 + tmpBuffer.Length < dataBuff.Length) Then
                    Array.Copy(dataBuff, 17, tmpBuffer, 0, tmpBuffer.Length)
                    SyncLock m_ReceiveQueue
                    For j As Integer = 0 To queueListCount - 1
                        If queueListCount - 1 - j < m_ReceiveQueue.Count Then
                            cmdConfig = m_ReceiveQueue(queueListCount - 1 - j)
                            ' Each pending command's own Protocol is handed the same payload
                            ' bytes.
                            cmdConfig.Protocol.ParseReceiveData2(cmdConfig, tmpBuffer)
                        End If
                    Next
                    End SyncLock
                End If
        End Select
        Return True
    End Function

    Private Function GetCRC16CheckSum(dataBuff As Byte(), length As Integer) As Byte()
        ' Same CRC as DataProcessing.GetCRC16, kept in a UInt32 and masked to 16 bits.
        Dim wcrcIn As UInt32 = &HFFFF
        For i = 0 To length - 1
            wcrcIn = wcrcIn And &HFFFF&
            wcrcIn = wcrcIn Xor dataBuff(i)
            For j = 0 To 7
                ' Shift binds tighter than Xor, so the odd branch is (wcrcIn >> 1) Xor &HA001.
                wcrcIn = IIf((wcrcIn And &H1) = 0, wcrcIn >> 1, wcrcIn >> 1 Xor &HA001&)
            Next
        Next
        wcrcIn = wcrcIn And &HFFFF&
        ' After masking the value fits a UShort; BitConverter then gives its two bytes, low byte
        ' first on Windows.
        Return BitConverter.GetBytes(UShort.Parse(wcrcIn))
    End Function
    ''' <summary>
    ''' //是否打开传输器
    ''' </summary>
    Public Overrides Function IsTransmitter() As Boolean
        ' Connected is true only after Connect in OpenTransmitter succeeded, which makes this
        ' stricter than GetTransmitterStatus.
        If (IsNothing(m_Serial) OrElse Not m_Serial.Connected) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' //打开传输器
    ''' </summary>
    Public Overrides Function OpenTransmitter() As Boolean
        ' Any earlier socket and receive thread are torn down first, so reopening with new
        ' parameters does not leave two readers.
        If Not (IsNothing(m_Serial)) Then
            m_Serial.Shutdown(SocketShutdown.Both)
            m_Serial.Close()
        End If
        If Not IsNothing(_receiveThread) Then
            If _receiveThread.IsAlive Then
                _receiveThread.Abort()
            End If
        End If

        m_Serial = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        ' Bind and Connect use the endpoints built by SetTransmitterParameter; a port already in
        ' use raises SocketException to the caller before any thread starts.
        m_Serial.Bind(m_SerialComfig.LocalEndPoint)
        ' Connect on a UDP socket sets the default peer and makes the socket discard datagrams
        ' from other addresses.
        m_Serial.Connect(m_SerialComfig.TargetEndPoint)
        _receiveThread = New Thread(AddressOf UdpRecviveData)
        _receiveThread.Start()
        Return True
    End Function
    ''' <summary>
    ''' //获取传输器
    ''' </summary>
    Public Overrides Function GetTransmitterStatus() As Boolean
        ' True whenever a socket object exists, whether or not it is still connected.
        If IsNothing(m_Serial) Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' //设置传输参数
    ''' </summary>
    ''' <param name="params">/ 传入的参数</param>
    Public Overrides Function SetTransmitterParameter(ParamArray params As Object()) As Boolean
        If IsNothing(m_SerialComfig) Then
            Return False
        Else
            ' Parameters are positional: local IP, local port, target IP, target port. Any that
            ' fail to parse leave the previous value in place.
            If params.Length > 0 Then
                Dim ip As IPAddress
                If IPAddress.TryParse(params(0), ip) Then
                    m_SerialComfig.LocalIP = ip
                End If

                Dim port As Integer
                If params.Length > 1 Then
                    If Integer.TryParse(params(1), port) Then
                        m_SerialComfig.LocalPort = port
                    End If
                End If

                ' Target values are read only when at least three parameters are given, and the
                ' target port only when there are four.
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
            If IsNothing(m_SerialComfig.LocalIP) OrElse IsNothing(m_SerialComfig.LocalPort) Then
                MsgBox("本地ip或端口无效")
            Else
                ' Endpoints are rebuilt from the stored fields on each call and take effect at the
                ' next OpenTransmitter, not on a socket already open.
                m_SerialComfig.LocalEndPoint = New IPEndPoint(m_SerialComfig.LocalIP, m_SerialComfig.LocalPort)
            End If

            If IsNothing(m_SerialComfig.TargetIP) OrElse IsNothing(m_SerialComfig.TargetPort) Then
                MsgBox("目标ip或端口无效")
            Else
                m_SerialComfig.TargetEndPoint = New IPEndPoint(m_SerialComfig.TargetIP, m_SerialComfig.TargetPort)
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' 验证端口号
    ''' </summary>
    ''' <param name="port"></param>
    Private Function IsPort(port As String) As Boolean
        Return Integer.TryParse(port, port)
    End Function
    ''' <summary>
    ''' 验证ip合法性
    ''' </summary>
    ''' <param name="ip"></param>
    Private Function IsIP(ip As String) As Boolean
        Return System.Net.IPAddress.TryParse(ip, Nothing)
    End Function

    ''' <summary>
    ''' Sends raw bytes; unlike the Cmdconfig overload it checks only that a socket exists, and
    ''' returns False when none does.
    ''' </summary>
    Public Overrides Function SendData(data As Byte()) As Boolean
        If IsNothing(m_Serial) Then
            RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("发送器未连接!", Color.Red), 1)
            Return False
        End If
        m_Serial.SendTo(data, m_SerialComfig.TargetEndPoint)
        Return True
    End Function
End Class

Public Class UDPComfig
    Public Sub New()
        ' The first IPv4 address of this host becomes the default local IP; a host without one
        ' makes index 0 throw ArgumentOutOfRangeException.
        LocalIP = GetLocalIP()(0)
    End Sub
    Public LocalIP As IPAddress
    Public LocalPort As Integer
    Public TargetIP As IPAddress
    Public TargetPort As Integer
    ''' <summary>
    ''' Nothing until SetTransmitterParameter builds it.
    ''' </summary>
    Public LocalEndPoint As IPEndPoint
    Public TargetEndPoint As IPEndPoint


    ''' <summary>
    ''' Same IPv4 filter as DataProcessing.GetLocalIp.
    ''' </summary>
    Public Shared Function GetLocalIP() As List(Of IPAddress)
        Dim rtnIpList As New List(Of IPAddress)
        Dim addressList() As IPAddress = Dns.GetHostEntry(Dns.GetHostName).AddressList
        For Each ip As IPAddress In addressList
            If ip.AddressFamily = AddressFamily.InterNetwork Then
                rtnIpList.Add(ip)
            End If
        Next
        Return rtnIpList
    End Function
End Class
