Imports TestPushService.PushService

' Example: calls the running PushService (default URL http://localhost/iAServices/PushService.asmx)
Module Program
    Sub Main(ByVal args() As String)
        Dim svc As New PushService
        ' PushClientExample <name> <password>: an account of the service (iAServices/src/App_Data/users.xml)
        svc.Credentials = New Net.NetworkCredential(args(0), args(1))
        ' The time makes the title unlikely to match an earlier run, so the loop below picks out
        ' the channel that was just pushed.
        Dim strTitle As String = "Example " & Now.ToString("HH:mm:ss")
        Console.WriteLine("pushBrowserChannel ""{0}"":", strTitle)
        PrintResults(svc.pushBrowserChannel(svc.Url, strTitle, "example channel", "", "", "", 0, pushPriority.medium, Date.MinValue, 1, Nothing, 1, 5, "", True,
                                            {"anna@example.com", "ben@example.com", "nobody@example.com"}))
        ' This stays empty when no list carries the title, and the delete and lookup below then
        ' use an empty ID.
        Dim strChannelID As String = ""
        Console.WriteLine("getPushLists:")
        For Each objList As pushList In svc.getPushLists
            Console.WriteLine("  {0} | {1} | {2} | {3} | {4}", objList.channelId, objList.type, objList.name, objList.title, objList.contentUrl)
            If objList.title = strTitle Then strChannelID = objList.channelId
        Next
        Console.WriteLine("deleteBrowserChannel {0}:", strChannelID)
        PrintResults(svc.deleteBrowserChannel(strChannelID, ""))
        ' First throws InvalidOperationException when no list has that channel ID, so this line
        ' needs the deleted channel to still be listed.
        Console.WriteLine("name now: {0}", svc.getPushLists.First(Function(l) l.channelId = strChannelID).name)
    End Sub

    ''' <summary>
    ''' Prints one line per result, then the count; an empty array prints only '0 result(s)'.
    ''' </summary>
    Sub PrintResults(ByVal arrResults() As pushResult)
        For Each objResult As pushResult In arrResults
            Console.WriteLine("  {0} {1} {2} ({3})", objResult.email, objResult.resultCode, objResult.result, objResult.action)
        Next
        Console.WriteLine("  {0} result(s)", arrResults.Length)
    End Sub
End Module
