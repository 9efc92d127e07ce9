Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Text
Imports ServerClient
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests across the assembly run one at a time, as the CollectionBehavior attribute sets, because
''' they share the screen, the registry, the UI thread and fixed ports such as 50000.
''' </summary>
Public Class ServerClientTests

    ''' <summary>One end of a session, with what it received.</summary>
    Private Class Peer
        ''' <summary>
        ''' WithEvents lets the Handles clauses below wire the events. Each received value goes into
        ''' a blocking collection, so the test thread can wait for it with a timeout.
        ''' </summary>
        Public WithEvents Client As New VirtualClient
        Public ReadOnly Texts As New BlockingCollection(Of String)
        Public ReadOnly Files As New BlockingCollection(Of Byte())
        Public ReadOnly Messages As New BlockingCollection(Of String)
        Public ReadOnly Shutdown As New Threading.ManualResetEventSlim
        Private Sub OnText(ByRef e As VirtualClient, value As String) Handles Client.Event_ReceivedTextData
            Texts.Add(value)
        End Sub
        Private Sub OnFile(ByRef e As VirtualClient, value As Byte()) Handles Client.Event_ReceivedFileData
            Files.Add(value)
        End Sub
        Private Sub OnShutdown(ByRef e As VirtualClient) Handles Client.Event_PartnerShutdown
            Shutdown.Set()
        End Sub
        Private Sub OnMessage(message As String) Handles Client.Event_OccurredMessage
            Messages.Add(message)
        End Sub
        Public Function NextText() As String
            Dim text As String = Nothing
            ' On timeout, text stays Nothing, so the caller's equality assert fails instead of the
            ' test hanging.
            Texts.TryTake(text, 5000)
            Return text
        End Function
    End Class

    ''' <summary>A listener on a free port whose accepted sockets become started sessions.</summary>
    Private Class Server
        Public WithEvents Listener As New ConnectionListener
        Public ReadOnly Accepted As New BlockingCollection(Of Peer)
        ''' <summary>
        ''' Each server takes its own free port when it is constructed, so tests do not collide on a
        ''' fixed one.
        ''' </summary>
        Public ReadOnly Port As Integer = FreePort()
        Public Sub New()
            Assert.True(Listener.Initialize(Port))
            Listener.StartListening()
        End Sub
        Private Sub OnAccepted(ByRef socket As Socket) Handles Listener.Event_AcceptedNewSession
            Dim peer As New Peer
            ' The accepted socket is wrapped and started before the test sees it, so it receives
            ' from the start.
            peer.Client.Initialize(socket)
            peer.Client.Start()
            Accepted.Add(peer)
        End Sub
        Public Function NextPeer() As Peer
            Dim peer As Peer = Nothing
            Assert.True(Accepted.TryTake(peer, 5000))
            Return peer
        End Function
    End Class

    Friend Shared Function FreePort() As Integer
        ' Port 0 lets the operating system choose a free port. The listener is stopped at once and
        ' only the number is kept.
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Private Shared Function Connect(server As Server) As Peer
        Dim peer As New Peer
        Assert.True(peer.Client.Initialize("127.0.0.1", server.Port))
        peer.Client.Connect()
        ' Connect leaves the client started, receiving without a separate Start call.
        Assert.True(peer.Client.Started)
        Return peer
    End Function

    Private Shared Function Frame(type As String, data As String) As Byte()
        ' The size is counted in UTF-8 bytes. For example, "one" as TEXT gives
        ' "[->S:]3[<-S:][->T:]TEXT[<-T:]one".
        Return Encoding.UTF8.GetBytes("[->S:]" & Encoding.UTF8.GetByteCount(data) & "[<-S:][->T:]" & type & "[<-T:]" & data)
    End Function

    <Fact>
    Public Sub ListenerHandsOverEveryConnection()
        Dim server As New Server
        Using first As New TcpClient("127.0.0.1", server.Port), second As New TcpClient("127.0.0.1", server.Port)
            ' Both connections are handed over, one peer each.
            server.NextPeer()
            server.NextPeer()
        End Using
        server.Listener.StopListening()
        Assert.False(server.Listener.IsRunning)
        ' After StopListening the port refuses connections. Initialize and StartListening on the
        ' same port then bring it back.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", server.Port).Close())
        Assert.True(server.Listener.Initialize(server.Port))
        server.Listener.StartListening()
        Using again As New TcpClient("127.0.0.1", server.Port)
            server.NextPeer()
        End Using
        server.Listener.StopListening()
    End Sub

    <Fact>
    Public Sub TextReachesPeerAndCloseIsSeenAsPartnerShutdown()
        Dim server As New Server
        Dim client As Peer = Connect(server)
        Dim accepted As Peer = server.NextPeer()
        ' In Japanese text the byte and character counts differ, so the round trip shows that the
        ' size is handled in bytes.
        client.Client.SendText("こんにちは 1")
        Assert.Equal("こんにちは 1", accepted.NextText())
        accepted.Client.SendText("back")
        Assert.Equal("back", client.NextText())
        client.Client.Close()
        ' Closing one end raises Event_PartnerShutdown on the other.
        Assert.True(accepted.Shutdown.Wait(5000))
        ' The same client object can be initialized and connected again after Close.
        Assert.True(client.Client.Initialize("127.0.0.1", server.Port))
        client.Client.Connect()
        server.NextPeer().Client.SendText("again")
        Assert.Equal("again", client.NextText())
        server.Listener.StopListening()
    End Sub

    <Fact>
    Public Sub FileArrivesByteForByteAndIsSaved()
        Dim server As New Server
        Dim client As Peer = Connect(server)
        Dim accepted As Peer = server.NextPeer()
        ' An upper bound of 70000 gives 70001 bytes, and the fixed seed makes the content the same
        ' on each run.
        Dim original(70000) As Byte
        Call New Random(7).NextBytes(original)
        Dim source As String = IO.Path.GetTempFileName(), target As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(source, original)
        Dim loaded As Byte() = Nothing
        Assert.True(client.Client.LoadFile(source, loaded))
        client.Client.SendFile(loaded)
        Dim received As Byte() = Nothing
        Assert.True(accepted.Files.TryTake(received, 10000))
        Assert.True(accepted.Client.SaveFile(target, received))
        Assert.Equal(original, IO.File.ReadAllBytes(target))
        ' LoadFile reports a missing file by returning False.
        Assert.False(client.Client.LoadFile(source & ".missing", loaded))
        server.Listener.StopListening()
    End Sub

    <Fact>
    Public Sub SeveralFramesInOneReadArriveInOrderAndAResetEndsTheSession()
        Dim server As New Server
        Using raw As New TcpClient("127.0.0.1", server.Port)
            Dim accepted As Peer = server.NextPeer()
            Dim bytes As New List(Of Byte)
            For Each item In {"one", "two", "three"}
                bytes.AddRange(Frame("TEXT", item))
            Next
            ' All three frames go out in one write, so a single read on the peer can hold all of
            ' them.
            raw.GetStream().Write(bytes.ToArray(), 0, bytes.Count)
            Assert.Equal({"one", "two", "three"}, {accepted.NextText(), accepted.NextText(), accepted.NextText()})
            ' Linger on with a zero timeout makes Close reset the connection instead of closing it
            ' gracefully.
            raw.Client.LingerState = New LingerOption(True, 0)
            raw.Client.Close()
            Assert.True(accepted.Shutdown.Wait(5000))
            ' A reset is reported as partner shutdown and leaves the peer uninitialized.
            Assert.False(accepted.Client.Initialized)
        End Using
        server.Listener.StopListening()
    End Sub

    <Fact>
    Public Sub FrameSplitOverSeveralReadsArrivesWhole()
        Dim server As New Server
        Using raw As New TcpClient("127.0.0.1", server.Port)
            ' NoDelay and the pauses send each piece as its own segment, so the peer reads the
            ' frame in parts.
            raw.NoDelay = True
            Dim accepted As Peer = server.NextPeer()
            Dim bytes As Byte() = Frame("TEXT", "split message")
            ' For "split message" (13 bytes) the frame is "[->S:]13[<-S:][->T:]TEXT[<-T:]split
            ' message". The cuts at 3, 18 and 29 fall inside "[->S:]", "[->T:]" and "[<-T:]".
            Dim cuts As Integer() = {0, 3, 18, 29, bytes.Length}
            For i As Integer = 1 To cuts.Length - 1
                raw.GetStream().Write(bytes, cuts(i - 1), cuts(i) - cuts(i - 1))
                Threading.Thread.Sleep(200)
            Next
            Assert.Equal("split message", accepted.NextText())
        End Using
        server.Listener.StopListening()
    End Sub

    <Fact>
    Public Sub MisuseIsReportedAsMessages()
        Dim messages As New List(Of String)
        Dim listener As New ConnectionListener
        AddHandler listener.Event_OccurredMessage, Sub(m) messages.Add(m)
        listener.StartListening()
        ' StartListening before Initialize does not throw. It reports a message that names
        ' Initialize.
        Assert.Contains(messages, Function(m) m.StartsWith("ConnectionListener/StartListening:") And m.Contains("Initialize"))
        Dim port As Integer = FreePort()
        Assert.True(listener.Initialize(port))
        ' A second Initialize on the same port still returns True but reports a message.
        Assert.True(listener.Initialize(port))
        Assert.Contains(messages, Function(m) m.StartsWith("ConnectionListener/Initialize:"))
        listener.StopListening()

        Dim server As New Server
        Dim client As Peer = Connect(server)
        ' Initialize on a client that is already connected also returns True and reports a
        ' message.
        Assert.True(client.Client.Initialize("127.0.0.1", server.Port))
        Assert.Contains(client.Messages, Function(m) m.StartsWith("VirtualClient/Initialize:"))
        client.Client.Close()
        server.Listener.StopListening()
    End Sub

    <Fact>
    Public Sub UdpDatagramIsReceivedWithSenderAddress()
        Dim received As New BlockingCollection(Of String)
        Dim udp As New UdpVirtualClient
        ' The handler gets the sender's address and the text.
        AddHandler udp.EventDataReceived, Sub(ip, text) received.Add(ip & "|" & text)
        udp.Initialize()
        Dim port As Integer = FreePort()
        udp.StartListening(port)
        ' The object sends to its own listening port on loopback.
        udp.SendTo("127.0.0.1", port, "状態?")
        Dim got As String = Nothing
        Assert.True(received.TryTake(got, 5000))
        Assert.Equal("127.0.0.1|状態?", got)
        udp.StopListening()
        udp.Close()
        ' Close leaves the client uninitialized.
        Assert.False(udp.Initialized)
    End Sub

End Class
