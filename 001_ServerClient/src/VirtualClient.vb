Option Strict On
Option Explicit On

Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Wraps one TCP session in three background threads. A receive loop posts one asynchronous read at
''' a time and accumulates the bytes. A catching loop raises text or file events for frames parsed
''' from those bytes. A send loop writes queued frames. Each frame is "[-&gt;S:]", the payload's
''' byte count in decimal, "[&lt;-S:][-&gt;T:]", a type name, "[&lt;-T:]", then the payload. Calls
''' go Initialize, then Connect (or Start for an already connected socket), then SendText or
''' SendFile, then Close. After Close a new Initialize is needed, because a Thread object can only
''' be started once.
''' </summary>
Public Class VirtualClient
    '-----<定数実態>-----

    Private Const PVC_CLASSNAME As String = "VirtualClient"
    ''' <summary>
    ''' This is an upper bound, not a length: New Byte(PVC_BINARYSESSIONSIZE) gives a 1024-byte
    ''' receive buffer, so a 1500-byte frame arrives in at least two callbacks.
    ''' </summary>
    Private Const PVC_BINARYSESSIONSIZE As Integer = 1023

#Region "受信データ格納クラス"
    ''' <summary>
    ''' One parsed frame: the type name taken from between the type markers, and exactly as many
    ''' payload bytes as the size header announced.
    ''' </summary>
    Public Class ReceiveData
        Public Type As String
        Public Bytes As Byte()

        ''' <summary>
        ''' The copy shares the original's Bytes array, since assigning an array copies only its
        ''' reference; changing an element through one is seen through the other.
        ''' </summary>
        Public Function Clone() As ReceiveData
            Dim RetVal As New ReceiveData
            With RetVal
                .Type = Type
                .Bytes = Bytes
            End With
            Return RetVal
        End Function

    End Class
#End Region

    '-----<プロパティ実体>-----

    '状態
    Private pv_Initialized As Boolean
    ''' <summary>
    ''' Set by Start before the worker threads run and cleared by Close; SendText and SendFile
    ''' silently drop data while it is False.
    ''' </summary>
    Private pv_Started As Boolean
    Private pv_MyIP As IPAddress
    ''' <summary>
    ''' Zero after construction; Initialize sets it to the partner's remote port or to the port to
    ''' connect to.
    ''' </summary>
    Private pv_Port As Integer
    Private pv_PartnerIP As IPAddress

    'セッション関連
    Private pv_SocketAddress As IPEndPoint
    ''' <summary>
    ''' Holds either the already connected socket handed to Initialize or a new IPv4 TCP socket;
    ''' Close sets it to Nothing.
    ''' </summary>
    Private pv_SessionSocket As Socket

    '受信関連

    '受信開始指示スレッド処理スレッド
    Private pv_ReceivingThread As Thread
    '受信開始イベント
    Private pv_ReceivingSignal As AutoResetEvent
    'スレッド処理動作中フラグ
    Private pv_ReceiveProcessIsRunning As Boolean

    'データ受信用バッファ
    Private pv_ReceiveBuffer As Byte()
    'データ受信用ストリーム
    Private pv_ReceivedData As IO.MemoryStream

    '受信データからの切り出し関連

    '受信データ切り出しスレッド処理スレッド
    Private pv_CatchingThread As Thread
    '受信データ切り出し開始イベント
    Private pv_CatchingSignal As AutoResetEvent
    'スレッド処理動作中フラグ
    Private pv_CatchingProcessIsRunning As Boolean

    '受信データキュー
    Private pv_CatchedDataQueue As Queue(Of ReceiveData)

    '送信関連

    '送信処理スレッド
    Private pv_SendingThread As Thread
    '送信イベント
    Private pv_SendingSignal As AutoResetEvent
    'スレッド処理動作中フラグ
    Private pv_SendingProcessIsRunning As Boolean

    '送信データキュー
    Private pv_SendingDataQueue As Queue(Of Byte())


    '-----<イベント実体>-----

    'メッセージ発行イベント
    Public Event Event_OccurredMessage(Message As String)
    'テキスト受信イベント
    Public Event Event_ReceivedTextData(ByRef e As VirtualClient, value As String)
    'ファイル受信イベント
    Public Event Event_ReceivedFileData(ByRef e As VirtualClient, value As Byte())
    '相手先切断イベント
    Public Event Event_PartnerShutdown(ByRef e As VirtualClient)

    '-----<プロパティ>-----

    '状態
    Public Property Initialized As Boolean
        Get
            ' Every public operation checks Initialized as its gate, and Close clears it first so
            ' that late socket callbacks do not run Close a second time.
            Return pv_Initialized
        End Get
        Set(value As Boolean)
            pv_Initialized = value
        End Set
    End Property
    Public Property MyIP As IPAddress
        Get
            Return pv_MyIP
        End Get
        Set(value As IPAddress)
            pv_MyIP = value
        End Set
    End Property
    Public Property Started As Boolean
        Get
            Return pv_Started
        End Get
        Set(value As Boolean)
            pv_Started = value
        End Set
    End Property
    Public Property Port As Integer
        Get
            Return pv_Port
        End Get
        Set(value As Integer)
            pv_Port = value
        End Set
    End Property
    Public Property PartnerIP As IPAddress
        Get
            Return pv_PartnerIP
        End Get
        Set(value As IPAddress)
            pv_PartnerIP = value
        End Set
    End Property

    'セッション関連
    Public Property SocketAddress As IPEndPoint
        Get
            Return pv_SocketAddress
        End Get
        Set(value As IPEndPoint)
            pv_SocketAddress = value
        End Set
    End Property
    Public Property SessionSocket As Socket
        Get
            Return pv_SessionSocket
        End Get
        Set(value As Socket)
            pv_SessionSocket = value
        End Set
    End Property

    '受信関連
    Public Property ReceiveProcessIsRunning As Boolean
        Get
            Return pv_ReceiveProcessIsRunning
        End Get
        Set(value As Boolean)
            pv_ReceiveProcessIsRunning = value
        End Set
    End Property
    Public Property ReceiveBuffer As Byte()
        Get
            Return pv_ReceiveBuffer
        End Get
        Set(value As Byte())
            pv_ReceiveBuffer = value
        End Set
    End Property

    '受信データからの切り出し関連
    Public Property ReceivedData As IO.MemoryStream
        Get
            Return pv_ReceivedData
        End Get
        Set(value As IO.MemoryStream)
            pv_ReceivedData = value
        End Set
    End Property
    Public Property CatchingProcessIsRunning As Boolean
        Get
            Return pv_CatchingProcessIsRunning
        End Get
        Set(value As Boolean)
            pv_CatchingProcessIsRunning = value
        End Set
    End Property
    Public Property CatchedDataQueue As Queue(Of ReceiveData)
        Get
            Return pv_CatchedDataQueue
        End Get
        Set(value As Queue(Of ReceiveData))
            pv_CatchedDataQueue = value
        End Set
    End Property

    '送信関連
    Public Property SendingProcessIsRunning As Boolean
        Get
            Return pv_SendingProcessIsRunning
        End Get
        Set(value As Boolean)
            pv_SendingProcessIsRunning = value
        End Set
    End Property
    Public Property SendingDataQueue As Queue(Of Byte())
        Get
            Return pv_SendingDataQueue
        End Get
        Set(value As Queue(Of Byte()))
            pv_SendingDataQueue = value
        End Set
    End Property

    Public Sub New()
        Initialized = False
        Started = False
        Me.MyIP = GetIPAddress(UCase(Environment.MachineName))
        ' Assigning Nothing to an Integer gives 0, so Port reads 0 until Initialize runs.
        Port = Nothing
    End Sub

    Private Sub Client_Event_OccurredMessage(Message As String) Handles Me.Event_OccurredMessage
        '何もする必要ない
    End Sub

    ''' <summary>
    ''' クライアントの初期化
    ''' </summary>
    ''' <param name="argSocket">既に接続が完了しているセッションソケット</param>
    ''' <returns>初期化処理に成功した場合は[True]を、それ以外の場合は[False]を返す</returns>
    ''' <remarks></remarks>
    Public Function Initialize(ByRef argSocket As Socket) As Boolean
        ' A second call on an initialized client changes nothing, reports a message and still
        ' returns True.
        If Not Me.Initialized Then
            Try
                ' The socket must already be connected, since RemoteEndPoint supplies the partner
                ' address and port; callers then use Start, because Connect only reports that the
                ' socket is already connected.
                SessionSocket = argSocket
                SocketAddress = CType(SessionSocket.RemoteEndPoint, IPEndPoint)
                Port = SocketAddress.Port
                PartnerIP = SocketAddress.Address

                ' All three workers are built but not started; IsBackground lets the process exit
                ' while they wait on their signals. Any exception leaves Initialized False, so the
                ' method returns False.
                ReceiveProcessIsRunning = False
                ' Each Initialize replaces the buffer, stream, queues, signals and threads, which
                ' is what lets a closed client be initialized and started again.
                ReceiveBuffer = New Byte(PVC_BINARYSESSIONSIZE) {}
                ReceivedData = New IO.MemoryStream
                pv_ReceivingSignal = New AutoResetEvent(False)
                pv_ReceivingThread = New Thread(AddressOf StartReceivingMainProcess)
                With pv_ReceivingThread
                    .IsBackground = True
                End With

                CatchingProcessIsRunning = False
                CatchedDataQueue = New Queue(Of ReceiveData)
                pv_CatchingSignal = New AutoResetEvent(False)
                pv_CatchingThread = New Thread(AddressOf StartCatchingMainProcess)
                With pv_CatchingThread
                    .IsBackground = True
                End With

                SendingProcessIsRunning = False
                SendingDataQueue = New Queue(Of Byte())
                pv_SendingSignal = New AutoResetEvent(False)
                pv_SendingThread = New Thread(AddressOf StartSendingMainProcess)
                With pv_SendingThread
                    .IsBackground = True
                End With

                Initialized = True

            Catch ex As Exception
                RaiseEvent Event_OccurredMessage("VirtualClient/Initialize:" & ex.Message)
            End Try
        Else
            RaiseEvent Event_OccurredMessage("VirtualClient/Initialize:既に初期化が完了しています。")
        End If
        Return Initialized
    End Function

    ''' <summary>
    ''' 該当サーバへ接続するためのセッションを開始する
    ''' </summary>
    ''' <param name="argAddress">接続先IPアドレス等(ホスト名・IPv4が使用可能)</param>
    ''' <param name="argPort">接続先ポート番号</param>
    ''' <returns>初期化処理に成功した場合は[True]を、それ以外の場合は[False]を返す</returns>
    ''' <remarks></remarks>
    Public Function Initialize(argAddress As String, argPort As Integer) As Boolean
        If Not Me.Initialized Then
            Try
                ' Creates an unconnected IPv4 TCP socket; the connection itself happens in
                ' Connect, which also starts the workers.
                SessionSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                Port = argPort
                ' The address may be an IPv4 literal or a host name.
                PartnerIP = GetIPAddress(argAddress)
                SocketAddress = New IPEndPoint(PartnerIP, Port)

                ' Same worker setup as in the overload that takes a connected socket.
                ReceiveProcessIsRunning = False
                ReceiveBuffer = New Byte(PVC_BINARYSESSIONSIZE) {}
                ReceivedData = New IO.MemoryStream
                pv_ReceivingSignal = New AutoResetEvent(False)
                pv_ReceivingThread = New Thread(AddressOf StartReceivingMainProcess)
                With pv_ReceivingThread
                    .IsBackground = True
                End With

                CatchingProcessIsRunning = False
                CatchedDataQueue = New Queue(Of ReceiveData)
                pv_CatchingSignal = New AutoResetEvent(False)
                pv_CatchingThread = New Thread(AddressOf StartCatchingMainProcess)
                With pv_CatchingThread
                    .IsBackground = True
                End With

                SendingProcessIsRunning = False
                SendingDataQueue = New Queue(Of Byte())
                pv_SendingSignal = New AutoResetEvent(False)
                pv_SendingThread = New Thread(AddressOf StartSendingMainProcess)
                With pv_SendingThread
                    .IsBackground = True
                End With

                Initialized = True

            Catch ex As Exception
                RaiseEvent Event_OccurredMessage("VirtualClient/Initialize:" & ex.Message)
            End Try
        Else
            RaiseEvent Event_OccurredMessage("VirtualClient/Initialize:既に初期化が完了しています。")
        End If
        Return Initialized
    End Function

    ''' <summary>
    ''' 名前解決処理
    ''' </summary>
    ''' <param name="argAddress">サーバーが所在しているコンピュータ</param>
    ''' <returns>アドレスを名前解決できた場合、そのIPアドレスオブジェクトを返す。</returns>
    ''' <remarks></remarks>
    Private Function GetIPAddress(argAddress As String) As IPAddress
        Dim RetVal As IPAddress = IPAddress.Any
        Try
            'IPAddressへの変換を試みる
            If Not IPAddress.TryParse(argAddress, RetVal) Then
                'IPv4アドレスへの名前解決を試みる
                Dim HostInfo As IPHostEntry
                ' Only reached when the text is not an IP literal. The DNS entries are scanned in
                ' order and the first InterNetwork (IPv4) address wins, so IPv6 entries are
                ' skipped. A lookup error is reported through Event_OccurredMessage instead of
                ' being thrown.
                HostInfo = Dns.GetHostEntry(argAddress)
                For Each TmpAddr As IPAddress In HostInfo.AddressList
                    If TmpAddr.AddressFamily = AddressFamily.InterNetwork Then
                        RetVal = TmpAddr
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            RaiseEvent Event_OccurredMessage("GetIPAddressError: 「" & argAddress & "」からIPアドレスへ変換できません。")
        End Try
        Return RetVal
    End Function

    ''' <summary>
    ''' 該当サーバへの接続
    ''' </summary>
    ''' <remarks>
    ''' Initializeが成功していない場合は実行できず、Event_OccurredMessageが発生する。
    ''' 既に接続が完了しているソケットの場合は接続はしない。
    ''' </remarks>
    Public Sub Connect()
        If Me.Initialized Then
            If Not SessionSocket.Connected Then
                Try
                    ' Blocks until the TCP connection succeeds or fails, and Start runs only on
                    ' success. A failure is only reported, and Initialized stays True.
                    SessionSocket.Connect(SocketAddress)
                    Start()
                Catch ex As Exception
                    RaiseEvent Event_OccurredMessage("VirtualClient/Connect:接続処理が失敗しました。/" & ex.Message)
                End Try
            Else
                RaiseEvent Event_OccurredMessage("VirtualClient/Connect:既に接続が完了しています。")
            End If
        Else
            RaiseEvent Event_OccurredMessage("VirtualClient/Connect:初期化が未完了です。")
        End If
    End Sub

    ''' <summary>
    ''' 該当サーバへの 送・受信及びコマンド受信処理を開始する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Start()
        ' Started is set before the threads start, so a second Start returns without touching
        ' them; this matters because Thread.Start throws on a thread already started.
        If Me.Initialized = True And SessionSocket.Connected And Not Started Then
            Started = True
            '受信処理開始
            StartReceiving()
            StartCatchingReceivedData()
            StartSendingProcess()
        End If
    End Sub

    ''' <summary>
    ''' 該当サーバーとの 送・受信及びコマンド受信処理を終了する
    ''' </summary>
    ''' <remarks>
    ''' Initializeが成功していない場合は実行できず、Event_OccurredMessageが発生する。
    ''' </remarks>
    Public Sub Close()
        If Me.Initialized Then
            Try
                ' Cleared first, so the receive callback that the close wakes does not take it for
                ' the partner's shutdown.
                Initialized = False
                Started = False
                ' A socket that the partner reset is no longer connected, but it is still closed
                ' and the threads are still stopped.
                If SessionSocket.Connected Then
                    ' Shutdown tells the partner that this side is finished before Close releases
                    ' the socket.
                    SessionSocket.Shutdown(SocketShutdown.Both)
                Else
                    RaiseEvent Event_OccurredMessage("VirtualClient/Close:既に切断されています。")
                End If
                SessionSocket.Close()
                ' Each worker loop tests its flag after its WaitOne returns, so clearing the flag
                ' and then setting the signal lets all three loops end.
                ReceiveProcessIsRunning = False
                pv_ReceivingSignal.Set()
                CatchingProcessIsRunning = False
                pv_CatchingSignal.Set()
                SendingProcessIsRunning = False
                pv_SendingSignal.Set()

                SessionSocket = Nothing

                RaiseEvent Event_OccurredMessage("VirtualClient/Close:切断処理が完了しました。")
            Catch ex As Exception
                RaiseEvent Event_OccurredMessage("VirtualClient/Close:切断処理が失敗しました。/" & ex.Message)
            End Try
        Else
            RaiseEvent Event_OccurredMessage("VirtualClient/Close:初期化が未完了です。")
        End If
    End Sub

#Region "クライアントコマンドの受信パート"

    ''' <summary>
    ''' 受信処理をスレッドで開始する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartReceiving()
        If Me.Initialized Then
            If Not ReceiveProcessIsRunning Then
                ' Only starts the thread object built by Initialize; ReceiveProcessIsRunning
                ' becomes True inside the thread, not here.
                pv_ReceivingThread.Start()
                RaiseEvent Event_OccurredMessage("VirtualClient/StartReceiving:受信処理を開始しました。")
            Else
                RaiseEvent Event_OccurredMessage("VirtualClient/StartReceiving:動作中です。")
            End If
        Else
            RaiseEvent Event_OccurredMessage("VirtualClient/StartReceiving:初期化が完了していません。(Initializeを実行して下さい)")
        End If

    End Sub

    Private Sub StartReceivingMainProcess()
        ReceiveProcessIsRunning = True
        Try
            Do While ReceiveProcessIsRunning
                ' The order Reset, BeginReceive, WaitOne keeps exactly one read outstanding. The
                ' callback copies ReceiveBuffer out before it sets the signal, and only then is
                ' the next read posted into the same buffer.
                pv_ReceivingSignal.Reset()
                RaiseEvent Event_OccurredMessage("VirtualClient/StartReceivingMainProcess:" & Now.ToString & " Waiting for receiving...")
                '受信待機
                SessionSocket.BeginReceive(ReceiveBuffer, 0, ReceiveBuffer.Length, SocketFlags.None, AddressOf ReceiveDataCallback, SessionSocket)
                ' Close also wakes this wait, and the loop condition then ends the thread.
                pv_ReceivingSignal.WaitOne()
            Loop
        Catch ex As Exception
            RaiseEvent Event_OccurredMessage("VirtualClient/StartReceivingMainProcess:" & ex.Message)
        End Try
        RaiseEvent Event_OccurredMessage("VirtualClient/StartReceivingMainProcess:受信スレッド終了")
    End Sub

    Private Sub ReceiveDataCallback(argAsyncResult As IAsyncResult)
        ' The socket travels as the async state, so the callback can tell a read on the current
        ' session socket from one on a socket that Close has already dropped.
        Dim ClientSocket As Socket = CType(argAsyncResult.AsyncState, Socket)
        Dim ReceivedSize As Integer = 0
        Try
            ' EndReceive returns how many bytes landed in ReceiveBuffer; zero means the partner
            ' closed its side.
            ReceivedSize = ClientSocket.EndReceive(argAsyncResult)
            If ReceivedSize > 0 Then
                ' Bytes accumulate in ReceivedData across callbacks, and parsing waits until
                ' Available reports nothing more already waiting. For example, if all of a
                ' 1500-byte frame has arrived, this callback gets 1024 bytes with Available at
                ' 476; the next callback appends the 476 and parses.
                ReceivedData.Write(ReceiveBuffer, 0, ReceivedSize)
                If ClientSocket.Available = 0 Then
                    ' DataPreparation queues every complete frame and returns the unparsed tail.
                    ' The stream is replaced and refilled with that tail, so the next callback
                    ' completes a frame that was split across reads.
                    Dim tmpReceivedData() As Byte = DataPreparation(ReceivedData.ToArray)
                    ReceivedData.Close()
                    ReceivedData = New IO.MemoryStream

                    If tmpReceivedData.Count > 0 Then
                        ReceivedData.Write(tmpReceivedData, 0, tmpReceivedData.Length)
                    End If
                    ' Wakes the catching thread even when no frame was complete; it then finds the
                    ' queue empty and waits again.
                    pv_CatchingSignal.Set()

                End If
            Else
                'ソケットは開いてるけど何も受信してない場合はソケットが閉じられていると判断
                RaiseEvent Event_OccurredMessage("VirtualClient/ReceiveDataCallback:切断されました。")
                ' Only the session's own socket, and only when Close has not run already.
                If Me.Initialized AndAlso ClientSocket Is SessionSocket Then
                    Close()
                    RaiseEvent Event_PartnerShutdown(Me)
                End If
            End If
        Catch ex As Exception
            '予防的交通事故対策
            RaiseEvent Event_OccurredMessage("VirtualClient/ReceiveDataCallback:閉じました。")
            ' EndReceive throws when the socket was reset or closed. If Close has already run,
            ' Initialized is False and nothing more happens here.
            If Me.Initialized AndAlso ClientSocket Is SessionSocket Then
                Close()
                RaiseEvent Event_PartnerShutdown(Me)
            End If
        End Try
        ' Always signals, so the receive loop either posts the next read or, after Close, exits.
        pv_ReceivingSignal.Set()
    End Sub

    ''' <summary>
    ''' 受信データの受信状況を確認してコマンドが揃っていればキューに追加
    ''' </summary>
    ''' <param name="argBytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DataPreparation(ByRef argBytes As Byte()) As Byte()
        ' Each call parses the first frame in argBytes. It returns argBytes unchanged when a
        ' header is incomplete, the size is not numeric or the payload has not fully arrived, so
        ' the caller keeps every byte for the next read.
        Dim RetVal As Byte() = argBytes
        Dim tmpSize As Integer = -1
        Dim tmpType As String = ""

        'データのサイズを特定
        Dim SearchStartPoint As Integer = SearchStartPointFromBytes(argBytes, Encoding.UTF8.GetBytes("[->S:]"))
        If SearchStartPoint > 0 Then
            Dim SearchEndPoint As Integer = SearchEndPointFromBytes(argBytes, Encoding.UTF8.GetBytes("[<-S:]"))
            If SearchEndPoint > 0 Then
                Dim SrcStr As String = Encoding.UTF8.GetString(GetByteData(argBytes, SearchStartPoint, SearchEndPoint))
                If IsNumeric(SrcStr) Then
                    tmpSize = CInt(SrcStr)
                End If
            End If
        End If

        'データの種類を特定
        If Not tmpSize < 0 Then
            ' In the same example "[->T:]" ends at 18 and "[<-T:]" starts at 23, so the type is
            ' bytes 19 to 22, "TEXT".
            SearchStartPoint = SearchStartPointFromBytes(argBytes, Encoding.UTF8.GetBytes("[->T:]"))
            If SearchStartPoint > 0 Then
                Dim SearchEndPoint As Integer = SearchEndPointFromBytes(argBytes, Encoding.UTF8.GetBytes("[<-T:]"))
                If SearchEndPoint > 0 Then
                    Dim SrcStr As String = Encoding.UTF8.GetString(GetByteData(argBytes, SearchStartPoint, SearchEndPoint))
                    tmpType = SrcStr

                    'データの切り出し
                    SearchStartPoint = SearchStartPointFromBytes(argBytes, Encoding.UTF8.GetBytes("[<-T:]"))
                    ' The payload starts right after the first "[<-T:]", index 29 in the example,
                    ' and spans tmpSize bytes: 29 to 33, "hello". A payload that is not fully
                    ' there comes back empty, fails the count check and is not queued. A size of 0
                    ' yields an empty slice, which is queued.
                    Dim tmpByteData() As Byte = GetByteData(argBytes, SearchStartPoint, SearchStartPoint + tmpSize - 1)
                    If Not tmpByteData.Count = tmpSize Then
                    Else
                        'サイズチェックに問題が無ければデータを処理キューに格納する
                        Dim NewItem As New ReceiveData
                        With NewItem
                            .Type = tmpType
                            .Bytes = tmpByteData
                        End With
                        ' Locked because the catching thread drains this queue on its own thread.
                        SyncLock CatchedDataQueue
                            CatchedDataQueue.Enqueue(NewItem)
                        End SyncLock
                        ' Recurses on the bytes after the payload (from index 34, which is empty
                        ' in the example), so several frames in one read are all queued. The
                        ' innermost call's result is the unconsumed tail.
                        RetVal = DataPreparation(NewByteData(argBytes, SearchStartPoint + tmpSize))
                    End If
                End If
            End If
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the index just past the first full occurrence of argDivision, or -1. On a first-byte
    ''' match RetVal starts at i + 1 and gains argDivision.Count - 1 once every byte matches; a
    ''' six-byte marker at index 0 gives 0 + 1 + 5 = 6. A mismatch resets RetVal to -1 and the scan
    ''' goes on.
    ''' </summary>
    Private Function SearchStartPointFromBytes(ByRef argBytes As Byte(), ByRef argDivision As Byte()) As Integer
        Dim RetVal As Integer = -1
        Dim i As Integer, i2 As Integer

        For i = 0 To argBytes.Count - 1
            '先頭の1byteが合致した場合
            If argBytes(i) = argDivision(0) Then
                RetVal = i + 1

                'それ以降の合致状況をチェック
                For i2 = 1 To argDivision.Count - 1
                    If i + i2 <= argBytes.Count - 1 Then
                        If argBytes(i + i2) = argDivision(i2) Then
                            '最後まで合致した場合はポイントを加算（i + (argDivision.size-1)にするので-1する）
                            If i2 = argDivision.Count - 1 Then
                                RetVal += i2
                                Exit For
                            End If
                        Else
                            '合致しない部分が発見されたので不一致とみなしてbreak
                            RetVal = -1
                            Exit For
                        End If
                    End If
                Next
                If Not RetVal < 0 Then
                    '検索成功が成立していればbreak
                    Exit For
                End If
            Else
                RetVal = -1
            End If
        Next

        Return RetVal
    End Function
    ''' <summary>
    ''' Returns the index just before the first full occurrence of argDivision (i - 1), or -1. For
    ''' example, "[&lt;-S:]" at index 7 gives 6.
    ''' </summary>
    Private Function SearchEndPointFromBytes(ByRef argBytes As Byte(), ByRef argDivision As Byte()) As Integer
        Dim RetVal As Integer = -1
        Dim i As Integer, i2 As Integer

        For i = 0 To argBytes.Count - 1
            '先頭の1byteが合致した場合
            If argBytes(i) = argDivision(0) Then

                'それ以降の合致状況をチェック
                For i2 = 1 To argDivision.Count - 1
                    If i + i2 <= argBytes.Count - 1 Then
                        If argBytes(i + i2) = argDivision(i2) Then
                            '最後まで合致した場合はポイントを算出
                            If i2 = argDivision.Count - 1 Then
                                RetVal = i - 1
                                Exit For
                            End If
                        Else
                            '合致しない部分が発見されたので不一致とみなしてbreak
                            Exit For
                        End If
                    End If
                Next
                If Not RetVal < 0 Then
                    '検索成功が成立していればbreak
                    Exit For
                End If

            End If
        Next

        Return RetVal
    End Function

    ''' <summary>
    ''' Byte配列から必要な部分を切り出して返すメソッド
    ''' </summary>
    ''' <param name="argBytes">対象とするByte配列</param>
    ''' <param name="argStart">切り出し開始位置</param>
    ''' <param name="argEnd">切り出し終了位置</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetByteData(ByRef argBytes As Byte(), argStart As Integer, argEnd As Integer) As Byte()
        ' An inclusive slice from argStart to argEnd. If argEnd is past the last index, the result
        ' is an empty array instead of an exception; if argEnd is below argStart, the result is
        ' also empty.
        Dim RetVal As New List(Of Byte)
        Dim i As Integer
        RetVal.Clear()

        If argEnd <= argBytes.Count - 1 Then
            For i = argStart To argEnd
                RetVal.Add(argBytes(i))
            Next
        End If

        Return RetVal.ToArray
    End Function

    ''' <summary>
    ''' Byte配列から必要な部分を残した新しいByte配列を生成して返すメソッド
    ''' </summary>
    ''' <param name="argBytes">対象とするByte配列</param>
    ''' <param name="argEnd">残される部分の先頭</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NewByteData(ByRef argBytes As Byte(), argEnd As Integer) As Byte()
        ' Copies from argEnd to the end of the array; an argEnd at or past the length gives an
        ' empty array.
        Dim RetVal As New List(Of Byte)
        Dim i As Integer
        RetVal.Clear()

        If argEnd <= argBytes.Count - 1 Then
            For i = argEnd To argBytes.Count - 1
                RetVal.Add(argBytes(i))
            Next
        End If

        Return RetVal.ToArray
    End Function

    ''' <summary>
    ''' 受信データからデータを切り出し処理をスレッドで開始する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartCatchingReceivedData()
        If Me.Initialized Then
            If Not CatchingProcessIsRunning Then
                pv_CatchingThread.Start()
                RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingReceivedData:受信データ処理を開始しました。")
            Else
                RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingReceivedData:動作中です。")
            End If
        Else
            RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingReceivedData:初期化が完了していません。(Initializeを実行して下さい)" & Initialized)
        End If
    End Sub

    Private Sub StartCatchingMainProcess()
        ' The queue is drained before the first wait, so frames queued before the thread started
        ' are still delivered. Handlers run on this thread while the lock on CatchedDataQueue is
        ' held, so the receive callback's Enqueue waits until they return.
        CatchingProcessIsRunning = True
        Try
            Do While CatchingProcessIsRunning
                pv_CatchingSignal.Reset()

                'データキューの内容の処理
                SyncLock CatchedDataQueue
                    Dim WK_Item As ReceiveData
                    Do While CatchedDataQueue.Count > 0
                        WK_Item = CatchedDataQueue.Dequeue
                        Try
                            ' Only TEXT, decoded as UTF-8, and FILE raise events; other types are
                            ' dequeued and dropped. A handler exception is reported per item, so
                            ' the remaining items are still delivered.
                            Select Case WK_Item.Type
                                Case "TEXT"
                                    RaiseEvent Event_ReceivedTextData(Me, Encoding.UTF8.GetString(WK_Item.Bytes))
                                Case "FILE"
                                    RaiseEvent Event_ReceivedFileData(Me, WK_Item.Bytes)
                            End Select

                        Catch ex As Exception
                            RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingMainProcess:" & ex.Message)
                        End Try
                    Loop
                End SyncLock
                pv_CatchingSignal.WaitOne()
            Loop
        Catch ex As Exception
            RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingMainProcess:" & ex.Message)
        End Try
        RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingMainProcess:受信データ処理スレッド終了")
    End Sub

