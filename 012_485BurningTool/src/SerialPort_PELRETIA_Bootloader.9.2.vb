' Builds outgoing bootloader frames for the serial link and checks incoming replies against the
' command that was sent. FillSendDataPacket builds the header first, then a CRC over header plus
' payload, then joins header, payload and CRC in that order. ParseReceiveData2 sum-checks a reply,
' matches it to the pending Cmdconfig and records it there.
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Text
Imports Timer = System.Timers.Timer

''' <summary>
''' 串口实例
''' </summary>
Partial Public Class SerialPort_PELRETIA_Bootloader
    Inherits PELRETIA_Bootloader
    Public Structure Stru_RS_485_Data
        Public Data_Head As Byte '数据头 0XC8

        Public Data_Len As Byte '数据长度 Data_Type~Data_CS(ByteSum）
    End Structure

    Public Delegate Sub delParsingCommandResponse(gCmdconfig As Cmdconfig, gTable As DataGridView, gRicText As RichTextBox)
    Public Delegate Sub delResetButton(btn As Button)
    Public Delegate Sub delSetUpgradeProgressProgressbar(gTable As DataGridView, addr As String, devtype As String, val As String, bcolor As Color, RText_OutputText As RichTextBox)

#Region "发送包头"

    'C8 81 0D 00 

    ''' <summary>
    ''' 拼接数据包
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public Function FillSendDataPacket(data As Byte()) As Byte()
        ' The header comes first because its length field depends on the payload size, and the CRC
        ' covers the header bytes too.
        Dim dataHead As Byte() = SendDataHead(data)
        Dim dataCRC16 As Byte() = CheckSendData(dataHead, data)
        Dim sendPacket As Byte() = FillSendPacket(dataHead, data, dataCRC16)
        Return sendPacket
    End Function

    ''' <summary>
    ''' CRC16应答包生成函数
    ''' </summary>
    ''' <param name="head"></param>
    ''' <param name="data"></param>
    ''' <param name="crc16"></param>
    ''' <returns></returns>
    Public Function FillSendPacket(head As Byte(), data As Byte(), crc16 As Byte()) As Byte()
        Dim bufferTemp As List(Of Byte) = New List(Of Byte)

        bufferTemp.AddRange(head)
        bufferTemp.AddRange(data)
        bufferTemp.AddRange(crc16)
        Return bufferTemp.ToArray
    End Function

    ''' <summary>
    ''' 生成应答数据校验
    ''' </summary>
    ''' <returns>数据CRC16</returns>
    Public Function CheckSendData(byteHead As Byte(), data As Byte()) As Byte()
        Dim bufferTemp As List(Of Byte) = New List(Of Byte)
        bufferTemp.AddRange(byteHead)
        bufferTemp.AddRange(data)
        Dim dataCRC As Byte() = GetCRC16CheckSum(bufferTemp.ToArray, bufferTemp.Count)
        Return dataCRC
    End Function

    Public Function GetCRC16CheckSum(ByVal dataBuff As Byte(), ByVal length As Integer) As Byte()
        ' This is the reflected CRC-16 used by Modbus, with initial value FFFF and polynomial
        ' A001: each byte is XORed into the low bits, then shifted out eight times.
        Dim CRC As UInt32 = &HFFFF
        Dim addrIndex As Integer
        For addrIndex = 0 To length - 1
            CRC = CRC And &HFFFF
            CRC = CRC Xor dataBuff(addrIndex)
            Dim ii As Integer
            For ii = 0 To 8 - 1
                CRC = IIf((CRC And 1) = 0, (CRC >> 1), (CRC >> 1 Xor &HA001&))
            Next
        Next
        CRC = CRC And &HFFFF
        ' Masking to 16 bits keeps the value in UInt16 range, so Parse cannot overflow.
        ' BitConverter writes the bytes in host order, which puts the low byte first on
        ' little-endian machines.
        GetCRC16CheckSum = BitConverter.GetBytes(UInt16.Parse(CRC))
    End Function

    ''' <summary>
    ''' 发送数据头部分，即C8 81 0D 00这部分
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public Function SendDataHead(data As Byte()) As Byte()
        ' The length field counts the whole frame, including the CRC appended later. Short
        ' arithmetic is checked, so a total past 32767 throws OverflowException.
        Dim length As Short = _dataHeadLength + _dataCRCLength + data.Length
        Dim cmdType As Byte = &H70 '写命令:0x70;接收命令:0xf0
        Dim frameNum As Short = 1
        Dim dataHead As Byte() = FillSendPacketHead(length, cmdType, frameNum)
        Return dataHead
    End Function


    ''' <summary>
    ''' CRCr16应答包头部分
    ''' </summary>
    ''' <param name="length">整体数据长度</param>
    ''' <param name="cmdType">写命令:0x70;接收命令:0xf0</param>
    ''' <param name="frameNum">指令重复次数</param>
    ''' <returns></returns>
    Public Function FillSendPacketHead(length As Short, cmdType As Byte, frameNum As Short) As Byte()
        Dim bufferTemp As List(Of Byte) = New List(Of Byte)
        bufferTemp.AddRange(_fixedHead)
        bufferTemp.AddRange(BitConverter.GetBytes(length))
        bufferTemp.AddRange(_fixeSystemId)
        bufferTemp.Add(cmdType)
        bufferTemp.AddRange(BitConverter.GetBytes(frameNum))
        bufferTemp.AddRange(_fixeRoomInfo)
        Return bufferTemp.ToArray
    End Function
#End Region
    ''' <summary>
    ''' 获取波特率所在下标
    ''' </summary>
    ''' <param name="baudRate"></param>
    ''' <returns></returns>
    Public Function GetBaudRateIndex(baudRate As Integer) As Integer
        ' Indices are not in rate order: 115200 gives 7 but 2400 gives 8. Any unlisted rate, such
        ' as 4800, returns 0.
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
        ' Only a SumAndMod result of 0 counts as a valid frame. Any other value returns False.
        Dim rpt As Byte = DataProcessing.SumAndMod(data)
        If rpt = 0 Then
            ' A frame for another command returns True but is neither stored nor marked as a
            ' reply.
            If data(7) = gCmdconfig.CmdValue Then
                ' The low nibble of byte 1 must equal that of sent byte 19, and byte 3 must equal
                ' sent byte 18. The data needs at least 8 bytes and CmdSendData at least 20, or
                ' indexing throws.
                If (data(1) And &HF) = (gCmdconfig.CmdSendData(19) And &HF) AndAlso gCmdconfig.CmdSendData(18) = data(3) Then
                    ' Each matching reply is appended with its arrival time, so repeated replies
                    ' pile up in the list.
                    gCmdconfig.CmdReceiveData.Add(New ValueTuple(Of DateTime, Byte())(Now, data))
                    gCmdconfig.CmdReceiveStatus = True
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
End Class
