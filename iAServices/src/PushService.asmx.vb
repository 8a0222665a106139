Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports Logger.LogWriter
Imports System.Configuration

''' <summary>
''' Each public web method creates its own log writer, checks that the caller is authenticated and
''' validates its arguments. It then works with a remote configuration object for channel records,
''' address expansion and lookup tables, while iAPush.PushMgr performs the pushes. Every outcome,
''' including an error, is reported as an array of pushResult rather than as a SOAP fault.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://services.welvitec.net/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class PushService
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Prefix joined to each method name so that log entries read as PushService::method.
    ''' </summary>
    Private ClassName As String = "PushService::"
    ''' <summary>
    ''' Replaced with a new LogWriter at the start of every web method, so the private helpers log
    ''' through the writer that the current request created; helpers rely on a web method having
    ''' assigned it first.
    ''' </summary>
    Private mLog As Logger.LogWriter
    Private mstrMameURL As String = ""

    ''' <summary>
    ''' Priority requested for a push; none doubles as "not supplied", so MergeBrowserListData only
    ''' copies values above none onto an existing channel.
    ''' </summary>
    Public Enum pushPriority
        none
        low
        medium
        high
    End Enum

    ''' <summary>
    ''' Kind of push reported back in pushResult.action; error results and skipped-address results
    ''' built in this class use none, and other values come from the push manager's result.
    ''' </summary>
    Public Enum pushAction
        none
        browserChannel
        browserContent
        browserMessage
        browserChannelDelete
    End Enum

    ''' <summary>
    ''' One entry per target in the response. resultCode holds 403, 400 or 500 for errors this class
    ''' detects itself, otherwise the code the push manager returns. pin and pushId are filled only
    ''' for pushed targets; skipped addresses carry just email, result and resultCode.
    ''' </summary>
    Public Structure pushResult
        Dim action As pushAction
        Dim resultCode As Integer
        Dim result As String
        Dim email As String
        Dim pin As String
        Dim channelId As String
        Dim pushId As String
    End Structure

    ''' <summary>
    ''' Summary of one stored browser list row as returned by getPushLists; type is reduced to
    ''' either Browser-Message or Browser-Channel.
    ''' </summary>
    Public Structure pushList
        Dim name As String
        Dim channelId As String
        Dim title As String
        Dim contentUrl As String
        Dim type As String
    End Structure

