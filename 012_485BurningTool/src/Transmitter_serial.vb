' Implements Transmitter over a System.IO.Ports.SerialPort. SendData writes commands, and replies
' arrive through the DataReceived event, which gathers bytes in recvBufferli and matches them
' against the pending commands in m_ReceiveQueue. With m_SpecialReceiveFlag at 192,
' ExtractSearchReply frames replies against the oldest queued command; otherwise each burst is
' offered whole to every queued command's protocol parser. Every path that closes or reconfigures
' an open port first sets isread so new events are ignored, then pumps UI messages until isListen
' shows the running handler has finished. TimerTick drops queued commands whose timeout has
' elapsed.
Imports System.IO.Ports
Imports System.Threading
Imports SwitchControl
Public Class SerialController
    Inherits Transmitter
    Public m_Serial As SerialPort
    Public m_SerialComfig As SerialComfig
    Public m_Control As Control
    Private Timer1 As System.Windows.Forms.Timer

    ''' <summary>
    ''' Commands awaiting replies. SendData does not add to this list; TimerTick and ClearSendData
    ''' remove from it, and the receive handler reads it.
    ''' </summary>
    Public m_ReceiveQueue As New List(Of Cmdconfig)
    ''' <summary>
    ''' 192 selects the ExtractSearchReply framing path in DataReceivedHandler; any other value,
    ''' including the -1 set by the constructor, selects the broadcast path.
    ''' </summary>
    Public m_SpecialReceiveFlag As Integer

    Private _recvOffset As Integer
    Private _recvstar As Integer
    Private _recvBuffer(4095) As Byte
    ''' <summary>
    ''' Bytes gathered from DataReceived. In the 192 path, recvBufferliindex marks how far
    ''' ExtractSearchReply has consumed them, and the list is cleared only on a timeout or by
    ''' ClearReadData.
    ''' </summary>
    Public recvBufferli As List(Of Byte)
    Public recvBufferliindex As Integer = 0

    ''' <summary>
    ''' The close paths set isread so that DataReceivedHandler returns at once. isListen is True
    ''' while a handler run is in progress, and the close paths wait for it to clear.
    ''' </summary>
    Public isread As Boolean = False
    Public isListen As Boolean = False

    Public Sub New(ByVal gControl As Control)
        Me.CommunicationTypeindex = 1
        m_SerialComfig = New SerialComfig()
        m_ReceiveQueue = New List(Of Cmdconfig)
        m_ReceiveQueue.Clear()
        m_Control = gControl
        recvBufferli = New List(Of Byte)
        m_SpecialReceiveFlag = -1
    End Sub

    ''' <summary>
    ''' Walks the queue from the end so that RemoveAt does not shift entries still to be visited. An
    ''' entry is dropped once more than CmdReceiveTimeout seconds have passed since CmdSendTime;
    ''' with a timeout of 3 and a send 3.5 s ago, it is removed.
    ''' </summary>
    Public Sub TimerTick()
        Dim c As Integer = m_ReceiveQueue.Count
        For i = 0 To c - 1
            Dim cs = Me.m_ReceiveQueue(c - 1 - i)
            If (Now - cs.CmdSendTime).TotalSeconds > cs.CmdReceiveTimeout Then
                Me.m_ReceiveQueue.RemoveAt(c - 1 - i)
            End If
        Next
    End Sub
