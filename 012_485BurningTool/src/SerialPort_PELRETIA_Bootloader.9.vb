' Builds outgoing RS-485 frames and checks incoming replies for the bootloader protocol.
' FillSendDataPacket drives the send path. SendDataHead computes the total length and calls
' FillSendPacketHead, CheckSendData runs the CRC over header plus payload, and FillSendPacket
' joins header, payload and CRC. The public length fields and the three fixed byte arrays must be
' set before the first frame is built. ParseReceiveData2 matches a reply against the bytes a
' Cmdconfig sent, and ParseCheckCommandResponse turns an acknowledgement reply into hex strings.
Imports _485_BurningTool.CommunicationFlow
Imports System.Text
Imports System.Net.Sockets
Imports HPTLdll
Imports System.Collections.Concurrent

Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader

    Public Structure Stru_RS_485_Data
        Public Data_Head As Byte '数据包头
        Public Data_Len As Byte '数据包长度bit[15:8]
    End Structure

    Public Function FillSendDataPacket(ByVal data As Byte()) As Byte()
        Dim head = SendDataHead(data)
        Dim crc16 = CheckSendData(head, data)
        Return FillSendPacket(head, data, crc16)
    End Function

    ''' <summary>
    '''  有的地方需要加回车换行符 那就在这里在多加两个字节
    ''' </summary>
    ''' <param name="head"></param>
    ''' <param name="data"></param>
    ''' <param name="crc16"></param>
    ''' <returns></returns>
    Public Function FillSendPacket(ByVal head As Byte(), ByVal data As Byte(), ByVal crc16 As Byte()) As Byte()
        Dim dataTable As List(Of Byte) = New List(Of Byte)
        dataTable.AddRange(head)
        dataTable.AddRange(data)
        dataTable.AddRange(crc16)
        Return dataTable.ToArray()
    End Function

    Public Function CheckSendData(ByVal byteHead As Byte(), ByVal data() As Byte) As Byte()
        Dim listhead As New List(Of Byte)
        listhead.AddRange(byteHead)
        listhead.AddRange(data)

        Return GetCRC16CheckSum(listhead.ToArray(), listhead.Count)
    End Function

    ''' <summary>
    ''' Reflected CRC-16 with start value 0xFFFF and polynomial 0xA001 (the Modbus variant): each
    ''' byte is XORed into the low bits, then the value is shifted right eight times, XORing 0xA001
    ''' whenever a 1 bit falls out. Only the first length bytes are covered. The two result bytes
    ''' come back in machine byte order, low byte first on Windows PCs.
    ''' </summary>
    Public Function GetCRC16CheckSum(dataBuff As Byte(), ByVal length As Integer) As Byte()
        Dim tqCrc16 As UInt32
        tqCrc16 = &HFFFF
        For i As Integer = 0 To length - 1
            tqCrc16 = tqCrc16 And &HFFFF
            tqCrc16 = tqCrc16 Xor dataBuff(i)
            For j As Integer = 0 To 7
                tqCrc16 = IIf((tqCrc16 And 1) = 0, tqCrc16 >> 1, (tqCrc16 >> 1) Xor &HA001)
            Next
        Next
        tqCrc16 = tqCrc16 And &HFFFF
        Return BitConverter.GetBytes(UInt16.Parse(tqCrc16.ToString))
    End Function


    Public Function SendDataHead(ByVal data As Byte()) As Byte()
        ' Total frame length is header plus CRC plus payload; for example, a 20-byte header, a
        ' 2-byte CRC and a 5-byte payload give 27. Above 32767 the Int16 assignment throws an
        ' OverflowException.
        Dim length As Int16 = _dataHeadLength + _dataCRCLength + data.Length

        Dim serialNumber As Byte = &H70 '序列号
        Dim frameNum As Int16 = 1 '帧号


        ' The fixed &H70 is passed in the cmdType slot and the frame number is always 1, so every
        ' frame built here carries those same values.
        Return FillSendPacketHead(length, serialNumber, frameNum)
    End Function

    ''' <summary>
    ''' Layout: _fixedHead, the length as two bytes, _fixeSystemId, the one cmdType byte, frameNum
    ''' as two bytes, then _fixeRoomInfo; both Int16 values use machine byte order, and any array
    ''' left as Nothing makes AddRange throw.
    ''' </summary>
    Public Function FillSendPacketHead(ByVal length As Int16, ByVal cmdType As Byte, ByVal frameNum As Int16) As Byte()
        Dim res As List(Of Byte) = New List(Of Byte)

        res.AddRange(_fixedHead)
        res.AddRange(BitConverter.GetBytes(length))
        res.AddRange(_fixeSystemId) '源设备 485
        res.Add(cmdType)
        res.AddRange(BitConverter.GetBytes(frameNum))

        res.AddRange(_fixeRoomInfo)

        Return res.ToArray()
    End Function

