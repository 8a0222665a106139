'********************************************************************
'   DESCRIPTION:        Push targets and push results shared by the push manager
'                       and the web services
'********************************************************************
Public Interface IPush
    ' Same values as PushService.pushAction
    Enum PushAction
        none
        browserChannel
        browserContent
        browserMessage
        browserChannelDelete
    End Enum

    ' A licensed user's device and the push server that reaches it
    Structure PushTarget
        Dim Email As String
        Dim Pin As String
        Dim PushURL As String
    End Structure

    Structure PushResult
        Dim Action As PushAction
        Dim ChannelId As String
        Dim Target As PushTarget
        Dim PushId As String
        Dim Result As String
        Dim ResultCode As Integer
    End Structure
End Interface
