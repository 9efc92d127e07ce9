''' <summary>
''' Accepts incoming TCP connections on a chosen port and hands each accepted socket to subscribers
''' through Event_AcceptedNewSession. Initialize binds the socket to IP and the given port and
''' starts listening. StartListening then launches a background thread that begins one asynchronous
''' accept and blocks on an AutoResetEvent until AcceptCallback signals it, so only one accept is
''' pending at a time. StopListening ends that thread, closes the socket and replaces both with
''' fresh ones, after which Initialize must run again before StartListening. Failures inside
''' Initialize, the accept loop and the callback are caught and reported as text through
''' Event_OccurredMessage.
''' </summary>
Public Class ConnectionListener

    ' 定数定義
    Private Const PVC_CLASSNAME As String = "ConnectionListener"

    ' イベント定義
    Public Event Event_OccurredMessage(ByVal Message As String)
    Public Event Event_StartedListening()
    Public Event Event_StopedListening()
    ''' <summary>
    ''' Raised on the thread that completes the accept; this class keeps no reference to the socket,
    ''' so the handler owns it from then on.
    ''' </summary>
    Public Event Event_AcceptedNewSession(ByRef SessionSocket As Net.Sockets.Socket)

    ' プロパティ定義
    Public Property Initialized() As Boolean
        Get
            Return Me.pv_Initialized
        End Get
        Private Set(ByVal value As Boolean)
            Me.pv_Initialized = value
        End Set
    End Property
    Private pv_Initialized As Boolean

    Public Property IsRunning() As Boolean
        Get
            Return Me.pv_IsRunning
        End Get
        Private Set(ByVal value As Boolean)
            Me.pv_IsRunning = value
        End Set
    End Property
    Private pv_IsRunning As Boolean

    Public Property ListeningSocket() As Net.Sockets.Socket
        Get
            Return Me.pv_ListeningSocket
        End Get
        Set(ByVal value As Net.Sockets.Socket)
            Me.pv_ListeningSocket = value
        End Set
    End Property
    Private pv_ListeningSocket As Net.Sockets.Socket

    Public Property IP() As Net.IPAddress
        Get
            Return Me.pv_IP
        End Get
        Set(ByVal value As Net.IPAddress)
            Me.pv_IP = value
        End Set
    End Property
    Private pv_IP As Net.IPAddress
    Public ReadOnly Property Address() As String
        Get
            Return Me.pv_IP.ToString()
        End Get
    End Property

    Public Property Port() As Integer
        Get
            Return Me.pv_Port
        End Get
        Private Set(ByVal value As Integer)
            Me.pv_Port = value
        End Set
    End Property
    Private pv_Port As Integer

    ''' <summary>
    ''' Passed to Listen as the backlog, the number of pending connections the system may queue
    ''' before they are accepted; set to 100 by the constructor.
    ''' </summary>
    Public Property SameTimeConnectionLimit() As Integer
        Get
            Return Me.pv_SameTimeConnectionLimit
        End Get
        Private Set(ByVal value As Integer)
            Me.pv_SameTimeConnectionLimit = value
        End Set
    End Property
    Private pv_SameTimeConnectionLimit As Integer

    Public Property SocketAddress() As Net.IPEndPoint
        Get
            Return Me.pv_SocketAddress
        End Get
        Private Set(ByVal value As Net.IPEndPoint)
            Me.pv_SocketAddress = value
        End Set
    End Property
    Private pv_SocketAddress As Net.IPEndPoint

    Private pv_ListeningThread As System.Threading.Thread
    ''' <summary>
    ''' Created unsignaled; the accept loop resets it and waits on it, and AcceptCallback sets it
    ''' after each accept attempt so the loop can begin the next one.
    ''' </summary>
    Private pv_ListeningThreadSignal As New System.Threading.AutoResetEvent(False)

    Public Sub New()
        Me.Initialized = False
        Me.IsRunning = False
        Me.IP = Net.IPAddress.Any
        Me.ListeningSocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Me.Port = 0
        Me.SameTimeConnectionLimit = 100
        ' Created here but not started; StartListening starts it, and a thread can be started only
        ' once.
        Me.pv_ListeningThread = New System.Threading.Thread(AddressOf StartListeningMainProcess)
        With pv_ListeningThread
            .IsBackground = True
        End With
    End Sub
    Private Sub ConnectionListener_Event_OccurredMessage(ByVal Message As String) Handles Me.Event_OccurredMessage

    End Sub
    ''' <summary>
    ''' Port and SocketAddress are set, then Bind and Listen run. If Bind fails a message is raised
    ''' and Listen is still attempted; an exception from Listen goes to the outer catch and leaves
    ''' Initialized False, which is also the return value. When already initialized it only raises a
    ''' message and returns True.
    ''' </summary>
    Public Function Initialize(ByVal argPort As Integer) As Boolean
        If Me.Initialized = False Then
            Try
                Me.Port = argPort
                Me.SocketAddress = New System.Net.IPEndPoint(Me.IP, Me.Port)
                Try
                    Me.ListeningSocket.Bind(Me.SocketAddress)
                    ' Bind成功
                Catch ex As Exception
                    ' 失敗した場合、他のアプリケーションに専有されている可能性がある
                    RaiseEvent Event_OccurredMessage("ConnectionListener/StartListening:ポート" & Me.Port & "は、他のアプリケーションに専有されています。")
                End Try
                Me.ListeningSocket.Listen(Me.SameTimeConnectionLimit)
                Me.Initialized = True
            Catch ex As Exception
                RaiseEvent Event_OccurredMessage("ConnectionListener/Initialize:" & ex.Message)
            End Try
        Else
            RaiseEvent Event_OccurredMessage("ConnectionListener/Initialize:既に初期化が完了しています。")
        End If
        Return Me.Initialized
    End Function
    Public Sub StartListening()
        If Initialized = True Then
            If Me.IsRunning = False Then
                ' Set before the thread starts, so a second call at once sees it running.
                Me.IsRunning = True
                Me.pv_ListeningThread.Start()
                RaiseEvent Event_OccurredMessage("ConnectionListener/StartListening:リッスン処理を開始しました。")
                RaiseEvent Event_StartedListening()
            Else
                RaiseEvent Event_OccurredMessage("ConnectionListener/StartListening:動作中です。")
            End If
        Else
            RaiseEvent Event_OccurredMessage("ConnectionListener/StartListening:初期化が完了していません。(Initializeを実行して下さい)")
        End If
    End Sub
    Private Sub StartListeningMainProcess()
        Try
            ' The flag is checked again after each wake, once the previous accept has finished.
            While Me.IsRunning = True
                Me.pv_ListeningThreadSignal.Reset()
                RaiseEvent Event_OccurredMessage("ConnectionListener/StartListeningMainProcess:" & Now.ToString() & " Waiting for a connection...")
                ' The listener is passed as state so AcceptCallback reads it from AsyncState
                ' instead of the field.
                Me.ListeningSocket.BeginAccept(AddressOf AcceptCallback, Me.ListeningSocket)
                Me.pv_ListeningThreadSignal.WaitOne()
            End While
        Catch ex As Exception
            RaiseEvent Event_OccurredMessage("ConnectionListener/StartListeningMainProcess:" & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread when the accept completes or fails; EndAccept yields the
    ''' connected socket, which is handed straight to Event_AcceptedNewSession.
    ''' </summary>
    Private Sub AcceptCallback(ByVal argAsyncResult As IAsyncResult)
        Dim mySocket As Net.Sockets.Socket
        Dim myListener As Net.Sockets.Socket
        Try
            myListener = argAsyncResult.AsyncState
            mySocket = Nothing
            mySocket = myListener.EndAccept(argAsyncResult)
            RaiseEvent Event_OccurredMessage("ConnectionListener/AcceptCallback:" & Now.ToString() & " 新たな接続 ")
            RaiseEvent Event_AcceptedNewSession(mySocket)
        Catch ex As Exception
            RaiseEvent Event_OccurredMessage("ConnectionListener/AcceptCallback:" & ex.Message)
        End Try
        ' Set outside the Try so the loop wakes even when EndAccept throws; without it the
        ' listening thread would wait forever.
        Me.pv_ListeningThreadSignal.Set()
    End Sub
    ''' <summary>
    ''' Teardown order is: end the listening thread, close the socket, create fresh objects, clear
    ''' the flags. A failing Abort is swallowed so the rest still runs.
    ''' </summary>
    Public Sub StopListening()
        Try
            Me.pv_ListeningThread.Abort()
        Catch ex As Exception

        End Try
        ' Wait for the listening thread to end before the socket is closed under it. A thread that
        ' never started has nothing to wait for.
        If Me.pv_ListeningThread.IsAlive Then
            Me.pv_ListeningThread.Join()
        End If
        Me.ListeningSocket.Close()
        ' A closed socket cannot bind again and an ended thread cannot start again, so the next
        ' Initialize and StartListening get new ones.
        Me.ListeningSocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
        Me.pv_ListeningThread = New System.Threading.Thread(AddressOf StartListeningMainProcess)
        Me.pv_ListeningThread.IsBackground = True
        ' Cleared last, so both flags read False only after the new socket and thread are in
        ' place.
        Me.IsRunning = False
        Me.Initialized = False
        RaiseEvent Event_OccurredMessage("ConnectionListener/StopListening:リッスン処理を停止しました。再開時にはInitializeを行って下さい。")
        RaiseEvent Event_StopedListening()
    End Sub

End Class
