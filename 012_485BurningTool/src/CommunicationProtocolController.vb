' Holds a private CommunicationProtocol reference that starts as Nothing; its constructor does
' nothing.
Public Class CommunicationProtocolController

    Private m_CommunicationProtocol As CommunicationProtocol = Nothing

    Public Sub New()

    End Sub


End Class