#Region "基础函数"
    ''' <summary>
    ''' On the first call, builds the port from the config (Handshake is not passed), hooks
    ''' DataReceived and opens the port. On later calls, closes an open port after the handler
    ''' drains, applies all six settings, and reopens only if the port had been open. Any exception,
    ''' such as an Open failure, yields False.
    ''' </summary>
    Public Function CreateSerial(ByVal g_SerialComfig As SerialComfig) As Boolean
        Try
            If IsNothing(m_Serial) Then
                m_Serial = New SerialPort(g_SerialComfig.PortName, g_SerialComfig.BaudRate, g_SerialComfig.Parity, g_SerialComfig.DataBits, g_SerialComfig.StopBits)

                AddHandler m_Serial.DataReceived, New SerialDataReceivedEventHandler(AddressOf DataReceivedHandler)
                Me.isread = False
                m_Serial.Open()
            Else
                Dim portOpen As Boolean = False
                If m_Serial.IsOpen Then
                    Me.isread = True
                    ' DoEvents keeps the UI thread pumping, so a handler blocked in Control.Invoke
                    ' can finish and clear isListen; a plain sleep loop on the UI thread would
                    ' wait forever.
                    While Me.isListen
                        System.Windows.Forms.Application.DoEvents()
                        Thread.Sleep(10)
                    End While
                    Thread.Sleep(10)
                    m_Serial.Close()
                    portOpen = True
                End If

                m_Serial.PortName = g_SerialComfig.PortName
                m_Serial.BaudRate = g_SerialComfig.BaudRate
                m_Serial.Parity = g_SerialComfig.Parity
                m_Serial.DataBits = g_SerialComfig.DataBits
                m_Serial.StopBits = g_SerialComfig.StopBits
                m_Serial.Handshake = g_SerialComfig.Handshake

                If portOpen = True Then
                    Me.isread = False
                    m_Serial.Open()

                End If

            End If


        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    '清除缓存数据
    Public Overrides Sub ClearReadData()
        ' Drops both the driver's unread input and the bytes already gathered in recvBufferli.
        If IsNothing(m_Serial) Then
            Return
        End If
        If m_Serial.IsOpen Then
            m_Serial.DiscardInBuffer()
        End If
        If Not IsNothing(recvBufferli) AndAlso recvBufferli.Count <> 0 Then
            recvBufferli.Clear()
        End If
    End Sub

