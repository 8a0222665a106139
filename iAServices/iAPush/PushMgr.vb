Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports iAService
'********************************************************************
'   PROGRAM:            iAPush
'   DESCRIPTION:        Push manager: finds the licensed devices of a target list,
'                       collects the content of a channel and posts the push to the
'                       push server of each device
'********************************************************************

' A page of channel content
Public Structure PushContent
    Dim URL As String
    ''' <summary>
    ''' This is the Content-Type response header, which is Nothing when the server sends none.
    ''' PostPush then falls back to text/plain, and GetPushContent follows no links from that page.
    ''' </summary>
    Dim ContentType As String
    ''' <summary>
    ''' These are the raw response bytes. GetPushContent decodes them as UTF-8 only to find links in
    ''' text/html pages, and PostPush sends them unchanged as the POST body.
    ''' </summary>
    Dim Content() As Byte
End Structure

Public Class PushMgr
    ''' <summary>
    ''' This prefix forms the procedure name in each log entry, for example PushMgr::GetPushTargets.
    ''' </summary>
    Private ClassName As String = "PushMgr::"
    Private mLog As New Logger.LogWriter

    ' Push server name to its push URL
    Public Function BuildPushServerDictionary(ByVal tblPushServers As DataTable) As Dictionary(Of String, String)
        Dim strFunctName As String = ClassName + "BuildPushServerDictionary"
        Dim dicServers As New Dictionary(Of String, String)
        ' A missing Name or URL column throws here. The catch then returns the servers added so
        ' far, possibly none, instead of failing the caller.
        Try
            For Each dr As DataRow In tblPushServers.Rows
                ' Indexer assignment rather than Add, so a repeated name keeps the URL of its last
                ' row instead of throwing.
                dicServers(dr.Item("Name").ToString) = dr.Item("URL").ToString
            Next
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
        Return dicServers
    End Function

    ' Each recipient that is no distribution list becomes a target when it is a licensed user
    ' with a device on a known push server; the others become results saying which step failed
    Public Sub GetPushTargets(ByVal tblTargetList As DataTable, ByVal tblLicense As DataTable, ByVal tblDevice As DataTable, ByVal tblUser As DataTable, ByVal dicPushServers As Dictionary(Of String, String), ByRef arrTargets() As IPush.PushTarget, ByRef arrAdditional() As IPush.PushResult)
        Dim strFunctName As String = ClassName + "GetPushTargets"
        Dim lstTargets As New List(Of IPush.PushTarget)
        Dim lstAdditional As New List(Of IPush.PushResult)
        ' Holds the addresses already handled, compared case-sensitively, so a recipient listed
        ' twice yields one target or result; addresses differing only in case still count as
        ' different.
        Dim lstDone As New List(Of String)
        Try
            For Each dr As DataRow In tblTargetList.Rows
                Dim strEmailAddr As String = dr.Item("SMTP").ToString
                'the browser server is not configured to expand a distribution list
                If CBool(dr.Item("DL")) OrElse lstDone.Contains(strEmailAddr) Then Continue For
                lstDone.Add(strEmailAddr)
                ' Nothing gives a structure whose fields are all Nothing. Pin and PushURL are
                ' filled only once a device is found, so most failure results carry a target with
                ' just the Email.
                Dim objTarget As IPush.PushTarget = Nothing
                objTarget.Email = strEmailAddr
                Dim strFailure As String = ""
                ' 403 is the default failure code; only the unknown-user and no-device cases set
                ' 404. For example, a known user whose LicenseState is anything but 4 gets 403
                ' 'User license is not active'.
                Dim intCode As Integer = 403
                ' Rows.Find needs a primary key on tblUser, which the test store puts on SMTP.
                ' Without one, Find throws and the outer catch ends the whole loop.
                Dim objUser As DataRow = tblUser.Rows.Find(strEmailAddr)
                If objUser Is Nothing Then
                    strFailure = "Unknown user"
                    intCode = 404
                ElseIf CInt(objUser.Item("LicenseState")) <> 4 Then
                    strFailure = "User license is not active"
                Else
                    ' A license row that is not found leaves strServices empty, which then fails
                    ' the service check below with 403.
                    Dim objLicense As DataRow = tblLicense.Rows.Find(objUser.Item("LicenseID").ToString)
                    Dim strServices As String = ""
                    If Not objLicense Is Nothing Then strServices = objLicense.Item("Services").ToString
                    ' This is a substring test, so any Services text containing EPS or SPS passes,
                    ' for example 'BES,EPS'.
                    If Not (strServices.Contains("EPS") Or strServices.Contains("SPS")) Then
                        strFailure = "License has no push service"
                    Else
                        ' This is a preset failure that stands when no device row matches the
                        ' address.
                        strFailure = "No device for user"
                        intCode = 404
                        ' A linear scan that matches case-insensitively, unlike the user lookup.
                        ' Exit For means only the first matching device is used, even when its
                        ' push server is unknown and a later device's would be known.
                        For Each drDevice As DataRow In tblDevice.Rows
                            If drDevice.Item("SMTP").ToString.Equals(strEmailAddr, StringComparison.OrdinalIgnoreCase) Then
                                objTarget.Pin = drDevice.Item("PIN").ToString
                                ' TryGetValue writes straight into the target's PushURL. On a miss
                                ' it becomes Nothing while Pin keeps the device PIN, and the code
                                ' stays 404.
                                If dicPushServers.TryGetValue(drDevice.Item("PushServer").ToString, objTarget.PushURL) Then
                                    strFailure = ""
                                Else
                                    strFailure = "Unknown push server for device " & objTarget.Pin
                                End If
                                Exit For
                            End If
                        Next
                    End If
                End If
                ' An empty failure text is the only sign of success.
                If Len(strFailure) = 0 Then
                    lstTargets.Add(objTarget)
                Else
                    mLog.Info(strFunctName, String.Format("{0}: {1}", strEmailAddr, strFailure))
                    Dim objResult As IPush.PushResult = Nothing
                    With objResult
                        ' Action none marks a recipient that was never pushed to; ChannelId and
                        ' PushId stay Nothing.
                        .Action = IPush.PushAction.none
                        .Target = objTarget
                        .ResultCode = intCode
                        .Result = strFailure
                    End With
                    lstAdditional.Add(objResult)
                End If
            Next
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
        ' After an exception, the rows not yet processed are lost, but the targets and results
        ' gathered so far still reach the caller through the ByRef arrays.
        arrTargets = lstTargets.ToArray
        arrAdditional = lstAdditional.ToArray
    End Sub

    ' The page at strContentURL, then the pages of its HREF links to intLinkDepth levels,
    ' at most intMaxLinks pages (no limit when intMaxLinks is 0)
    Public Function GetPushContent(ByVal strContentURL As String, ByVal intLinkDepth As Integer, ByVal intMaxLinks As Integer) As PushContent()
        Dim strFunctName As String = ClassName + "GetPushContent"
        Dim lstContent As New List(Of PushContent)
        ' Holds the absolute URIs already queued or fetched, so a page is fetched at most once
        ' even when several pages link to it or link back to the start.
        Dim lstSeen As New List(Of String)
        ' The crawl is breadth-first: lstLevel holds the pages of the current depth, and lstNext
        ' collects those of the next.
        Dim lstLevel As New List(Of Uri)
        Try
            lstLevel.Add(New Uri(strContentURL))
            lstSeen.Add(lstLevel(0).AbsoluteUri)
            ' Depth 0 is the start page, so intLinkDepth 0 fetches only that page. For example, if
            ' index links a and b and a links c, depth 1 gives index, a, b and depth 2 adds c.
            For intDepth As Integer = 0 To intLinkDepth
                Dim lstNext As New List(Of Uri)
                For Each uriPage As Uri In lstLevel
                    ' Checked before each fetch, so no more than intMaxLinks pages are kept, and a
                    ' page that fails to load uses no slot. With a limit of 2, reaching a third
                    ' page returns the two already fetched.
                    If intMaxLinks > 0 AndAlso lstContent.Count >= intMaxLinks Then Return lstContent.ToArray
                    Dim objPage As PushContent = Nothing
                    objPage.URL = uriPage.AbsoluteUri
                    Try
                        ' DownloadData raises WebException for an error status such as 404, so
                        ' that page is logged and skipped and its links are never followed.
                        Using wc As New WebClient
                            objPage.Content = wc.DownloadData(uriPage)
                            objPage.ContentType = wc.ResponseHeaders(HttpResponseHeader.ContentType)
                        End Using
                    Catch ex As WebException
                        mLog.Warning(strFunctName, String.Format("could not get {0}: {1}", objPage.URL, ex.Message))
                        Continue For
                    End Try
                    lstContent.Add(objPage)
                    ' Links are read only below the last level and only from pages whose
                    ' Content-Type starts with text/html, so pages at the last level are fetched
                    ' but not parsed.
                    If intDepth < intLinkDepth AndAlso Len(objPage.ContentType) > 0 AndAlso objPage.ContentType.StartsWith("text/html") Then
                        ' The page is decoded as UTF-8 whatever charset the header names, which is
                        ' enough to find href attributes.
                        Dim strPage As String = Text.Encoding.UTF8.GetString(objPage.Content)
                        ' The pattern captures an href value, quoted or not, up to a quote,
                        ' whitespace, '>' or '#'. So 'page.html#top' yields page.html, and a value
                        ' starting with '#' gives no match.
                        For Each m As Match In Regex.Matches(strPage, "href\s*=\s*[""']?([^""'\s>#]+)", RegexOptions.IgnoreCase)
                            Dim uriLink As Uri = Nothing
                            If Uri.TryCreate(uriPage, m.Groups(1).Value, uriLink) AndAlso uriLink.Scheme.StartsWith("http") AndAlso Not lstSeen.Contains(uriLink.AbsoluteUri) Then
                                lstSeen.Add(uriLink.AbsoluteUri)
                                lstNext.Add(uriLink)
                            End If
                        Next
                    End If
                Next
                lstLevel = lstNext
            Next
        Catch ex As Exception
            ' An invalid start URL throws in New Uri and lands here, which returns an empty array;
            ' later failures return the pages fetched so far.
            mLog.Error(strFunctName, ex.ToString)
        End Try
        Return lstContent.ToArray
    End Function

    ' Post the channel, then each further content page, to the target's push server;
    ' the result holds the push server's answer to the channel push
    Public Function PushToTarget(ByVal objTarget As IPush.PushTarget, ByVal objMBL As IBrowserList, ByVal arrContent() As PushContent) As IPush.PushResult
        Dim strFunctName As String = ClassName + "PushToTarget"
        Dim objResult As IPush.PushResult = Nothing
        With objResult
            .Target = objTarget
            .ChannelId = objMBL.ChannelID
            ' A new GUID per call, so each push gets its own ID; the content pages below get GUIDs
            ' of their own.
            .PushId = Guid.NewGuid.ToString
            .Action = IPush.PushAction.browserChannel
            ' Any PushType ending in Delete is reported as a channel delete, while the type string
            ' itself is still sent unchanged.
            If objMBL.PushType.EndsWith("Delete") Then .Action = IPush.PushAction.browserChannelDelete
        End With
        Try
            Dim objPage As PushContent = Nothing
            ' The first content page, if any, is the channel's body. With no content, objPage
            ' keeps Nothing fields and PostPush sends an empty text/plain body.
            If Not arrContent Is Nothing AndAlso arrContent.Length > 0 Then objPage = arrContent(0)
            objResult.ResultCode = PostPush(objTarget, objResult.PushId, objMBL.PushType, objMBL.ContentURL, objPage, objMBL, objResult.Result)
            ' Content pages follow only when the channel post got a status below 300. Their
            ' results are only logged, so the returned result reflects the channel post alone; for
            ' example, a 403 from the push server stops all further pages.
            If objResult.ResultCode < 300 AndAlso Not arrContent Is Nothing Then
                For intIndex As Integer = 1 To arrContent.Length - 1
                    Dim strResult As String = ""
                    ' Passing Nothing for the list leaves out the channel headers, and each page's
                    ' own URL becomes its Content-Location.
                    PostPush(objTarget, Guid.NewGuid.ToString, "Browser-Content", arrContent(intIndex).URL, arrContent(intIndex), Nothing, strResult)
                    mLog.Verbose(strFunctName, String.Format("content {0} to {1}: {2}", arrContent(intIndex).URL, objTarget.Pin, strResult))
                Next
            End If
            mLog.Info(strFunctName, String.Format("{0} of channel {1} to {2} ({3}): {4} {5}", objMBL.PushType, objMBL.ChannelID, objTarget.Email, objTarget.Pin, objResult.ResultCode, objResult.Result))
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
            ' 500 marks a failure inside this method, as opposed to the status codes the push
            ' server returns.
            objResult.ResultCode = 500
            objResult.Result = ex.Message
        End Try
        Return objResult
    End Function

    ' One HTTP POST to the push server for the device PIN; returns the status code
    Private Function PostPush(ByVal objTarget As IPush.PushTarget, ByVal strPushID As String, ByVal strPushType As String, ByVal strContentURL As String, ByVal objPage As PushContent, ByVal objMBL As IBrowserList, ByRef strResult As String) As Integer
        Dim req As HttpWebRequest = CType(WebRequest.Create(String.Format("{0}?DESTINATION={1}&PORT=7874&REQUESTURI=/", objTarget.PushURL, Uri.EscapeDataString(objTarget.Pin))), HttpWebRequest)
        req.Method = "POST"
        ' A page without a Content-Type is sent as text/plain.
        req.ContentType = If(objPage.ContentType, "text/plain")
        With req.Headers
            .Add("X-RIM-PUSH-ID", strPushID)
            .Add("X-RIM-Push-Type", strPushType)
            .Add("Content-Location", strContentURL)
            ' Channel headers go only with the channel post; content pages carry just the push ID,
            ' type and location.
            If Not objMBL Is Nothing Then
                .Add("X-RIM-Push-Channel-ID", objMBL.ChannelID)
                .Add("X-RIM-Push-Title", objMBL.Title)
                .Add("X-RIM-Push-Description", objMBL.Description)
                .Add("X-RIM-Push-Read-Icon-URL", objMBL.ReadIconURL)
                .Add("X-RIM-Push-Unread-Icon-URL", objMBL.UnreadIconURL)
                .Add("X-RIM-Push-Ribbon-Position", objMBL.RibbonPosition.ToString)
                .Add("X-RIM-Push-Priority", objMBL.Priority.ToString)
                .Add("X-RIM-Push-NotifyURL", objMBL.NotifyURL)
                ' Date.MinValue means no deadline, and no header is sent. Otherwise the time is
                ' converted to UTC and written with 'R', the RFC 1123 form used for HTTP dates.
                If objMBL.DeliverBefore > Date.MinValue Then .Add("X-RIM-Push-Deliver-Before", objMBL.DeliverBefore.ToUniversalTime.ToString("R"))
                ' Expire counts days of 86400 seconds, so Expire 5 sends max-age=432000. An Expire
                ' above 24855 overflows Integer and throws, which PushToTarget turns into 500.
                If objMBL.Cache Then .Add("Cache-Control", "max-age=" & (objMBL.Expire * 86400).ToString)
            End If
        End With
        ' Nothing content becomes an empty body, so a ContentLength of 0 is still sent.
        Dim arrBody() As Byte = If(objPage.Content, New Byte() {})
        Dim resp As HttpWebResponse
        Try
            ' ContentLength has to be set before GetRequestStream opens the body stream.
            req.ContentLength = arrBody.Length
            Using st As Stream = req.GetRequestStream
                st.Write(arrBody, 0, arrBody.Length)
            End Using
            resp = CType(req.GetResponse, HttpWebResponse)
        Catch ex As WebException
            ' An HTTP error status also raises WebException, but its response still carries the
            ' status. So a 404 from the push server comes back as 404, not 503.
            resp = TryCast(ex.Response, HttpWebResponse)
            If resp Is Nothing Then
                strResult = "Push server unreachable: " & ex.Message
                ' 503 here means no HTTP answer came back at all, for example when the connection
                ' is refused.
                Return 503
            End If
        End Try
        ' Disposing the response releases the connection; the status is read inside the Using
        ' block, before that happens.
        Using resp
            strResult = resp.StatusDescription
            Return CInt(resp.StatusCode)
        End Using
    End Function
End Class