#End Region

#Region "クライアントコマンドの送信パート"


    ''' <summary>
    ''' 送信データ処理をスレッドで開始する
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartSendingProcess()
        If Me.Initialized Then
            If Not SendingProcessIsRunning Then
                pv_SendingThread.Start()
                RaiseEvent Event_OccurredMessage("VirtualClient/StartSendingProcess:送信処理を開始しました。")
            Else
                RaiseEvent Event_OccurredMessage("VirtualClient/StartSendingProcess:動作中です。")
            End If
        Else
            RaiseEvent Event_OccurredMessage("VirtualClient/StartSendingProcess:初期化が完了していません。(Initializeを実行して下さい)" & Initialized)
        End If
    End Sub

    Private Sub StartSendingMainProcess()
        ' Each queued frame goes out whole through a blocking Send under the queue lock, so
        ' SendText and SendFile wait for the lock while a send is in progress. An exception leaves
        ' the loop and ends the thread.
        SendingProcessIsRunning = True
        Try
            Do While SendingProcessIsRunning
                pv_SendingSignal.Reset()

                'データキューの内容の処理
                SyncLock SendingDataQueue
                    Do While SendingDataQueue.Count > 0
                        SessionSocket.Send(SendingDataQueue.Dequeue)
                    Loop
                End SyncLock
                pv_SendingSignal.WaitOne()
            Loop
        Catch ex As Exception
            RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingMainProcess:" & ex.Message)
        End Try
        RaiseEvent Event_OccurredMessage("VirtualClient/StartCatchingMainProcess:受信データ処理スレッド終了")
    End Sub

    Public Sub SendText(ByVal value As String)
        If Started Then
            ' The size header counts UTF-8 bytes, not characters: "あ" is 3 bytes, so its frame is
            ' "[->S:]3[<-S:][->T:]TEXT[<-T:]あ". Text is dropped without a message while Started is
            ' False.
            Dim TextByteCount As Integer = Encoding.UTF8.GetBytes(value).Count
            Dim SrcBytes As Byte() = Encoding.UTF8.GetBytes("[->S:]" & TextByteCount & "[<-S:][->T:]TEXT[<-T:]" & value)
            SyncLock SendingDataQueue
                SendingDataQueue.Enqueue(SrcBytes)
            End SyncLock
            pv_SendingSignal.Set()
        End If
    End Sub

    Public Sub SendFile(ByRef argFileBytes As Byte())
        If Started Then
            ' The header and the raw file bytes are copied into one array, so the frame goes out
            ' in a single Send. A 10-byte file gets a 30-byte header and a 40-byte frame.
            Dim tmpBytes As Byte() = Encoding.UTF8.GetBytes("[->S:]" & argFileBytes.Length & "[<-S:][->T:]FILE[<-T:]")
            Dim SrcBytes(tmpBytes.Length + argFileBytes.Length - 1) As Byte
            tmpBytes.CopyTo(SrcBytes, 0)
            argFileBytes.CopyTo(SrcBytes, tmpBytes.Length)
            SyncLock SendingDataQueue
                SendingDataQueue.Enqueue(SrcBytes)
            End SyncLock
            pv_SendingSignal.Set()
        End If
    End Sub

    Public Function SaveFile(argSavePath As String, ByRef argFileBytes As Byte()) As Boolean
        Dim RetVal As Boolean = False
        Try
            ' FileMode.Create creates the file or truncates an existing one; any failure returns
            ' False without a message.
            Using NewFileStream As New System.IO.FileStream(argSavePath, IO.FileMode.Create, IO.FileAccess.Write)
                NewFileStream.Write(argFileBytes, 0, argFileBytes.Length)
            End Using
            RetVal = True
        Catch ex As Exception

        End Try
        Return RetVal
    End Function

    Public Function LoadFile(argFilePath As String, ByRef argFileBytes As Byte()) As Boolean
        Dim RetVal As Boolean = False
        ' A missing file returns False without opening anything. Otherwise the buffer is sized to
        ' the file length. CInt throws for a length beyond the Integer range, and the Catch turns
        ' that into False.
        If System.IO.File.Exists(argFilePath) Then
            Try
                Using NewFileStream As New System.IO.FileStream(argFilePath, IO.FileMode.Open, IO.FileAccess.Read)
                    ReDim argFileBytes(CInt(NewFileStream.Length - 1))
                    NewFileStream.Read(argFileBytes, 0, argFileBytes.Length)
                End Using
                RetVal = True
            Catch ex As Exception

            End Try

        End If
        Return RetVal
    End Function

#End Region
End Class