#Region "之前的接收函数"
    Public Delegate Sub delmCommunicationFlowAddQueue(ByVal c As System.Windows.Forms.Control, ByVal rl As RuningLogConfig, ByVal lev As Integer)

    ''' <summary>
    ''' Runs on the SerialPort event thread, not the UI thread. Returns at once while isread is set.
    ''' Otherwise it marks isListen, reads in short-sleep rounds so one burst lands in recvBufferli,
    ''' and then dispatches on m_SpecialReceiveFlag. isListen is cleared on every exit, including
    ''' errors.
    ''' </summary>
    Private Sub DataReceivedHandler(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) ''数据接收事件
        If Me.isread Then
            Return
        End If
        Me.isListen = True
        Static toRead As Integer = 0
        Dim serialPort As System.IO.Ports.SerialPort = CType(sender, System.IO.Ports.SerialPort)
        Try
            Select Case Me.m_SpecialReceiveFlag
                Case 192
                    ' Keeps reading until a pause of 1 ms brings no new bytes. The whole handler
                    ' exits early only when an event fires with nothing to read.
                    Do
                        toRead = serialPort.BytesToRead
                        If toRead <= 0 Then
                            Me.isListen = False
                            Exit Sub
                        End If
                        Dim bytesArray(toRead - 1) As Byte
                        serialPort.Read(bytesArray, 0, toRead)
                        Me.recvBufferli.AddRange(bytesArray)
                        System.Threading.Thread.Sleep(1)
                    Loop Until serialPort.BytesToRead <= 0
                    If Me.recvBufferli.Count > 0 Then
                        ' Frames against the oldest pending command. Its deadline is CmdSendTime
                        ' plus CmdReceiveTimeout milliseconds; once that has passed, the whole
                        ' buffer and the scan index are discarded rather than parsed.
                        Dim tmpcf As Cmdconfig = Me.m_ReceiveQueue(0)
                        If tmpcf.CmdSendTime.AddMilliseconds(tmpcf.CmdReceiveTimeout) < Now Then
                            Me.recvBufferli.Clear()
                            Me.recvBufferliindex = 0
                            Console.WriteLine("超时清空-----------------------------")
                        Else
                            ' Stores where the next scan should start, so bytes already framed are
                            ' not parsed twice.
                            Me.recvBufferliindex = ExtractSearchReply(Me.recvBufferli.ToArray, tmpcf)
                        End If
                    End If
                Case Else
                    Do
                        toRead = serialPort.BytesToRead
                        If toRead <= 0 Then
                            Me.isListen = False
                            Exit Sub
                        End If
                        Dim bytesArray(toRead - 1) As Byte
                        serialPort.Read(bytesArray, 0, toRead)
                        Me.recvBufferli.AddRange(bytesArray)
                        ' The 7 ms pause lets the rest of a frame arrive before the buffer is
                        ' handed to the parsers.
                        System.Threading.Thread.Sleep(7)
                    Loop Until serialPort.BytesToRead <= 0
                    If Me.recvBufferli.Count > 0 Then
                        ' Snapshots the burst and empties the shared list before parsing, so bytes
                        ' arriving in a later event start a fresh buffer.
                        Dim ts(recvBufferli.Count - 1) As Byte
                        Array.Copy(recvBufferli.ToArray, 0, ts, 0, ts.Length)
                        recvBufferli.Clear()


                        Dim na As Integer = m_ReceiveQueue.Count
                        mCommunicationFlowAddQueue(m_Control, New RuningLogConfig(String.Format("RX:{0}", DataProcessing.ByteToString2(ts)), System.Drawing.Color.Blue), 1)
                        ' Offers the same burst to every pending command, newest first. The bound
                        ' check skips indices that no longer exist because the queue shrank during
                        ' the loop.
                        For i = 0 To na - 1
                            If na - 1 - i < m_ReceiveQueue.Count Then
                                Dim item As Cmdconfig = m_ReceiveQueue((na - 1) - i)
                                item.Protocol.ParseReceiveData(item, ts)
                                '解析数据
                            End If
                        Next
                    End If
            End Select
            Me.isListen = False
        Catch ex As Exception
            Me.isListen = False
            ' Errors are reported to the log control and are not rethrown.
            RuningLog.OutputLogsToTheControl(Me.m_Control, New RuningLogConfig($"串口接收数据失败,原因:{ex.Message}", Drawing.Color.Red), 1)
        End Try

    End Sub
    ''' <summary>
    ''' Despite its name, writes the log line straight to the control. When called off the UI
    ''' thread, it re-enters itself through Control.Invoke, which blocks the caller until the UI
    ''' thread has run it.
    ''' </summary>
    Public Sub mCommunicationFlowAddQueue(ByVal c As System.Windows.Forms.Control, ByVal rl As RuningLogConfig, Optional ByVal lev As Integer = 0)
        If c.InvokeRequired Then
            Dim f1 As New delmCommunicationFlowAddQueue(AddressOf mCommunicationFlowAddQueue)
            c.Invoke(f1, New Object() {c, rl, lev})
        Else
            RuningLog.OutputLogsToTheControl(c, rl, lev)
        End If

    End Sub
    ''' <summary>
    ''' Scans bufarry from recvBufferliindex for replies to item. Returns the index just past the
    ''' last packet parsed, or the starting index if none is found. Fewer than 12 unscanned bytes
    ''' are logged as an error, and nothing is scanned.
    ''' </summary>
    Public Function ExtractSearchReply(ByVal bufarry() As Byte, ByVal item As Cmdconfig) As Integer
        Dim recvpacksize As Integer
        If bufarry.Length - Me.recvBufferliindex < 12 Then ''接收数据长度不足
            RuningLog.OutputLogsToTheControl(Me.m_Control, New RuningLogConfig($"接收数据长度异常！", System.Drawing.Color.Red), 1)
            Return Me.recvBufferliindex
        End If
        Dim OldrecvBufferliindex As Integer = Me.recvBufferliindex
        AddQueue(Me.m_Control, New RuningLogConfig($"RX1:", Drawing.Color.Blue), 1)
        For Position As Integer = Me.recvBufferliindex To bufarry.Length - 1
            ' A candidate start is any byte whose low four bits equal those of the command's byte
            ' 1. The bytes 2 and 6 positions after it must then equal the command's bytes 0 and 7.
            Dim comand As Integer = bufarry(Position) And 15
            Dim tmp As Integer = item.CmdSendData(1) And 15
            If comand = tmp Then
                If Position + 6 < bufarry.Length Then ''前7个字节数据足够判断是否为想要的数据包
                    Select Case bufarry(Position + 2)
                        Case item.CmdSendData(0)
                            If bufarry(Position + 6) = item.CmdSendData(7) Then
                                ' The packet length is little-endian in the bytes at Position+3
                                ' and Position+4: 0x14 and 0x00 give 20, while 0x10 and 0x01 give
                                ' 272.
                                recvpacksize = bufarry(Position + 3) + (bufarry(Position + 4) * 256)
                                Dim newData(recvpacksize - 1) As Byte
                                ' The packet is taken to begin one byte before the matched
                                ' position, so a match at index 0 is skipped. The packet spans
                                ' Position-1 to Position+recvpacksize-2, which must fit inside
                                ' bufarry.
                                If Position > 0 Then
                                    Dim p As Integer = Position + recvpacksize - 1 - 1
                                    If p < bufarry.Length Then
                                        Try
                                            Array.Copy(bufarry, Position - 1, newData, 0, recvpacksize)
                                            ' Moving the loop variable to the packet's last byte
                                            ' makes the scan resume right after it. A match at 5
                                            ' with length 20 copies bytes 4 to 23, and the next
                                            ' scan index becomes 24.
                                            Position = Position + recvpacksize - 2
                                            item.Protocol.ParseReceiveData(item, newData)
                                            OldrecvBufferliindex = Position + 1
                                            AddQueue(Me.m_Control, New RuningLogConfig($"RX2:", Drawing.Color.Blue), 1)
                                        Catch ex As Exception
                                            ' Copy or parser failures show a message box, and
                                            ' scanning continues with the next position.
                                            MsgBox(ex.Message)
                                        End Try

                                    End If
                                End If
                            End If

                        Case Else
                    End Select

                End If
            End If
        Next
        Console.WriteLine($"ExtractSearchReply------end:{OldrecvBufferliindex}")
        Return OldrecvBufferliindex
    End Function
