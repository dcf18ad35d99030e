' Holds four integer reply status and result values, all starting at zero; Cmdconfig's argument
' constructor creates one per node, and setUDPCommunicationnode zeroes them again.
Public Class UDPCommunicationnode

    Public UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS As Integer = 0  '全自动升级时使用到了
    Public UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT As Integer = 0
    Public UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS As Integer = 0
    Public UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT As Integer = 0

    Sub New()
        UDP_TRANSPARENT_MODE_COMMAND_REPLY_STATUS = 0  '全自动升级时使用到了
        UDP_TRANSPARENT_MODE_COMMAND_REPLY_RESULT = 0
        UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_STATUS = 0
        UDP_QUERY_HOST_CURRENT_MODE_COMMAND_REPLY_RESULT = 0
    End Sub

End Class
