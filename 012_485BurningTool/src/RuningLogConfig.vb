' One log entry: text, colour, font and optional raw bytes. The text is stamped once, at
' construction, through RuningLog.AddTimeStamps, and the colour and font default to black and
' RuningLog.DisplayFont.

''' <summary>
''' 日志配置类
''' </summary>
Public Class RuningLogConfig
    ''' <summary>
    ''' log数据生成时间
    ''' </summary>
    Public OccurredAt As Date = Now
    Public logstr As String
    Public logstrColor As Color = Color.Black
    Public logstrFont As Font = RuningLog.DisplayFont
    Public logstrFontBackColor As Color
    Public strdata As Byte()    '发送和接收到的串口数据

    ''' <summary>
    ''' The Integer 1 converts to True.
    ''' </summary>
    Public NewLine As Boolean = 1                       '是否在日志后换行
    Public Severity As Integer = 1                  '日志优先级
    Public IsSerial As Boolean
    Public Transmitting As Boolean                     '是否正在发送(true=正在发送的数据,false=完成接收的数据)
    Public ResetDecoder As Boolean                     'false'Reset Decoder Next Line
    Public Sub New(ParamArray args As Object())
        ' Arguments are positional (text, Color, Font, Byte array); a wrong type throws
        ' InvalidCastException, and a Nothing first argument throws on ToString.
        Dim tmpstr = If(args.Length = 0, "", args(0).ToString())
        ' Text not already starting with [TX] or [RX] gets "[SYS] ", so ("abc", Color.Red) becomes
        ' "[timestamp][SYS] abc" drawn in red.
        logstr = RuningLog.AddTimeStamps(If(tmpstr.StartsWith("[TX]") OrElse tmpstr.StartsWith("[RX]"), "", "[SYS] ") + tmpstr)
        If (args.Length > 1) Then
            logstrColor = DirectCast(args(1), Color)
        End If
        If (args.Length > 2) Then
            logstrFont = DirectCast(args(2), Font)
        End If
        If args.Length > 3 Then
            strdata = DirectCast(args(3), Byte())
        End If
    End Sub


End Class
