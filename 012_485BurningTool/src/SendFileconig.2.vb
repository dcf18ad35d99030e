' Holds the settings for sending a file in blocks: the start and end addresses, the length, a list
' of numbered byte blocks, and the block size, which defaults to 512. SetVersionsInfo fills the
' version fields from a marked version string.
Imports System.Security.AccessControl
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar

Public Class SendFileconig
    Public Property IsFileAnalysis As Boolean
    Public Property Analysis As String
    Public Property SendAddr As UInteger                    '下发起始地址
    Public Property SendLen As UInteger                     '下发长度
    Public Property EndAddr As UInteger                    '地址终点
    Public Property Sendlist As New List(Of (Integer, List(Of Byte)))           '按照512字节分割的每一块数据及校验和
    Public Property BlockLength As Integer = 512            '默认512字节为一块

    Public VersionsName As String, VersionsGroup As String, VersionsNumber As Integer
    Public NVersions As String                                                          '文件版本信息

    Public Function SetVersionsInfo(Versions As String) As Boolean
        ' Accepts only text wrapped in "***" with three underscore-separated parts whose middle
        ' part is "bootloader" in any case; e.g. "***Name_bootloader_V12***" sets Name, bootloader
        ' and 12, while a non-numeric last part leaves the number 0. On any other input the fields
        ' stay unchanged and the result is False.
        If Versions.StartsWith("***") AndAlso Versions.EndsWith("***") Then
            Versions = Versions.Trim("*")
            Dim strs() As String = Versions.Split("_")
            If strs.Length = 3 Then
                If strs(1).ToLower = "bootloader" Then

                    Dim version As Integer = 0

                    VersionsName = strs(0)
                    VersionsGroup = strs(1)
                    Integer.TryParse(strs(2).Replace("V", "").Replace("v", ""), version)
                    VersionsNumber = version
                    NVersions = Versions
                    Return True
                End If
            End If
        End If
        Return False
    End Function
End Class
