' Shared helpers turn numbers, text and files into bytes and back for the burning tool's serial
' and UDP traffic. They cover integer-to-byte packing in both byte orders, hex text in both
' directions, CRC16 and 8-bit sum checksums, MD5 digests of files and strings, and listing the
' host's IPv4 addresses. Each function stands alone and keeps no state; ByteToString2 uses
' ByteToHex1 and GetPortToBytes uses IntToByteLB. The waiting routines call Application.DoEvents
' in a loop, so the form keeps handling messages while the calling thread is held.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json

Public Class DataProcessing
    ''' <summary>
    ''' CType throws on non-numeric text; the result is two bytes with the high byte first, e.g.
    ''' "5000" (0x1388) gives 13 88, and any bits above 16 are dropped; the return type is
    ''' undeclared, so callers receive an Object.
    ''' </summary>
    Public Shared Function GetPortToBytes(port As String)
        Dim _port As Integer = CType(port, Integer)
        Dim bytes() As Byte = IntToByteLB(_port)
        Return bytes
    End Function
    ''' <summary>
    ''' 将字符串以字节流的形式打包
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    Shared Function GetBytesFromStr(str As String) As Byte()
        ' Characters outside 7-bit ASCII are replaced by '?' by the ASCII encoder, so only plain
        ' ASCII survives the round trip with GetStrFromBytes.
        Return System.Text.Encoding.ASCII.GetBytes(str)
    End Function
    ''' <summary>
    ''' 将字节流以字符串形式解包
    ''' </summary>
    ''' <param name="bytes">要处理的字节</param>
    ''' <returns></returns>
    Shared Function GetStrFromBytes(bytes As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(bytes)
    End Function

    ''' <summary>
    ''' 获取CRC16校验和
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public Shared Function GetCRC16(data As Byte()) As Integer
        ' CRC-16 in the Modbus style: start at 0xFFFF, XOR each byte into the low bits, then shift
        ' right eight times, XOR-ing 0xA001 whenever the bit shifted out is 1; an empty array
        ' returns 0xFFFF.
        Dim iByte As Integer
        Dim i As Integer
        GetCRC16 = &HFFFF
        For iByte = 0 To data.Length - 1
            GetCRC16 = GetCRC16 Xor data(iByte)
            For i = 0 To 7
                ' The Integer result of And is treated as a Boolean, so any non-zero low bit takes
                ' the polynomial branch.
                If GetCRC16 And &H1 Then
                    GetCRC16 = (GetCRC16 >> 1) Xor &HA001
                Else
                    GetCRC16 >>= 1
                End If
            Next i
        Next iByte
    End Function

    '整数转Motorola格式高到底
    Public Shared Function IntToByteLB(ByVal i As Integer) As Byte()
        ' BitConverter yields machine order, which is low byte first on little-endian hosts, so
        ' swapping the two low bytes gives big-endian 16 bits: 0x1234 becomes 12 34, and the upper
        ' 16 bits are lost.
        Dim rev(1) As Byte
        Dim arr() As Byte = BitConverter.GetBytes(i)
        rev(0) = arr(1)
        rev(1) = arr(0)
        Return rev
    End Function
    '整数转Motorola格式高到底
    Public Shared Function IntToByteLxxB(ByVal i As Integer) As Byte()
        ' Full 32-bit big-endian: 0x01020304 becomes 01 02 03 04.
        Dim rev(3) As Byte
        Dim arr() As Byte = BitConverter.GetBytes(i)
        rev(0) = arr(3)
        rev(1) = arr(2)
        rev(2) = arr(1)
        rev(3) = arr(0)
        Return rev
    End Function
    '整数转Motorola格式低到高
    Public Shared Function IntToByteHxxB(ByVal i As Integer) As Byte()
        ' Copies BitConverter's order unchanged, so on a little-endian host 0x01020304 becomes 04
        ' 03 02 01.
        Dim rev(3) As Byte
        Dim arr() As Byte = BitConverter.GetBytes(i)
        rev(0) = arr(0)
        rev(1) = arr(1)
        rev(2) = arr(2)
        rev(3) = arr(3)
        Return rev
    End Function
    '整数转Motorola个字节格式低到高
    Public Shared Function IntToByteHB(ByVal i As Integer) As Byte()
        ' Low two bytes in machine order: 0x1234 becomes 34 12 on a little-endian host.
        Dim rev(1) As Byte
        Dim arr() As Byte = BitConverter.GetBytes(i)
        rev(0) = arr(0)
        rev(1) = arr(1)
        Return rev
    End Function

    Public Shared Function GetMd5(filepath As String) As Byte()
        Dim FileByteArray() As Byte
        ' The whole file is read into memory with a single Read before hashing, and FileShare.Read
        ' lets other readers open the file meanwhile; the 16-byte digest is returned raw.
        Dim FileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
        FileByteArray = New Byte(FileStream.Length - 1) {}
        FileStream.Read(FileByteArray, 0, FileByteArray.Length)
        FileStream.Close()
        Dim md5Provider = MD5.Create()
        Dim hash = md5Provider.ComputeHash(FileByteArray)
        Return hash
    End Function

    '获取文件的MD5字符串
    Shared Function GetMd5String(filepath As String) As String
        Dim FileByteArray() As Byte
        Dim FileStream = New FileStream(filepath, FileMode.Open, FileAccess.Read, FileShare.Read)
        FileByteArray = New Byte(FileStream.Length - 1) {}
        FileStream.Read(FileByteArray, 0, FileByteArray.Length)
        FileStream.Close()
        Dim md5Provider = MD5.Create()
        Dim hash = md5Provider.ComputeHash(FileByteArray)

        Dim sb As New System.Text.StringBuilder()

        For i = 0 To hash.Length - 1
            ' "x2" gives lowercase hex, two digits per byte, 32 characters in all; GetStringMd5
            ' uses uppercase, so compare the two forms case-insensitively.
            sb.Append(hash(i).ToString("x2"))
        Next

        Console.WriteLine($"MD5:{sb.ToString()}")
        Return sb.ToString()
    End Function

    Public Shared Function GetLocalIp() As List(Of IPAddress)
        Dim ret As IPAddress()
        Dim reti As New List(Of IPAddress)
        ' Only IPv4 entries are kept, in the order DNS returns them; the list is empty if the host
        ' has none.
        ret = Dns.GetHostEntry(Dns.GetHostName()).AddressList
        For Each i In ret
            If i.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                reti.Add(i)
            End If
        Next
        Return reti
    End Function

    Public Shared Function ByteToString(ByVal databuff() As Byte)
        Dim str As String = String.Empty
        For bytei = 0 To databuff.Length - 1
            ' VB's Hex is uppercase, and every byte is preceded by a space, so {&H0A, &HFF} gives
            ' " 0A FF" with a leading space.
            str &= $" {Hex(databuff(bytei)).PadLeft(2, "0")}"
        Next
        Return str
    End Function
    Public Shared Function ByteToString2(ByVal databuff() As Byte)
        Dim str As String = String.Empty
        For bytei = 0 To databuff.Length - 1
            ' Gives the same output as ByteToString; the padding changes nothing because "X2"
            ' already yields two digits.
            str &= $" {ByteToHex1(databuff(bytei)).PadLeft(2, "0"c)}"
        Next
        Return str
    End Function
    ''' <summary>
    ''' 十六进制文本形式转字节数组 "0A 0A 0B"
    ''' </summary>
    ''' <param name="hex"></param>
    ''' <returns></returns>
    Public Shared Function HexStringToByteArray(hex As String) As Byte()
        Dim bytesList As New List(Of Byte)
        ' Spaces are removed before pairing, so "0a 0B" gives {&H0A, &H0B}; an odd digit count
        ' makes Substring throw on the last character, and non-hex digits make Convert.ToByte
        ' throw.
        hex = hex.Replace(" ", "").Trim().ToUpper()
        For i As Integer = 0 To hex.Length - 1 Step 2
            Dim hexByte As String = hex.Substring(i, 2)
            bytesList.Add(Convert.ToByte(hexByte, 16))
        Next
        Return bytesList.ToArray()
    End Function
    ''' <summary>
    ''' 字节数组转十六进制文本形式 {&h0A,&h0A,&h0B}
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    Public Shared Function ByteArrayToHexString(bytes As Byte()) As String
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return ""
        End If

        ' Bytes are joined by single spaces with no trailing one, e.g. {&H0A, &H0B} gives "0A 0B";
        ' null or empty input returns "".
        Dim hexString As String = ""
        For Each b As Byte In bytes
            hexString &= b.ToString("X2") & " "
        Next
        Return hexString.Trim()
    End Function

    Public Shared Function ByteToHex1(ByVal b As Byte) As String
        Return b.ToString("X2")
    End Function

    '轮询查询是否收到了正确的回复
    Public Shared Sub WaitReply(ByRef isReply As Boolean, ByVal TimeOut As Integer)
        ' isReply is forced to False first, then the loop polls every 3 ms until the caller's
        ' variable, read through ByRef, turns True during DoEvents or from another thread, or
        ' until more than TimeOut ms have passed.
        Dim TickCount As Integer = My.Computer.Clock.TickCount
        Dim useTime As Integer
        isReply = False
        ' The loop exits only once useTime is greater than TimeOut, so it can overrun by one 3 ms
        ' sleep plus the DoEvents time.
        Do While Not isReply AndAlso useTime <= TimeOut
            Threading.Thread.Sleep(3)
            useTime = My.Computer.Clock.TickCount - TickCount
            Application.DoEvents()
        Loop
    End Sub

    '部分系统的Threading.Thread.Sleep函数太耗CPU，精度又不够, 所以用这个函数代替
    Public Shared Sub PauseWait(ByVal HowLong As Long)
        Dim Tickcount As Long = My.Computer.Clock.TickCount
        ' The loop never sleeps, so it keeps one core busy while pumping messages and exits once
        ' more than HowLong ms have elapsed.
        Do While True
            My.Application.DoEvents()
            If (Tickcount + HowLong) < My.Computer.Clock.TickCount Then Exit Do
        Loop
    End Sub

    '将ip格式转换为byte格式
    Public Shared Function GetAddressToBytes(addr As String)
        ' Empty parts are dropped, and the first four parts are each converted to a Byte; fewer
        ' than four parts, or a part above 255, throws, and any extra parts are ignored.
        Dim tmpaddr() As String = addr.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
        Dim ip(3) As Byte
        ip(0) = CType(tmpaddr(0), Byte)
        ip(1) = CType(tmpaddr(1), Byte)
        ip(2) = CType(tmpaddr(2), Byte)
        ip(3) = CType(tmpaddr(3), Byte)

        Return ip
    End Function

    '获取一个字符串的MD5
    Shared Function GetStringMd5(str As String) As String
        Dim md5CSP As New MD5CryptoServiceProvider()
        ' The string is hashed as UTF-8 and printed as uppercase hex.
        Dim buffer() As Byte = md5CSP.ComputeHash(Encoding.UTF8.GetBytes(str))
        Dim sb As New StringBuilder
        For i = 0 To buffer.Length - 1
            sb.Append(buffer(i).ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    Shared Function GetBlocks(databuff As Byte(), size As Integer) As Integer
        ' Ceiling division: 1300 bytes in 512-byte blocks gives 2 full blocks plus 1 for the
        ' remainder, 3 in all; a size of 0 throws.
        Dim Blocks As Integer = databuff.Length \ size
        If databuff.Length Mod size > 0 Then
            Blocks += 1
        End If
        Return Blocks
    End Function

    Shared Function GetStringToDataByte(str As String) As Byte()
        Dim reval As New List(Of Byte)
        For i = 0 To str.Length - 1 Step 2
            ' The input must be unspaced hex pairs; each pair is converted as a VB "&H" literal,
            ' so "0A1B" gives {&H0A, &H1B}, and an odd length throws in Substring.
            reval.Add(CByte($"&H{str.Substring(i, 2)}"))
        Next
        Return reval.ToArray()
    End Function

    Public Shared Function FromUnixTime(ByVal intTime As Long, ime As Long) As DateTime
        Dim dtDateTime As DateTime
        ' intTime is added as seconds from the Unix epoch and ime as whole hours, so 3600 and 8
        ' give nine hours after the epoch; the result carries no time-zone kind.
        dtDateTime = DateTime.Parse("1970-1-1 0:0:0")
        dtDateTime = dtDateTime.AddSeconds(intTime)
        dtDateTime = dtDateTime.AddHours(ime)
        Return dtDateTime
    End Function

    Public Shared Function SumAndMod(ByVal dataPacket() As Byte) As Byte
        Dim iSum As Integer
        Dim outSum As Byte
        For cnt As Integer = 0 To dataPacket.Length - 1
            iSum = iSum + dataPacket(cnt)
            ' The sum is kept modulo 256 and the result is 0xFF minus it; {&H10, &H20} sums to
            ' 0x30 and gives 0xCF, so data plus checksum always sum to 0xFF.
            iSum = iSum And &HFF
        Next
        outSum = CByte(&HFF - iSum)
        Return outSum
    End Function

    ''' <summary>
    ''' 延时函数，最小精度为系统时钟精度，否则阻塞线程
    ''' </summary>
    ''' <param name="time">毫秒</param>
    Public Shared Sub Delay(ByVal time As Integer)
        ' The end tick is fixed once, and the loop pumps messages without sleeping until the clock
        ' passes it.
        Dim entCount As Integer = My.Computer.Clock.TickCount() + time
        Do
            System.Windows.Forms.Application.DoEvents()
        Loop Until My.Computer.Clock.TickCount > entCount
    End Sub

    ''' <summary>
    ''' 获取枚举类字段的Description描述
    ''' </summary>
    ''' <param name="enumValue"></param>
    ''' <returns></returns>
    Public Shared Function GetEnumDescription(ByVal enumValue As [Enum]) As [String]
        Dim valueStr = enumValue.ToString()
        ' The field is looked up by the value's name, so the value must match a single named
        ' member; the first DescriptionAttribute wins, and without one the member name itself is
        ' returned.
        Dim field As FieldInfo = enumValue.[GetType]().GetField(valueStr)
        Dim objs() As DescriptionAttribute = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
        If objs.Length > 0 Then
            Return objs(0).Description
        End If
        Return valueStr
    End Function
End Class
