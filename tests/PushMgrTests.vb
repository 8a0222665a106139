Imports System.IO
Imports Xunit
Imports iAService
Imports iAPush

Public Class PushMgrTests
    ' The tables as the configuration server hands them to the web service
    Private mConfig As IConfig = New ConfigServer.ConfigStore(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConfigData.xml"))
    Private mPM As New PushMgr

    <Fact>
    Public Sub GetPushTargetsRefusesUnknownAndUnlicensedUsersAndSkipsDistributionLists()
        Dim arrTargets() As IPush.PushTarget = Nothing
        Dim arrAdditional() As IPush.PushResult = Nothing
        ' Going by the asserts below, each address other than sales yields one result in input
        ' order. The repeated anna adds nothing, and sales adds nothing either, so it is expanded
        ' as a distribution list.
        Dim tblTargets As DataTable = mConfig.ExpandAddressList("TargetList", {"nobody@example.com", "anna@example.com", "ben@example.com", "sales@example.com", "anna@example.com"})
        mPM.GetPushTargets(tblTargets, mConfig.GetTable("License"), mConfig.GetTable("Device"), mConfig.GetTable("User"),
                           mPM.BuildPushServerDictionary(mConfig.GetTable("PushServer")), arrTargets, arrAdditional)
        ' Every address fails before the device lookup, so no target is produced.
        Assert.Empty(arrTargets)
        Assert.Equal({"nobody@example.com", "anna@example.com", "ben@example.com"}, arrAdditional.Select(Function(r) r.Target.Email).ToArray)
        ' Only the unknown user gets 404; both license failures keep the default 403.
        Assert.Equal({404, 403, 403}, arrAdditional.Select(Function(r) r.ResultCode).ToArray)
        Assert.Equal({"Unknown user", "User license is not active", "License has no push service"}, arrAdditional.Select(Function(r) r.Result).ToArray)
    End Sub

    <Fact>
    Public Sub BuildPushServerDictionaryMapsNameToURL()
        Dim dicServers As Dictionary(Of String, String) = mPM.BuildPushServerDictionary(mConfig.GetTable("PushServer"))
        Assert.Equal("http://localhost:8080/push", dicServers("MDS1"))
    End Sub

    <Fact>
    Public Sub GetPushContentFollowsLinksToDepthAndCount()
        ' In this site, index links a, b and the missing gone.html; a links c and back to index; b
        ' and c have no links.
        Using srv As New PageServer("index.html", "<a href=""a.html"">a</a> <a HREF='b.html'>b</a> <a href=""gone.html"">x</a>",
                                    "a.html", "<a href=""c.html"">c</a> <a href=""index.html"">back</a>", "b.html", "b", "c.html", "c")
            Dim strStart As String = srv.BaseURL & "index.html"
            ' Depth 0 fetches only the start page, whatever its links.
            Assert.Equal({strStart}, mPM.GetPushContent(strStart, 0, 20).Select(Function(c) c.URL).ToArray)
            ' the missing page is skipped, the link back to the start is not fetched again
            Assert.Equal({"index.html", "a.html", "b.html"}, mPM.GetPushContent(strStart, 1, 20).Select(Function(c) Path.GetFileName(c.URL)).ToArray)
            ' Depth 2 adds c, which is reached through a.
            Assert.Equal({"index.html", "a.html", "b.html", "c.html"}, mPM.GetPushContent(strStart, 2, 20).Select(Function(c) Path.GetFileName(c.URL)).ToArray)
            ' With a limit of 2, the crawl stops after index and a, before b is fetched.
            Assert.Equal(2, mPM.GetPushContent(strStart, 2, 2).Length)
            ' b.html has no links, so depth 1 still returns just that page.
            Dim arrPage() As PushContent = mPM.GetPushContent(srv.BaseURL & "b.html", 1, 20)
            Assert.Equal("b", Text.Encoding.UTF8.GetString(arrPage(0).Content))
            Assert.StartsWith("text/html", arrPage(0).ContentType)
            ' A start page that answers 404 is skipped like any other failed page, which leaves
            ' nothing.
            Assert.Empty(mPM.GetPushContent(srv.BaseURL & "gone.html", 1, 20))
        End Using
    End Sub
End Class
