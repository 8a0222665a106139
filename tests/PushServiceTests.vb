Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports TestPushService.PushService

' Through the client proxy against the service as service.sh runs it
Public Class PushServiceTests
    Private mSvc As New PushService
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own title made of 32 hex
    ''' digits; Listed relies on that to find exactly one stored channel.
    ''' </summary>
    Private mstrTitle As String = "Channel " & Guid.NewGuid.ToString("N")

    ' Signs in with the account that service.sh start writes for the service's Basic authentication
    Public Sub New()
        ' Climbs four directories up from the test output folder to reach the service's users.xml,
        ' so it breaks if the build output sits at a different depth.
        Dim strUsers As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "iAServices", "src", "App_Data", "users.xml")
        ' Uses the first user element; First throws if the file has none.
        Dim xUser As XElement = XElement.Load(strUsers).<user>.First
        mSvc.Credentials = New Net.NetworkCredential(xUser.@name, xUser.@password)
    End Sub

    Private Function Push(ByVal strContentURL As String, ByVal strTitle As String, ByVal strChannelID As String, ByVal arrTargets() As String, Optional ByVal strDescription As String = "") As pushResult()
        ' Only the content URL, title, description, channel ID and targets vary between tests;
        ' every other argument is fixed. The description, last in Push, goes in third position
        ' here.
        Return mSvc.pushBrowserChannel(strContentURL, strTitle, strDescription, strChannelID, "", "", 0, pushPriority.medium, Date.MinValue, 1, Nothing, 1, 5, "", True, arrTargets)
    End Function

    Private Function Listed(ByVal strTitle As String) As pushList
        ' Single throws unless exactly one stored list has this title, and each call fetches every
        ' list again.
        Return mSvc.getPushLists.Single(Function(l) l.title = strTitle)
    End Function

    <Fact>
    Public Sub NewChannelIsStoredAndEachRecipientGetsAResult()
        ' The start page links to more.html, so the requests the server records show whether the
        ' service followed links from the content URL.
        Using srv As New PageServer("index.html", "<a href=""more.html"">more</a>", "more.html", "more")
            Dim arrResults() As pushResult = Push(srv.BaseURL & "index.html", mstrTitle, "", {"anna@example.com", "ben@example.com", "nobody@example.com"})
            Assert.Equal({"anna@example.com", "ben@example.com", "nobody@example.com"}, arrResults.Select(Function(r) r.email).ToArray)
            ' Results come back in target order: the test expects 403 for both known addresses and
            ' 404 for the unknown one.
            Assert.Equal({403, 403, 404}, arrResults.Select(Function(r) r.resultCode).ToArray)
            Assert.Equal({"/index.html", "/more.html"}, srv.Requests.ToArray)
            With Listed(mstrTitle)
                Assert.Equal(srv.BaseURL & "index.html", .contentUrl)
                Assert.Equal("Browser-Channel", .type)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub StoredChannelIsMergedAndPushedAgain()
        Push("http://localhost:1/none", mstrTitle, "", {"anna@example.com"})
        Dim strID As String = Listed(mstrTitle).channelId
        ' An empty content URL is accepted here because an existing channel ID is given; without
        ' one, RequestErrorsAnswer400 expects "Missing contentURL".
        Dim arrResults() As pushResult = Push("", mstrTitle & " v2", strID, {"anna@example.com"}, "new description")
        Assert.Equal(403, arrResults.Single.resultCode)
        With Listed(mstrTitle & " v2")
            Assert.Equal(strID, .channelId)
            ' The merge changes the title but keeps the name from the first push.
            Assert.Equal(mstrTitle, .name)
        End With
    End Sub

    <Fact>
    Public Sub DeleteForListLeavesChannelUndeleted()
        Push("http://localhost:1/none", mstrTitle, "", {"anna@example.com"})
        ' One result comes back per target, in target order.
        Dim arrResults() As pushResult = mSvc.deleteBrowserChannelForList(Listed(mstrTitle).channelId, "", {"anna@example.com", "nobody@example.com"})
        Assert.Equal({403, 404}, arrResults.Select(Function(r) r.resultCode).ToArray)
        Assert.Equal(mstrTitle, Listed(mstrTitle).name)
    End Sub

    <Fact>
    Public Sub DeleteMarksChannelDeleted()
        Push("http://localhost:1/none", mstrTitle, "", {"anna@example.com"})
        ' A successful delete returns an empty result array.
        Assert.Empty(mSvc.deleteBrowserChannel(Listed(mstrTitle).channelId, ""))
        ' The title goes into the pattern unescaped, which works because it holds only letters,
        ' digits and a space.
        Assert.Matches("^" & mstrTitle & " deleted \d{4}-\d\d-\d\d \d\d:\d\d$", Listed(mstrTitle).name)
    End Sub

    <Fact>
    Public Sub GetPushListsListsEveryStoredChannel()
        Push("http://localhost:1/one", mstrTitle & " one", "", {"anna@example.com"})
        Push("http://localhost:1/two", mstrTitle & " two", "", {"anna@example.com"})
        Dim arrLists() As pushList = mSvc.getPushLists.Where(Function(l) l.title.StartsWith(mstrTitle)).ToArray
        ' Sorted before comparing, so the order getPushLists returns does not matter.
        Assert.Equal({"http://localhost:1/one", "http://localhost:1/two"}, arrLists.Select(Function(l) l.contentUrl).OrderBy(Function(u) u).ToArray)
        Assert.All(arrLists, Sub(l) Assert.Equal("Browser-Channel", l.type))
    End Sub

    <Fact>
    Public Sub RequestErrorsAnswer400()
        ' Each request error comes back as a single result carrying a message, not as an
        ' exception.
        Assert.Equal("Empty targetList", Push("http://localhost:1/none", mstrTitle, "", New String() {}).Single.result)
        Assert.Equal("Missing contentURL", Push("", mstrTitle, "", {"anna@example.com"}).Single.result)
        Assert.Equal("Missing title", Push("http://localhost:1/none", "", "", {"anna@example.com"}).Single.result)
        Assert.Equal("Missing channelId", mSvc.deleteBrowserChannel("", "").Single.result)
        Assert.Equal("Missing channelId", mSvc.deleteBrowserChannelForList("", "", {"anna@example.com"}).Single.result)
        ' A target list holding only an empty string counts as empty.
        Assert.Equal("Empty targetList", mSvc.deleteBrowserChannelForList("x", "", {""}).Single.result)
        Dim objUnknown As pushResult = mSvc.deleteBrowserChannel("no-such-channel", "").Single
        Assert.Equal("Invalid channelId", objUnknown.result)
        ' Only this case also checks that the code is 400.
        Assert.Equal(400, objUnknown.resultCode)
    End Sub

    <Fact>
    Public Sub CallerWhoDoesNotSignInIsRefused()
        ' A new proxy has no credentials, and the refusal surfaces as a WebException that carries
        ' the 401 response.
        Dim ex As Net.WebException = Assert.Throws(Of Net.WebException)(Function() New PushService().deleteBrowserChannel("no-such-channel", ""))
        Assert.Equal(Net.HttpStatusCode.Unauthorized, CType(ex.Response, Net.HttpWebResponse).StatusCode)
    End Sub

    <Fact>
    Public Sub AsyncCallRaisesCompletedWithResult()
        Dim evtDone As New Threading.ManualResetEvent(False)
        Dim arrResult() As pushList = Nothing
        ' The handler is attached before the async call so that the completion cannot be missed.
        AddHandler mSvc.getPushListsCompleted, Sub(sender, e)
                                                   arrResult = e.Result
                                                   evtDone.Set()
                                               End Sub
        Push("http://localhost:1/none", mstrTitle, "", {"anna@example.com"})
        mSvc.getPushListsAsync()
        ' WaitOne returns False after 30 seconds, so a missing event fails the test instead of
        ' hanging it.
        Assert.True(evtDone.WaitOne(30000))
        Assert.Contains(arrResult, Function(l) l.title = mstrTitle)
    End Sub
End Class