#Region "web service methods"
    ''' <summary>
    ''' Creates or updates a channel, resolves targetList into push targets and pushes to each one.
    ''' It then records the pushed PINs and the push time on the stored channel and appends entries
    ''' for addresses that could not be targeted. An unknown channelId is treated as a new channel,
    ''' which then needs contentURL and title. An error found before any push returns a single
    ''' entry; an unexpected exception overwrites entry 0 with 500.
    ''' </summary>
    <WebMethod(Description:="Create or update a browser channel on the target handhelds, using content from the array (if supplied) or the content URL. " & _
               "Read and Unread icons must be 28x28 png files. " & _
               "If includeLinkDepth > 0 then content will be extracted from HREF links to the specified recursion depth and pushed directly to the " & _
               "handheld cache. A channelId will be generated if none is supplied. The BES MDS service will call the notifyURL for each target device " & _
               "once it has acknowledged receipt or the push has timed out.", _
               BufferResponse:=False)> _
    Public Function pushBrowserChannel(ByVal contentURL As String, ByVal title As String, ByVal description As String, ByVal channelId As String, ByVal readIconURL As String, ByVal unreadIconURL As String, ByVal ribbonPosition As Integer, ByVal priority As pushPriority, ByVal deliverBefore As Date, ByVal cacheDays As Int32, ByVal rawContent() As Byte, ByVal includeLinkDepth As Integer, ByVal maxLinkCount As Integer, ByVal notifyURL As String, ByVal makeActive As Boolean, ByVal targetList() As String) As pushResult()
        Dim strFunctName As String = ClassName + "pushBrowserChannel"
        Dim blnNewChannel As Boolean = False
        ' Starts with one slot so each early error can fill index 0 and return; it is resized to
        ' one slot per target once the targets are known.
        Dim arrResults(0) As pushResult
        Dim intContentIndex As Integer
        Dim strUser As String = ""
        Try
            Dim intContentLen As Integer
            ' These lengths are only used by the log line below; a Nothing array logs as 0.
            If Not rawContent Is Nothing Then intContentLen = rawContent.Length
            Dim intTargetLen As Integer = 0
            If Not targetList Is Nothing Then intTargetLen = targetList.Length
            ' Reading the identity is wrapped on its own so the request can still be logged, with
            ' an empty user, when the identity cannot be read.
            Try
                strUser = Context.User.Identity.Name
            Catch ex As Exception
            End Try
            mLog = New Logger.LogWriter
            mLog.Verbose(strFunctName, String.Format("new request from {0} with contentURL: {1}, title: {2}, description: {3}, channelId: {4}, " & _
                 "readIconURL: {5}, unreadIconURL: {6}, ribbonPosition {7}, priority: {8}, deliverBefore: {9}, cacheSeconds: {10}, rawContent.length: {11}, " & _
                          "includeLinkDepth: {12}, targetList.length: {13}, notifyURL: {14}", _
         strUser, contentURL, title, description, channelId, readIconURL, unreadIconURL, ribbonPosition, priority.ToString, deliverBefore.ToString, cacheDays.ToString, intContentLen.ToString, includeLinkDepth.ToString, intTargetLen.ToString, notifyURL))
            ' Authentication is checked only after logging, so rejected calls are still recorded
            ' with all their arguments.
            If Not ValidateUser(strFunctName) Then
                mLog.Info(strFunctName, String.Format("unauthorized user {0}", Context.User.Identity.Name))
                With arrResults(0)
                    .action = pushAction.none
                    .channelId = channelId
                    .resultCode = 403
                    .result = "Access Denied"
                End With
                Return arrResults
            End If
            ' Nothing or zero-length arrays are rejected here. The ElseIf also rejects arrays
            ' whose entries are all empty: {"", ""} joins to "" of length 0, while {"", "x"}
            ' passes.
            If (targetList Is Nothing OrElse targetList.Length = 0) Then
                mLog.Info(strFunctName, "empty target list")
                With arrResults(0)
                    .action = pushAction.none
                    .channelId = channelId
                    .resultCode = 400
                    .result = "Empty targetList"
                End With
                Return arrResults
            ElseIf Len(Join(targetList, "")) = 0 Then
                mLog.Info(strFunctName, "empty target list")
                With arrResults(0)
                    .action = pushAction.none
                    .channelId = channelId
                    .resultCode = 400
                    .result = "Empty targetList"
                End With
                Return arrResults
            End If
            intContentIndex = 0
            Dim remoteConfig As iAService.IConfig
            Dim objMBL As iAService.IBrowserList
            Dim pm As iAPush.PushMgr
            Dim dicPushServers As Dictionary(Of String, String)
            Dim arrTargets() As iAService.IPush.PushTarget
            Dim arrNewPushList() As String
            Dim arrContent() As iAPush.PushContent
            Dim intIndex As Integer
            Dim arrAdditional() As iAService.IPush.PushResult
            Dim objResult As iAService.IPush.PushResult
            Dim objServer As iAService.IPush.PushTarget
            Dim intLastPushTotal As Integer

            Dim tblTargetDev As DataTable
            Dim tblTargetUsers As DataTable
            Dim tblTargetSvcs As DataTable
            Dim tblTargetLicense As DataTable
            Dim objExistingDL As iAService.IBrowserList
            Dim expandedList As DataTable

            ' Host, port and object name come from the appSettings keys ConfigServer, ConfigPort
            ' and ConfigObject; GetConfigObject turns them into a remoting URL.
            With ConfigurationManager.AppSettings()
                remoteConfig = GetConfigObject(.Get("ConfigServer"), .Get("ConfigPort"), .Get("ConfigObject"))
            End With

            objExistingDL = Nothing
            ' A supplied channelId that matches no stored browser list is cleared. The request
            ' then falls through to the new-channel path, and a fresh id is generated instead of
            ' the call failing.
            If Len(channelId) > 0 Then
                mLog.Info(strFunctName, String.Format("attempting to retrieve browser list with channelId {0}", channelId))
                ' A Nothing result is the only "not found" signal handled here; an exception from
                ' the lookup goes to the 500 handler.
                objExistingDL = remoteConfig.GetSingleObject(Of iAService.IBrowserList)(channelId, iAService.IConfig.iAType.BrowserList.ToString)
                If objExistingDL Is Nothing Then
                    mLog.Info(strFunctName, "nothing returned by call to GetSingleObject with channelId " & channelId)
                    channelId = String.Empty
                End If
            End If
            ' Only new channels need contentURL and title; for an existing channel, empty values
            ' mean "keep the stored value" in MergeBrowserListData.
            If Len(channelId) = 0 Then    'new push
                If Len(contentURL) = 0 Then
                    mLog.Info(strFunctName, "missing contentURL")
                    ReDim arrResults(0)
                    With arrResults(0)
                        .action = pushAction.none
                        .channelId = channelId
                        .resultCode = 400
                        .result = "Missing contentURL"
                    End With
                    Return arrResults
                End If
                If Len(title) = 0 Then
                    mLog.Info(strFunctName, "missing title")
                    ReDim arrResults(0)
                    With arrResults(0)
                        .action = pushAction.none
                        .channelId = channelId
                        .resultCode = 400
                        .result = "Missing title"
                    End With
                    Return arrResults
                End If
            End If

            pm = New iAPush.PushMgr
            With remoteConfig
                Dim tblTargetList As DataTable
                ' The caller's addresses are expanded into a table, whose DL and DisplayName
                ' columns GetTargetNames reads. Together with the license, device, user and push
                ' server tables, it is handed to the push manager to decide who receives the push.
                tblTargetList = .ExpandAddressList("TargetList", targetList)
                tblTargetLicense = .GetTable(iAService.IConfig.iAType.License.ToString)
                tblTargetDev = .GetTable(iAService.IConfig.iAType.Device.ToString)
                tblTargetUsers = .GetTable(iAService.IConfig.iAType.User.ToString)
                tblTargetSvcs = .GetTable(iAService.IConfig.iAType.PushServer.ToString)
                dicPushServers = pm.BuildPushServerDictionary(tblTargetSvcs)
                ' Both arrays start empty and GetPushTargets fills them. arrTargets receives the
                ' targets that will be pushed. arrAdditional receives results for addresses that
                ' will not be pushed, and these are appended to the response at the end.
                ReDim arrTargets(-1)
                ReDim arrAdditional(-1)

                pm.GetPushTargets(tblTargetList, tblTargetLicense, tblTargetDev, tblTargetUsers, dicPushServers, arrTargets, arrAdditional)
                intIndex = 0
                ' Resizing here discards the early-error slot; with three targets, arrResults
                ' becomes indexes 0 to 2, matching the push loop below.
                If Not arrTargets Is Nothing Then ReDim arrResults(arrTargets.Length - 1)
                expandedList = Nothing
                If Not objExistingDL Is Nothing Then
                    If objExistingDL.TargetEmails.Length > 0 Then expandedList = .ExpandAddressList("ExistingList", objExistingDL.TargetEmails)
                End If

                ' For an existing channel, only non-empty or positive arguments overwrite stored
                ' values. Not makeActive is passed as the inactive flag, so makeActive True can
                ' reactivate a channel but False never deactivates it.
                If Not objExistingDL Is Nothing Then 'we're modifying an existing push
                    MergeBrowserListData(objExistingDL, contentURL, title, description, readIconURL, unreadIconURL, ribbonPosition, priority, deliverBefore, cacheDays, includeLinkDepth, maxLinkCount, notifyURL, Not makeActive)
                    objMBL = objExistingDL
                Else
                    'create new MBL
                    objMBL = CreateBrowserList(contentURL, title, description, readIconURL, unreadIconURL, ribbonPosition, priority, deliverBefore, cacheDays, includeLinkDepth, maxLinkCount, notifyURL, Not makeActive)
                    ' A new channel records the resolved target emails and the display names of
                    ' the non-list entries before it is stored. If AddObject returns Nothing or
                    ' throws, the locally built object is still pushed, and the update after the
                    ' push is still attempted.
                    If Not objMBL Is Nothing Then   'save it to the database
                        With objMBL
                            .TargetEmails = GetCurrentTargets(arrTargets)
                            .TargetNames = GetTargetNames(tblTargetList)
                        End With
                        Try
                            ' A non-Nothing return replaces the local object, so later steps work
                            ' on the object as the store returned it.
                            Dim objNewMBL As iAService.IBrowserList = remoteConfig.AddObject(Of iAService.IBrowserList)(objMBL)
                            If Not objNewMBL Is Nothing Then
                                objMBL = objNewMBL
                                mLog.Info(strFunctName, String.Format("DB create succeeded for new channel named {0} with title {1} and channelId {2}", objMBL.Name, objMBL.Title, objMBL.ChannelID))
                            Else
                                mLog.Warning(strFunctName, String.Format("DB create failed for new channel named {0} with title {1} and channelId {2}", objMBL.Name, objMBL.Title, objMBL.ChannelID))
                            End If
                        Catch e As Exception
                            mLog.Error(strFunctName, String.Format("DB create failed for new channel in DB with channelId {0}; exception: {1}", objMBL.ChannelID, e.ToString))
                        End Try
                    End If
                End If
                ' Bytes sent by the caller take precedence and are pushed as a single content
                ' item. Otherwise, for a caching channel (Cache is set when cacheDays was
                ' positive), the push manager fetches content from ContentURL using LinkDepth and
                ' MaxLinks. A non-caching channel is pushed with an empty content array.
                ReDim arrContent(-1)
                If Not rawContent Is Nothing AndAlso rawContent.Length > 0 Then
                    ReDim arrContent(0)
                    arrContent(0).Content = rawContent
                Else
                    If objMBL.Cache Then
                        arrContent = pm.GetPushContent(objMBL.ContentURL, objMBL.LinkDepth, objMBL.MaxLinks)
                    End If
                End If

                ' Results line up index for index with arrTargets, and each call pushes the same
                ' channel object and content to one target. An exception from any single push ends
                ' the loop and reaches the 500 handler, so later targets are not pushed.
                For intIndex = 0 To arrTargets.Length - 1
                    objServer = arrTargets(intIndex)
                    objResult = pm.PushToTarget(objServer, objMBL, arrContent)
                    With arrResults(intIndex)
                        .action = objResult.Action
                        .channelId = objResult.ChannelId
                        .email = objResult.Target.Email
                        .pin = objResult.Target.Pin
                        .pushId = objResult.PushId
                        .result = objResult.Result
                        .resultCode = objResult.ResultCode
                    End With
                Next
                ' The stored PIN list grows as a union: stored {"A","B"} plus pushed PINs "B" and
                ' "C" gives {"A","B","C"}. LastPush is stamped in UTC.
                arrNewPushList = AggregateLastPushList(objMBL.LastPushList, arrTargets)
                With objMBL
                    .LastPush = Date.UtcNow
                    .LastPushList = arrNewPushList
                End With
                ' The update runs whether the channel was new or existing. A failure is only
                ' logged and does not change the per-target results already built.
                Try
                    Dim objNewMBL As iAService.IBrowserList = remoteConfig.UpdateObject(Of iAService.IBrowserList)(objMBL)
                    If Not objNewMBL Is Nothing Then
                        objMBL = objNewMBL
                        mLog.Info(strFunctName, String.Format("DB update succeeded for existing channel named {0} with title {1} and channelId {2}", objMBL.Name, objMBL.Title, objMBL.ChannelID))
                    Else
                        mLog.Info(strFunctName, String.Format("DB update failed for existing channel named {0} with title {1} and channelId {2}", objMBL.Name, objMBL.Title, objMBL.ChannelID))
                    End If
                Catch e As Exception
                    mLog.Error(strFunctName, "error updating browser list with last push:" & e.ToString)
                End Try


                ' Skipped addresses are appended after the pushed ones. With 3 pushed and 2
                ' skipped, arrResults grows to 5, Preserve keeps slots 0 to 2, and slots 3 and 4
                ' take arrAdditional(0) and arrAdditional(1).
                If arrAdditional.Length > 0 Then
                    intLastPushTotal = arrResults.Length
                    ReDim Preserve arrResults(arrResults.Length + arrAdditional.Length - 1)
                    Dim intAdditional As Integer = 0
                    For intIndex = intLastPushTotal To UBound(arrResults)
                        With arrResults(intIndex)
                            .action = pushAction.none
                            .email = arrAdditional(intAdditional).Target.Email
                            .result = arrAdditional(intAdditional).Result
                            .resultCode = arrAdditional(intAdditional).ResultCode
                        End With
                        intAdditional += 1
                    Next
                End If

            End With
            ' A normal exit returns the pushed results followed by the skipped-address entries.
            Return arrResults
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
            ' On an unexpected exception only slot 0 is overwritten with 500; any other slots keep
            ' whatever they already held.
            With arrResults(0)
                .action = pushAction.none
                .channelId = channelId
                .resultCode = 500
                .result = "Internal error"
            End With
        End Try
        Return arrResults
    End Function

    ''' <summary>
    ''' Sends a delete push for one channel to the given addresses only. The stored channel record
    ''' is left unflagged, because DeleteChannel marks a record deleted only when no list is passed.
    ''' </summary>
    <WebMethod(Description:="Delete an existing browser channel from the target list of handhelds", BufferResponse:=False)> _
    Public Function deleteBrowserChannelForList(ByVal channelId As String, ByVal notifyURL As String, ByVal targetList() As String) As pushResult()
        Dim strFunctName As String = ClassName + "deleteBrowserChannelForList:"
        Dim arrResults(0) As pushResult
        Try
            mLog = New Logger.LogWriter
            Dim intTargetLen As Integer = 0
            If Not targetList Is Nothing Then intTargetLen = targetList.Length
            mLog.Verbose(strFunctName, String.Format("new request from {0} with channelId: {1}, targetList.length: {2}, notifyURL: {3}", _
                         Context.User.Identity.Name, channelId, intTargetLen.ToString, notifyURL))
            If Not ValidateUser(strFunctName) Then
                mLog.Info(strFunctName, String.Format("unauthorized user {0}", Context.User.Identity))
                ReDim arrResults(0)
                arrResults(0).action = pushAction.none
                arrResults(0).channelId = channelId
                arrResults(0).resultCode = 403
                arrResults(0).result = "Access Denied"
                Return arrResults
            End If
            ' Unlike pushBrowserChannel, only the first entry is checked for emptiness: {"", "x"}
            ' is rejected, while {"x", ""} is passed on.
            If intTargetLen = 0 OrElse targetList(0).Length = 0 Then
                mLog.Info(strFunctName, "empty target list")
                ReDim arrResults(0)
                arrResults(0).action = pushAction.none
                arrResults(0).channelId = channelId
                arrResults(0).resultCode = 400
                arrResults(0).result = "Empty targetList"
                Return arrResults
            ElseIf Len(channelId) = 0 Then
                mLog.Info(strFunctName, "missing channelId")
                ReDim arrResults(0)
                arrResults(0).action = pushAction.none
                arrResults(0).channelId = channelId
                arrResults(0).resultCode = 400
                arrResults(0).result = "Missing channelId"
                Return arrResults
            End If
            ' DeleteChannel does its own lookup, push and error handling and returns a complete
            ' array, replacing the one-slot default.
            arrResults = DeleteChannel(channelId, notifyURL, targetList)
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
            arrResults(0).action = pushAction.none
            arrResults(0).channelId = channelId
            arrResults(0).resultCode = 500
            arrResults(0).result = "Internal error"
        End Try
        Return arrResults
    End Function

    ''' <summary>
    ''' Sends the delete push to every address stored in the channel's TargetEmails and then flags
    ''' the stored record as deleted; this is DeleteChannel called without a targetList.
    ''' </summary>
    <WebMethod(Description:="Delete an existing browser channel from every handheld where it has been pushed, and optionally delete the channel from the welvitec container", BufferResponse:=False)> _
    Public Function deleteBrowserChannel(ByVal channelId As String, ByVal notifyURL As String) As pushResult()
        Dim strFunctName As String = ClassName + "deleteBrowserChannel"
        Dim arrResults(0) As pushResult
        Try
            mLog = New Logger.LogWriter
            mLog.Verbose(strFunctName, String.Format("new request from {0} with channelId: {1}, notifyURL: {2}", _
                         Context.User.Identity.Name, channelId, notifyURL))
            If Not ValidateUser(strFunctName) Then
                mLog.Info(strFunctName, String.Format("unauthorized user {0}", Context.User.Identity))
                ReDim arrResults(0)
                arrResults(0).action = pushAction.none
                arrResults(0).channelId = channelId
                arrResults(0).resultCode = 403
                arrResults(0).result = "Access Denied"
                Return arrResults
            End If
            If Len(channelId) = 0 Then
                mLog.Info(strFunctName, "missing channelId")
                ReDim arrResults(0)
                arrResults(0).action = pushAction.none
                arrResults(0).channelId = channelId
                arrResults(0).resultCode = 400
                arrResults(0).result = "Missing channelId"
                Return arrResults
            End If
            arrResults = DeleteChannel(channelId, notifyURL)
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
            arrResults(0).action = pushAction.none
            arrResults(0).channelId = channelId
            arrResults(0).resultCode = 500
            arrResults(0).result = "Internal error"
        End Try
        Return arrResults
    End Function


    ''' <summary>
    ''' Reads the whole BrowserList table from the configuration server and maps each row to a
    ''' pushList. A missing table, zero rows or an exception before the resize all yield an empty
    ''' array, because arrResults starts at length zero.
    ''' </summary>
    <WebMethod(Description:="Get the collection of Mandatory Browser Lists in the welvitec container", BufferResponse:=False)> _
    Public Function getPushLists() As pushList()
        Dim strFunctName As String = ClassName + "getPushLists"
        Dim arrResults(-1) As pushList
        Try
            mLog = New Logger.LogWriter
            mLog.Verbose(strFunctName, String.Format("responding to new request from {0}; IsAuthenticated {1}", Context.User.Identity.Name, Context.User.Identity.IsAuthenticated))
            Dim remoteConfig As iAService.IConfig
            With ConfigurationManager.AppSettings()
                remoteConfig = GetConfigObject(.Get("ConfigServer"), .Get("ConfigPort"), .Get("ConfigObject"))
            End With
            Dim tblCache As DataTable = remoteConfig.GetTable(iAService.IConfig.iAType.BrowserList.ToString)
            Dim intIndex As Integer
            Dim objResult As pushList
            If Not tblCache Is Nothing Then
                mLog.Info(strFunctName, String.Format("returned table with {0} columns and {1} rows", tblCache.Columns.Count, tblCache.Rows.Count))
                If tblCache.Rows.Count > 0 Then
                    ' If a column is missing, Item throws inside the loop, and the array sized
                    ' here is returned with its remaining entries left empty.
                    ReDim arrResults(tblCache.Rows.Count - 1)
                    intIndex = 0
                    For Each dr As DataRow In tblCache.Rows
                        ' Resetting to Nothing gives each row a structure with empty fields before
                        ' it is filled.
                        objResult = Nothing
                        With dr
                            objResult.channelId = .Item("ChannelID").ToString
                            objResult.contentUrl = .Item("ContentUrl").ToString
                            objResult.name = .Item("Name").ToString
                            objResult.title = .Item("Title").ToString
                            ' Any Type value containing "Message" maps to Browser-Message;
                            ' everything else, including an empty column, maps to Browser-Channel.
                            If .Item("Type").ToString.Contains("Message") Then
                                objResult.type = "Browser-Message"
                            Else
                                objResult.type = "Browser-Channel"
                            End If
                            arrResults(intIndex) = objResult
                        End With
                        intIndex += 1
                    Next
                End If
            End If
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
        Return arrResults
    End Function