#Region "服务"

    ''' <summary>
    ''' Rates 9600 to 115200 map to 1 to 7 in ascending order, 2400 maps to 8 out of sequence, and
    ''' any other rate gives 0.
    ''' </summary>
    Public Function GetBaudRateIndex(ByVal baudRate As Integer) As Integer
        Select Case baudRate
            Case 9600
                Return 1
            Case 14400
                Return 2
            Case 19200
                Return 3
            Case 38400
                Return 4
            Case 56000
                Return 5
            Case 57600
                Return 6
            Case 115200
                Return 7
            Case 2400
                Return 8
            Case Else
                Return 0
        End Select
    End Function

    Public Overrides Function ParseReceiveData2(ByVal gCmdconfig As Cmdconfig, ByVal data() As Byte) As Boolean

        ' A reply is considered only when DataProcessing.SumAndMod gives 0 over it; the reply
        ' needs at least 8 bytes and the sent frame at least 20, or the index reads throw.
        If DataProcessing.SumAndMod(data) = 0 Then
            ' A reply that passes the check but carries a different command returns True without
            ' touching gCmdconfig.
            If data(7) = gCmdconfig.CmdValue Then

                ' The low four bits of reply byte 1 must equal those of sent byte 19, and reply
                ' byte 3 must equal sent byte 18; for example, sent &H25 matches reply &H35 since
                ' both end in 5.
                If CInt(data(1S) And 15) = CInt(gCmdconfig.CmdSendData(19S) And 15) AndAlso gCmdconfig.CmdSendData(18S) = data(3S) Then
                    gCmdconfig.CmdReceiveData.Add((Now(), data)) '设置命令结果
                    gCmdconfig.CmdReceiveStatus = True '序号
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Public Function ParseCheckCommandResponse(ByVal data As Byte()) As List(Of String)
        ' 想要获得回复结果
        Dim commandConfiguration As New List(Of String)
        ' 确认应答数量
        Dim ackCount As Byte = data(8)
        ' data(8) only gates the empty case; the number of entries read comes from data(9).
        If ackCount = 0 Then
            Return commandConfiguration
        End If
        Dim index As Integer
        For index = 0 To data(9) - 1
            ' 确保有足够的数据进行解析
            Dim dataIndex As Integer = 10 + index * 4
            ' Stops at the first entry whose four bytes do not fit; for example, with 18 bytes and
            ' data(9) = 3, entries start at 10 and 14, and the third, at 18, is dropped.
            If dataIndex + 3 >= data.Length Then
                ' 处理数据不足的情况
                Exit For
            End If
            ' 解析应答序列号
            Dim configuration As Integer = (CInt(data(dataIndex)) << 24) Or (CInt(data(dataIndex + 1)) << 16) Or (CInt(data(dataIndex + 2)) << 8) Or data(dataIndex + 3)
            commandConfiguration.Add(configuration.ToString("X8"))
        Next
        Return commandConfiguration
    End Function


#End Region

    Public Delegate Sub delParsingCommandResponse(ByVal gCmdconfig As Cmdconfig, ByVal gTable As DataGridView, ByVal gRicText As RichTextBox)

    Public Delegate Sub delResetButton(ByVal btn As Button)

    ''' <summary>
    ''' 由于ParsingCommandResponse 是在另一个线程上运行，那么获取最新的界面上的操作，就需要通过delegate回调的方式设置一下。
    ''' </summary>
    ''' <param name="gTable"></param>
    ''' <param name="addr"></param>
    ''' <param name="devtype"></param>
    ''' <param name="val"></param>
    ''' <param name="bcolor"></param>
    ''' <param name="RText_OutputText"></param>
    Public Delegate Sub delSetUpgradeProgressProgressbar(ByVal gTable As DataGridView, ByVal addr As String, ByVal devtype As String, ByVal val As String, ByVal bcolor As Color, ByVal RText_OutputText As RichTextBox)

End Class
