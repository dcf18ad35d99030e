''' <summary>
''' Abstract channel that concrete transports implement for sending a Cmdconfig or raw bytes,
''' receiving, opening, closing, querying status, setting parameters and clearing buffers.
''' CreateTransmitter picks the concrete class from a CommunicationType, and AddQueue hands UI log
''' entries to the shared CommunicationFlow.
''' </summary>
Public MustInherit Class Transmitter

    Public mCommunicationFlow As CommunicationProtocol

    Public CommunicationTypeindex As Integer
#Region "抽象函数"
    Public MustOverride Sub SendData(ByVal data As Cmdconfig)
    Public MustOverride Function SendData(data As Byte()) As Boolean
    Public MustOverride Function ReceiveData(ByVal g_comfig As Cmdconfig) As Cmdconfig
    Public MustOverride Function IsTransmitter() As Boolean
    Public MustOverride Function OpenTransmitter() As Boolean
    Public MustOverride Sub CloseTransmitter()
    Public MustOverride Function GetTransmitterStatus() As Boolean
    Public MustOverride Function SetTransmitterParameter(ParamArray params() As Object) As Boolean
    Public MustOverride Sub ClearSendData()
    Public MustOverride Sub ClearReadData()
#End Region
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Serial maps to SerialController and Udp to DevNetworkCommunication, both given the control
    ''' used for logging; any other type returns Nothing, which callers must check.
    ''' </summary>
    Public Shared Function CreateTransmitter(ByVal TransmitterType As CommunicationFlow.CommunicationType, ByVal gControl As Control) As Transmitter
        Select Case TransmitterType
            Case CommunicationFlow.CommunicationType.SerialPort
                Return New SerialController(gControl)
            Case CommunicationFlow.CommunicationType.Udp
                Return New DevNetworkCommunication(gControl)
            Case Else
                Return Nothing
        End Select

    End Function

#Region "队列处理"
    Public Sub AddQueue(ByVal c As System.Windows.Forms.Control, ByVal rl As RuningLogConfig, Optional ByVal lev As Integer = 0)
        ' Entries are dropped silently until mCommunicationFlow and its UpdateUIqueue are both
        ' assigned.
        If IsNothing(mCommunicationFlow) OrElse IsNothing(mCommunicationFlow.UpdateUIqueue) OrElse IsNothing(c) OrElse IsNothing(rl) Then
            Exit Sub
        End If
        mCommunicationFlow.UpdateUIqueue.Enqueue((c, rl, lev))
    End Sub

#End Region

End Class
