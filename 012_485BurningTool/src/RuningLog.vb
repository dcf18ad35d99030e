' Buffers log records and serial byte chunks from any thread under one lock, then renders them
' into the single attached RichTextBox from a 100 ms timer. Enqueue keeps two bounded queues.
' History is replayed whole whenever a filter, theme, view or encoding change sets the rebuild
' flag, while pending is drained in batches by Flush. Flush decodes received bytes through a
' stateful decoder and the partial-line buffer in FormatSerialStream, colors timestamps and system
' lines, and trims the oldest text past the caps. It then either follows the tail or restores the
' user's selection and scroll offset, and ByteEscapeFallback turns undecodable bytes into visible
' hex escapes.
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms


Imports System.Drawing.Drawing2D
Imports System.Drawing
Partial Public Class RuningLog
    ''' <summary>
    ''' Minimum severity shown for non-serial records; read and written through Volatile so SetLevel
    ''' can change it from another thread.
    ''' </summary>
    Public Shared level As Integer = 1
    ''' <summary>
    ''' Layout of the Win32 SCROLLINFO structure; cbSize must hold its marshalled size before
    ''' GetScrollInfo is called.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure ScrollInfo
        Public cbSize As Integer
        Public fMask As Integer
        Public nMin As Integer
        Public nMax As Integer
        Public nPage As UInteger
        Public nPos As Integer
        Public nTrackPos As Integer
    End Structure
    <DllImport("user32.dll", EntryPoint:="GetScrollInfo")>
    Private Shared Function GetScrollInfo(hwnd As IntPtr, bar As Integer, ByRef info As ScrollInfo) As Boolean
    End Function
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function SendScrollMessage(hwnd As IntPtr, message As Integer, wParam As IntPtr, ByRef point As Point) As IntPtr
    End Function
    ''' <summary>
    ''' When set, Flush never jumps to the newest text, even if the view was already at the bottom.
    ''' </summary>
    Public Shared Property PauseScrolling As Boolean
    Public Shared ReadOnly DisplayFont As New Font("Microsoft YaHei UI", 9.0!)
    Private Shared filterText As String = ""
    Private Shared serialLineStart As Boolean = True
    Private Shared serialFilterBuffer As String = ""
    Private Shared ReadOnly gate As New Object()
    Private Shared ReadOnly pending As New Queue(Of (Control, RuningLogConfig))()
    ''' <summary>
    ''' One action per key; a newer post replaces an older one until Flush runs it.
    ''' </summary>
    Private Shared ReadOnly latest As New Dictionary(Of Object, Action)()
    ''' <summary>
    ''' Every accepted record, kept for replay when the view is rebuilt; historyChars tracks its
    ''' weighted size.
    ''' </summary>
    Private Shared ReadOnly history As New Queue(Of RuningLogConfig)()
    ''' <summary>
    ''' Code page 936 (GB2312) with the hex-escape fallback; SetView builds the same encoding when
    ''' gb2312 is chosen.
    ''' </summary>
    Private Shared textEncoding As Encoding = Encoding.GetEncoding(936, EncoderFallback.ReplacementFallback, New ByteEscapeFallback())
    Private Shared textDecoder As Decoder = textEncoding.GetDecoder()
    Private Shared historyChars As Integer
    ''' <summary>
    ''' Set by filter, theme or view changes; tells the next Flush to redraw everything from
    ''' history.
    ''' </summary>
    Private Shared rebuild As Boolean
    Private Shared pendingChars As Integer
    ''' <summary>
    ''' Pending records evicted before being shown, reported as a notice by the next incremental
    ''' Flush.
    ''' </summary>
    Private Shared dropped As Integer
    Private Shared display As RichTextBox, refresh As Timer
    Private Shared darkDisplay As Boolean
    ''' <summary>
    ''' Read by Flush: serial records show raw in mode 2 and as decoded RX text in modes 1 and 3,
    ''' plain logs show in modes 0, 3 and 4.
    ''' </summary>
    Private Shared viewMode As Integer
    ''' <summary>
    ''' MaxPending bounds the weighted size of both queues, MaxRecords their lengths, and MaxText
    ''' the shown text and the unfinished serial line.
    ''' </summary>
    Private Const MaxPending As Integer = 8 * 1024 * 1024
    Private Const MaxText As Integer = 4 * 1024 * 1024
    Private Const MaxRecords As Integer = 64000

    ''' <summary>
    ''' Works through a full rebuild, because text already shown must be filtered again.
    ''' </summary>
    Public Shared Sub SetFilter(value As String)
        SyncLock gate
            filterText = value.Trim()
            rebuild = True
        End SyncLock
        Flush()
    End Sub
    ''' <summary>
    ''' Not following while text is selected; otherwise following when the thumb is within one unit
    ''' of the bottom or the end of the text lies inside the client area, and assumed following if
    ''' scroll info can't be read.
    ''' </summary>
    Private Shared Function IsFollowingTail() As Boolean
        If display.SelectionLength > 0 Then Return False
        Dim info As New ScrollInfo With {
            .cbSize = Marshal.SizeOf(GetType(ScrollInfo)),
            .fMask = &H7}
        ' &H1 selects the vertical bar; &H7 above requests range, page and position.
        Try
            If Not GetScrollInfo(display.Handle, &H1, info) Then Return True
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return True
        End Try
        Dim caret = display.GetPositionFromCharIndex(display.TextLength)
        ' Example: nMax 999 and nPage 200 give a threshold of 798, so nPos 798 or more counts as
        ' the bottom.
        Return info.nPos >= info.nMax - CInt(info.nPage) - 1 OrElse (caret.Y >= 0 AndAlso caret.Y < display.ClientSize.Height)
    End Function
    ''' <summary>
    ''' Replaces any earlier target after wiping all buffers; the Forms timer ticks on the UI
    ''' thread, so Flush can touch the box.
    ''' </summary>
    Public Shared Sub Attach(control As RichTextBox)
        Detach()
        display = control : display.Font = DisplayFont
        refresh = New Timer With {.Interval = 100}
        AddHandler refresh.Tick, Sub() Flush()
        refresh.Start()
    End Sub

    ''' <summary>
    ''' Stops the timer first, then resets every buffer, the filter and the decoder state; with
    ''' display cleared, Enqueue and SerialBytes ignore all input until the next Attach.
    ''' </summary>
    Public Shared Sub Detach()
        If refresh IsNot Nothing Then refresh.Stop() : refresh.Dispose() : refresh = Nothing
        SyncLock gate
            pending.Clear() : history.Clear() : historyChars = 0 : rebuild = False : latest.Clear() : pendingChars = 0 : dropped = 0
            textDecoder.Reset() : serialLineStart = True : serialFilterBuffer = "" : serialRenderedChars = 0
            filterText = "" : PauseScrolling = False
            display = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Recolors the box at once and requests a rebuild, because text already appended keeps the
    ''' colors ThemeLogColor gave it.
    ''' </summary>
    Public Shared Sub SetDisplayTheme(dark As Boolean)
        SyncLock gate
            darkDisplay = dark : rebuild = True
        End SyncLock
        If display IsNot Nothing Then
            display.BackColor = If(dark, Color.FromArgb(26, 30, 36), Color.White)
            display.ForeColor = If(dark, Color.FromArgb(222, 228, 238), Color.FromArgb(40, 51, 68))
        End If
        Flush()
    End Sub

    ''' <summary>
    ''' In dark mode, swaps the four standard log colors for light tints and lifts any other color
    ''' with brightness under 0.6 to 100 plus 60% of each channel; light mode returns colors
    ''' unchanged.
    ''' </summary>
    Private Shared Function ThemeLogColor(value As Color) As Color
        If Not darkDisplay Then Return value
        If value.ToArgb() = Color.Black.ToArgb() Then Return Color.FromArgb(222, 228, 238)
        If value.ToArgb() = Color.Blue.ToArgb() Then Return Color.FromArgb(137, 184, 255)
        If value.ToArgb() = Color.DarkGreen.ToArgb() Then Return Color.FromArgb(118, 215, 164)
        If value.ToArgb() = Color.Red.ToArgb() Then Return Color.FromArgb(255, 151, 151)
        ' Example: DarkOrange (255,140,0) has brightness 0.5 and becomes (253,184,100).
        Return If(value.GetBrightness() < 0.6F, Color.FromArgb(100 + CInt(value.R * 0.6), 100 + CInt(value.G * 0.6), 100 + CInt(value.B * 0.6)), value)
    End Function

    ''' <summary>
    ''' A new mode or encoding invalidates decoded text, so the rebuild replays history through a
    ''' fresh decoder from the new encoding.
    ''' </summary>
    Public Shared Sub SetView(mode As Integer, encodingName As String)
        SyncLock gate
            viewMode = mode : textEncoding = If(String.Equals(encodingName, "gb2312", StringComparison.OrdinalIgnoreCase), Encoding.GetEncoding(936, EncoderFallback.ReplacementFallback, New ByteEscapeFallback()), Encoding.GetEncoding(encodingName))
            rebuild = True
        End SyncLock
        Flush()
    End Sub

    ''' <summary>
    ''' Queues a marker instead of resetting now, so the decoder resets in order between chunks
    ''' already queued and those that follow.
    ''' </summary>
    Public Shared Sub ResetSerialText()
        SyncLock gate
            If display IsNot Nothing Then Enqueue(display, New RuningLogConfig("") With {.ResetDecoder = True})
        End SyncLock
    End Sub

    ''' <summary>
    ''' Unlike Detach, keeps the display, filter, view, theme and timer; only queued data, history
    ''' and serial decoding state are dropped.
    ''' </summary>
    Public Shared Sub Clear()
        SyncLock gate
            pending.Clear() : history.Clear() : historyChars = 0 : rebuild = False : pendingChars = 0 : dropped = 0
            textDecoder.Reset() : serialLineStart = True : serialFilterBuffer = "" : serialRenderedChars = 0
        End SyncLock
        If display IsNot Nothing Then display.Clear()
    End Sub

    ''' <summary>
    ''' Every non-negative value passes; the level threshold is applied later in Flush.
    ''' </summary>
    Public Shared Function ShouldLog(severity As Integer) As Boolean
        Return severity >= 0
    End Function


    ''' <summary>
    ''' Stores controlType as the record's severity; returns False for null arguments or a negative
    ''' type, and True even when Enqueue ignores a control that is not the attached display.
    ''' </summary>
    Public Shared Function OutputLogsToTheControl(c As Control, config As RuningLogConfig, controlType As Integer) As Boolean
        If c Is Nothing OrElse config Is Nothing OrElse Not ShouldLog(controlType) Then Return False
        SyncLock gate
            config.Severity = controlType
            Enqueue(c, config)
        End SyncLock
        Return True
    End Function

    ''' <summary>
    ''' Text length, three per raw byte, plus two for a line break; Enqueue and Flush repeat this
    ''' formula inline, so the three must change together or pendingChars drifts.
    ''' </summary>
    Private Shared Function RecordSize(config As RuningLogConfig) As Integer
        Return config.logstr.Length + If(config.strdata Is Nothing, 0, config.strdata.Length * 3) + 2
    End Function

    ''' <summary>
    ''' Callers hold gate. Records for other controls, or larger than MaxPending alone, are
    ''' discarded. Old history is evicted silently to make room, while evictions from pending are
    ''' counted in dropped; at 64000 records, each new one pushes out the oldest.
    ''' </summary>
    Private Shared Sub Enqueue(c As Control, config As RuningLogConfig)
        If c IsNot display Then Exit Sub
        Dim size = RecordSize(config)
        If size > MaxPending Then dropped += 1 : Exit Sub
        While history.Count > 0 AndAlso (historyChars + size > MaxPending OrElse history.Count >= MaxRecords)
            historyChars -= RecordSize(history.Dequeue())
        End While
        history.Enqueue(config) : historyChars += size
        While pending.Count > 0 AndAlso (pendingChars + size > MaxPending OrElse pending.Count >= MaxRecords)
            Dim old = pending.Dequeue().Item2
            pendingChars -= old.logstr.Length + If(old.strdata Is Nothing, 0, old.strdata.Length * 3) + 2
            dropped += 1
        End While
        pending.Enqueue((c, config)) : pendingChars += size
    End Sub

    ''' <summary>
    ''' Clones the bytes so the caller may reuse its buffer; TX chunks are blue and RX dark green,
    ''' and the display check is made inside the lock.
    ''' </summary>
    Public Shared Sub SerialBytes(c As Control, bytes As Byte(), Optional transmitting As Boolean = False)
        If bytes Is Nothing OrElse bytes.Length = 0 Then Exit Sub
        SyncLock gate
            If c IsNot display Then Exit Sub
            Dim item As New RuningLogConfig(If(transmitting, "[TX]", "[RX]"), If(transmitting, Color.Blue, Color.DarkGreen), DisplayFont, DirectCast(bytes.Clone(), Byte())) With {.IsSerial = True, .Transmitting = transmitting}
            Enqueue(c, item)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Coalesces UI work: only the last action per key survives, and Flush runs it outside the
    ''' lock.
    ''' </summary>
    Public Shared Sub PostLatest(key As Object, action As Action)
        SyncLock gate
            latest(key) = action
        End SyncLock
    End Sub
    ''' <summary>
    ''' Snapshots shared state under the lock and does all RichTextBox work outside it, decoding,
    ''' coloring, trimming and appending the batch, then restoring the view.
    ''' </summary>
    Public Shared Sub Flush()
        If display Is Nothing OrElse display.IsDisposed Then Exit Sub
        Dim items As New List(Of RuningLogConfig)(), updates As Action()
        Dim changed As Boolean, following As Boolean, selection As Integer, selectionLength As Integer, position As Point, ignored As Integer, fullText As String, removalOffset As Integer
        SyncLock gate
            changed = rebuild
            ' A rebuild replays all history, so pending, which history already contains, is
            ' discarded and decoder and partial-line state start fresh.
            If changed Then items.AddRange(history) : pending.Clear() : pendingChars = 0 : rebuild = False : textDecoder = textEncoding.GetDecoder() : serialLineStart = True : serialFilterBuffer = "" : serialRenderedChars = 0
            Dim batchChars As Integer
            ' At most 256 records or roughly 32768 weighted characters per call; the rest waits
            ' for later ticks.
            While pending.Count > 0 AndAlso batchChars < 32768 AndAlso items.Count < 256
                Dim item = pending.Dequeue().Item2, size = item.logstr.Length + If(item.strdata Is Nothing, 0, item.strdata.Length * 3) + 2
                pendingChars -= size : batchChars += size : items.Add(item)
            End While
            ignored = dropped : dropped = 0 : updates = latest.Values.ToArray() : latest.Clear()
        End SyncLock
        For Each update In updates
            update()
        Next
        following = Not PauseScrolling AndAlso IsFollowingTail() : selection = display.SelectionStart : selectionLength = display.SelectionLength : position = Nothing
        ' &H4DD fills position with the current scroll offset, which &H4DE writes back at the end.
        Try
            SendScrollMessage(display.Handle, &H4DD, IntPtr.Zero, position)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
        ' Old text is kept only when a rebuild must restore a non-tail view, to find where the new
        ' text starts inside it.
        fullText = If(changed AndAlso Not following, display.Text, Nothing)
        removalOffset = 0
        If changed Then display.Clear()

        ' No notice on rebuild, since the replay comes from history rather than pending.
        If ignored > 0 AndAlso Not changed Then items.Insert(0, New RuningLogConfig($"显示缓冲已略过 {ignored} 条较早内容，协议处理不受影响。", Color.DarkOrange))
        Dim visible As New List(Of RuningLogConfig)()
        For Each item In items
            If item.ResetDecoder Then
                textDecoder.Reset()
            ElseIf item.IsSerial Then
                If viewMode = 2 Then visible.Add(item) : Continue For
                If viewMode <> 1 AndAlso viewMode <> 3 Then Continue For
                If item.Transmitting Then Continue For
                ' The decoder runs with flush False, so a multi-byte character split across chunks
                ' waits for its remaining bytes.
                Dim chars(textEncoding.GetMaxCharCount(item.strdata.Length) - 1) As Char, count = textDecoder.GetChars(item.strdata, 0, item.strdata.Length, chars, 0, False)
                If count <= 0 Then Continue For
                Dim rawText As New StringBuilder()
                ' Drops CR, turns LF into CRLF and starts each line with a stamp from the chunk's
                ' OccurredAt; other controls except tab become [0xNN] and U+FFFD becomes a notice.
                For index = 0 To count - 1
                    Dim c = chars(index)
                    If c = ChrW(13) Then Continue For
                    If serialLineStart Then rawText.Append(item.OccurredAt.ToString("[HH:mm:ss.fff] ") & "[RX] ") : serialLineStart = False
                    If c = ChrW(10) Then
                        rawText.Append(vbCrLf) : serialLineStart = True
                    ElseIf Char.IsControl(c) AndAlso c <> ChrW(9) Then
                        rawText.Append("[0x" & AscW(c).ToString("X2") & "]")
                    ElseIf c = ChrW(65533) Then
                        rawText.Append("[无效GB2312字节；请切换原始HEX查看]")
                    Else
                        rawText.Append(c)
                    End If
                Next
                Dim text = FormatSerialStream(rawText.ToString())
                ' NewLine is off because line breaks already come from the stream.
                If text.Length > 0 Then visible.Add(New RuningLogConfig("") With {.logstr = text, .logstrColor = Color.DarkGreen, .NewLine = False})
            ElseIf (viewMode = 0 OrElse viewMode = 3 OrElse viewMode = 4) AndAlso item.Severity >= System.Threading.Volatile.Read(level) Then
                visible.Add(item)
            End If
        Next
        items = visible
        If items.Count = 0 Then Exit Sub

        Dim outputSegments As New List(Of (Text As String, Fore As Color))()
        For Each item In items
            Dim text = item.logstr.Replace(vbNullChar, "[0x00]")
            ' Raw bytes are appended as formatted by DataProcessing.ByteToString2.
            If item.strdata IsNot Nothing Then text &= DataProcessing.ByteToString2(item.strdata)
            If item.NewLine Then text &= vbCrLf
            ' Case-insensitive match against the whole rendered record.
            If filterText.Length > 0 AndAlso text.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
            Dim foreColor = item.logstrColor
            ' [SYS] lines go from black to gray, and turn red when they contain a failure,
            ' exception or error word.
            If text.Contains("[SYS]") AndAlso foreColor = Color.Black Then foreColor = Color.Gray
            If text.Contains("[SYS]") AndAlso (text.Contains("失败") OrElse text.Contains("异常") OrElse text.Contains("错误")) Then foreColor = Color.Red
            Dim previous = 0
            ' Each line-start timestamp becomes its own gray segment; the text around it keeps the
            ' record color.
            For Each timestamp As Match In Regex.Matches(text, "(?m)^\[\d{2}:\d{2}:\d{2}\.\d{3}\] ")
                If timestamp.Index > previous Then outputSegments.Add((text.Substring(previous, timestamp.Index - previous), foreColor))
                outputSegments.Add((timestamp.Value, Color.Gray))
                previous = timestamp.Index + timestamp.Length
            Next
            If previous < text.Length Then outputSegments.Add((text.Substring(previous), foreColor))
        Next

        ' Adjacent segments of one color are merged to cut the number of colored appends.
        Dim styledSegments As New List(Of (Text As String, Fore As Color))(), current As New StringBuilder()
        Dim currentColor = Color.Empty
        For Each segment In outputSegments
            If current.Length > 0 AndAlso segment.Fore <> currentColor Then styledSegments.Add((current.ToString(), currentColor)) : current.Clear()
            currentColor = segment.Fore : current.Append(segment.Text)
        Next
        If current.Length > 0 Then styledSegments.Add((current.ToString(), currentColor))
        outputSegments = styledSegments

        Dim length = outputSegments.Sum(Function(s) s.Text.Length)
        ' A batch over 3 MiB keeps only its last 3 MiB, cut from the leading segments; 3 MiB plus
        ' 10 characters loses its first 10, possibly emptying short segments.
        If length > 3 * 1024 * 1024 Then
            Dim removed = length - 3 * 1024 * 1024
            For index = 0 To outputSegments.Count - 1
                Dim value = outputSegments(index), text = Math.Min(removed, value.Text.Length)
                outputSegments(index) = (value.Text.Substring(text), value.Fore)
                removed -= text : If removed = 0 Then Exit For
            Next
            length = outputSegments.Sum(Function(s) s.Text.Length)
        End If
        ' On rebuild the first 256 new characters are searched in the old text; their offset
        ' shifts the saved selection, and 0 is used when not found.
        If changed AndAlso fullText IsNot Nothing AndAlso outputSegments.Count > 0 Then
            Dim anchor = String.Concat(outputSegments.Select(Function(segment As (Text As String, Fore As Color)) segment.Text)).Substring(0, Math.Min(length, 256))
            If anchor.Length > 0 Then removalOffset = Math.Max(0, fullText.IndexOf(anchor, StringComparison.Ordinal))
        End If
        Dim removedLines = 0
        ' An append that would pass MaxText trims the front so 3 MiB remain: 4,000,000 shown plus
        ' 200,000 new removes 1,054,272 characters, and their pixel height is taken off the saved
        ' scroll offset.
        If Not changed AndAlso display.TextLength + length > MaxText Then
            Dim removeTo = Math.Min(display.TextLength, display.TextLength + length - 3 * 1024 * 1024) : removalOffset = removeTo
            Dim scrollPosition = display.GetPositionFromCharIndex(removeTo) : removedLines = scrollPosition.Y
            scrollPosition = display.GetPositionFromCharIndex(0) : removedLines -= scrollPosition.Y : display.Select(0, removeTo) : display.SelectedText = ""
        End If
        For Each segment In outputSegments
            display.SelectionStart = display.TextLength : display.SelectionLength = 0 : display.SelectionColor = ThemeLogColor(segment.Fore)
            ' Indent equals the width of a timestamp and [RX] prefix, so wrapped lines align under
            ' the message.
            display.SelectionHangingIndent = TextRenderer.MeasureText("[00:00:00.000] [RX] ", display.Font).Width
            display.AppendText(segment.Text)
        Next

        ' A following view jumps to the end and skips restoring the old selection.
        If following Then display.SelectionStart = display.TextLength : display.SelectionLength = 0 : display.ScrollToCaret() : Exit Sub

        ' Selection ends shift by removalOffset and are clamped to the new text.
        Dim restoredStart = Math.Max(0, Math.Min(display.TextLength, selection - removalOffset))
        Dim restoredEnd = Math.Max(restoredStart, Math.Min(display.TextLength, selection + selectionLength - removalOffset))
        display.Select(restoredStart, restoredEnd - restoredStart)
        position.Y = Math.Max(0, position.Y - removedLines)
        Try
            SendScrollMessage(display.Handle, &H4DE, IntPtr.Zero, position)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
    End Sub

    ''' <summary>
    ''' Uses the stamp format the regexes in Flush and FormatSerialStream recognise, so such lines
    ''' get a gray timestamp.
    ''' </summary>
    Public Shared Function AddTimeStamps(value As String) As String
        Return Now.ToString("[HH:mm:ss.fff] ") & value
    End Function

    ''' <summary>
    ''' Characters of the unfinished line already emitted, so completing it appends only the rest.
    ''' </summary>
    Private Shared serialRenderedChars As Integer
    ''' <summary>
    ''' Emits completed lines, tick stripped, only if they match the filter. With no filter, an
    ''' unfinished tail shows early unless it is digits alone or five-plus digits with an optional
    ''' bracket tag, which may still become a tick. Example: '[12:00:00.000] [RX] 123456 ' is held,
    ''' and after '123456 ok' and LF the line shows as '[12:00:00.000] [RX] ok'.
    ''' </summary>
    Private Shared Function FormatSerialStream(value As String) As String
        serialFilterBuffer &= value
        Dim builder As New StringBuilder()
        Dim newline = serialFilterBuffer.IndexOf(ChrW(10))
        While newline >= 0
            Dim completedLine = serialFilterBuffer.Substring(0, newline + 1), normalized = StripDeviceTick(completedLine)
            If filterText.Length = 0 OrElse completedLine.IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0 Then builder.Append(normalized.Substring(Math.Min(serialRenderedChars, normalized.Length)))
            serialFilterBuffer = serialFilterBuffer.Substring(newline + 1) : serialRenderedChars = 0 : newline = serialFilterBuffer.IndexOf(ChrW(10))
        End While
        If filterText.Length = 0 AndAlso serialFilterBuffer.Length > 0 Then
            Dim pendingLine = Regex.Replace(serialFilterBuffer, "^\[\d{2}:\d{2}:\d{2}\.\d{3}\] \[RX\] ", "")
            If Not (serialRenderedChars = 0 AndAlso (Regex.IsMatch(pendingLine, "^\d+$") OrElse Regex.IsMatch(pendingLine, "^\d{5,}\s*(?:\[[^\]]*\]?:?)?$"))) Then
                Dim normalized = StripDeviceTick(serialFilterBuffer)
                builder.Append(normalized.Substring(Math.Min(serialRenderedChars, normalized.Length))) : serialRenderedChars = normalized.Length
            End If
        End If
        ' An unending line is capped at MaxText characters, keeping its newest part.
        If serialFilterBuffer.Length > MaxText Then serialFilterBuffer = serialFilterBuffer.Substring(serialFilterBuffer.Length - MaxText) : serialRenderedChars = Math.Min(serialRenderedChars, serialFilterBuffer.Length)
        Return builder.ToString()
    End Function
    ''' <summary>
    ''' Removes five or more digits plus whitespace, and an optional [n]: tag, that directly follow
    ''' the timestamp and [RX] prefix.
    ''' </summary>
    Private Shared Function StripDeviceTick(value As String) As String
        Return Regex.Replace(value, "^(\[\d{2}:\d{2}:\d{2}\.\d{3}\] \[RX\] )\d{5,}\s+(?:\[\s*\d+\]:\s*)?", "$1")
    End Function
    ''' <summary>
    ''' Volatile write so the next Flush sees the new threshold.
    ''' </summary>
    Public Shared Sub SetLevel(value As Integer)
        System.Threading.Volatile.Write(level, value)
    End Sub

