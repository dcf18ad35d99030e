' Wraps a SerialPort as a Transmitter. SendData clears the receive state, discards stale input,
' writes a command and arms a one-shot timer sized to that command's reply window. Incoming bytes
' arrive on the port's DataReceived thread, where they are logged and appended to recvBufferli
' under m_ReceiveBufferLock. The buffer is then scanned for a frame whose header repeats fields of
' the pending Cmdconfig, whose length comes from bytes 4 and 5, and whose bytes give 0 from
' SumAndMod. Setting m_SpecialReceiveFlag to &HC0 switches to a search path that matches against
' the oldest queued command and never arms the timer. Closing or reconfiguring sets isread, then
' pumps messages until the handler clears isListen.
Imports System
Imports System.IO.Ports
Imports System.Windows.Forms
Imports System.Threading

''' <summary>
''' Serial-port Transmitter; the constructor sets the inherited CommunicationTypeindex to 1 and
''' creates no port yet.
''' </summary>
Public Class SerialController
    Inherits Transmitter
    ''' <summary>
    ''' Nothing until CreateSerial builds it, and CloseTransmitter sets it back to Nothing, so most
    ''' members test it before use.
    ''' </summary>
    Public m_Serial As SerialPort '实例化SerialPort类的变量名，即端口对象
    ''' <summary>
    ''' Settings that OpenTransmitter and SetTransmitterParameter hand to CreateSerial;
    ''' SetTransmitterParameter edits this object in place first.
    ''' </summary>
    Public m_SerialComfig As SerialComfig
    ''' <summary>
    ''' Control passed to every RuningLog and AddQueue call, so traffic and errors are shown on that
    ''' element.
    ''' </summary>
    Public m_Control As Control
    ''' <summary>
    ''' CloseSerial stops this timer only when it has been set.
    ''' </summary>
    Dim Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' Held around changes to recvBufferli made from the DataReceived thread, the
    ''' NormalReceiveTimer callback and the sending thread, which can run at the same time.
    ''' </summary>
    Private ReadOnly m_ReceiveBufferLock As New Object()
    ''' <summary>
    ''' One-shot threadpool timer, created stopped; ArmNormalReceiveTimer sets it to fire once when
    ''' the active command's window ends, and send, clear, close and the &amp;HC0 receive path stop
    ''' it with Timeout.Infinite.
    ''' </summary>
    Private ReadOnly m_NormalReceiveTimer As Threading.Timer
    ''' <summary>
    ''' 记录已发送指令  c与r都要记录
    ''' </summary>
    Public m_ReceiveQueue As New List(Of Cmdconfig)
    ''' <summary>
    ''' &amp;HC0 selects the search receive path in DataReceivedHandler and stops SendData from
    ''' arming the timer; the constructor's -1 selects the normal path.
    ''' </summary>
    Public m_SpecialReceiveFlag As Integer
    Private _recvOffset As Integer
    Private _recvstar As Integer
    ''' <summary>
    ''' The contents are not used here; its Length of 4096 is the upper bound for an accepted frame
    ''' length in the header checks.
    ''' </summary>
    Private _recvBuffer(4095) As Byte
    ''' <summary>
    ''' Bytes received so far for the current reply; once a header is matched, index 0 is the first
    ''' byte of that frame.
    ''' </summary>
    Public recvBufferli As List(Of Byte)
    ''' <summary>
    ''' Read position for ExtractSearchReply; reset to 0 whenever recvBufferli is cleared through
    ''' ClearNormalReceiveBuffer or ClearReadData.
    ''' </summary>
    Public recvBufferliindex As Integer = 0
    ''' <summary>
    ''' After a failed header scan only the last 7 bytes are kept, one fewer than the 8-byte minimum
    ''' header, so a header split across two reads can still be completed by the next chunk.
    ''' </summary>
    Private Const ReceiveBufferTailReserve As Integer = 7
    ''' <summary>
    ''' Longest gap in milliseconds between chunks of one reply before a started but unfinished
    ''' reply is marked failed, checked separately for the search and normal paths.
    ''' </summary>
    Private Const SearchReceiveSilenceTimeoutMs As Integer = 200
    Private Const NormalReceiveSilenceTimeoutMs As Integer = 200
    ''' <summary>
    ''' Once a header is found, these remember that a match exists and how long the frame is, so
    ''' later chunks are only counted until that many bytes are buffered instead of rescanned.
    ''' </summary>
    Private m_SearchFrameMatched As Boolean = False
    Private m_SearchExpectedLength As Integer = 0
    Private m_NormalFrameMatched As Boolean = False
    Private m_NormalExpectedLength As Integer = 0
    ''' <summary>
    ''' True asks DataReceivedHandler to ignore events so the port can be closed.
    ''' </summary>
    Public isread As Boolean = False
    ''' <summary>
    ''' True while a handler is inside its read work; code that closes the port waits for it to fall
    ''' back to False.
    ''' </summary>
    Public isListen As Boolean = False
    ''' <summary>
    ''' Creates default settings, an empty queue and a stopped timer; the port itself is built later
    ''' by CreateSerial.
    ''' </summary>
    Public Sub New(ByVal gControl As Control)
        CommunicationTypeindex = 1
        m_SerialComfig = New SerialComfig
        m_ReceiveQueue = New List(Of Cmdconfig)
        m_ReceiveQueue.Clear()
        m_Control = gControl
        recvBufferli = New List(Of Byte)
        m_SpecialReceiveFlag = -1
        m_NormalReceiveTimer = New Threading.Timer(AddressOf NormalReceiveTimerTick, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub
    ''' <summary>
    ''' Walks the queue from the end so RemoveAt does not shift items not yet visited, dropping each
    ''' command whose age in milliseconds exceeds CmdReceiveTimeout.
    ''' </summary>
    Public Sub TimerTick()
        Dim cnt As Integer = m_ReceiveQueue.Count
        For i As Integer = 0 To cnt - 1
            Dim tmpitem As Cmdconfig = m_ReceiveQueue(cnt - 1 - i)
            ''============================过期的数据丢弃
            If (Now - tmpitem.CmdSendTime).TotalMilliseconds > tmpitem.CmdReceiveTimeout Then
                m_ReceiveQueue.RemoveAt(cnt - 1 - i)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Counts opens under Mono; a receive poller stops once a later open has started its own.
    ''' </summary>
    Private pollGeneration As Integer
    ''' <summary>
    ''' These overridable hooks let a subclass replace the real SerialPort open, close, state and
    ''' byte-count calls.
    ''' </summary>
    Protected Overridable Sub OpenPortCore(ByVal port As SerialPort)
        port.Open()
        ' Mono's SerialPort never raises DataReceived, so there a background loop calls the
        ' handler whenever bytes are waiting, until the port closes or is opened again.
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            Dim generation = Interlocked.Increment(pollGeneration)
            Dim poller As New Thread(Sub()
                                         Do While port.IsOpen AndAlso generation = Volatile.Read(pollGeneration)
                                             Try
                                                 If port.BytesToRead > 0 Then DataReceivedHandler(port, Nothing)
                                             Catch ex As Exception When TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is IO.IOException
                                             End Try
                                             Thread.Sleep(5)
                                         Loop
                                     End Sub) With {.IsBackground = True}
            poller.Start()
        End If
    End Sub
    Protected Overridable Sub ClosePortCore(ByVal port As SerialPort)
        port.Close()
    End Sub
    Protected Overridable Function PortIsOpen(ByVal port As SerialPort) As Boolean
        Return port IsNot Nothing AndAlso port.IsOpen
    End Function
    Protected Overridable Function AvailableBytes(ByVal port As SerialPort) As Integer
        Return port.BytesToRead
    End Function
    ''' <summary>
    ''' Clears isread so the handler accepts events again and resets the logged serial text before
    ''' opening.
    ''' </summary>
    Private Sub StartPortReceiving()
        isread = False
        RuningLog.ResetSerialText()
        OpenPortCore(m_Serial)
    End Sub
    ''' <summary>
    ''' The first call builds and opens the port and attaches the receive handler once. Later calls
    ''' close an open port after any running handler finishes, apply the new settings including
    ''' Handshake, and reopen only if the port had been open. Any exception gives False.
    ''' </summary>
    Public Function CreateSerial(ByVal g_SerialComfig As SerialComfig) As Boolean
        Try
            If IsNothing(m_Serial) Then
                m_Serial = New SerialPort(g_SerialComfig.PortName, g_SerialComfig.BaudRate, g_SerialComfig.Parity, g_SerialComfig.DataBits, g_SerialComfig.StopBits)
                m_Serial.Handshake = g_SerialComfig.Handshake
                AddHandler m_Serial.DataReceived, AddressOf DataReceivedHandler
                StartPortReceiving()
                Return True
            End If
            Dim ReOpenSerial As Boolean = False
            If PortIsOpen(m_Serial) Then
                ' Blocks new handler work, then pumps UI messages until a handler already inside
                ' has finished, so the port is not closed in the middle of a read.
                isread = True
                While (isListen)
                    Application.DoEvents()
                    Thread.Sleep(10)
                End While
                Thread.Sleep(10)
                ClosePortCore(m_Serial)
                ReOpenSerial = True
            End If
            m_Serial.PortName = g_SerialComfig.PortName
            m_Serial.BaudRate = g_SerialComfig.BaudRate
            m_Serial.Parity = g_SerialComfig.Parity
            m_Serial.DataBits = g_SerialComfig.DataBits
            m_Serial.StopBits = g_SerialComfig.StopBits
            m_Serial.Handshake = g_SerialComfig.Handshake
            If ReOpenSerial Then
                StartPortReceiving()
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Discards driver input and the local buffer, stops the timer and forgets any half-matched
    ''' header, so the next reply is scanned from scratch.
    ''' </summary>
    Public Overrides Sub ClearReadData()
        If IsNothing(m_Serial) Then
            m_NormalReceiveTimer.Change(Timeout.Infinite, Timeout.Infinite)
            ResetNormalReceiveState()
            ResetSearchReceiveState()
            Exit Sub
        End If
        If PortIsOpen(m_Serial) Then
            m_Serial.DiscardInBuffer()
        End If
        If Not IsNothing(recvBufferli) AndAlso recvBufferli.Count > 0 Then
            SyncLock m_ReceiveBufferLock
                recvBufferli.Clear()
                recvBufferliindex = 0
            End SyncLock
        End If
        m_NormalReceiveTimer.Change(Timeout.Infinite, Timeout.Infinite)
        ResetNormalReceiveState()
        ResetSearchReceiveState()
    End Sub
    ''' <summary>
    ''' Used by the search path: compares elapsed milliseconds with CmdReceiveTimeout, and a Nothing
    ''' item counts as timed out.
    ''' </summary>
    Private Function IsCmdTimedOut(ByVal item As Cmdconfig) As Boolean
        If IsNothing(item) Then
            Return True
        End If
        Return (Now - item.CmdSendTime).TotalMilliseconds > item.CmdReceiveTimeout
    End Function
    ''' <summary>
    ''' Reply window for the normal path: for a command sent more than once with a positive interval
    ''' it is the interval, otherwise CmdReceiveTimeout; for example CmdSendCount 3, CmdSendInterval
    ''' 100 and CmdReceiveTimeout 1000 give 100.
    ''' </summary>
    Private Function GetNormalReceiveTimeoutMs(ByVal item As Cmdconfig) As Integer
        If IsNothing(item) Then
            Return 0
        End If
        If item.CmdSendCount > 1 AndAlso item.CmdSendInterval > 0 Then
            Return item.CmdSendInterval
        End If
        Return item.CmdReceiveTimeout
    End Function
    Private Function IsNormalCmdTimedOut(ByVal item As Cmdconfig) As Boolean
        If IsNothing(item) Then
            Return True
        End If
        Return (Now - item.CmdSendTime).TotalMilliseconds > GetNormalReceiveTimeoutMs(item)
    End Function
    ''' <summary>
    ''' Returns the newest queued command still waiting for a reply inside its window; the index
    ''' check skips positions removed while the loop runs.
    ''' </summary>
    Private Function GetActiveNormalReceiveItem() As Cmdconfig
        Dim cnt As Integer = m_ReceiveQueue.Count
        For i As Integer = 0 To cnt - 1
            If cnt - 1 - i < m_ReceiveQueue.Count Then
                Dim tmpitem As Cmdconfig = m_ReceiveQueue(cnt - 1 - i)
                If Not tmpitem.CmdReceiveStatus AndAlso Not IsNormalCmdTimedOut(tmpitem) Then
                    Return tmpitem
                End If
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Milliseconds left in the window, clamped to at least 1 so the timer fires at once when the
    ''' window has passed; for example a 100 ms window with 130 ms elapsed gives 1, not -30, which
    ''' Threading.Timer.Change would reject.
    ''' </summary>
    Private Function GetReceiveWindowRemainingMs(ByVal item As Cmdconfig) As Integer
        If IsNothing(item) Then
            Return -1
        End If
        Dim elapsedMs As Integer = CInt((Now - item.CmdSendTime).TotalMilliseconds)
        Dim remaining As Integer = GetNormalReceiveTimeoutMs(item) - elapsedMs
        If remaining < 1 Then
            remaining = 1
        End If
        Return remaining
    End Function
    Private Sub ArmNormalReceiveTimer(ByVal item As Cmdconfig)
        If IsNothing(item) Then
            Exit Sub
        End If
        m_NormalReceiveTimer.Change(GetReceiveWindowRemainingMs(item), Timeout.Infinite)
    End Sub
    ''' <summary>
    ''' Keeps only the last ReceiveBufferTailReserve bytes; for example 20 buffered bytes become the
    ''' last 7.
    ''' </summary>
    Private Sub TrimReceiveBufferTail()
        If recvBufferli.Count > ReceiveBufferTailReserve Then
            recvBufferli.RemoveRange(0, recvBufferli.Count - ReceiveBufferTailReserve)
        End If
    End Sub
    Private Sub ClearNormalReceiveBuffer()
        recvBufferli.Clear()
        recvBufferliindex = 0
    End Sub
    Private Sub ResetNormalReceiveState()
        m_NormalFrameMatched = False
        m_NormalExpectedLength = 0
    End Sub
    Private Sub ResetSearchReceiveState()
        m_SearchFrameMatched = False
        m_SearchExpectedLength = 0
    End Sub
    ''' <summary>
    ''' Records the error, leaves the status unset, and backdates CmdSendTime by the timeout plus 1
    ''' ms so IsCmdTimedOut reports the command as expired and the handler drops later bytes instead
    ''' of matching them to it.
    ''' </summary>
    Private Sub MarkSearchReceiveFailed(ByVal item As Cmdconfig, ByVal message As String)
        If IsNothing(item) Then
            Exit Sub
        End If
        item.CmdReceiveError = message
        item.CmdReceiveStatus = False
        item.CmdSendTime = DateTime.Now.AddMilliseconds(-item.CmdReceiveTimeout - 1)
        ClearNormalReceiveBuffer()
        ResetSearchReceiveState()
    End Sub
    ''' <summary>
    ''' Same as MarkSearchReceiveFailed, but it backdates by the normal window so
    ''' GetActiveNormalReceiveItem and ProcessNormalReceiveBuffer skip the item.
    ''' </summary>
    Private Sub MarkNormalReceiveFailed(ByVal item As Cmdconfig, ByVal message As String)
        If IsNothing(item) Then
            Exit Sub
        End If
        item.CmdReceiveError = message
        item.CmdReceiveStatus = False
        item.CmdSendTime = DateTime.Now.AddMilliseconds(-GetNormalReceiveTimeoutMs(item) - 1)
        ClearNormalReceiveBuffer()
        ResetNormalReceiveState()
    End Sub
    ''' <summary>
    ''' A reply header at startIndex must repeat the low nibble of sent byte 1 at offset 1, sent
    ''' byte 0 at offset 3 and sent byte 7 at offset 7. Offsets 4 and 5 give the total length low
    ''' byte first, e.g. &amp;H20 and &amp;H01 give 32 + 256 = 288, and only 8 to 4096 is accepted.
    ''' </summary>
    Private Function MatchesSearchHeader(ByVal item As Cmdconfig, ByVal buffer As List(Of Byte), ByVal startIndex As Integer, ByRef packetLength As Integer) As Boolean
        packetLength = 0
        If IsNothing(item) OrElse IsNothing(item.CmdSendData) Then
            Return False
        End If
        If buffer.Count - startIndex < 8 Then
            Return False
        End If
        If (buffer(startIndex + 1) And &HF) <> (item.CmdSendData(1) And &HF) Then
            Return False
        End If
        If buffer(startIndex + 3) <> item.CmdSendData(0) Then
            Return False
        End If
        If buffer(startIndex + 7) <> item.CmdSendData(7) Then
            Return False
        End If
        packetLength = buffer(startIndex + 4) + buffer(startIndex + 5) * 256
        If packetLength < 8 OrElse packetLength > _recvBuffer.Length Then
            packetLength = 0
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Returns True when a whole frame was handled, accepted or failed, and False while more bytes
    ''' are needed. It scans once for a header, drops the bytes before it, then waits over later
    ''' calls until the stored length is buffered. A frame whose SumAndMod is not 0 fails the
    ''' command; otherwise it goes to the command's protocol and the buffer is emptied.
    ''' </summary>
    Private Function TryProcessSearchReceiveBuffer(ByVal item As Cmdconfig) As Boolean
        If IsNothing(item) OrElse recvBufferli.Count = 0 Then
            Return False
        End If
        If Not item.CmdReceiveStarted Then
            item.CmdReceiveStarted = True
        End If
        If Not m_SearchFrameMatched Then
            If recvBufferli.Count < 8 Then
                Return False
            End If
            Dim searchStartIndex As Integer = 0
            While searchStartIndex <= recvBufferli.Count - 8
                Dim packetLength As Integer = 0
                If MatchesSearchHeader(item, recvBufferli, searchStartIndex, packetLength) Then
                    If searchStartIndex > 0 Then
                        recvBufferli.RemoveRange(0, searchStartIndex)
                    End If
                    m_SearchFrameMatched = True
                    m_SearchExpectedLength = packetLength
                    Exit While
                End If
                searchStartIndex += 1
            End While
            ' No header found: keep only a short tail so a header split across reads can be found
            ' next time.
            If Not m_SearchFrameMatched Then
                TrimReceiveBufferTail()
                Return False
            End If
        End If
        If recvBufferli.Count < m_SearchExpectedLength Then
            Return False
        End If
        Dim packet() As Byte
        packet = recvBufferli.GetRange(0, m_SearchExpectedLength).ToArray()
        If DataProcessing.SumAndMod(packet) <> 0 Then
            MarkSearchReceiveFailed(item, "搜索回复满包校验失败")
            Return True
        End If
        item.Protocol.ParseReceiveData(item, packet)
        If RuningLog.ShouldLog(1) Then
            AddQueue(m_Control, New RuningLogConfig("RX2:", Color.Blue, RuningLog.DisplayFont, packet), 1)
        End If
        ClearNormalReceiveBuffer()
        ResetSearchReceiveState()
        Return True
    End Function
    ''' <summary>
    ''' Once bytes have arrived and no reply was accepted, a gap over 200 ms since the last chunk
    ''' fails the command and clears the buffer; returns True only when it failed the command in
    ''' this call.
    ''' </summary>
    Public Function IsSearchReceiveSilentTimeout(ByVal item As Cmdconfig) As Boolean
        If IsNothing(item) Then
            Return False
        End If
        If Not item.CmdReceiveStarted OrElse item.CmdReceiveStatus OrElse item.CmdLastReceiveTime = DateTime.MinValue Then
            Return False
        End If
        If DateTime.Now.Subtract(item.CmdLastReceiveTime).TotalMilliseconds > SearchReceiveSilenceTimeoutMs Then
            MarkSearchReceiveFailed(item, "搜索回复分包静默超时")
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Normal-path header test: as in MatchesSearchHeader, except that offset 7 must equal CmdValue
    ''' instead of sent byte 7 and the length range is checked first.
    ''' </summary>
    Private Function IsCandidateFrameForItem(ByVal item As Cmdconfig, ByVal buffer As List(Of Byte), ByVal startIndex As Integer, ByRef packetLength As Integer) As Boolean
        packetLength = 0
        If IsNothing(item) OrElse IsNothing(item.CmdSendData) Then
            Return False
        End If
        If buffer.Count - startIndex < 8 Then
            Return False
        End If
        Dim expectedLength As Integer = buffer(startIndex + 4) + buffer(startIndex + 5) * 256
        If expectedLength < 8 OrElse expectedLength > _recvBuffer.Length Then
            Return False
        End If
        If buffer(startIndex + 7) <> item.CmdValue Then
            Return False
        End If
        If (buffer(startIndex + 1) And &HF) <> (item.CmdSendData(1) And &HF) Then
            Return False
        End If
        If buffer(startIndex + 3) <> item.CmdSendData(0) Then
            Return False
        End If
        packetLength = expectedLength
        Return True
    End Function
    ''' <summary>
    ''' Normal-path counterpart of TryProcessSearchReceiveBuffer with the same return meaning, using
    ''' IsCandidateFrameForItem and the normal match state.
    ''' </summary>
    Private Function TryProcessNormalReceiveBuffer(ByVal item As Cmdconfig) As Boolean
        If IsNothing(item) OrElse recvBufferli.Count = 0 Then
            Return False
        End If
        If Not item.CmdReceiveStarted Then
            item.CmdReceiveStarted = True
        End If
        If Not m_NormalFrameMatched Then
            If recvBufferli.Count < 8 Then
                Return False
            End If
            Dim startIndex As Integer = 0
            While startIndex <= recvBufferli.Count - 8
                Dim packetLength As Integer = 0
                If IsCandidateFrameForItem(item, recvBufferli, startIndex, packetLength) Then
                    If startIndex > 0 Then
                        recvBufferli.RemoveRange(0, startIndex)
                    End If
                    m_NormalFrameMatched = True
                    m_NormalExpectedLength = packetLength
                    Exit While
                End If
                startIndex += 1
            End While
            If Not m_NormalFrameMatched Then
                TrimReceiveBufferTail()
                Return False
            End If
        End If
        If recvBufferli.Count < m_NormalExpectedLength Then
            Return False
        End If
        Dim packet() As Byte
        packet = recvBufferli.GetRange(0, m_NormalExpectedLength).ToArray()
        If DataProcessing.SumAndMod(packet) <> 0 Then
            MarkNormalReceiveFailed(item, "普通命令满包校验失败")
            Return True
        End If
        item.Protocol.ParseReceiveData(item, packet)
        If RuningLog.ShouldLog(1) Then
            AddQueue(m_Control, New RuningLogConfig("RX:", Color.Blue, RuningLog.DisplayFont, packet), 1)
        End If
        ClearNormalReceiveBuffer()
        ResetNormalReceiveState()
        Return True
    End Function
    ''' <summary>
    ''' Fails the command after 200 ms with no new chunk once receiving has started; a command that
    ''' has received no byte keeps its full window.
    ''' </summary>
    Private Function IsNormalReceiveSilentTimeout(ByVal item As Cmdconfig) As Boolean
        If IsNothing(item) Then
            Return False
        End If
        If Not item.CmdReceiveStarted OrElse item.CmdReceiveStatus OrElse item.CmdLastReceiveTime = DateTime.MinValue Then
            Return False
        End If
        If DateTime.Now.Subtract(item.CmdLastReceiveTime).TotalMilliseconds > NormalReceiveSilenceTimeoutMs Then
            MarkNormalReceiveFailed(item, "普通命令分包静默超时")
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Pulls the first complete frame that passes SumAndMod. On a checksum failure only one byte is
    ''' dropped and the scan repeats, so a real header inside the bad span can still be found. With
    ''' no header only 7 bytes are kept, and while a matched frame is still short it stays at index
    ''' 0 and False is returned.
    ''' </summary>
    Private Function TryDequeueNormalFrame(ByVal item As Cmdconfig, ByRef frame() As Byte) As Boolean
        frame = Nothing
        Do While recvBufferli.Count >= 6
            Dim frameStartIndex As Integer = -1
            Dim expectedLength As Integer = 0
            For i As Integer = 0 To recvBufferli.Count - 6
                If IsCandidateFrameForItem(item, recvBufferli, i, expectedLength) Then
                    frameStartIndex = i
                    Exit For
                End If
            Next
            If frameStartIndex < 0 Then
                Dim trimCount As Integer = Math.Min(recvBufferli.Count, 7)
                If recvBufferli.Count > trimCount Then
                    recvBufferli.RemoveRange(0, recvBufferli.Count - trimCount)
                End If
                Return False
            End If
            If frameStartIndex > 0 Then
                recvBufferli.RemoveRange(0, frameStartIndex)
            End If
            If recvBufferli.Count < expectedLength Then
                Return False
            End If
            Dim candidateFrame() As Byte = recvBufferli.GetRange(0, expectedLength).ToArray()
            If DataProcessing.SumAndMod(candidateFrame) <> 0 Then
                recvBufferli.RemoveAt(0)
                Continue Do
            End If
            frame = candidateFrame
            recvBufferli.RemoveRange(0, expectedLength)
            Return True
        Loop
        Return False
    End Function
    ''' <summary>
    ''' Timer-driven pass over buffered bytes: it picks the newest command still inside its window,
    ''' logging each expired one it passes, and gives up if the silence check fails that command.
    ''' </summary>
    Private Sub ProcessNormalReceiveBuffer()
        If recvBufferli.Count = 0 OrElse m_ReceiveQueue.Count = 0 Then
            Exit Sub
        End If
        Dim cnt As Integer = m_ReceiveQueue.Count
        Dim targetitem As Cmdconfig = Nothing
        For i As Integer = 0 To cnt - 1
            If cnt - 1 - i < m_ReceiveQueue.Count Then
                Dim tmpitem As Cmdconfig = m_ReceiveQueue(cnt - 1 - i)
                If Not tmpitem.CmdReceiveStatus Then
                    If IsNormalCmdTimedOut(tmpitem) Then
                        Console.WriteLine($"item timeout:{(Now - tmpitem.CmdSendTime).TotalMilliseconds:F0}ms>{GetNormalReceiveTimeoutMs(tmpitem)}ms")
                    Else
                        targetitem = tmpitem
                        Exit For
                    End If
                End If
            End If
        Next
        If IsNothing(targetitem) OrElse IsNormalReceiveSilentTimeout(targetitem) Then
            Exit Sub
        End If
        TryProcessNormalReceiveBuffer(targetitem)
        ' Without an accepted reply only the tail is kept; after an accepted reply any bytes left
        ' over are cleared.
        If Not targetitem.CmdReceiveStatus Then
            TrimReceiveBufferTail()
            Exit Sub
        End If
        ClearNormalReceiveBuffer()
    End Sub
    ''' <summary>
    ''' Runs on a threadpool thread when the armed command's window ends; it takes the same lock as
    ''' the receive handler, and leaving through Exit Sub still releases the lock.
    ''' </summary>
    Private Sub NormalReceiveTimerTick(ByVal state As Object)
        SyncLock m_ReceiveBufferLock
            If recvBufferli.Count = 0 Then
                Exit Sub
            End If
            ProcessNormalReceiveBuffer()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Reads at most 8192 bytes, never more than reported available, and shrinks the array when
    ''' Read returns fewer, so callers see only bytes actually read.
    ''' </summary>
    Protected Overridable Function ReadSerialChunk(ByVal port As SerialPort, ByVal available As Integer) As Byte()
        Dim chunk(Math.Min(8192, available) - 1) As Byte
        Dim readCount As Integer = port.Read(chunk, 0, chunk.Length)
        If readCount <> chunk.Length Then
            Array.Resize(chunk, readCount)
        End If
        Return chunk
    End Function
    ''' <summary>
    ''' With no command awaiting a reply, bytes are still read so they are logged and do not stay in
    ''' the driver buffer; they are not added to recvBufferli.
    ''' </summary>
    Private Sub CaptureWaitingSerial(ByVal port As SerialPort)
        Dim available As Integer = AvailableBytes(port)
        Do While available > 0
            Dim chunk() As Byte = ReadSerialChunk(port, available)
            If chunk.Length = 0 Then
                Exit Do
            End If
            RuningLog.SerialBytes(m_Control, chunk, False)
            available -= chunk.Length
        Loop
    End Sub
    ''' <summary>
    ''' Runs on the SerialPort event thread. On the &amp;HC0 path chunks are buffered only while a
    ''' command is queued, the oldest command is stamped and a search match is tried. Otherwise
    ''' bytes go to the newest active command, a normal match is tried, and the timer is rearmed to
    ''' run ProcessNormalReceiveBuffer when that command's window ends.
    ''' </summary>
    Private Sub DataReceivedHandler(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
        If isread = False Then
            isListen = True
            ' Static keeps one value across calls; it is reassigned before each use.
            Static availableCount As Integer = 0
            Dim serial As SerialPort = DirectCast(sender, SerialPort)
            Try
                If m_SpecialReceiveFlag = &HC0 Then
                    ' The search path is driven by data events rather than the timer, so a pending
                    ' normal timer is stopped.
                    m_NormalReceiveTimer.Change(Timeout.Infinite, Timeout.Infinite)
                    Do
                        availableCount = AvailableBytes(serial)
                        If availableCount <= 0 Then
                            Exit Do
                        End If
                        Dim chunk() As Byte = ReadSerialChunk(serial, availableCount)
                        If chunk.Length = 0 Then
                            Exit Do
                        End If
                        RuningLog.SerialBytes(m_Control, chunk, False)
                        SyncLock m_ReceiveBufferLock
                            If m_ReceiveQueue.Count > 0 Then
                                recvBufferli.AddRange(chunk)
                                ' The search path always stamps the oldest queued command at index
                                ' 0, while the normal path uses the newest active one.
                                Dim item As Cmdconfig = m_ReceiveQueue(0)
                                If Not IsNothing(item) Then
                                    item.CmdReceiveStarted = True
                                    item.CmdLastReceiveTime = DateTime.Now
                                End If
                            Else
                                ' Bytes that arrive with nothing queued are discarded along with
                                ' any half-matched header.
                                ClearNormalReceiveBuffer()
                                ResetSearchReceiveState()
                            End If
                        End SyncLock
                    Loop While AvailableBytes(serial) > 0
                    SyncLock m_ReceiveBufferLock
                        If recvBufferli.Count > 0 AndAlso m_ReceiveQueue.Count > 0 Then
                            Dim tmpitem As Cmdconfig = m_ReceiveQueue(0)
                            ' When the oldest command is past CmdReceiveTimeout, its bytes are
                            ' dropped and no match is tried.
                            If IsCmdTimedOut(tmpitem) Then
                                ClearNormalReceiveBuffer()
                                ResetSearchReceiveState()
                                Console.WriteLine("超时清空-----------------------------")
                            Else
                                TryProcessSearchReceiveBuffer(tmpitem)
                            End If
                        End If
                    End SyncLock
                    isListen = False
                    Exit Sub
                End If
                Dim targetitem As Cmdconfig = GetActiveNormalReceiveItem()
                If IsNothing(targetitem) Then
                    CaptureWaitingSerial(serial)
                    isListen = False
                    Exit Sub
                End If
                Do
                    availableCount = AvailableBytes(serial)
                    If availableCount <= 0 Then
                        Exit Do
                    End If
                    Dim chunk() As Byte = ReadSerialChunk(serial, availableCount)
                    If chunk.Length = 0 Then
                        Exit Do
                    End If
                    RuningLog.SerialBytes(m_Control, chunk, False)
                    SyncLock m_ReceiveBufferLock
                        recvBufferli.AddRange(chunk)
                        targetitem.CmdReceiveStarted = True
                        targetitem.CmdLastReceiveTime = DateTime.Now
                    End SyncLock
                Loop While AvailableBytes(serial) > 0
                SyncLock m_ReceiveBufferLock
                    If recvBufferli.Count > 0 Then
                        TryProcessNormalReceiveBuffer(targetitem)
                    End If
                End SyncLock
                ArmNormalReceiveTimer(targetitem)
                isListen = False
            Catch ex As Exception
                ' isListen is cleared on failure too; otherwise the close loops would wait on it
                ' without end.
                isListen = False
                RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig($"串口接收数据失败,原因:{ex.Message}", Color.Red), 1)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Signature that matches mCommunicationFlowAddQueue, which forwards to
    ''' RuningLog.OutputLogsToTheControl.
    ''' </summary>
    Public Delegate Sub delmCommunicationFlowAddQueue(ByVal c As Control, ByVal rl As RuningLogConfig, ByVal lev As Integer)
    Public Sub mCommunicationFlowAddQueue(ByVal c As Control, ByVal rl As RuningLogConfig, Optional ByVal lev As Integer = 0)
        RuningLog.OutputLogsToTheControl(c, rl, lev)
    End Sub
    ''' <summary>
    ''' Scans a byte array from recvBufferliindex for replies to item and returns the index just
    ''' past the last one parsed, or the start index when fewer than 12 bytes remain. The nibble
    ''' test at ix is treated as header offset 1, so the copy starts at ix - 1 and the other fields
    ''' are read at ix + 2, ix + 3, ix + 4 and ix + 6.
    ''' </summary>
    Public Function ExtractSearchReply(ByVal bufarry() As Byte, ByVal item As Cmdconfig) As Integer
        If bufarry.Length - recvBufferliindex < 12 Then
            Return recvBufferliindex
        End If
        Dim oldix As Integer = recvBufferliindex
        Dim len As Integer
        AddQueue(m_Control, New RuningLogConfig("RX1:", Color.Blue), 1)
        For ix As Integer = recvBufferliindex To bufarry.Length - 1
            If (bufarry(ix) And &HF) = (item.CmdSendData(1) And &HF) Then
                If ix + 6 < bufarry.Length Then
                    If bufarry(ix + 2) = item.CmdSendData(0) AndAlso
                        bufarry(ix + 6) = item.CmdSendData(7) Then
                        len = bufarry(ix + 3) + bufarry(ix + 4) * 256
                        If len < 8 OrElse len > _recvBuffer.Length Then
                            Continue For
                        End If
                        Dim buf = New Byte(len - 1) {}
                        If ix > 0 Then
                            ' Parses only when the whole frame lies inside the array, whose last
                            ' index is ix - 1 + len - 1 = ix + len - 2; ix then jumps to that last
                            ' byte.
                            If ix + len - 2 < bufarry.Length Then
                                Try
                                    Array.Copy(bufarry, ix - 1, buf, 0, len)
                                    ix += len - 2
                                    item.Protocol.ParseReceiveData(item, buf)
                                    oldix = ix + 1
                                    AddQueue(m_Control, New RuningLogConfig($"RX2:{DataProcessing.ByteToString2(buf)}", Color.Blue), 1)
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                            End If
                        End If
                    End If
                End If
            End If
        Next
        Console.WriteLine($"ExtractSearchReply------end:{oldix}")
        Return oldix
    End Function
    Public Sub AnalyzeData()
    End Sub
    ''' <summary>
    ''' True when the driver holds unread bytes.
    ''' </summary>
    Public Function IsSerialData() As Boolean
        Return AvailableBytes(m_Serial) > 0
    End Function
    ''' <summary>
    ''' An open port is closed the same way as in CreateSerial and then reopened; a closed port just
    ''' gets the new rate for its next open.
    ''' </summary>
    Public Function SetBaudRate(ByVal baudRate As Integer, Optional ByVal devnumber As Integer = 1) As Boolean
        If IsNothing(m_Serial) Then
            Return False
        End If
        Dim serialmasteropened As Boolean = PortIsOpen(m_Serial)

        If PortIsOpen(m_Serial) Then
            isread = True
            While (isListen)
                Application.DoEvents()
                Thread.Sleep(10)
            End While
            Thread.Sleep(10)
            ClosePortCore(m_Serial)
        End If
        m_Serial.BaudRate = baudRate
        If serialmasteropened Then
            isread = False
            StartPortReceiving()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Opens an existing port when it is closed; it creates none.
    ''' </summary>
    Public Function OpenSerial() As Boolean
        If IsNothing(m_Serial) Then
            Exit Function
        End If
        If Not PortIsOpen(m_Serial) Then
            isread = False
            StartPortReceiving()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Closes the port but keeps the object, so OpenSerial can reopen it with the same settings;
    ''' the timer and header state are reset, while the buffer and queue are left as they are.
    ''' </summary>
    Public Sub CloseSerial()
        If Not IsNothing(m_Serial) Then
            If PortIsOpen(m_Serial) Then
                isread = True
                While (isListen)
                    Application.DoEvents()
                    Thread.Sleep(10)
                End While
                Thread.Sleep(10)
                ClosePortCore(m_Serial)
            End If
            If Not IsNothing(Timer1) Then
                Timer1.Stop()
            End If
            m_NormalReceiveTimer.Change(Timeout.Infinite, Timeout.Infinite)
            ResetNormalReceiveState()
            ResetSearchReceiveState()
            RuningLog.ResetSerialText()
        End If
    End Sub
    ''' <summary>
    ''' 接收数据
    ''' </summary>
    ''' <param name="g_comfig"></param>
    ''' <returns></returns>
    Public Overrides Function ReceiveData(ByVal g_comfig As Cmdconfig) As Cmdconfig
    End Function
    ''' <summary>
    ''' 发送数据
    ''' </summary>
    ''' <param name="data"></param>
    Public Overrides Sub SendData(ByVal data As Cmdconfig)
        ' Timing and progress fields are reset before the port check. Nothing here adds data to
        ' m_ReceiveQueue, so replies are matched to it only if the caller queues it.
        data.CmdSendTime = DateTime.Now
        data.CmdLastReceiveTime = DateTime.MinValue
        data.CmdReceiveStarted = False
        data.CmdReceiveError = ""
        If IsNothing(m_Serial) OrElse Not PortIsOpen(m_Serial) Then
            RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("发送器未连接!", Color.Red), 1)
            Exit Sub
        End If
        Try
            ' Leftover bytes, half-matched headers and driver input are dropped before writing, so
            ' bytes from before the write are not mixed into this reply.
            SyncLock m_ReceiveBufferLock
                ClearNormalReceiveBuffer()
                ResetNormalReceiveState()
                ResetSearchReceiveState()
            End SyncLock
            m_NormalReceiveTimer.Change(Timeout.Infinite, Timeout.Infinite)
            m_Serial.DiscardInBuffer()
            m_Serial.Write(data.CmdSendData, 0, data.CmdSendData.Length)
            RuningLog.SerialBytes(m_Control, data.CmdSendData, True)
            ' The search path relies on data events and its own silence check, so only the normal
            ' path gets a timer.
            If m_SpecialReceiveFlag <> &HC0 Then
                ArmNormalReceiveTimer(data)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' 开启发送器
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function OpenTransmitter() As Boolean
        ' Builds the port from m_SerialComfig when none exists; otherwise it reopens a closed
        ' port.
        If IsNothing(m_Serial) Then
            Return CreateSerial(m_SerialComfig)
        Else
            If Not PortIsOpen(m_Serial) Then
                Try
                    isread = False
                    StartPortReceiving()
                Catch ex As Exception
                    Return False
                End Try
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' 关闭发送器
    ''' </summary>
    Public Overrides Sub CloseTransmitter()
        ' Unlike CloseSerial this drops the port object, so the next OpenTransmitter builds a new
        ' one and attaches the handler again.
        If Not IsNothing(m_Serial) AndAlso PortIsOpen(m_Serial) Then
            isread = True
            While (isListen)
                Application.DoEvents()
                Thread.Sleep(10)
            End While
            Thread.Sleep(10)
            ClosePortCore(m_Serial)
            m_Serial = Nothing
            m_NormalReceiveTimer.Change(Timeout.Infinite, Timeout.Infinite)
        End If
    End Sub
    Public Overrides Function IsTransmitter() As Boolean
        Return GetTransmitterStatus()
    End Function
    Public Overrides Function GetTransmitterStatus() As Boolean
        If IsNothing(m_Serial) Then
            Return False
        End If
        Return PortIsOpen(m_Serial)
    End Function
    ''' <summary>
    ''' 设置发送器参数
    ''' </summary>
    ''' <param name="params">SerialComfig</param>
    ''' <returns></returns>
    Public Overrides Function SetTransmitterParameter(ParamArray params() As Object) As Boolean
        ' Positional arguments are port name, baud rate, data bits, Parity, StopBits and
        ' Handshake. An argument of the wrong type leaves that setting unchanged, so a Long baud
        ' rate is ignored. The port is then built or reconfigured through CreateSerial.
        If IsNothing(m_SerialComfig) Then
            Return False
        End If
        If params.Length > 0 AndAlso TypeOf params(0) Is String Then
            m_SerialComfig.PortName = CType(params(0), String)
        End If
        If params.Length > 1 AndAlso TypeOf params(1) Is Integer Then
            m_SerialComfig.BaudRate = CType(params(1), Integer)
        End If
        If params.Length > 2 AndAlso TypeOf params(2) Is Integer Then
            m_SerialComfig.DataBits = CType(params(2), Integer)
        End If
        If params.Length > 3 AndAlso TypeOf params(3) Is Parity Then
            m_SerialComfig.Parity = CType(params(3), Parity)
        End If
        If params.Length > 4 AndAlso TypeOf params(4) Is StopBits Then
            m_SerialComfig.StopBits = CType(params(4), StopBits)
        End If
        If params.Length > 5 AndAlso TypeOf params(5) Is Handshake Then
            m_SerialComfig.Handshake = CType(params(5), Handshake)
        End If
        Return CreateSerial(m_SerialComfig)
    End Function
    ''' <summary>
    ''' Forgets every queued command and any partial reply and stops the timer, so later bytes have
    ''' nothing to match.
    ''' </summary>
    Public Overrides Sub ClearSendData()
        If Not IsNothing(m_ReceiveQueue) Then
            SyncLock m_ReceiveBufferLock
                m_ReceiveQueue.Clear()
                ClearNormalReceiveBuffer()
                ResetNormalReceiveState()
                ResetSearchReceiveState()
            End SyncLock
            m_NormalReceiveTimer.Change(Timeout.Infinite, Timeout.Infinite)
        End If
    End Sub
    ''' <summary>
    ''' Writes raw bytes with no receive-state reset, queueing or timer; returns False when the port
    ''' is not open or the write throws.
    ''' </summary>
    Public Overrides Function SendData(ByVal data() As Byte) As Boolean
        If IsNothing(m_Serial) OrElse Not PortIsOpen(m_Serial) Then
            RuningLog.OutputLogsToTheControl(m_Control, New RuningLogConfig("发送器未连接!", Color.Red), 1)
            Return False
        End If
        Try
            m_Serial.Write(data, 0, data.Length)
            RuningLog.SerialBytes(m_Control, data, True)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
        Return True
    End Function
End Class
