' Samples on-screen pixel colors for a rectangular region and republishes them on a timer. A
' Capture owns a background loop that, while UpdateEnable is set, calls UpdateCapture and raises
' EventUpdated every Interval milliseconds. Its SetPixelColor hands one screen coordinate at a
' time to the shared ColorAbsorber, then blocks until that worker writes the color into the
' Capture's ResponseColor and sets its ResponseSignal. ColorAbsorber.StartReceiving must have run
' for requests to be served, since AddQueue drops them while its worker is not running. Range
' turns two corner positions into a grid of Pixel objects, rebuilt only when a corner changes;
' CreateBitmap renders that grid, and AverageColor accumulates channel sums to produce a mean
' color.
Imports System.Threading
Imports System.Drawing

Partial Public Class Capture
    ''' <summary>
    ''' Raised from the capture thread, not the caller's thread, after each UpdateCapture pass.
    ''' Handlers run synchronously on that thread, so the next pass waits until they return, and any
    ''' UI work in them must be marshalled.
    ''' </summary>
    Public Event EventUpdated(ByRef e As Capture)

    Dim pv_Thread As Thread

    Dim pv_Interval As Integer
    Dim pv_IsStarted As Boolean
    Dim pv_UpdateEnable As Boolean

    ''' <summary>
    ''' Per-Capture handshake with ColorAbsorber: the worker sets it after writing ResponseColor,
    ''' and SetPixelColor resets it and waits on it. With one signal and one color slot per Capture,
    ''' only one pixel request per Capture can be outstanding at a time.
    ''' </summary>
    Dim pv_ResponseSignal As AutoResetEvent
    Public Property ResponseSignal() As AutoResetEvent
        Get
            ResponseSignal = pv_ResponseSignal
        End Get
        Set(ByVal Value As AutoResetEvent)
            pv_ResponseSignal = Value
        End Set
    End Property

    ''' <summary>
    ''' Single slot the ColorAbsorber worker writes the sampled color into, with R and B already in
    ''' screen order. It is Black after construction and after any failed read.
    ''' </summary>
    Dim pv_ResponseColor As Color
    Public Property ResponseColor() As Color
        Get
            ResponseColor = pv_ResponseColor
        End Get
        Set(ByVal Value As Color)
            pv_ResponseColor = Value
        End Set
    End Property

    Dim pv_ScreenDC As Integer
    Dim pv_TargetRange As New Range
    Dim pv_Interlace As Boolean
    Dim pv_InterlaceType1 As Byte = 0
    Dim pv_InterlaceType2 As Byte = 0
    Dim pv_AverageColorList As New List(Of Pixel.PixelColor)
    Dim pv_CurrentAverageColor As New Pixel.PixelColor
    Dim pv_StandardColorString As String
    Public Property StandardColorString() As String
        Get
            StandardColorString = pv_StandardColorString
        End Get
        Set(ByVal Value As String)
            ' Strings of three characters or fewer, such as the "-" set by the constructor, are
            ' ignored entirely, leaving both the stored string and StandardColor unchanged.
            If Value.Length > 3 Then
                pv_StandardColorString = Value
                ' Longer strings are stored even if they do not parse, and the color is updated
                ' only when there are exactly three comma parts: "255,128,0" gives R=255, G=128,
                ' B=0. CByte throws for a part that is not numeric or lies outside 0 to 255; by
                ' then the string is stored and earlier channels may already be written.
                Dim pv_Temp() As String = Split(Value, ",")
                If pv_Temp.GetUpperBound(0) = 2 Then
                    ' The channels are written into the existing StandardColor object rather than
                    ' a new one, so anyone holding that object sees the change.
                    StandardColor.R = CByte(pv_Temp(0))
                    StandardColor.G = CByte(pv_Temp(1))
                    StandardColor.B = CByte(pv_Temp(2))
                End If
            End If
        End Set
    End Property

    Dim pv_StandardColor As New Pixel.PixelColor
    Public Property StandardColor() As Pixel.PixelColor
        Get
            StandardColor = pv_StandardColor
        End Get
        Set(ByVal Value As Pixel.PixelColor)
            pv_StandardColor = Value
        End Set
    End Property

    Dim pv_ReValue As Integer
    Public Property ReValue() As Integer
        Get
            ReValue = pv_ReValue
        End Get
        Set(ByVal Value As Integer)
            pv_ReValue = Value
        End Set
    End Property

    Dim pv_ReLimit As Integer
    Public Property ReLimit() As Integer
        Get
            ReLimit = pv_ReLimit
        End Get
        Set(ByVal Value As Integer)
            pv_ReLimit = Value
        End Set
    End Property

    Dim pv_TrueCount As Long
    Public Property TrueCount() As Long
        Get
            TrueCount = pv_TrueCount
        End Get
        Set(ByVal Value As Long)
            pv_TrueCount = Value
        End Set
    End Property

    Dim pv_FalseCount As Long
    Public Property FalseCount() As Long
        Get
            FalseCount = pv_FalseCount
        End Get
        Set(ByVal Value As Long)
            pv_FalseCount = Value
        End Set
    End Property

    Public Property Interval() As Integer
        Get
            Interval = pv_Interval
        End Get
        Set(ByVal Value As Integer)
            pv_Interval = Value
        End Set
    End Property
    Public Property IsStarted() As Boolean
        Get
            IsStarted = pv_IsStarted
        End Get
        Set(ByVal Value As Boolean)
            pv_IsStarted = Value
        End Set
    End Property
    Public Property UpdateEnable() As Boolean
        Get
            UpdateEnable = pv_UpdateEnable
        End Get
        Set(ByVal Value As Boolean)
            pv_UpdateEnable = Value
        End Set
    End Property
    Public Property Interlace() As Boolean
        Get
            Interlace = pv_Interlace
        End Get
        Set(ByVal Value As Boolean)
            pv_Interlace = Value
        End Set
    End Property


    Public Property CurrentAverageColor() As Pixel.PixelColor
        Get
            CurrentAverageColor = pv_CurrentAverageColor
        End Get
        Set(ByVal Value As Pixel.PixelColor)
            pv_CurrentAverageColor = Value
        End Set
    End Property
    Public Property TargetRange() As Range
        Get
            TargetRange = pv_TargetRange
        End Get
        Set(ByVal Value As Range)
            pv_TargetRange = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults are a 100 ms polling interval, updates and interlacing off, and counters at zero.
    ''' ResponseColor starts as Black, so a request that is never answered yields black.
    ''' </summary>
    Public Sub New()
        ResponseSignal = New AutoResetEvent(False)

        ResponseColor = Drawing.Color.Black

        IsStarted = False
        Interval = 100

        UpdateEnable = False
        Interlace = False

        StandardColorString = "-"
        ReLimit = -1
        TrueCount = 0
        FalseCount = 0
    End Sub
    Public Sub StartThread()
        ' 購読中じゃなかったら
        If IsStarted = False Then

            ' 新しいスレッドを用意
            pv_Thread = New Thread(New ThreadStart(AddressOf ThreadProcess))
            ' Set before the thread starts, so a second call at once starts no other thread.
            IsStarted = True

            ' デーモンスレッド
            With pv_Thread
                ' A background thread does not keep the process alive once all foreground threads
                ' end, so the endless ThreadProcess loop needs no stop call at exit.
                .IsBackground = True
                ' スレッドプロセス開始
                .Start()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Runs until the thread is aborted and has no exit condition. With UpdateEnable False it only
    ''' sleeps, so toggling UpdateEnable pauses and resumes updates without restarting the thread.
    ''' </summary>
    Private Sub ThreadProcess()
        While True
            If UpdateEnable Then
                UpdateCapture()

                RaiseEvent EventUpdated(Me)
            End If
            ' Interval is read afresh on every pass, so a change takes effect after the current
            ' sleep. The sleep follows the update, so the period is the update time plus Interval.
            Thread.Sleep(Interval)
        End While
    End Sub
    Public Sub StopThread()
        ' 購読中だったら
        If IsStarted = True Then

            ' Cleared first, so StartThread can create a fresh thread afterwards even if stopping
            ' throws.
            IsStarted = False
            Try
                'スレッドを停止
                pv_Thread.Abort()
            Catch ex As System.Exception ' スレッド停止処理失敗したときは
                ' If Abort throws, the code falls back to waiting for the thread to end, and any
                ' error from that wait is swallowed.
                Try
                    ' スレッドが停止するまで待つ
                    pv_Thread.Join()
                Catch exx As System.Exception

                End Try
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Fills one Pixel's color from the screen at the pixel's Position by a round trip through the
    ''' shared ColorAbsorber worker. The calling thread blocks until the worker answers or is found
    ''' not running.
    ''' </summary>
    Public Sub SetPixelColor(ByRef argPixel As Pixel)
        With argPixel
            ' Clears any signal left over from an earlier request.
            ResponseSignal.Reset()
            ColorAbsorber.SharedInstance.AddQueue(Me, .Position.X, .Position.Y)
            ' Waits for the answer while the worker runs, so a late answer is never taken for the
            ' next pixel's. If the worker is not running, AddQueue drops the request, and after
            ' 20 ms the pixel gets whatever ResponseColor already held.
            Do Until ResponseSignal.WaitOne(20) OrElse Not ColorAbsorber.SharedInstance.ReceiveProcessIsRunning
            Loop

            ' Copies the channels into the Pixel's existing Color object instead of replacing it,
            ' so references to that object see the new color; alpha is dropped.
            .Color.R = ResponseColor.R
            .Color.G = ResponseColor.G
            .Color.B = ResponseColor.B
        End With
    End Sub
    ''' <summary>
    ''' Renders TargetRange.Pixels as an image, one grid cell per bitmap pixel, with every alpha
    ''' forced to 255. It relies on TargetRange.Initialize having built the grid. The grid's bounds
    ''' are inclusive, so a range with ColumnCount 3 and RowCount 2 gives a 4 by 3 bitmap.
    ''' </summary>
    Public Function CreateBitmap() As Bitmap
        ' A 1 by 1 placeholder result, replaced by the real bitmap inside the loop.
        CreateBitmap = New Bitmap(1, 1)

        Dim pv_Bitmap As Bitmap
        Dim pv_X, pv_Y As Integer

        With TargetRange
            pv_Bitmap = New Bitmap(.ColumnCount + 1, .RowCount + 1)
            For pv_X = 0 To .ColumnCount
                For pv_Y = 0 To .RowCount
                    With .Pixels(pv_X, pv_Y)
                        pv_Bitmap.SetPixel(pv_X, pv_Y, Color.FromArgb(255, .Color.R, .Color.G, .Color.B))
                        CreateBitmap = pv_Bitmap
                    End With
                Next
            Next
        End With
    End Function
    ''' <summary>
    ''' Builds a solid, fully opaque swatch of the given color, 16 by 16 by default; width and
    ''' height must be positive for the Bitmap constructor.
    ''' </summary>
    Public Function CreateColorBitmap(ByVal argColor As Pixel.PixelColor, Optional ByVal width As Integer = 16, Optional ByVal height As Integer = 16) As Bitmap
        Dim pv_Bitmap As New Bitmap(width, height)
        Dim pv_X, pv_Y As Integer
        With argColor
            For pv_X = 0 To width - 1
                For pv_Y = 0 To height - 1
                    pv_Bitmap.SetPixel(pv_X, pv_Y, Color.FromArgb(255, .R, .G, .B))
                Next
            Next
        End With
        CreateColorBitmap = pv_Bitmap
    End Function

    ''' <summary>
    ''' Rectangular screen region given by two corners in any order, with a grid of Pixel objects
    ''' covering it inclusively.
    ''' </summary>
    Public Class Range
        Dim pv_StartPosition As New Pixel.PixelPosition
        Public Property StartPosition() As Pixel.PixelPosition
            Get
                StartPosition = pv_StartPosition
            End Get
            Set(ByVal Value As Pixel.PixelPosition)
                pv_StartPosition = Value
            End Set
        End Property
        Dim pv_EndPosition As New Pixel.PixelPosition
        Public Property EndPosition() As Pixel.PixelPosition
            Get
                EndPosition = pv_EndPosition
            End Get
            Set(ByVal Value As Pixel.PixelPosition)
                pv_EndPosition = Value
            End Set
        End Property
        Dim pv_Pixels(,) As Pixel
        Public Property Pixels() As Pixel(,)
            Get
                Pixels = pv_Pixels
            End Get
            Set(ByVal Value As Pixel(,))
                pv_Pixels = Value
            End Set
        End Property
        Dim pv_ColumnCount As Integer
        Public Property ColumnCount() As Integer
            Get
                ColumnCount = pv_ColumnCount
            End Get
            Private Set(ByVal Value As Integer)
                pv_ColumnCount = Value
            End Set
        End Property
        Dim pv_RowCount As Integer
        Public Property RowCount() As Integer
            Get
                RowCount = pv_RowCount
            End Get
            Private Set(ByVal Value As Integer)
                pv_RowCount = Value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the grid only when a corner's X or Y was assigned a different value since the
        ''' last rebuild; otherwise it keeps the existing Pixels and their colors. A fresh Range
        ''' whose corners were never changed therefore keeps Pixels as Nothing.
        ''' </summary>
        Public Sub Initialize()
            With Me
                ' The flags are cleared first, so the next call skips the rebuild unless a corner
                ' changes again. Replacing a corner object through StartPosition or EndPosition
                ' only counts if the new object's own ValueChanged is True.
                If .StartPosition.ValueChanged = True Or .EndPosition.ValueChanged = True Then
                    .StartPosition.ValueChanged = False
                    .EndPosition.ValueChanged = False
                    .pv_Pixels = Nothing
                    ' Corners are ordered per axis, so counts are never negative. For start (10,5)
                    ' and end (7,8): xStart 7, ColumnCount 3, yStart 5, RowCount 3, a 4 by 4 grid
                    ' whose Pixels(0,0) sits at screen (7,5).
                    Dim pv_xEnd, pv_yEnd, pv_xStart, pv_yStart As Integer
                    '計算用座標(X)を格納
                    If .StartPosition.X <= .EndPosition.X Then
                        pv_xStart = .StartPosition.X
                        pv_xEnd = .EndPosition.X
                    Else
                        pv_xStart = .EndPosition.X
                        pv_xEnd = .StartPosition.X
                    End If
                    ' ColumnCount and RowCount are differences, one less than the number of
                    ' columns and rows; every loop over the grid runs 0 To Count inclusive.
                    .ColumnCount = pv_xEnd - pv_xStart
                    '計算用座標(Y)を格納
                    If .StartPosition.Y <= .EndPosition.Y Then
                        pv_yStart = .StartPosition.Y
                        pv_yEnd = .EndPosition.Y
                    Else
                        pv_yStart = .EndPosition.Y
                        pv_yEnd = .StartPosition.Y
                    End If
                    .RowCount = pv_yEnd - pv_yStart
                    '指定範囲に総数分のPixelを作成
                    Dim pv_X, pv_Y As Integer
                    Dim pv_pixelObj As Pixel
                    ' Every Pixel is new, so colors from a previous grid are dropped, and each
                    ' cell starts with all channels zero until SetPixelColor fills it.
                    ReDim .Pixels(.ColumnCount, .RowCount)
                    For pv_X = 0 To .ColumnCount
                        For pv_Y = 0 To .RowCount
                            pv_pixelObj = New Pixel
                            With pv_pixelObj.Position
                                .X = pv_xStart + pv_X
                                .Y = pv_yStart + pv_Y
                            End With
                            .Pixels(pv_X, pv_Y) = pv_pixelObj
                        Next
                    Next
                End If
            End With
        End Sub
    End Class
    Public Class Pixel
        Public Position As New PixelPosition
        Public Color As New PixelColor
        ''' <summary>
        ''' Screen coordinate that records whether either axis was set to a different value;
        ''' Range.Initialize reads and clears that flag to decide whether to rebuild.
        ''' </summary>
        Public Class PixelPosition

            Dim pv_X As Integer
            Public Property X() As Integer
                Get
                    X = pv_X
                End Get
                Set(ByVal value As Integer)
                    ' Assigning the current value does not raise the flag.
                    If pv_X <> value Then
                        ValueChanged = True
                    End If
                    pv_X = value
                End Set
            End Property
            Dim pv_Y As Integer
            Public Property Y() As Integer
                Get
                    Y = pv_Y
                End Get
                Set(ByVal value As Integer)
                    If pv_Y <> value Then
                        ValueChanged = True
                    End If
                    pv_Y = value
                End Set
            End Property
            Dim pv_ValueChanged As Boolean
            Public Property ValueChanged() As Boolean
                Get
                    ValueChanged = pv_ValueChanged
                End Get
                Set(ByVal Value As Boolean)
                    pv_ValueChanged = Value
                End Set
            End Property
            ''' <summary>
            ''' X and Y already hold zero here, so these assignments never raise the flag;
            ''' ValueChanged is cleared anyway.
            ''' </summary>
            Public Sub New()
                X = 0
                Y = 0
                ValueChanged = False
            End Sub
            ''' <summary>
            ''' Copies the flag too, so a clone of a changed position still triggers a rebuild when
            ''' assigned as a Range corner.
            ''' </summary>
            Public Function Clone() As PixelPosition
                Clone = New PixelPosition
                With Clone
                    .X = Me.X
                    .Y = Me.Y
                    .ValueChanged = Me.ValueChanged
                End With
            End Function
        End Class

        Public Class PixelColor
            Public R, G, B As Byte
        End Class
    End Class
    ''' <summary>
    ''' Running mean of colors: Add sums each channel as a Double, and GetAverageColor divides by
    ''' the count.
    ''' </summary>
    Public Class AverageColor
        Public Count As Integer
        Public TotalR, TotalG, TotalB As Double
        Public Sub Add(ByRef PixelColor As Pixel.PixelColor)
            Count = Count + 1
            TotalR += PixelColor.R
            TotalG += PixelColor.G
            TotalB += PixelColor.B
        End Sub
        Public Function GetAverageColor() As Pixel.PixelColor
            GetAverageColor = New Pixel.PixelColor
            With GetAverageColor
                If Count > 0 Then
                    ' CByte rounds half to even. Red values 10 and 13 sum to 23, and 23/2 = 11.5
                    ' becomes 12; 10 and 11 give 10.5, which becomes 10. With no colors added the
                    ' result is black.
                    .R = CByte(TotalR / Count)
                    .G = CByte(TotalG / Count)
                    .B = CByte(TotalB / Count)
                Else
                    .R = 0
                    .G = 0
                    .B = 0
                End If
            End With
        End Function
        Public Sub Clear()
            Count = 0
            TotalR = 0
            TotalG = 0
            TotalB = 0
        End Sub
    End Class
End Class

''' <summary>
''' Serves screen-pixel reads for Capture objects on one worker thread, and also offers a direct
''' read through CurrentColor.
''' </summary>
Public Class ColorAbsorber
    Private Declare Function GetDC Lib "user32" (ByVal hWnd As Integer) As Integer
    Private Declare Function ReleaseDC Lib "user32" (ByVal hwnd As Integer, ByVal hdc As Integer) As Integer
    ''' <summary>
    ''' GetDC with handle 0 returns a device context for the whole screen, and GetPixel returns a
    ''' COLORREF with red in the lowest byte.
    ''' </summary>
    Private Declare Function GetPixel Lib "gdi32" (ByVal hdc As Integer, ByVal x As Integer, ByVal y As Integer) As Integer

    ''' <summary>
    ''' One pending read: the Capture that asked and the screen coordinate. The answer goes back
    ''' through that Capture's ResponseColor and ResponseSignal.
    ''' </summary>
    Public Class ReceivedItem
        Public Obj As Capture
        Public x As Integer
        Public y As Integer
    End Class
    Private pv_ReceivingThread As Threading.Thread
    Private pv_ReceivingSignal As Threading.AutoResetEvent
    Dim pv_ReceiveProcessIsRunning As Boolean
    Dim pv_ReceivedItems As New Queue(Of ReceivedItem)
    Public Property ReceiveProcessIsRunning() As Boolean
        Get
            ReceiveProcessIsRunning = pv_ReceiveProcessIsRunning
        End Get
        Set(ByVal Value As Boolean)
            pv_ReceiveProcessIsRunning = Value
        End Set
    End Property
    ''' <summary>
    ''' SetPixelColor always goes through this single instance, so all Capture objects share one
    ''' queue and one worker.
    ''' </summary>
    Public Shared SharedInstance As New ColorAbsorber
    ''' <summary>
    ''' Reads the pixel synchronously on the caller's thread, bypassing the queue; any failure
    ''' returns Black.
    ''' </summary>
    Public Default ReadOnly Property CurrentColor(ByVal x As Integer, ByVal y As Integer) As Drawing.Color
        Get
            Dim pv_Color, hdc As Integer
            Try
                hdc = GetDC(0)
                pv_Color = GetPixel(hdc, x, y)
                ReleaseDC(0, hdc)
                ' GetPixel packs red lowest, but Color.FromArgb(Integer) reads the lowest byte as
                ' blue, so B and R are swapped back. A pure red pixel, value 255, is read as B=255
                ' and comes out as R=255.
                CurrentColor = Drawing.Color.FromArgb(255, Color.FromArgb(pv_Color).B, Color.FromArgb(pv_Color).G, Color.FromArgb(pv_Color).R)
            Catch ex As Exception
                CurrentColor = Color.Black
            End Try
        End Get
    End Property


    ''' <summary>
    ''' The worker thread is created here but not started. StartReceiving starts it, and until that
    ''' thread itself sets ReceiveProcessIsRunning, AddQueue drops every request.
    ''' </summary>
    Public Sub New()

        ReceiveProcessIsRunning = False
        pv_ReceivingThread = New Threading.Thread(AddressOf StartReceivingMainProcess)
        pv_ReceivingSignal = New Threading.AutoResetEvent(False)
        pv_ReceivedItems.Clear()
    End Sub
    ''' <summary>
    ''' Enqueues a read request and wakes the worker. While the worker is not running, the request
    ''' is silently dropped and the caller's signal is never set.
    ''' </summary>
    Public Sub AddQueue(ByRef Obj As Capture, ByVal x As Integer, ByVal y As Integer)
        If ReceiveProcessIsRunning Then
            Dim pv_ReceivedItem As New ReceivedItem
            With pv_ReceivedItem
                .Obj = Obj
                .x = x
                .y = y
            End With
            SyncLock pv_ReceivedItems
                pv_ReceivedItems.Enqueue(pv_ReceivedItem)
            End SyncLock
            ' Set after the item is queued, so the woken worker finds it.
            pv_ReceivingSignal.Set()
        End If
    End Sub

    ''' <summary>
    ''' Starts the single thread created in the constructor; the running flag is set by that thread,
    ''' not here.
    ''' </summary>
    Public Sub StartReceiving()
        If ReceiveProcessIsRunning = False Then
            pv_ReceivingThread.Start()
        End If
    End Sub
    Private Sub StartReceivingMainProcess()
        ReceiveProcessIsRunning = True
        Dim pv_DrawingColor As Drawing.Color
        Dim pv_Color, hdc As Integer
        Try
            ' Each pass resets the signal before draining. A Set from an AddQueue that lands after
            ' the last Count check therefore survives, and the WaitOne below returns at once
            ' instead of leaving that item queued. A drain already under way runs to an empty
            ' queue before the flag is checked again.
            Do While ReceiveProcessIsRunning
                ' シグナルをリセット
                pv_ReceivingSignal.Reset()
                ' キューが無くなるまで終わらない
                Do While pv_ReceivedItems.Count > 0
                    ' Each item is dequeued and answered while the queue lock is held, so AddQueue
                    ' callers wait during each screen read.
                    SyncLock pv_ReceivedItems
                        Dim pv_ReceivedItem As ReceivedItem = pv_ReceivedItems.Dequeue
                        Try
                            hdc = GetDC(0)
                            pv_Color = GetPixel(hdc, pv_ReceivedItem.x, pv_ReceivedItem.y)
                            ReleaseDC(0, hdc)
                            pv_DrawingColor = Drawing.Color.FromArgb(255, Color.FromArgb(pv_Color).B, Color.FromArgb(pv_Color).G, Color.FromArgb(pv_Color).R)
                            ' ResponseColor is written before the signal is set, so the waiting
                            ' SetPixelColor reads the new color once WaitOne returns.
                            pv_ReceivedItem.Obj.ResponseColor = pv_DrawingColor
                            pv_ReceivedItem.Obj.ResponseSignal.Set()

                        Catch ex As Exception
                            ' A failed read still answers, with Black, so the requester is
                            ' released.
                            pv_ReceivedItem.Obj.ResponseColor = Drawing.Color.Black
                            pv_ReceivedItem.Obj.ResponseSignal.Set()
                        End Try
                    End SyncLock
                Loop
                ' Sleeps until AddQueue or StopReceiving sets the signal.
                pv_ReceivingSignal.WaitOne()
            Loop
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Clears the flag and wakes the worker, so it leaves its wait, finds the loop condition false
    ''' and ends; later AddQueue calls are dropped.
    ''' </summary>
    Public Sub StopReceiving()
        If ReceiveProcessIsRunning Then
            ReceiveProcessIsRunning = False
            pv_ReceivingSignal.Set()
        End If
    End Sub
End Class
