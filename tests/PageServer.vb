Imports System.IO
Imports System.Net
Imports System.Threading

' Serves the pages that a test writes, on a free localhost port, and counts the requests
Public Class PageServer
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
    ''' <summary>
    ''' Holds each request's path in arrival order; Serve adds to it while holding a SyncLock on the
    ''' list.
    ''' </summary>
    Public ReadOnly Requests As New List(Of String)
    Public ReadOnly BaseURL As String
    Private mListener As New HttpListener

    ''' <summary>
    ''' Pages come as name, content pairs, for example index.html followed by its HTML; an odd count
    ''' makes the last content index fall out of range.
    ''' </summary>
    Public Sub New(ByVal ParamArray arrPages() As String)
        Directory.CreateDirectory(Folder)
        For intIndex As Integer = 0 To arrPages.Length - 1 Step 2
            File.WriteAllText(Path.Combine(Folder, arrPages(intIndex)), arrPages(intIndex + 1))
        Next
        ' Port 0 lets the system pick a free port; the TcpListener is stopped at once so that
        ' HttpListener can take that port.
        Dim tcp As New Sockets.TcpListener(IPAddress.Loopback, 0)
        tcp.Start()
        BaseURL = String.Format("http://localhost:{0}/", CType(tcp.LocalEndpoint, IPEndPoint).Port)
        tcp.Stop()
        mListener.Prefixes.Add(BaseURL)
        mListener.Start()
        Dim thr As New Thread(AddressOf Serve) With {.IsBackground = True}
        thr.Start()
    End Sub

    Private Sub Serve()
        ' The loop runs until Dispose closes the listener, at which point GetContext throws and
        ' the catch ends the thread.
        Try
            Do
                Dim ctx As HttpListenerContext = mListener.GetContext
                ' The URL path without its leading slash names a file in Folder.
                Dim strFile As String = Path.Combine(Folder, ctx.Request.Url.AbsolutePath.TrimStart("/"c))
                SyncLock Requests
                    Requests.Add(ctx.Request.Url.AbsolutePath)
                End SyncLock
                If File.Exists(strFile) Then
                    Dim arrBody() As Byte = File.ReadAllBytes(strFile)
                    ' Every file is served as text/html, so GetPushContent parses it for links; a
                    ' missing file gets 404 with an empty body.
                    ctx.Response.ContentType = "text/html"
                    ctx.Response.OutputStream.Write(arrBody, 0, arrBody.Length)
                Else
                    ctx.Response.StatusCode = 404
                End If
                ctx.Response.Close()
            Loop
        Catch ex As Exception
            ' listener stopped
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Close()
        Directory.Delete(Folder, True)
    End Sub
End Class