End Class

''' <summary>
''' Replaces each undecodable byte with the text [0xNN], so bad input stays visible in the decoded
''' stream instead of becoming a replacement character.
''' </summary>
Public Class ByteEscapeFallback
    Inherits DecoderFallback
    Private Class EscapeBuffer
        Inherits DecoderFallbackBuffer
        Private value As String = ""
        Private position As Integer
        ''' <summary>
        ''' Builds the escape text for the whole run of unknown bytes and rewinds; True tells the
        ''' decoder characters are available.
        ''' </summary>
        Public Overrides Function Fallback(bytesUnknown As Byte(), index As Integer) As Boolean
            value = String.Concat(bytesUnknown.Select(Function(b) "[0x" & b.ToString("X2") & "]"))
            position = 0
            Return value.Length > 0
        End Function
        ''' <summary>
        ''' NUL once exhausted, which the decoder treats as the end of fallback output.
        ''' </summary>
        Public Overrides Function GetNextChar() As Char
            If position >= value.Length Then Return ChrW(0)
            Dim ch = value(position)
            position += 1
            Return ch
        End Function
        Public Overrides Function MovePrevious() As Boolean
            If position = 0 Then Return False
            position -= 1
            Return True
        End Function
        Public Overrides ReadOnly Property Remaining As Integer
            Get
                Return value.Length - position
            End Get
        End Property
        Public Overrides Sub Reset()
            value = "" : position = 0
        End Sub
    End Class

    ''' <summary>
    ''' Each escaped byte yields six characters.
    ''' </summary>
    Public Overrides ReadOnly Property MaxCharCount As Integer
        Get
            Return 16
        End Get
    End Property

    Public Overrides Function CreateFallbackBuffer() As DecoderFallbackBuffer
        Return New EscapeBuffer()
    End Function
End Class
