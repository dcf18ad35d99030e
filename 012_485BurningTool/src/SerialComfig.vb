' Holds the settings for one serial port, filled on construction with defaults: the first port the
' system reports, the first listed baud rate, 8 data bits, no parity, one stop bit and no
' handshake.
Imports System.IO.Ports

#Region "串口配置类"
Public Class SerialComfig

    Public PortName As String
    Public BaudRate As Integer
    Public DataBits As Integer
    Public Parity As Parity '校验位
    Public StopBits As StopBits
    Public Handshake As Handshake

    Public Sub New()
        ' GetPortNames lists the ports present now, so construction needs at least one port; with
        ' none, index 0 throws.
        PortName = SerialComfig.GetPortNames()(0)
        ' The list is in ascending order, so the default rate is 300.
        BaudRate = SerialComfig.GetBaudRates()(0)
        DataBits = 8                           '数据位
        Parity = IO.Ports.Parity.None                  '校验位
        StopBits = IO.Ports.StopBits.One               '停止位
        Handshake = IO.Ports.Handshake.None
    End Sub

    ''' <summary>
    ''' 获取端口列表
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetPortNames() As String()
        Return IO.Ports.SerialPort.GetPortNames()
    End Function

    ''' <summary>
    ''' 可用波特率
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetBaudRates() As Integer()
        ' The array literal builds a new array on each call, so a caller that changes the result
        ' does not change later calls.
        Dim br() As Integer = {300, 600, 1200, 2400, 4800, 9600, 14400, 19200, 38400, 57600, 115200, 128000, 256000, 512000}
        Return br
    End Function

End Class
#End Region
