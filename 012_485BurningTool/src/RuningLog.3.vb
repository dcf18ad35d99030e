''' <summary>
''' 运行日志类对象的定义1、
''' 获取或设置日志的内容
''' 获取或设置日志的字体
''' 获取或设置日志的背景色
''' 获取或设置日志的前景色
''' </summary>
Public Class RuningLog
    ''' <summary>
    ''' Messages whose Controltype is below this threshold are dropped; it starts at 1.
    ''' </summary>
    Public Shared level As Integer = 1

    '将数据追加日志到RichTexturebox中，保证线程安全
    Public Shared Function OutputLogsToTheControl(c As Control, config As RuningLogConfig, Controltype As Integer) As Boolean
        Try
            ' Calls from other threads are re-run on the control's UI thread through Invoke, which
            ' blocks the caller until the append finishes and passes back the inner result.
            If c.InvokeRequired Then
                Dim _delege As New Deleg_OutputLogsToTheControl(AddressOf OutputLogsToTheControl)
                Return CBool(c.Invoke(_delege, c, config, Controltype))
            Else
                If Controltype >= level Then
                    ' The control is cast to RichTextBox, so any other control type lands in the
                    ' Catch and returns False.
                    Dim rtb As RichTextBox = c
                    Dim len As Integer = rtb.TextLength
                    If Not IsNothing(config.strdata) AndAlso config.strdata.Length > 0 Then
                        ' The hex of strdata is appended to config.logstr in place, so the config
                        ' object itself is changed.
                        config.logstr = config.logstr & DataProcessing.ByteToString2(config.strdata)
                    End If
                    Dim _logstr As String = config.logstr & vbCrLf
                    rtb.SelectionStart = len
                    rtb.AppendText(_logstr)
                    ' Only the text just appended is selected, so the colour and font apply to
                    ' this line alone.
                    rtb.Select(len, _logstr.Length)
                    rtb.SelectionColor = config.logstrColor
                    rtb.SelectionFont = config.logstrFont
                    rtb.DeselectAll()
                End If
            End If
            Return True
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString())
            Return False
        End Try
    End Function

    Public Delegate Function Deleg_OutputLogsToTheControl(c As Control, config As RuningLogConfig, Controltype As Integer) As Boolean

    '日志打印添加时间前缀
    Public Shared Function AddTimeStamps(str As String) As String
        ' Milliseconds follow the seconds after a colon.
        Return Now.ToString("yyyy-MM-dd HH:mm:ss:fff") & " " & str
    End Function

    '设置日志的打印等级，设置为2则不打印level默认为1级的日志
    Public Shared Sub SetLevel(level As Integer)
        RuningLog.level = level
    End Sub
End Class

Public Class RuningLogConfig
    Public logstr As String    '要打印的文本
    Public logstrColor As Color     '文本颜色
    Public logstrFont As Font       '打印日志的字体
    Public logstrFontBackColor As Color  '背景颜色
    Public strdata As Byte()
    ''' <summary>
    ''' Arguments are positional: text, colour, font, then raw bytes. With text only, the colour is
    ''' black and the font stays Nothing; with a colour but no font, an 8-point default is used;
    ''' with no arguments, placeholder text in 12 point is used.
    ''' </summary>
    Public Sub New(ParamArray args As Object())
        If args.Length > 0 Then
            logstr = RuningLog.AddTimeStamps(args(0).ToString)
            If args.Length > 1 Then
                logstrColor = args(1)
                If args.Length > 2 Then
                    logstrFont = args(2)
                Else
                    logstrFont = New Font("宋体", 8)
                End If
                If args.Length > 3 Then
                    strdata = args(3)
                Else
                    strdata = Nothing
                End If
            Else
                logstrColor = Color.Black
            End If
        Else
            logstr = "输空文本"
            logstrColor = Color.Black
            logstrFont = New Font("宋体", 12)
        End If
    End Sub

End Class
