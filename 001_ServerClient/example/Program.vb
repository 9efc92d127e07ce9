Imports ServerClient

''' <summary>
''' Example caller of ServerClient: "server PORT", "client HOST PORT [TEXT | @FILE]", "udp HOST PORT TEXT".
''' </summary>
Module Program

    ''' <summary>
    ''' Sessions accepted in server mode. Every access takes SyncLock on the list, because the
    ''' accept and shutdown handlers and Main's closing loop all touch it.
    ''' </summary>
    Private ReadOnly Clients As New List(Of VirtualClient)
    ''' <summary>
    ''' OnShutdown sets this event and it stays set. Client mode blocks on it so the process lives
    ''' until the partner goes away.
    ''' </summary>
    Private ReadOnly PartnerGone As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Numbers the saved files. Interlocked gives concurrent OnFile calls distinct values, so the
    ''' first file is received-1.bin and the next received-2.bin.
    ''' </summary>
    Private FileNumber As Integer = 0

    Function Main(ByVal args As String()) As Integer
        ' With no arguments the empty string reaches Case Else, which prints usage and returns 2.
        ' A known mode with too few arguments throws when args(1) or args(2) is read.
        Select Case If(args.Length > 0, args(0), "")
            Case "server"
                Dim listener As New ConnectionListener
                AddHandler listener.Event_AcceptedNewSession, AddressOf OnAccepted
                If Not listener.Initialize(CInt(args(1))) Then Return 1
                listener.StartListening()
                Console.WriteLine("listening on " & args(1) & ", Enter stops")
                Console.ReadLine()
                listener.StopListening()
                SyncLock Clients
                    ' A snapshot is iterated, so a shutdown handler that removes an entry does not
                    ' change the list mid-loop. SyncLock is reentrant on the same thread, so that
                    ' handler would not block here.
                    For Each client In Clients.ToArray()
                        client.Close()
                    Next
                End SyncLock
            Case "client"
                Dim client As VirtualClient = NewClient()
                client.Initialize(args(1), CInt(args(2)))
                client.Connect()
                If Not client.Started Then Return 1
                ' "@data.bin" loads data.bin. LoadFile fills bytes through its ByRef argument and
                ' returns False on failure, which gives exit code 1.
                If args.Length > 3 AndAlso args(3).StartsWith("@") Then
                    Dim bytes As Byte() = Nothing
                    If Not client.LoadFile(args(3).Substring(1), bytes) Then Return 1
                    client.SendFile(bytes)
                ElseIf args.Length > 3 Then
                    client.SendText(args(3))
                End If
                ' Without a text argument the client only prints what it receives until the
                ' partner shuts down.
                PartnerGone.WaitOne()
            Case "udp"
                Dim udp As New UdpVirtualClient
                AddHandler udp.EventDataReceived, Sub(ip As String, text As String) Console.WriteLine(ip & ": " & text)
                udp.Initialize()
                ' Listens and sends on the same port number, args(2), so replies from the host
                ' come back to this listener.
                udp.StartListening(CInt(args(2)))
                udp.SendTo(args(1), CInt(args(2)), args(3))
                ' Replies are printed only if they arrive within these 3 seconds, before Close.
                Threading.Thread.Sleep(3000)
                udp.Close()
            Case Else
                Console.WriteLine("usage: server PORT | client HOST PORT [TEXT | @FILE] | udp HOST PORT TEXT")
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Both modes share these three handlers, so accepted and outgoing sessions print and save data
    ''' the same way.
    ''' </summary>
    Private Function NewClient() As VirtualClient
        Dim client As New VirtualClient
        AddHandler client.Event_ReceivedTextData, AddressOf OnText
        AddHandler client.Event_ReceivedFileData, AddressOf OnFile
        AddHandler client.Event_PartnerShutdown, AddressOf OnShutdown
        Return client
    End Function

    Private Sub OnAccepted(ByRef socket As Net.Sockets.Socket)
        Dim client As VirtualClient = NewClient()
        ' A socket is tracked only if Initialize accepts it. It is added to Clients before Start,
        ' so a later shutdown finds it to remove.
        If client.Initialize(socket) Then
            SyncLock Clients
                Clients.Add(client)
            End SyncLock
            client.Start()
        End If
    End Sub

    Private Sub OnText(ByRef sender As VirtualClient, ByVal value As String)
        Console.WriteLine("text: " & value)
    End Sub

    Private Sub OnFile(ByRef sender As VirtualClient, ByVal value As Byte())
        Dim name As String = "received-" & Threading.Interlocked.Increment(FileNumber) & ".bin"
        If sender.SaveFile(name, value) Then Console.WriteLine("file: " & name & " " & value.Length & " bytes")
    End Sub

    Private Sub OnShutdown(ByRef sender As VirtualClient)
        SyncLock Clients
            Clients.Remove(sender)
        End SyncLock
        ' In server mode nothing waits on this event, so setting it has no effect there.
        PartnerGone.Set()
    End Sub

End Module
