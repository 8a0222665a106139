'********************************************************************
'   DESCRIPTION:        Browser channel (Mandatory Browser List) pushed to handhelds
'********************************************************************
Public Interface IBrowserList
    ''' <summary>
    ''' When True, PostPush adds a Cache-Control max-age taken from Expire; when False, Expire is
    ''' not sent at all.
    ''' </summary>
    Property Cache() As Boolean
    ''' <summary>
    ''' Sent as the X-RIM-Push-Channel-ID header and copied into each PushResult of a push.
    ''' </summary>
    Property ChannelID() As String
    ''' <summary>
    ''' Sent as the Content-Location header of the channel post.
    ''' </summary>
    Property ContentURL() As String
    ''' <summary>
    ''' Date.MinValue means no delivery deadline, and PostPush then sends no Deliver-Before header.
    ''' </summary>
    Property DeliverBefore() As Date
    Property Deleted() As Boolean
    Property Description() As String
    ''' <summary>
    ''' A count of days; PostPush multiplies it by 86400 for max-age, so 2 gives 172800.
    ''' </summary>
    Property Expire() As Integer
    Property Inactive() As Boolean
    Property LastPush() As Date
    Property LastPushList() As String()
    Property LinkDepth() As Integer
    Property MaxLinks() As Integer
    Property Name() As String
    Property NotifyURL() As String
    ''' <summary>
    ''' Sent as its decimal text in X-RIM-Push-Priority, just as RibbonPosition goes in
    ''' X-RIM-Push-Ribbon-Position.
    ''' </summary>
    Property Priority() As Integer
    ''' <summary>
    ''' Sent unchanged as X-RIM-Push-Type; a value ending in Delete makes PushToTarget report a
    ''' channel delete.
    ''' </summary>
    Property PushType() As String
    Property ReadIconURL() As String
    Property RibbonPosition() As Integer
    Property TargetEmails() As String()
    Property TargetNames() As String()
    Property Title() As String
    Property UnreadIconURL() As String
End Interface

' Serializable, so it crosses the remoting boundary by value
<Serializable()> _
Public Class BrowserList
    Implements IBrowserList

    Public Property Cache As Boolean Implements IBrowserList.Cache
    Public Property ChannelID As String Implements IBrowserList.ChannelID
    Public Property ContentURL As String Implements IBrowserList.ContentURL
    Public Property DeliverBefore As Date Implements IBrowserList.DeliverBefore
    Public Property Deleted As Boolean Implements IBrowserList.Deleted
    Public Property Description As String Implements IBrowserList.Description
    Public Property Expire As Integer Implements IBrowserList.Expire
    Public Property Inactive As Boolean Implements IBrowserList.Inactive
    Public Property LastPush As Date Implements IBrowserList.LastPush
    Public Property LastPushList As String() Implements IBrowserList.LastPushList
    Public Property LinkDepth As Integer Implements IBrowserList.LinkDepth
    Public Property MaxLinks As Integer Implements IBrowserList.MaxLinks
    Public Property Name As String Implements IBrowserList.Name
    Public Property NotifyURL As String Implements IBrowserList.NotifyURL
    Public Property Priority As Integer Implements IBrowserList.Priority
    Public Property PushType As String Implements IBrowserList.PushType
    Public Property ReadIconURL As String Implements IBrowserList.ReadIconURL
    Public Property RibbonPosition As Integer Implements IBrowserList.RibbonPosition
    Public Property TargetEmails As String() Implements IBrowserList.TargetEmails
    Public Property TargetNames As String() Implements IBrowserList.TargetNames
    Public Property Title As String Implements IBrowserList.Title
    Public Property UnreadIconURL As String Implements IBrowserList.UnreadIconURL
End Class
