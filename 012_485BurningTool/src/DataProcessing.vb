' Shared helpers for the transmitter and UI. They pack integers into big- or little-endian byte
' pairs and quads, and compute the CRC16 and inverted-sum checks used to frame packets. They also
' hash files and strings with MD5 and convert between byte arrays, hex text and dotted IPv4
' strings. Several methods block the caller by polling the tick counter while pumping Windows
' messages, so the form keeps repainting during a wait. No method keeps state between calls.
Imports System.IO
Imports System.Net.Sockets, System.Net
Imports System.Text, System.Security.Cryptography
Imports System.Threading
''' <summary>
''' 数据处理类
''' </summary>
Public Class DataProcessing
    ''' <summary>
    ''' 端口转字节数组
    ''' </summary>
    Public Shared Function GetPortToBytes(port As String)
        ' The string is converted implicitly to Integer before packing, so "8080" (&H1F90) gives
        ' {&H1F, &H90}; non-numeric text throws InvalidCastException.
        Return IntToByteLB(port)
    End Function

    Public Shared Function GetBytesFromStr(str As String) As Byte()
        Return Text.Encoding.ASCII.GetBytes(str)
    End Function
    ''' <summary>
    ''' 字节数组转字符串
    ''' </summary>
    Public Shared Function GetStrFromBytes(bytes As Byte()) As String

        Return Text.Encoding.ASCII.GetString(bytes)
    End Function
    ''' <summary>
    ''' 计算 CRC16 校验码（标准 Modbus RTU 算法）
    ''' </summary>
    ''' <param name="data">参与校验的数据（不包含 CRC 本身）</param>
    ''' <returns>CRC16 校验值</returns>
    Public Shared Function GetCRC16(data As Byte()) As Integer
        ' Initial value &HFFFF and reflected polynomial &HA001 are the same ones GetCRC16CheckSum
        ' in the transmitter uses; empty input returns &HFFFF and the result always fits in 16
        ' bits.
        Dim CRC As Integer = &HFFFF
        Dim i As Integer, j As Integer

        For i = 0 To data.Length - 1
            ' Each byte is folded into the low 8 bits, then eight right shifts process it
            ' least-significant bit first.
            CRC = CRC Xor data(i)
            For j = 0 To 7
                ' A nonzero Integer converts to True, so this tests whether the bit about to be
                ' shifted out is 1.
                If (CRC And &H1) Then
                    CRC = (CRC >> 1) Xor &HA001
                Else
                    CRC = CRC >> 1
                End If
            Next
        Next

        Return CRC

    End Function
    ''' <summary>
    ''' 整型转字节(16位)
    ''' </summary>
    ''' <param name="i">待处理的整型数值</param>
    ''' <returns>返回对像分配内存字节数</returns>
    ''' <remarks>大端模式</remarks>
    Public Shared Function IntToByteLB(i As Integer) As Byte()
        Dim buff As Byte()
        ReDim buff(1)
        ' BitConverter returns little-endian bytes on Windows, so index 1 is the high byte;
        ' swapping gives big-endian, e.g. &H1234 becomes {&H12, &H34}, and only the low 16 bits
        ' survive.
        Dim SingleByte() = BitConverter.GetBytes(i)
        buff(0) = SingleByte(1)
        buff(1) = SingleByte(0)
        Return buff
    End Function
    ''' <summary>
    ''' 整型转字节(32位)
    ''' </summary>
    ''' <param name="i">待处理的整型数值</param>
    ''' <returns>返回对像分配内存字节数</returns>
    ''' <remarks>大端模式</remarks>
    Public Shared Function IntToByteLxxB(i As Integer) As Byte()
        Dim buff As Byte()
        ReDim buff(3)
        ' Same reversal over four bytes: &H01020304 becomes {&H01, &H02, &H03, &H04}.
        Dim SingleByte() = BitConverter.GetBytes(i)
        buff(0) = SingleByte(3)
        buff(1) = SingleByte(2)
        buff(2) = SingleByte(1)
        buff(3) = SingleByte(0)
        Return buff
    End Function
    ''' <summary>
    ''' 整型转字节（小端模式32位）
    ''' </summary>
    Public Shared Function IntToByteHxxB(i As Integer) As Byte()
        Dim buff As Byte()
        ReDim buff(3)
        ' Bytes are copied in BitConverter's own order, so on Windows &H01020304 becomes {&H04,
        ' &H03, &H02, &H01}.
        Dim SingleByte() = BitConverter.GetBytes(i)
        buff(0) = SingleByte(0)
        buff(1) = SingleByte(1)
        buff(2) = SingleByte(2)
        buff(3) = SingleByte(3)
        Return buff
    End Function
    ''' <summary>
    ''' 整型转字节(小端模式16位)
    ''' </summary>
    Public Shared Function IntToByteHB(i As Integer) As Byte()
        Dim buff As Byte()
        ReDim buff(1)
        ' Keeps the low 16 bits, low byte first: &H1234 becomes {&H34, &H12}.
        Dim SingleByte() = BitConverter.GetBytes(i)
        buff(0) = SingleByte(0)
        buff(1) = SingleByte(1)
        Return buff
    End Function
    ''' <summary>
    ''' 获取文件md5
    ''' </summary>
    ''' <param name="filepath">文件的路径 GetMd5("文件路径");</param>
    Public Shared Function GetMd5(ByVal filepath As String) As Byte()
        Dim mystream As FileStream
        Dim length As Long
        Dim fileBytes As Byte()
        mystream = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
        ' ReDim takes an upper bound, so Length - 1 sizes the buffer to exactly the file length;
        ' an empty file gives a zero-length buffer and the hash of no data.
        length = mystream.Length - 1
        ReDim fileBytes(length)
        mystream.Read(fileBytes, 0, fileBytes.Length)
        mystream.Close()
        ' The whole file is held in memory and hashed in one call, giving a 16-byte digest.
        Return MD5.Create.ComputeHash(fileBytes)
    End Function
    ''' <summary>
    ''' 文件的md5
    ''' </summary>
    ''' <param name="filepath">文件的路径 GetMd5("文件路径");</param>
    ''' <returns>16进制字符串</returns>
    Public Shared Function GetMd5String(ByVal filepath As String) As String
        Dim mystream As FileStream
        Dim length As Long
        Dim fileBytes As Byte()
        mystream = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
        length = mystream.Length - 1
        ReDim fileBytes(length)
        mystream.Read(fileBytes, 0, fileBytes.Length)
        mystream.Close()
        Dim bytes As Byte() = MD5.Create.ComputeHash(fileBytes)
        Dim stringbuilder As New StringBuilder
        For i = 0 To bytes.Length - 1
            ' Each digest byte becomes two lowercase hex characters, 32 in all, and the result is
            ' also echoed to the console.
            stringbuilder.Append(bytes(i).ToString("x2"))
        Next
        Console.WriteLine(String.Format("MD5:{0}", stringbuilder))
        Return stringbuilder.ToString()
    End Function
    ''' <summary>
    ''' 获取本机ip
    ''' </summary>
    Public Shared Function GetLocalIp() As List(Of IPAddress)
        Dim rtnIpList As New List(Of IPAddress)
        ' Only the IPv4 entries of this host's DNS entry are kept, in the order DNS lists them;
        ' the list can be empty.
        Dim addressList() As IPAddress = Dns.GetHostEntry(Dns.GetHostName).AddressList
        For Each ip As IPAddress In addressList
            If ip.AddressFamily = AddressFamily.InterNetwork Then
                rtnIpList.Add(ip)
            End If
        Next
        Return rtnIpList
    End Function
    ''' <summary>
    ''' 将字节数组转换为 16 进制字符串，例如：3C 0A
    ''' </summary>
    Public Shared Function ByteToString(databuff() As Byte)
        Dim src As String = String.Empty
        For i As Integer = 0 To databuff.Length - 1
            ' Hex gives uppercase without padding, so PadLeft turns &HA into "0A"; every byte gets
            ' a leading space, e.g. {&H3C, &HA} gives " 3C 0A" and empty input gives "".
            src += String.Format(" {0}", Hex(databuff(i)).PadLeft(2, "0"c))
        Next
        Return src
    End Function
    Public Shared Function ByteToString2(databuff() As Byte)
        If databuff Is Nothing OrElse databuff.Length = 0 Then Return String.Empty
        ' Same " 3C 0A" form as ByteToString, with an early "" for Nothing or empty input.
        Return " " & BitConverter.ToString(databuff).Replace("-", " ") ' 用空格分隔：3C 0A 1F
    End Function
    Public Shared Function HexStringToByteArray(hex As String) As Byte()
        Dim resultList As New List(Of Byte)

        ' 去掉空格、转为大写以便统一处理
        hex = hex.Replace(" ", "").Trim().ToUpper()

        ' 每两位一组转换
        For i As Integer = 0 To hex.Length - 1 Step 2
            ' Only spaces are stripped, so an odd number of hex digits makes Substring throw on
            ' the last one, and any other separator makes Convert.ToByte throw FormatException.
            Dim byteStr As String = hex.Substring(i, 2)
            Dim value As Byte = Convert.ToByte(byteStr, 16)
            resultList.Add(value)
        Next

        Return resultList.ToArray()
    End Function
    Public Shared Function ByteArrayToHexString(bytes() As Byte) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return ""
        End If

        Dim sb As String = ""
        For Each b As Byte In bytes
            ' Unlike ByteToString there is no leading space once trimmed: {&H3C, &HA} gives "3C
            ' 0A".
            sb &= b.ToString("X2") & " "
        Next

        Return sb.Trim()
    End Function
    Public Shared Function ByteToHex1(ByVal b As Byte) As String
        Return b.ToString("X2")
    End Function
    ''' <summary>
    ''' 等待消息返回
    ''' </summary>
    ''' <param name="isReply">是否成功收到消息的标志</param>
    ''' <param name="TimeOut">等待消息的延时（单位毫秒）</param>
    Public Shared Sub WaitReply(ByRef isReply As Boolean, ByVal TimeOut As Integer)
        Dim t_int As Integer
        Dim tickold As Integer
        tickold = My.Computer.Clock.TickCount
        isReply = False
        ' Elapsed milliseconds are recomputed from TickCount on each pass; the 3 ms sleep keeps
        ' the loop from spinning, and DoEvents lets the form handle events until TimeOut passes.
        While (isReply = False) And t_int <= TimeOut
            Thread.Sleep(3)
            t_int = My.Computer.Clock.TickCount - tickold
            Application.DoEvents()
        End While
    End Sub
    Public Shared Sub PauseWait(ByVal HowLong As Long)
        Dim tickold As Long
        tickold = My.Computer.Clock.TickCount
        ' Polls without sleeping, pumping messages, until HowLong ms have elapsed since entry; a
        ' HowLong of 0 still runs one pass.
        Do
            My.Application.DoEvents()
        Loop While (tickold + HowLong) >= My.Computer.Clock.TickCount
    End Sub
    Public Shared Function GetAddressToBytes(addr As String)
        Dim ips = addr.Split({"."c}, StringSplitOptions.RemoveEmptyEntries)
        ' Each of the first four dot-separated parts must be a decimal 0..255; fewer parts throw
        ' IndexOutOfRangeException, a larger value throws OverflowException, and extra parts are
        ' ignored.
        Return {CByte(ips(0)), CByte(ips(1)), CByte(ips(2)), CByte(ips(3))}
    End Function
    ''' <summary>
    ''' 字符串转md5
    ''' </summary>
    ''' <param name="str">需要转换的字符串</param>
    ''' <returns>返回md5字符串</returns>
    Public Shared Function GetStringMd5(ByVal str As String) As String
        Dim md5 As New MD5CryptoServiceProvider
        ' The string is hashed as UTF-8 and written as 32 uppercase hex characters, unlike the
        ' lowercase output of GetMd5String.
        Dim md5buff() As Byte = md5.ComputeHash(Encoding.UTF8.GetBytes(str))
        Dim stringbuilder As New StringBuilder
        For i = 0 To md5buff.Length - 1
            stringbuilder.Append(md5buff(i).ToString("X2"))
        Next
        Return stringbuilder.ToString()
    End Function
    ''' <summary>
    ''' 获取数据分块数
    ''' </summary>
    ''' <param name="databuff">数据缓冲数组</param>
    ''' <param name="size">分块大小</param>
    Public Shared Function GetBlocks(ByVal databuff As Byte(), size As Integer) As Integer
        ' Ceiling division: 1000 bytes in blocks of 256 gives 3 full blocks plus one for the
        ' 232-byte remainder, so 4; empty data gives 0 and size 0 throws DivideByZeroException.
        Dim blocks = databuff.Length \ size
        If (databuff.Length Mod size) > 0 Then
            blocks += 1
        End If
        Return blocks
    End Function
    ''' <summary>
    ''' 将十六进制字符串（每两位一个字节）转为byte类型字节
    ''' 例如内容为"a5b3"返回值为&HA5,&HB3
    ''' </summary>
    Public Shared Function GetStringToDataByte(str As String) As Byte()
        Dim dataStr As New List(Of Byte)
        For i As Integer = 0 To str.Length - 1 Step 2
            ' Each pair becomes a VB hex literal string such as "&Ha5" that CByte parses, so
            ' "a5b3" gives {&HA5, &HB3}; spaces are not removed and an odd length throws.
            dataStr.Add(CByte(String.Format("&H{0}", str.Substring(i, 2))))
        Next
        Return dataStr.ToArray()
    End Function
    ''' <summary>
    ''' unix时间戳转日期
    ''' </summary>
    ''' <param name="intTime">时间戳</param>
    ''' <param name="ime">时区小时差</param>
    ''' <returns>日期</returns>
    Public Shared Function FromUnixTime(ByVal intTime As Int64, ByVal ime As Int64) As DateTime
        ' The epoch is parsed from text with no DateTimeKind, so the result has unspecified kind:
        ' intTime 3600 with ime 8 lands nine hours after the epoch.
        Dim dtStart As DateTime = DateTime.Parse("1970-1-1 0:0:0")
        dtStart = dtStart.AddSeconds(intTime)
        dtStart = dtStart.AddHours(ime)
        Return dtStart
    End Function
    ''' <summary>
    ''' 计算和取反校验（和校验）
    ''' </summary>
    ''' <param name="dataPacket">数据包</param>
    ''' <returns>数据包和校验取反的值</returns>
    Public Shared Function SumAndMod(dataPacket As Byte()) As Byte
        Dim sum As Integer
        For i As Integer = 0 To dataPacket.Length - 1
            sum += dataPacket(i)
            ' Masking after every addition keeps sum in 0..255, i.e. the running sum modulo 256.
            sum = (sum And &HFF)
        Next

        ' &HFF minus the 8-bit sum is its bitwise complement: {&H01, &H02} sums to 3 and gives
        ' &HFC; empty input gives &HFF.
        Return CByte(&HFF - sum)
    End Function
    ''' <summary>
    '''延时实现函数
    ''' </summary>
    ''' <param name="time">延时时间（单位ms）</param>
    Public Shared Sub Delay(time As Integer)
        ' Polls with DoEvents until the tick counter passes the target; unlike WaitReply there is
        ' no Sleep, so the thread stays busy for the whole delay.
        Dim currentTime As Integer = My.Computer.Clock.TickCount + time
        Do
            Application.DoEvents()
        Loop While My.Computer.Clock.TickCount <= currentTime
    End Sub
    Public Shared Function GetEnumDescription(enumValue As [Enum]) As String
        Dim str As String = enumValue.ToString()
        ' The enum member's field is looked up by name and its Description text returned, or the
        ' plain name when none is set; a value that names no member makes GetField return Nothing
        ' and the next line throw.
        Dim field = enumValue.[GetType]().GetField(str)
        Dim objs As Object() = DirectCast(field.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False), Object())
        If objs.Length = 0 Then
            Return str
        End If
        Dim da = TryCast(objs(0), System.ComponentModel.DescriptionAttribute)
        Return da.Description
    End Function
End Class
