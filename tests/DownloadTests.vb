Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Windows.Forms
Imports cls_Check_Client_Status
Imports Xunit

' Serves each path's text on 127.0.0.1 with an HttpListener; /hang is taken and never answered.
Public Class ListServer
    Implements IDisposable
    ''' <summary>
    ''' Response text for each request path, keyed with the leading slash, for example
    ''' "/cl_lst.txt".
    ''' </summary>
    Public ReadOnly Texts As New Dictionary(Of String, String)
    ''' <summary>
    ''' Uses a port the operating system has just handed out, so the listener can bind to it.
    ''' </summary>
    Public ReadOnly Address As String = "http://127.0.0.1:" & FreePort() & "/"
    Private ReadOnly Listener As New HttpListener

    Public Sub New()
        Listener.Prefixes.Add(Address)
        Listener.Start()
        ' A background thread, so it cannot keep the test process alive.
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Serve()
        ' Dispose closes the listener. The blocked GetContext then throws one of the two
        ' exceptions caught below, which ends the thread quietly.
        Try
            Do
                Dim Context = Listener.GetContext()
                ' A /hang request is neither answered nor closed, so the client is left waiting
                ' for its own timeout.
                If Context.Request.Url.AbsolutePath <> "/hang" Then
                    Dim Body = Text.Encoding.UTF8.GetBytes(Texts(Context.Request.Url.AbsolutePath))
                    Context.Response.OutputStream.Write(Body, 0, Body.Length)
                    Context.Response.Close()
                End If
            Loop
        Catch ex As HttpListenerException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the operating system choose a free port. Stopping the probe releases it for
        ' the caller.
        Dim Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class

Public Class DownloadTests

    ' Runs the host's message loop (the request's Timer ticks in it) until Done or the time is up.
    Private Shared Sub Pump(ByVal Done As Func(Of Boolean), ByVal Seconds As Double)
        Dim Until = Now.AddSeconds(Seconds)
        ' Done is checked before each 20 ms wait, and the loop stops at the deadline whether or
        ' not Done became true.
        Do Until Done() OrElse Now > Until
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Private Shared Function Listen(ByVal Req As ClientStatusRequest) As List(Of Boolean)
        Dim Heard As New List(Of Boolean)
        AddHandler Req.Clients_List_Downloaded, Sub(OK)
                                                    ' The list is locked while adding, in case the event
                                                    ' is raised off the test thread.
                                                    SyncLock Heard
                                                        Heard.Add(OK)
                                                    End SyncLock
                                                End Sub
        Return Heard
    End Function

    <Fact>
    Public Sub ServedListIsDownloadedOncePerRequestAndCached()
        Dim Req = NewRequest()
        SaveTwoClients(Req)
        Dim Heard = Listen(Req)
        Using Server As New ListServer
            ' The saved list is served and then deleted locally, so the client status below can
            ' come only from the download.
            Server.Texts("/cl_lst.txt") = File.ReadAllText(Req.prMainPath & "cl_lst.ttt")
            File.Delete(Req.prMainPath & "cl_lst.ttt")
            Req.prWeb_Address = Server.Address & "cl_lst.txt"
            For Each Expected In {1, 2}
                Req.clients_List_request()
                Pump(Function() Heard.Count >= Expected, 10)
                ' Waits a further 0.3 s so that a second event for the same request would show up
                ' in Heard.
                Pump(Function() False, 0.3)
                ' Exactly one True per request, so two after the second pass.
                Assert.Equal(Enumerable.Repeat(True, Expected), Heard)
            Next
        End Using
        Assert.True(Req.prClientsListDownloaded)
        Assert.True(Req.prInternetConnction)
        Dim Details As String = "", FileExp, ClientExp As Date, ID As String = ""
        Assert.Equal(Status_Forever, Req.GetClientStatus("AAA-1", Details, FileExp, ClientExp, ID))

        ' The downloaded list is kept on disk under prMainPath & prLocalFilename.
        Assert.True(File.Exists(Req.prMainPath & Req.prLocalFilename))
        dtClientList = Nothing
        dvClientList = Nothing
        ' Later sets neither prKey nor prMainPath, yet must find BBB-2 in the file. This relies on
        ' the shared state that Req left behind.
        Dim Later As New ClientStatusRequest
        Later.prLocalFilename = "cl_lst.ttt"
        Assert.Equal(Status_Time_Limited, Later.GetClientStatus("BBB-2", Details, FileExp, ClientExp, ID))
    End Sub

    <Fact>
    Public Sub EmptyOrUnansweredListGivesFalse()
        Dim Req = NewRequest()
        Dim Heard = Listen(Req)
        Using Server As New ListServer
            Server.Texts("/empty.txt") = ""
            ' A list with a header date but no rows is served as none.txt. Both it and an empty
            ' body must give False.
            dtClientList = CreateNewTable("31-12-27") ' a list with no clients yet
            SaveClientListTable(Req.prMainPath & "none.txt")
            Server.Texts("/none.txt") = File.ReadAllText(Req.prMainPath & "none.txt")
            For Each Name In {"empty.txt", "none.txt"}
                Heard.Clear()
                Req.prWeb_Address = Server.Address & Name
                Req.clients_List_request()
                Pump(Function() Heard.Count >= 1, 10)
                Pump(Function() False, 0.3)
                Assert.Equal({False}, Heard)
            Next

            Heard.Clear()
            Req.prWeb_Address = Server.Address & "hang"
            Dim Started = Now
            Req.clients_List_request()
            ' The server never answers /hang, so the request must give up by itself. The event is
            ' expected between 9 and 15 seconds after the request.
            Pump(Function() Heard.Count >= 1, 20)
            Assert.InRange((Now - Started).TotalSeconds, 9, 15)
            ' Contains rather than Equal, so any number of False results pass as long as no True
            ' arrives.
            Assert.Contains(False, Heard)
            Assert.DoesNotContain(True, Heard)
            Pump(Function() False, 1) ' the cancelled download ends before the next test's request
        End Using
    End Sub

    <Fact>
    Public Sub GetTextFromUrlReturnsServedTextOrEmpty()
        Using Server As New ListServer
            Server.Texts("/note.txt") = "some text"
            Assert.Equal("some text", GetTextFromUrl(Server.Address & "note.txt"))
        End Using
        ' FreePort's port is released at once, so nothing listens there and GetTextFromUrl is
        ' expected to return an empty string.
        Assert.Equal("", GetTextFromUrl("http://127.0.0.1:" & ListServer.FreePort() & "/note.txt"))
    End Sub

End Class
