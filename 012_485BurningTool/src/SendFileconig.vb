' Carries the state for sending one firmware file: a parse flag and text, send and end addresses,
' a length, the numbered blocks to send and the block size, plus version details. SetVersionsInfo
' fills the version fields from a marker string and reports whether it was recognised. The other
' members are plain properties with no checks.
Public Class SendFileconig
    Private _IsFileAnalysis As Boolean '已解析
    Private _Analysis As String '解析后的字符串
    Private _SendAddr As UInt32 ' 发送地址
    Private _SendLen As UInt32 ' 发送长度
    Private _EndAddr As UInt32 '结束地址
    ''' <summary>
    ''' Each entry pairs a sequence number with that block's bytes; the constructor starts the list
    ''' empty.
    ''' </summary>
    Private _Sendlist As List(Of (Integer, List(Of Byte))) '(序号,数据) 需要发送的数据 添加
    Private _BlockLength As Integer '升级固件的一块的长度

    Public VersionsName As String '软件名称 目前都是 一样的程序
    Public VersionsGroup As String ' 那一组  Bootloader  /Bootload
    Public VersionsNumber As Integer '版本号
    Public NVersions As String '串口发给上位机的原始版本信息

    Public Property IsFileAnalysis() As Boolean
        Get
            Return _IsFileAnalysis
        End Get
        Set(ByVal value As Boolean)
            _IsFileAnalysis = value
        End Set
    End Property

    Public Property Analysis() As String
        Get
            Return _Analysis
        End Get
        Set(ByVal value As String)
            _Analysis = value
        End Set
    End Property
    Public Property SendAddr() As UInt32
        Get
            Return _SendAddr
        End Get
        Set(ByVal value As UInt32)
            _SendAddr = value
        End Set
    End Property
    Public Property SendLen() As UInt32
        Get
            Return _SendLen
        End Get
        Set(ByVal value As UInt32)
            _SendLen = value
        End Set
    End Property
    Public Property EndAddr() As UInt32
        Get
            Return _EndAddr
        End Get
        Set(ByVal value As UInt32)
            _EndAddr = value
        End Set
    End Property

    Public Property Sendlist() As List(Of (Integer, List(Of Byte)))
        Get
            Return _Sendlist
        End Get
        Set(ByVal value As List(Of (Integer, List(Of Byte))))
            _Sendlist = value
        End Set
    End Property

    Public Property BlockLength() As Integer
        Get
            Return _BlockLength
        End Get
        Set(ByVal value As Integer)
            _BlockLength = value
        End Set
    End Property

    Public Sub New()
        Sendlist = New List(Of (Integer, List(Of Byte)))
        ' Blocks default to 512 bytes until a caller sets BlockLength.
        BlockLength = 512
    End Sub

    ''' <summary>
    ''' Versions must not be Nothing, as StartsWith is called on it directly; a False result leaves
    ''' all version fields unchanged.
    ''' </summary>
    Public Function SetVersionsInfo(ByVal Versions As String) As Boolean
        '设置版本信息
        ' 软件名 软件类型 主版本号
        If Versions.StartsWith("***") AndAlso Versions.EndsWith("***") Then

            ' Trim removes every leading and trailing asterisk, so "***Dev_Bootloader_V12***"
            ' becomes "Dev_Bootloader_V12", giving name Dev, group Bootloader and version 12; a
            ' bare "***" trims to an empty string and fails the three-part test.
            Versions = Versions.Trim("*")
            Dim vers As String() = Versions.Split("_")
            If vers.Length = 3 Then
                If vers(1).ToLower = "bootloader" Then

                    Dim versn As Integer = 0
                    VersionsName = vers(0)
                    VersionsGroup = vers(1) 'Cpc或者bootloader
                    ' A version part that is not a number after removing V or v leaves versn at 0,
                    ' yet the string is still accepted and True is returned.
                    Integer.TryParse(vers(2).Replace("V", "").Replace("v", ""), versn)
                    VersionsNumber = versn
                    NVersions = Versions
                    Return True
                End If
            End If

        End If

        Return False

    End Function

End Class