#End Region

#Region "private methods"
    ''' <summary>
    ''' Returns Context.User.Identity.IsAuthenticated. Any exception while reading the context is
    ''' logged and yields False, which the callers report as 403 Access Denied.
    ''' </summary>
    Private Function ValidateUser(ByVal SourceProc As String) As Boolean
        Dim strFunctName As String = ClassName + "ValidateUser"
        ValidateUser = False
        Try
            Dim strCaller As String = Replace(SourceProc, ClassName, "")
            ValidateUser = Context.User.Identity.IsAuthenticated
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    Private Function GetConfigObject(ByVal strHost As String, ByVal strPort As String, ByVal ObjectName As String) As iAService.IConfig
        GetConfigObject = Nothing
        Dim strFunctName As String = ClassName + "GetConfigObject"
        Try
            ' An empty host means the configuration service runs on this machine.
            If Len(strHost) = 0 Then strHost = My.Computer.Name
            Dim strConfigObjectURL As String = "tcp://" & strHost & ":" & strPort & "/" & ObjectName
            Trace.Write("making call to create remote object")
            GetConfigObject = CType(System.Activator.GetObject( _
             GetType(iAService.IConfig), _
             strConfigObjectURL), iAService.IConfig)
            If GetConfigObject Is Nothing Then
                mLog.Error(strFunctName, "failed to instantiate remote object " & ObjectName)
            End If
            Exit Function
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Copies request values onto an existing browser list in place and returns True when any
    ''' tracked field changed. Empty strings, zero or negative numbers, Date.MinValue and
    ''' pushPriority.none all mean "leave as stored", so a caller can update only the fields it
    ''' supplies.
    ''' </summary>
    Private Function MergeBrowserListData(ByRef objMBL As iAService.BrowserList, ByVal strContentURL As String, ByVal strTitle As String, ByVal strDescription As String, ByVal strReadIconURL As String, ByVal strUnreadIconURL As String, ByVal intRibbonPosition As Integer, ByVal intPriority As pushPriority, ByVal datDeliverBefore As Date, ByVal intCacheDays As Integer, ByVal intLinkDepth As Integer, ByVal intMaxLinkCount As Integer, ByVal strNotifyURL As String, ByVal blnInactive As Boolean) As Boolean
        Dim strFunctName As String = ClassName + "MergeBrowserListData"
        MergeBrowserListData = False
        Try
            With objMBL
                ' Caching can be switched on by a positive cacheDays but is never switched off
                ' here; cacheDays 0 leaves both Cache and Expire unchanged.
                If intCacheDays > 0 And Not .Cache Then
                    .Cache = True
                    MergeBrowserListData = True
                End If
                If Len(strContentURL) > 0 Then
                    ' Equals is called on the stored value here, so a new URL is compared against
                    ' the stored ContentURL instance.
                    If Not .ContentURL.Equals(strContentURL) Then
                        .ContentURL = strContentURL
                        MergeBrowserListData = True
                    End If
                End If

                ' An unset Date arrives as Date.MinValue, which is treated as "not supplied".
                If datDeliverBefore > Date.MinValue Then
                    If Not datDeliverBefore = .DeliverBefore Then
                        .DeliverBefore = datDeliverBefore
                        MergeBrowserListData = True
                    End If
                End If

                If Len(strDescription) > 0 Then
                    ' Equals is called on the non-empty argument, so a stored Nothing simply
                    ' counts as different.
                    If Not strDescription.Equals(.Description) Then
                        .Description = strDescription
                        MergeBrowserListData = True
                    End If
                End If


                If intCacheDays > 0 Then
                    If Not intCacheDays.Equals(.Expire) Then
                        .Expire = intCacheDays
                        MergeBrowserListData = True
                    End If
                End If

                'allow transition from inactive to active, but not vice-versa
                If blnInactive = False AndAlso blnInactive <> .Inactive Then
                    .Inactive = blnInactive
                    MergeBrowserListData = True
                End If

                ' Only positive values are copied, so a LinkDepth of 0 cannot be set on an
                ' existing channel.
                If intLinkDepth > 0 Then
                    If intLinkDepth <> .LinkDepth Then
                        .LinkDepth = intLinkDepth
                        MergeBrowserListData = True
                    End If
                End If


                'intMaxLinkCount can be set to unlimited in iPC but here the min value signifies unlimited.
                If intMaxLinkCount <> .MaxLinks Then
                    ' Only positive counts replace the stored MaxLinks. Changes to MaxLinks and
                    ' NotifyURL are applied without affecting the returned flag.
                    If intMaxLinkCount > 0 Then
                        .MaxLinks = intMaxLinkCount
                    End If
                End If

                If Len(strNotifyURL) > 0 Then
                    If Not strNotifyURL.Equals(.NotifyURL) Then
                        .NotifyURL = strNotifyURL
                    End If
                End If

                ' Comparing against none relies on the enum order none < low < medium < high.
                If intPriority > pushPriority.none Then
                    If Not .Priority = intPriority Then
                        .Priority = intPriority
                        MergeBrowserListData = True
                    End If
                End If


                If Len(strReadIconURL) > 0 Then
                    If Not strReadIconURL.Equals(.ReadIconURL) Then
                        .ReadIconURL = strReadIconURL
                        MergeBrowserListData = True
                    End If
                End If

                If intRibbonPosition > 0 Then
                    If intRibbonPosition <> .RibbonPosition Then
                        .RibbonPosition = intRibbonPosition
                        MergeBrowserListData = True
                    End If
                End If

                If Len(strTitle) > 0 Then
                    If Not strTitle.Equals(.Title) Then
                        .Title = strTitle
                        MergeBrowserListData = True
                    End If
                End If

                If Len(strUnreadIconURL) > 0 Then
                    If Not strUnreadIconURL.Equals(.UnreadIconURL) Then
                        .UnreadIconURL = strUnreadIconURL
                        MergeBrowserListData = True
                    End If
                End If

            End With

        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds a new browser list with a fresh GUID as ChannelID, the title doubling as Name, and
    ''' PushType Browser-Channel. Caching follows cacheDays: 0 gives Cache False, and 3 gives Cache
    ''' True with Expire 3. Unlike MergeBrowserListData, empty values are stored exactly as given.
    ''' </summary>
    Private Function CreateBrowserList(ByVal strContentURL As String, ByVal strTitle As String, ByVal strDescription As String, ByVal strReadIconURL As String, ByVal strUnreadIconURL As String, ByVal intRibbonPosition As Integer, ByVal intPriority As pushPriority, ByVal datDeliverBefore As Date, ByVal intCacheDays As Integer, ByVal intLinkDepth As Integer, ByVal intMaxLinkCount As Integer, ByVal strNotifyURL As String, ByVal blnInactive As Boolean) As iAService.BrowserList
        Dim strFunctName As String = ClassName + "CreateBrowserList"
        CreateBrowserList = New iAService.BrowserList
        Try
            With CreateBrowserList
                .Cache = intCacheDays > 0
                .ChannelID = Guid.NewGuid.ToString
                .ContentURL = strContentURL
                .DeliverBefore = datDeliverBefore
                .Description = strDescription
                .Expire = intCacheDays
                .Inactive = blnInactive
                .LinkDepth = intLinkDepth
                ' Default link limit: intMaxLinkCount 0 keeps 20, while 50 replaces it with 50.
                .MaxLinks = 20
                If intMaxLinkCount > 0 Then .MaxLinks = intMaxLinkCount
                .Name = strTitle
                .NotifyURL = strNotifyURL
                .Priority = intPriority
                .PushType = "Browser-Channel"
                .ReadIconURL = strReadIconURL
                .RibbonPosition = intRibbonPosition
                .Title = strTitle
                .UnreadIconURL = strUnreadIconURL
            End With
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns the targets' Email values in the same order as arrTargets, one per target,
    ''' duplicates included.
    ''' </summary>
    Private Function GetCurrentTargets(ByVal arrTargets() As iAService.IPush.PushTarget) As String()
        Dim strFunctName As String = ClassName + "GetCurrentTargets"
        ReDim GetCurrentTargets(arrTargets.Length - 1)
        Try
            For intIndex As Integer = 0 To arrTargets.Length - 1
                With arrTargets(intIndex)
                    GetCurrentTargets.SetValue(.Email, intIndex)
                End With
            Next
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds the union of the stored PIN list and the PINs of the pushed targets, keeping
    ''' first-seen order and dropping duplicates and empty PINs. An exception before the final
    ''' resize leaves an empty array.
    ''' </summary>
    Private Function AggregateLastPushList(ByVal astrCurrentList() As String, ByVal arrTargets() As iAService.IPush.PushTarget) As String()
        Dim strFunctName As String = "AggregateLastPushList"
        ReDim AggregateLastPushList(-1)
        Try
            Dim lstActual As New List(Of String)
            ' The stored list is ignored entirely when its first entry is empty: {"", "A"}
            ' contributes nothing, while {"A", ""} contributes "A" and "".
            If Not astrCurrentList Is Nothing AndAlso astrCurrentList.Length > 0 AndAlso astrCurrentList(0).Length > 0 Then
                For intIndex As Integer = 0 To astrCurrentList.Length - 1
                    If Not lstActual.Contains(astrCurrentList(intIndex)) Then lstActual.Add(astrCurrentList(intIndex))
                Next
            End If
            If Not arrTargets Is Nothing AndAlso arrTargets.Length > 0 Then
                Dim objTarget As iAService.IPush.PushTarget
                For Each objTarget In arrTargets
                    With objTarget
                        If Len(.Pin) > 0 AndAlso Not lstActual.Contains(.Pin) Then lstActual.Add(.Pin)
                    End With
                Next
            End If
            ' A count of zero gives ReDim(-1), a zero-length array rather than Nothing.
            ReDim AggregateLastPushList(lstActual.Count - 1)
            lstActual.CopyTo(AggregateLastPushList)
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    Private Sub EvaluateTargetList(ByRef targetList() As iAService.IPush.PushTarget, ByVal tblTargetList As DataTable, ByRef alNewUsers As ArrayList)
    End Sub

    ''' <summary>
    ''' Picks the addresses that may receive a push. An address qualifies when its row is not
    ''' flagged DL, its SMTP value has a user row with LicenseState 4, and that user's license has
    ''' Services text containing "EPS" or "SPS". Each address appears once, as a target with only
    ''' Email set.
    ''' </summary>
    Private Function GetLicensedTargets(ByVal tblTargets As DataTable, ByVal tblUsers As DataTable, ByVal tblLicense As DataTable) As Dictionary(Of String, iAService.IPush.PushTarget)
        Dim strFunctName As String = ClassName + "GetLicensedTargets"
        GetLicensedTargets = New Dictionary(Of String, iAService.IPush.PushTarget)
        Try
            Dim objUser As DataRow
            Dim objTarget As iAService.IPush.PushTarget
            For Each dr As DataRow In tblTargets.Rows
                ' Entries flagged DL are skipped rather than expanded.
                If CBool(dr.Item("DL")) Then
                    'the browser server is not configured to expand this address
                Else
                    Dim strEmailAddr As String = dr.Item("SMTP").ToString
                    ' An address that appears more than once in the target table is evaluated only
                    ' once.
                    If Not GetLicensedTargets.ContainsKey(strEmailAddr) Then
                        ' Rows.Find looks up the primary key, so the user table must be keyed by
                        ' email address and the license table by license id.
                        objUser = tblUsers.Rows.Find(strEmailAddr)
                        If Not objUser Is Nothing Then
                            Dim strLicenseID As String = objUser.Item("LicenseID").ToString
                            Dim intLicenseState As Integer = CInt(objUser.Item("LicenseState"))
                            If intLicenseState = 4 Then
                                Dim objLicense As DataRow = tblLicense.Rows.Find(strLicenseID)
                                If Not objLicense Is Nothing Then
                                    Dim strServices As String = objLicense.Item("Services").ToString
                                    If strServices.Contains("EPS") Or strServices.Contains("SPS") Then
                                        objTarget = Nothing
                                        objTarget.Email = strEmailAddr
                                        GetLicensedTargets.Add(strEmailAddr, objTarget)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Collects the DisplayName of every row not flagged DL, in table order. It returns an empty
    ''' array when there are none or when reading fails.
    ''' </summary>
    Private Function GetTargetNames(ByVal tblTargetList As DataTable) As String()
        ReDim GetTargetNames(-1)
        Dim strFunctName As String = ClassName + "GetTargetNames"
        Try
            Dim alNames As New ArrayList
            For Each dr As DataRow In tblTargetList.Rows
                With dr
                    If Not CBool(.Item("DL")) Then
                        alNames.Add(.Item("DisplayName").ToString)
                    End If
                End With
            Next
            If alNames.Count > 0 Then
                ReDim GetTargetNames(alNames.Count - 1)
                alNames.CopyTo(GetTargetNames)
            End If
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the channel and resolves targets the same way pushBrowserChannel does. It then
    ''' pushes the stored channel with PushType Browser-Channel-Delete and no content. With no
    ''' targetList, the stored TargetEmails are used and the record is then flagged deleted; with a
    ''' list, only those addresses are sent the delete.
    ''' </summary>
    Private Function DeleteChannel(ByVal channelId As String, ByVal notifyUrl As String, Optional ByVal targetList() As String = Nothing) As pushResult()
        Dim strFunctName As String = ClassName + "DeleteChannel"
        Dim arrResults(-1) As pushResult
        Try
            Dim remoteConfig As iAService.IConfig
            With ConfigurationManager.AppSettings()
                remoteConfig = GetConfigObject(.Get("ConfigServer"), .Get("ConfigPort"), .Get("ConfigObject"))
            End With
            Dim objExistingDL As iAService.IBrowserList = Nothing
            mLog.Info(strFunctName, String.Format("attempting to retrieve browser list with channelId {0}", channelId))
            objExistingDL = remoteConfig.GetSingleObject(Of iAService.IBrowserList)(channelId, iAService.IConfig.iAType.BrowserList.ToString)
            ' Unlike pushBrowserChannel, an unknown channelId is an error here and returns a
            ' single 400 "Invalid channelId" entry.
            If objExistingDL Is Nothing Then
                mLog.Info(strFunctName, "nothing returned by call to GetSingleObject with channelId " & channelId)
                ReDim arrResults(0)
                With arrResults(0)
                    .action = pushAction.none
                    .channelId = channelId
                    .resultCode = 400
                    .result = "Invalid channelId"
                End With
                Return arrResults
            End If
            Dim blnCurrentTargets As Boolean = False
            ' Nothing means "every stored target", and only that case lets the record be flagged
            ' deleted afterwards; an explicit list, even an empty one, does not.
            If targetList Is Nothing Then
                targetList = objExistingDL.TargetEmails
                blnCurrentTargets = True
            End If
            Dim pm As iAPush.PushMgr
            Dim objResult As iAService.IPush.PushResult
            Dim arrTargets() As iAService.IPush.PushTarget
            Dim dicPushServers As Dictionary(Of String, String)
            Dim objServer As iAService.IPush.PushTarget
            Dim tblTargetList As DataTable
            Dim tblTargetDev As DataTable
            Dim tblTargetUsers As DataTable
            Dim tblTargetSvcs As DataTable
            Dim tblTargetLicense As DataTable
            Dim arrAdditional() As iAService.IPush.PushResult
            Dim intLastPushTotal As Integer
            Dim intIndex As Integer
            With remoteConfig
                tblTargetList = .ExpandAddressList("TargetList", targetList)
                tblTargetLicense = .GetTable(iAService.IConfig.iAType.License.ToString)
                tblTargetDev = .GetTable(iAService.IConfig.iAType.Device.ToString)
                tblTargetUsers = .GetTable(iAService.IConfig.iAType.User.ToString)
                tblTargetSvcs = .GetTable(iAService.IConfig.iAType.PushServer.ToString)
            End With
            pm = New iAPush.PushMgr
            dicPushServers = pm.BuildPushServerDictionary(tblTargetSvcs)
            ReDim arrTargets(-1)
            ReDim arrAdditional(-1)

            pm.GetPushTargets(tblTargetList, tblTargetLicense, tblTargetDev, tblTargetUsers, dicPushServers, arrTargets, arrAdditional)
            intIndex = 0
            If Not arrTargets Is Nothing Then ReDim arrResults(arrTargets.Length - 1)

            ' PushType is changed only on the in-memory object; it reaches the store through
            ' SetChannelDeleteFlag's update when the flag is set.
            objExistingDL.PushType = "Browser-Channel-Delete"
            For intIndex = 0 To arrTargets.Length - 1
                objServer = arrTargets(intIndex)
                objResult = pm.PushToTarget(objServer, objExistingDL, Nothing)
                With arrResults(intIndex)
                    .action = objResult.Action
                    .channelId = objResult.ChannelId
                    .email = objResult.Target.Email
                    .pin = objResult.Target.Pin
                    .pushId = objResult.PushId
                    .result = objResult.Result
                    .resultCode = objResult.ResultCode
                End With
            Next
            ' The flag is set after all pushes have run, whatever their individual results.
            If blnCurrentTargets Then SetChannelDeleteFlag(objExistingDL, remoteConfig)
            ' Addresses that were not pushed are appended after the pushed results, in the same
            ' way as in pushBrowserChannel.
            If arrAdditional.Length > 0 Then
                intLastPushTotal = arrResults.Length
                ReDim Preserve arrResults(arrResults.Length + arrAdditional.Length - 1)
                Dim intAdditional As Integer = 0
                For intIndex = intLastPushTotal To UBound(arrResults)
                    With arrResults(intIndex)
                        .action = pushAction.none
                        .email = arrAdditional(intAdditional).Target.Email
                        .result = arrAdditional(intAdditional).Result
                        .resultCode = arrAdditional(intAdditional).ResultCode
                    End With
                    intAdditional += 1
                Next
            End If

        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
            ' An exception replaces everything gathered so far, including completed push results,
            ' with one 500 entry.
            ReDim arrResults(0)
            arrResults(0).action = pushAction.none
            arrResults(0).channelId = channelId
            arrResults(0).resultCode = 500
            arrResults(0).result = "Internal error"
        End Try
        Return arrResults
    End Function

    ''' <summary>
    ''' Marks the record deleted and renames it to its name plus " deleted " and the local time as
    ''' yyyy-MM-dd HH:mm. For example, "News" becomes "News deleted " followed by that timestamp. It
    ''' then saves the whole object; a failed save is only logged, so the caller still returns its
    ''' push results.
    ''' </summary>
    Private Sub SetChannelDeleteFlag(ByVal objMBL As iAService.IBrowserList, ByVal remoteConfig As iAService.IConfig)
        Dim strFunctName As String = ClassName + "SetChannelDeleteFlag"
        Try
            With objMBL
                Dim strDeletedName As String = .Name & " deleted " & Format(Now(), "yyyy-MM-dd HH:mm")
                mLog.Verbose(strFunctName, String.Format("setting Deleted flag on channel {0} with channelId {1}; changing name to {2}", .Name, .ChannelID, strDeletedName))
                .Deleted = True
                .Name = strDeletedName
            End With
            Try
                remoteConfig.UpdateObject(Of iAService.IBrowserList)(objMBL)
            Catch ex As Exception
                mLog.Error(strFunctName, String.Format("error updating {0} with deleted flag: {1}", objMBL.Name, ex.ToString))
            End Try
        Catch ex As Exception
            mLog.Error(strFunctName, ex.ToString)
        End Try
    End Sub
#End Region

End Class
