' Polls the cursor position on a background thread every Interval milliseconds and raises
' EventPositionUpdated with the screen coordinates whenever UpdateEnable is True. RaiseEvent runs
' the handlers on that polling thread, not the thread that called StartThread. Set Interval and
' UpdateEnable as needed and call StartThread; the loop keeps running until StopThread ends it or
' the process exits.
Imports System.Threading

Public Class MousePosition

    Private pv_MainThread As Thread
    Private pv_IsStarted As Boolean
    Private pv_PositionX As Integer
    Private pv_PositionY As Integer
    Private pv_Interval As Integer
    Private pv_UpdateEnable As Boolean

    Event EventPositionUpdated(ByVal x As Integer, ByVal y As Integer)

#Region "プロパティの定義"

    Public Property IsStarted() As Boolean
        Get
            Return pv_IsStarted
        End Get
        Set(ByVal value As Boolean)
            pv_IsStarted = value
        End Set
    End Property

    Public Property PositionX() As Integer
        Get
            Return pv_PositionX
        End Get
        Set(ByVal value As Integer)
            pv_PositionX = value
        End Set
    End Property

    Public Property PositionY() As Integer
        Get
            Return pv_PositionY
        End Get
        Set(ByVal value As Integer)
            pv_PositionY = value
        End Set
    End Property

    Public Property Interval() As Integer
        Get
            Return pv_Interval
        End Get
        Set(ByVal value As Integer)
            pv_Interval = value
        End Set
    End Property

    Public Property UpdateEnable() As Boolean
        Get
            Return pv_UpdateEnable
        End Get
        Set(ByVal value As Boolean)
            pv_UpdateEnable = value
        End Set
    End Property

#End Region

#Region "デフォールトプロパティの設定"

    ''' <summary>
    ''' A 100 ms default gives about ten position reports a second.
    ''' </summary>
    Sub New()
        IsStarted = False
        Interval = 100
        UpdateEnable = False
        PositionX = 0
        PositionY = 0
    End Sub


#End Region

#Region "イベントの発生"

    ''' <summary>
    ''' IsStarted is set here, before the thread starts, so a second call or a StopThread at once
    ''' sees it. It is a background thread, so it does not keep the process alive.
    ''' </summary>
    Sub StartThread()
        If Not IsStarted Then
            pv_MainThread = New Thread(AddressOf ThreadProcess)
            IsStarted = True
            With pv_MainThread
                .IsBackground = True
                .Start()
            End With
        End If
    End Sub

    ''' <summary>
    ''' The loop has no exit of its own; only StopThread or the end of the process stops it.
    ''' </summary>
    Private Sub ThreadProcess()
        While True
            If UpdateEnable Then
                PositionX = Windows.Forms.Cursor.Position.X
                PositionY = Windows.Forms.Cursor.Position.Y
                RaiseEvent EventPositionUpdated(PositionX, PositionY)
            End If
            ' Sleeps even while updates are disabled, so clearing UpdateEnable pauses the reports
            ' without stopping the thread. Interval is read on every pass, so a new value applies
            ' from the next cycle.
            Thread.Sleep(Interval)
        End While
    End Sub

    ''' <summary>
    ''' The flag is cleared first so a later StartThread can make a new thread. If Abort throws, the
    ''' code falls back to Join, and any exception from Join is ignored.
    ''' </summary>
    Sub StopThread()
        If IsStarted Then
            IsStarted = False
            Try
                pv_MainThread.Abort()
            Catch ex As Exception
                Try
                    pv_MainThread.Join()
                Catch ex2 As Exception

                End Try
            End Try
        End If
    End Sub

#End Region

End Class
