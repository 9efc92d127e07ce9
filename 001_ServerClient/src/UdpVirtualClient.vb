' Sends and receives UTF-8 text over UDP with two UdpClient instances: UdpClient, created by
' Initialize, sends datagrams to any host and port, and UdpServer, created by StartListening, is
' bound to Port and read by a background thread. Each received datagram is decoded and raised
' through EventDataReceived, together with the sender's address, on that background thread.
' Initialize must run first; SendTo, StartListening and StopListening do nothing while Initialized
' is False, and Close stops listening and closes both clients.
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text

Public Class UdpVirtualClient


    Public UdpClient As UdpClient = Nothing
    Public UdpServer As UdpClient = Nothing
    Public Port As Integer = 0

    Public Event EventDataReceived(ByVal argRemoteIP As String, ByVal argData As String)

    Public Property Initialized() As Boolean
        Get
            Return Me.pv_Initialized
        End Get
        Private Set(ByVal value As Boolean)
            Me.pv_Initialized = value
        End Set
    End Property
    Private pv_Initialized As Boolean = False

    Public Property IsListening() As Boolean
        Get
            Return Me.pv_IsListening
        End Get
        Private Set(ByVal value As Boolean)
            Me.pv_IsListening = value
        End Set
    End Property
    Private pv_IsListening As Boolean = False

    Private pv_ListeningThread As Threading.Thread
    Private pv_ExitFlag As Boolean = False

    Public Sub Initialize()
        If Me.Initialized = False Then
            Try
                ' Not bound to a port here; the first Send lets the system pick a local port.
                Me.UdpClient = New Net.Sockets.UdpClient()
                Me.Initialized = True
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Encodes with UTF-8, the same encoding ListeningProcess decodes with, so text round-trips
    ''' between two instances.
    ''' </summary>
    Public Sub SendTo(ByVal argRemoteIP As String, ByVal argPort As Integer, ByVal argData As String)
        If Me.Initialized = True Then
            Dim rawBuffer As Byte() = Encoding.UTF8.GetBytes(argData)
            Me.UdpClient.Send(rawBuffer, rawBuffer.Length, argRemoteIP, argPort)
        End If
    End Sub
    Public Sub StartListening(ByVal argPort As Integer)
        If Me.Initialized = True AndAlso Me.IsListening = False Then
            Me.Port = argPort
            ' A UdpServer left open by StopListening still holds its port, so it is closed before
            ' a new one binds.
            If Me.UdpServer IsNot Nothing Then
                Me.UdpServer.Close()
            End If
            ' Throws to the caller if the port is taken; IsListening and the thread are still
            ' unchanged at that point.
            Me.UdpServer = New UdpClient(Me.Port)
            ' スレッドが残っているかもしれない
            If Me.pv_ListeningThread IsNot Nothing Then
                Try
                    Me.pv_ListeningThread.Abort()
                    Try
                        Me.pv_ListeningThread.Join()
                    Catch ex As Exception
                    End Try
                Catch ex As Exception

                End Try
            End If
            ' Set before Start so the loop's first check sees True.
            Me.IsListening = True
            Me.pv_ExitFlag = False
            Me.pv_ListeningThread = New Threading.Thread(AddressOf ListeningProcess)
            Me.pv_ListeningThread.IsBackground = True
            Me.pv_ListeningThread.Start()
        End If
    End Sub
    ''' <summary>
    ''' Receive blocks until a datagram arrives and fills remoteIP with the sender's endpoint.
    ''' Exceptions are swallowed and the loop keeps going while IsListening is True.
    ''' </summary>
    Private Sub ListeningProcess()
        While Me.IsListening = True
            Try
                Dim remoteIP As Net.IPEndPoint = Nothing
                Dim Content As Byte() = Me.UdpServer.Receive(remoteIP)
                Dim argData As String = Encoding.UTF8.GetString(Content)
                RaiseEvent EventDataReceived(remoteIP.Address.ToString(), argData)
            Catch ex As Exception

            End Try
        End While
    End Sub
    Public Sub StopListening()
        If Me.Initialized = True AndAlso Me.IsListening = True Then
            ' Cleared first so the loop exits at its next check; because Receive may be blocked,
            ' Abort and Join then end the thread. UdpServer stays open until the next
            ' StartListening or Close.
            Me.IsListening = False
            Try
                Me.pv_ListeningThread.Abort()
            Catch ex As Exception
            End Try
            Try
                Me.pv_ListeningThread.Join()
            Catch ex2 As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Does nothing unless initialized; afterwards Initialize must be called again before sending.
    ''' </summary>
    Public Sub Close()
        If Me.Initialized = True Then
            Me.StopListening()
            Me.UdpClient.Close()
            If Me.UdpServer IsNot Nothing Then
                Me.UdpServer.Close()
            End If
            Me.Initialized = False
        End If
    End Sub

End Class
