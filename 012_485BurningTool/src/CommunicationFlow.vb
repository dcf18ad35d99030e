' Owns one transmitter, one protocol receiver and a background worker that keeps handing the
' current Parameterlist to the receiver. Callers choose the link with ChangeCommunicationType,
' then the protocol with ChangeProtocol, because the receiver is built from the current link type
' and given the current transmitter; RefreshTransmitter relinks the two after the link changes.
' SetThreadParameter then publishes the job, raises the run flag and starts the worker, which
' calls Runing about every 5 ms while the job's EnableFlag is set.
Imports System.ComponentModel
Imports System.Threading

Public MustInherit Class CommunicationFlow
    Enum ProtocolEnum
        <Description("PELRETIA_Bootloader")> PELRETIA_Bootloader
        maximum
    End Enum
    Enum CommunicationType
        None
        <Description("串口")> SerialPort
        <Description(" UDP")> Udp
        <Description("TCP")> TCP
        maximum
    End Enum
    Public m_CommunicationTypeIndex As CommunicationType = CommunicationType.SerialPort
    Public m_ProtocolEnumIndex As ProtocolEnum
    Public m_Transmitter As Transmitter
    Public m_Receiver As CommunicationProtocol


    Public m_RunThread As Thread

    Public m_RunThreadFlag As Boolean = False

    Public m_Parameterlist As Parameterlist

    Public Sub ChangeCommunicationType(portname As String, gControl As Control)
        ' The loop starts at 1 to skip None and compares the text against the enum descriptions. A
        ' UDP choice must therefore read " UDP", with its leading space. Text with no match leaves
        ' the current transmitter in place.
        For type_int As Integer = 1 To CommunicationType.maximum

            Dim type As CommunicationType = type_int

            If DataProcessing.GetEnumDescription(type) = portname Then
                ' An open transmitter is closed before it is replaced, so its port is released.
                If Not IsNothing(m_Transmitter) _
                    AndAlso m_Transmitter.IsTransmitter() Then
                    m_Transmitter.CloseTransmitter()
                End If
                m_CommunicationTypeIndex = type
                m_Transmitter = Transmitter.CreateTransmitter(m_CommunicationTypeIndex, gControl)
                Exit Sub
            End If
        Next

    End Sub
    Public Sub ChangeProtocol(Protocolstr As String)
        For i As Integer = 0 To ProtocolEnum.maximum - 1
            If DataProcessing.GetEnumDescription(CType(i, ProtocolEnum)) = Protocolstr Then
                m_ProtocolEnumIndex = i
                ' A new receiver is built on every match, so any state the old one held is lost.
                ' If no transmitter exists yet, the receiver stays unlinked until
                ' RefreshTransmitter is called.
                m_Receiver = CommunicationProtocol.CreateAbstractObject(m_CommunicationTypeIndex, m_ProtocolEnumIndex)
                If Not IsNothing(m_Transmitter) Then
                    m_Receiver.m_Transmitter = m_Transmitter
                End If
                Exit Sub
            End If
        Next
    End Sub
    Public Sub RefreshTransmitter()
        If Not IsNothing(m_Receiver) Then

            m_Receiver.m_Transmitter = m_Transmitter
        End If
    End Sub
    Public Sub StartThread()
        ' A new worker is created only when none exists or the last one has finished; a worker
        ' that is still running is left alone.
        If (m_RunThread Is Nothing OrElse m_RunThread.ThreadState = ThreadState.Stopped) Then
            m_RunThread = New Thread(AddressOf Run)
            m_RunThread.Start()
        End If

    End Sub
    Public Sub StopThread()
        If Not IsNothing(m_RunThread) Then
            m_RunThread.Abort()
            m_RunThread = Nothing
        End If
    End Sub
    Public Sub SetThreadParameter(Parameterlist As Parameterlist)
        ' Requires ChangeCommunicationType and ChangeProtocol to have run first, because it
        ' dereferences the transmitter and the receiver's transmitter.
        Parameterlist.CommunicationTypeIndex = m_Transmitter.CommunicationTypeindex
        m_Parameterlist = Parameterlist
        m_Receiver.m_Transmitter.ClearSendData()
        ' A worker that has already seen the flag cleared is about to end, so it is waited for and
        ' StartThread then starts a fresh one. The wait is bounded because a worker still inside
        ' Runing may be waiting on this thread through ResetButton; it then sees the raised flag
        ' and carries on with the new job.
        If Not m_RunThreadFlag AndAlso m_RunThread IsNot Nothing _
            AndAlso m_RunThread IsNot Thread.CurrentThread Then
            m_RunThread.Join(100)
        End If
        SetThreadFlag(True)
        StartThread()
    End Sub
    Public Sub SetThreadFlag(flag As Boolean)
        m_RunThreadFlag = flag

    End Sub
    Public Function GetRuningNode() As Boolean

        If m_Parameterlist.EnableFlag Then
            Return True
        End If
    End Function

    Private Sub Run()

        ' The field m_RunThreadFlag is passed ByRef, so Runing can clear it and end this loop.
        ' While EnableFlag is off, the loop only sleeps.
        While m_RunThreadFlag
            If m_Parameterlist.EnableFlag Then
                m_Receiver.Runing(m_Parameterlist, m_RunThreadFlag)

            End If

            Thread.Sleep(5)
        End While

    End Sub
    Public Function IsCreateProtocol() As Boolean
        If IsNothing(m_Receiver) Then Return False
        Return True
    End Function
End Class
Public Class CommunicationProtocolEntity
    Inherits CommunicationFlow
    Public Sub New()

        ' The run flag is still False here, so this first worker leaves Run at once. The
        ' StartThread call in SetThreadParameter normally finds it Stopped and starts a fresh
        ' worker.
        StartThread()
    End Sub




End Class
