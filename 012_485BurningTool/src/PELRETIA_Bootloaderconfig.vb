' Stores the addressing fields of a PELRETIA bootloader frame: the sender's own address, the
' receiver type byte, the device type and the receiver address. SetProtocolParam fills them from
' strings, and SetReceiverType builds the receiver type byte from an address flag, a resend flag
' and a 4-bit sequence number.
Imports System.Reflection.Emit

Public Class PELRETIA_Bootloaderconfig

    Public SearchEquipmentProcessSwitch As Boolean = False

    Public UpgradeProcessSwitch As Boolean = False

    Public MyAddress As Byte = &H0

    Public ReceiverType As Byte = &H60

    Public DeviceType As Byte = &H00


    Public ReceiverAddress As Byte

    Public SingleSwitch As Boolean = False

    Public ResendSwitch As Boolean = False

    ''' <summary>
    ''' Expects four arguments: the own address; a comma list of address flag, resend flag and SN;
    ''' the device type; and the receiver address. Each is converted implicitly. Returns an empty
    ''' string on success, the SN message when SN is out of range, and a failure message when the
    ''' list is too short or a conversion throws. Fields set before a failure keep their new values.
    ''' </summary>
    Public Function SetProtocolParam(ParamArray args As String()) As String
        Dim msgstr = ""
        Try

            MyAddress = args(0)
            Dim ReceiverTypes = args(1).Split(",")
            If ReceiverTypes.Length < 3 OrElse
                Not SetReceiverType(ReceiverTypes(0), ReceiverTypes(1), ReceiverTypes(2), msgstr) Then
                Return If(msgstr = "", " set protocol parameters fail ", msgstr)
            End If
            DeviceType = args(2)
            ReceiverAddress = args(3)

        Catch ex As Exception
            msgstr = " set protocol parameters fail "
        End Try
        Return msgstr
    End Function

    ''' <summary>
    ''' ORs the address flag, the resend flag and SN into a fresh byte that replaces ReceiverType
    ''' entirely. For example, addr False, resend False and SN 5 store 5. An SN outside 0 to 15 is
    ''' rejected and ReceiverType is left unchanged. A False resend sets ResendSwitch, which nothing
    ''' here clears.
    ''' </summary>
    Public Function SetReceiverType(addr As Boolean, resend As Boolean, SN As Integer, Optional ByRef msgstr As String = "") As Boolean

        Dim ReceiverType_byte As Byte = &H00

        If SN > 15 OrElse SN < 0 Then
            msgstr = "The communication protocol SN of the PELRETIA_Bootloader is incorrect：SN=" & SN
            Return False
        End If
        If addr Then
            ReceiverType_byte = ReceiverType_byte Or AddressType.OneOctet
        End If
        If resend Then
            ReceiverType_byte = ReceiverType_byte Or ResendType.true_
        Else
            ResendSwitch = True
        End If
        ReceiverType_byte = ReceiverType_byte Or SN
        ReceiverType = ReceiverType_byte
        Return True
    End Function
    ''' <summary>
    ''' Works like SetReceiverType, except that when resend is set, SN is replaced by the sequence
    ''' bits of the current ReceiverType after the range check. Its flag bits do not carry over, so
    ''' &amp;H65 with addr False becomes ResendType.true_ Or 5.
    ''' </summary>
    Public Function SetReceiverType1(addr As Boolean, resend As Boolean, SN As Integer, Optional ByRef msgstr As String = "") As Boolean

        Dim ReceiverType_byte As Byte = &H00

        If SN > 15 OrElse SN < 0 Then
            msgstr = "The communication protocol SN of the PELRETIA_Bootloader is incorrect：SN=" & SN
            Return False
        End If
        If addr Then
            ReceiverType_byte = ReceiverType_byte Or AddressType.OneOctet
        End If
        If resend Then
            SN = ReceiverType And &HF
            ReceiverType_byte = ReceiverType_byte Or ResendType.true_
        Else
            ResendSwitch = True
        End If
        ReceiverType_byte = ReceiverType_byte Or SN
        ReceiverType = ReceiverType_byte
        Return True
    End Function
End Class

''' <summary>
''' Flag bits of the receiver type byte above the 4-bit SN: bit 5 marks a one-octet receiver
''' address, bit 6 a resent frame (the bit the upgrade loops OR in before a resend).
''' </summary>
Public Enum AddressType As Byte
    OneOctet = &H20
End Enum

Public Enum ResendType As Byte
    false_ = &H0
    true_ = &H40
End Enum
