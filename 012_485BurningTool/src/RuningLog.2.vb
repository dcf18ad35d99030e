' Shared logging settings: the fonts used to show log entries, and a log file path that
' timestamped text is appended to as raw bytes. WriteToLogFile opens, appends and closes the file
' on every call, so no handle is held between writes.
Imports System.IO
Imports System.Net.NetworkInformation

Partial Public Class RuningLog
    Public Shared EventFont As New Font("Arial", 8, FontStyle.Bold)
    ''' <summary>
    ''' Hyphens replace colons, which file names cannot contain; the relative name resolves
    ''' against the current directory and is fixed when the class is first used.
    ''' </summary>
    Public Shared m_logFile As String = $"{Now.ToString("yyyy-MM-dd--HH-mm-ss")}.txt" '默认生成文件名
#Region "输出到控件"

#End Region

#Region "输出到文件"
    ''' <summary>
    ''' 初始化日志文件
    ''' </summary>
    ''' <param name="logFilePath"></param>
    Public Shared Sub InitLogFile(logFilePath As String)
        m_logFile = logFilePath
    End Sub

    ''' <summary>
    ''' 写入日志到文件
    ''' </summary>
    ''' <param name="DataBytes">日志文本内容</param>
    Public Shared Sub WriteToLogFile(DataBytes As Byte())
        Try
            ' FileMode.Append creates a missing file; only IOException is caught, so other
            ' failures such as denied access reach the caller.
            Using fs As New FileStream(m_logFile, FileMode.Append)
                fs.Write(DataBytes, 0, DataBytes.Length)
                fs.Close()
                fs.Dispose()
            End Using
        Catch ex As IOException
            System.Console.WriteLine(ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' 合并日志函数
    ''' </summary>
    ''' <param name="args">select a direction of log.[SEND]/[RECV]</param>
    ''' <returns></returns>
    Public Shared Function AddTimeStamps(ParamArray args As String()) As String
        ' hh is the 12-hour clock with no AM/PM marker, and the args are joined with no
        ' separator after the bracketed time.
        Return $"[{Now.ToString("yyyy-MM-dd hh:mm:ss:fff")}]{String.Join("", args)}"
    End Function
End Class
