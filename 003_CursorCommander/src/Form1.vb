Imports ServerClient

Public Class Form1

    ''' <summary>
    ''' Supplies TcpPort, which is text and is converted with CInt before Initialize.
    ''' </summary>
    Private ReadOnly Settings As New SettingLoader
    Private WithEvents Listener As New ConnectionListener
    Private ReadOnly Clients As New List(Of VirtualClient)
    ''' <summary>
    ''' Raises EventPositionUpdated on its own worker thread while UpdateEnable is true. The
    ''' monitoring checkbox switches that flag.
    ''' </summary>
    Private WithEvents Mouse As New MousePosition
    Private ReadOnly Map As New FileLoader
    ''' <summary>
    ''' Keeps the last map path under "MapFile", so Form1_Load can reopen it.
    ''' </summary>
    Private ReadOnly Registry As New SystemReg("CursorCommander")
    Public Field As FieldManagement
    ' The range under the cursor at the last position; its command was sent when the cursor entered.
    Private CurrentRange As FileLoader.Range

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Field must exist before OpenMap, which clears and adds its panels.
        Field = New FieldManagement(PreviewPanel)
        Settings.ConfigFilePath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CursorCommanderSettings.xml")
        Settings.Load()
        ' If the settings fail or the port cannot be bound, nothing listens. Mouse tracking and
        ' the map still work, but commands reach no one.
        If Settings.IsLoaded AndAlso Listener.Initialize(CInt(Settings.TcpPort)) Then
            Listener.StartListening()
        End If
        Mouse.StartThread()
        Dim keptMap As String = Registry.GetValue("MapFile", "")
        If keptMap <> "" Then
            OpenMap(keptMap)
        End If
    End Sub

    Private Sub OpenButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenButton.Click
        Using dialog As New OpenFileDialog With {.Filter = "CursorCommander map (*.xml)|*.xml|All files|*.*"}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                OpenMap(dialog.FileName)
            End If
        End Using
    End Sub

    Public Sub OpenMap(ByVal path As String)
        Map.FilePath = path
        ' Load reports its own failures in message boxes. The panels, title and saved path change
        ' only when IsLoaded is true afterwards.
        Map.Load()
        If Map.IsLoaded Then
            Field.ClearFieldPanels()
            For Each range In Map.RangeItems
                Dim dimensions As New FieldManagement.Dimensions
                dimensions.SetDimensions(range)
                Field.AddFieldPanel(range.name, dimensions)
            Next
            ' CurrentRange points into the old list, so it is reset. The next position then counts
            ' as entering whatever range holds the cursor.
            CurrentRange = Nothing
            Text = "CursorCommander - " & Map.Name
            Registry.SetValue("MapFile", path)
        End If
    End Sub

    Private Sub MonitoringCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MonitoringCheckBox.CheckedChanged
        Field.IsMonitoring = MonitoringCheckBox.Checked
        ' Unchecking only stops the events. The polling thread keeps running.
        Mouse.UpdateEnable = MonitoringCheckBox.Checked
    End Sub

    Private Sub Mouse_EventPositionUpdated(ByVal x As Integer, ByVal y As Integer) Handles Mouse.EventPositionUpdated
        ' BeginInvoke queues ShowPosition on the UI thread without blocking the worker. The checks
        ' skip forms that have no handle yet or are already disposed.
        If IsHandleCreated AndAlso Not IsDisposed Then
            BeginInvoke(New Action(Of Integer, Integer)(AddressOf ShowPosition), x, y)
        End If
    End Sub

    ''' <summary>
    ''' Highlights the first range in file order that holds the point, and sends its command to
    ''' every client when the cursor has just entered it.
    ''' </summary>
    Private Sub ShowPosition(ByVal x As Integer, ByVal y As Integer)
        ' Bounds are half-open. A range with left 100 and width 50 holds x from 100 to 149, and x
        ' = 150 is outside. Where ranges overlap, the earlier one wins.
        Dim hit As FileLoader.Range = Map.RangeItems.FirstOrDefault(
            Function(r) r.left <= x AndAlso x < r.left + r.width AndAlso r.top <= y AndAlso y < r.top + r.height)
        ' Activate matches by name, so every panel sharing the hit's name lights up.
        Field.Activate(If(hit Is Nothing, Nothing, hit.name))
        ' Reference comparison sends a command only when the range changes, not on every 100 ms
        ' poll. Moving into empty space sends nothing, and leaving and re-entering a range sends
        ' its command again.
        If hit IsNot CurrentRange Then
            CurrentRange = hit
            If hit IsNot Nothing Then
                SyncLock Clients
                    For Each client In Clients
                        client.SendText(hit.command)
                    Next
                End SyncLock
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the shutdown handler is attached, so data sent by clients is not handled here.
    ''' </summary>
    Private Sub Listener_Event_AcceptedNewSession(ByRef SessionSocket As Net.Sockets.Socket) Handles Listener.Event_AcceptedNewSession
        Dim client As New VirtualClient
        AddHandler client.Event_PartnerShutdown, AddressOf Client_Event_PartnerShutdown
        If client.Initialize(SessionSocket) Then
            SyncLock Clients
                Clients.Add(client)
            End SyncLock
            client.Start()
        End If
    End Sub

    Private Sub Client_Event_PartnerShutdown(ByRef e As VirtualClient)
        SyncLock Clients
            Clients.Remove(e)
        End SyncLock
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Polling stops first, so no new ShowPosition calls are queued while the sessions close.
        Mouse.StopThread()
        If Listener.Initialized Then
            Listener.StopListening()
        End If
        SyncLock Clients
            ' A snapshot is iterated, in case a shutdown handler removes entries during Close.
            For Each client In Clients.ToArray()
                client.Close()
            Next
        End SyncLock
    End Sub

End Class