#End Region

    Public Sub AnalyzeData()

    End Sub
    Public Function IsSerialData() As Boolean
        Return m_Serial.BytesToRead > 0
    End Function


    ''' <summary>
    ''' Uses the same drain, close and reopen sequence as CreateSerial, but changes only the baud
    ''' rate. On a closed port, the rate is just stored for the next Open.
    ''' </summary>
    Public Function SetBaudRate(ByVal baudRate As Integer, Optional ByVal devnumber As Integer = 1) As Boolean
        If IsNothing(m_Serial) Then
            Return False
        End If
        Dim optFlag As Boolean = m_Serial.IsOpen
        If m_Serial.IsOpen Then
            Me.isread = True
            While Me.isListen
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            End While
            Thread.Sleep(10)
            m_Serial.Close()
        End If
        m_Serial.BaudRate = baudRate

        If optFlag Then
            Me.isread = False
            m_Serial.Open()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Opens an existing closed port. Unlike OpenTransmitter, it never creates one.
    ''' </summary>
    Public Function OpenSerial() As Boolean
        If IsNothing(m_Serial) Then
            Return False
        End If
        If Not (m_Serial.IsOpen) Then
            Me.isread = False

            m_Serial.Open()


        End If
    End Function
    ''' <summary>
    ''' Keeps the SerialPort object and its handler after closing, so OpenSerial can reopen it with
    ''' the same settings; CloseTransmitter instead discards the object.
    ''' </summary>
    Public Sub CloseSerial()
        If IsNothing(m_Serial) Then
            Exit Sub
        End If
        If m_Serial.IsOpen Then
            Me.isread = True
            While Me.isListen
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(10)
            End While
            Thread.Sleep(10)

            m_Serial.Close()
        End If
        If Not IsNothing(Timer1) Then
            Timer1.Stop()
        End If
    End Sub
#End Region

#Region "重写"
#Region "接收"
    Public Overrides Function ReceiveData(g_comfig As Cmdconfig) As Cmdconfig
    End Function
#End Region

#Region "发送"

    Public Overrides Sub SendData(data As Cmdconfig)
        ' The send time is stamped before the port check, so the timeout clocks in TimerTick and
        ' the receive handler start even if the write never happens. The command is not added to
        ' m_ReceiveQueue here.
        data.CmdSendTime = Date.Now()
        If IsNothing(m_Serial) OrElse (m_Serial.IsOpen = False) Then
            RuningLog.OutputLogsToTheControl(Me.m_Control, New RuningLogConfig("发送器未连接!", System.Drawing.Color.Red), 1)
            Exit Sub
        End If
        Try
            Me.m_Serial.Write(data.CmdSendData, 0, data.CmdSendData.Length)
        Catch ex As Exception
            ' Write failures reach only the console; the caller gets no signal.
            Console.WriteLine(ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' With no port yet, delegates to CreateSerial using m_SerialComfig, so earlier
    ''' SetTransmitterParameter calls or the defaults decide the settings. Otherwise it reopens a
    ''' closed port and turns Open failures into False.
    ''' </summary>
    Public Overrides Function OpenTransmitter() As Boolean
        If IsNothing(Me.m_Serial) Then
            Return Me.CreateSerial(Me.m_SerialComfig)
        End If
        If (Me.m_Serial.IsOpen = False) Then
            Try
                Me.isread = False
                Me.m_Serial.Open()
            Catch ex As Exception
                Return False
            End Try
        End If
        Return True
    End Function

    Public Overrides Sub CloseTransmitter()
        If IsNothing(Me.m_Serial) OrElse Not (Me.m_Serial.IsOpen) Then
            Exit Sub
        End If

        Me.isread = True
        While Me.isListen
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        End While
        Thread.Sleep(10)
        Me.m_Serial.Close()
        ' Dropping the port means the next OpenTransmitter builds a new SerialPort and attaches a
        ' fresh DataReceived handler.
        Me.m_Serial = Nothing
    End Sub

    ''' <summary>
    ''' Reports only whether a port object exists, not whether it is open; GetTransmitterStatus
    ''' reports the open state.
    ''' </summary>
    Public Overrides Function IsTransmitter() As Boolean
        If IsNothing(Me.m_Serial) Then
            Return False
        End If
        Return True
    End Function

    Public Overrides Function GetTransmitterStatus() As Boolean
        If IsNothing(Me.m_Serial) Then
            Return False
        End If
        Return Me.m_Serial.IsOpen
    End Function
    ''params
    ''0：PortName String
    ''1: BaudRate   int
    ''2: DataBits   int
    ''3:  Parity    parity int
    ''4:  StopBits  StopBits int
    ''5:  Handshake Handshake int
    Public Overrides Function SetTransmitterParameter(ParamArray params() As Object) As Boolean
        ' Each argument is applied only when present and of the exact type checked. Positions 3 to
        ' 5 must be Parity, StopBits and Handshake enum values, so a boxed Integer there is
        ' ignored and the old setting stays. The result then goes through CreateSerial, which
        ' reconfigures and reopens a port that is already open.
        If IsNothing(Me.m_SerialComfig) Then
            Return False
        End If
        If params.Length > 0 Then
            If TypeOf params(0) Is String Then
                Me.m_SerialComfig.PortName = CType(params(0), String)
            End If
        End If
        If params.Length > 1 Then
            If TypeOf params(1) Is Integer Then
                Me.m_SerialComfig.BaudRate = CType(params(1), Integer)
            End If
        End If
        If params.Length > 2 Then
            If TypeOf params(2) Is Integer Then
                Me.m_SerialComfig.DataBits = CType(params(2), Integer)
            End If
        End If
        If params.Length > 3 Then
            If TypeOf params(3) Is Parity Then
                Me.m_SerialComfig.Parity = CType(params(3), Parity)
            End If
        End If
        If params.Length > 4 Then
            If TypeOf params(4) Is StopBits Then
                Me.m_SerialComfig.StopBits = CType(params(4), StopBits)
            End If
        End If
        If params.Length > 5 Then
            If TypeOf params(5) Is Handshake Then
                Me.m_SerialComfig.Handshake = CType(params(5), Handshake)
            End If
        End If
        Return Me.CreateSerial(Me.m_SerialComfig)
    End Function

    ''' <summary>
    ''' Despite its name, it empties m_ReceiveQueue, so replies still in flight reach no parser.
    ''' </summary>
    Public Overrides Sub ClearSendData()
        If IsNothing(Me.m_ReceiveQueue) Then
            Exit Sub
        End If
        Me.m_ReceiveQueue.Clear()
    End Sub

    ''' <summary>
    ''' Raw bytes bypass the queue and the send timestamp. Unlike the Cmdconfig overload, this one
    ''' returns False when the write fails.
    ''' </summary>
    Public Overrides Function SendData(data() As Byte) As Boolean
        If IsNothing(Me.m_Serial) OrElse (Me.m_Serial.IsOpen = False) Then
            RuningLog.OutputLogsToTheControl(Me.m_Control, New RuningLogConfig("发送器未连接!", System.Drawing.Color.Red), 1)
            Return False
        End If
        Try
            Me.m_Serial.Write(data, 0, data.Length)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
        Return True
    End Function
#End Region

End Class

