''' <summary>
''' Holds the settings for a bootloader protocol link: the local address, a packed receiver-type
''' byte, the device type and the receiver address. SetProtocolParam parses string arguments into
''' these fields and hands the packing of the receiver-type byte to SetReceiverType.
''' SetReceiverType1 packs the byte the same way, but on resend it reuses the sequence bits of the
''' current byte.
''' </summary>
Public Class PELRETIA_Bootloaderconfig
    Public SearchEquipmentProcessSwitch As Boolean = False '搜索设备过程
    Public UpgradeProcessSwitch As Boolean = False '整个升级过程

    Public MyAddress As Byte = &H0 '下位机本地地址
    Public ReceiverType As Byte = 0 '接收类型
    Public DeviceType As Byte = &H0
    Public ReceiverAddress As Byte = &H0

    Public SingleSwitch As Boolean = False '单片机开关
    Public ResendSwitch As Boolean = False

    Public Sub New()
        MyAddress = &H0
        ReceiverType = &H60
        DeviceType = &H0
    End Sub
    '设置通用协议参数
    Public Function SetProtocolParam(ParamArray args() As String) As String
        Dim msgstr$ = ""
        Try
            ' Expected arguments are: local address, a "addr,resend,SN" triple, device type, then
            ' receiver address. Any conversion error or missing argument gives the failure text,
            ' and an empty string means success. Fields assigned before a failure keep their new
            ' values.
            MyAddress = CType(args(0), Byte)
            Dim xx() As String = args(1).Split(","c)
            If xx.Length < 3 Then Return " set protocol parameters fail "
            If Not SetReceiverType(CType(xx(0), Boolean), CType(xx(1), Boolean), CType(xx(2), Integer), msgstr) Then Return msgstr
            DeviceType = CType(args(2), Byte)
            ReceiverAddress = CType(args(3), Byte)
        Catch ex As Exception
            msgstr = " set protocol parameters fail "
        End Try
        Return msgstr
    End Function
    Public Function SetReceiverType(ByVal addr As Boolean, ByVal resend As Boolean, ByVal SN As Integer, Optional ByRef msgstr$ = "") As Boolean
        ' Bit 7 is the address flag, bit 6 the resend flag and bits 0 to 3 hold SN. For example,
        ' addr True, resend False and SN 5 give &H85 and set ResendSwitch.
        Dim receiver_type As Byte = &HFF And &H0
        If (SN > &HF Or SN < 0) Then
            msgstr = "The communication protocol SN of the PELRETIA_Bootloader is incorrect：SN=" & SN
            Return False
        End If
        If addr Then
            receiver_type = receiver_type Or &H80
        End If
        If resend Then
            receiver_type = receiver_type Or &H40
        Else
            ResendSwitch = True
        End If
        receiver_type = receiver_type Or SN
        ReceiverType = receiver_type
        Return True
    End Function

    Public Function SetReceiverType1(ByVal addr As Boolean, ByVal resend As Boolean, ByVal SN As Integer, Optional ByRef msgstr$ = "") As Boolean
        Dim receiver_type As Byte = &HFF And &H0
        ' The range check applies to the SN passed in, even when resend replaces it with the
        ' current low bits.
        If (SN > &HF Or SN < 0) Then
            msgstr = "The communication protocol SN of the PELRETIA_Bootloader is incorrect：SN=" & SN
            Return False
        End If
        If addr Then
            receiver_type = receiver_type Or &H80
        End If
        If resend Then
            ' On resend the sequence bits of the current ReceiverType are used in place of SN;
            ' its flag bits do not carry into the new byte.
            SN = ReceiverType And &HF
            receiver_type = receiver_type Or &H40
        Else
            ResendSwitch = True
        End If
        receiver_type = receiver_type Or SN
        ReceiverType = receiver_type
        Return True
    End Function
End Class
