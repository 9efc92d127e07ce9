Imports System.Drawing
Imports System.Windows.Forms
Imports CursorCommander
Imports Xunit

Public Class CursorCommanderTests

    ''' <summary>
    ''' Writes a map file whose root is named "Sample" and holds the given Range elements, and
    ''' returns the file's temporary path.
    ''' </summary>
    Private Shared Function WriteMap(ByVal ranges As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
                             "<CursorCommanderMap name=""Sample"">" & ranges & "</CursorCommanderMap>")
        Return path
    End Function

    ''' <summary>
    ''' A covers x 100 to 299 and y 100 to 199. B covers x 280 to 379 over the same rows, so the two
    ''' overlap at x 280 to 299. A gives no mode.
    ''' </summary>
    Private Shared ReadOnly TwoRanges As String = WriteMap(
        "<Range name=""A"" command=""open A"" left=""100"" top=""100"" width=""200"" height=""100"" />" &
        "<Range name=""B"" command=""open B"" left=""280"" top=""100"" width=""100"" height=""100"" mode=""Start"" />")

    ''' <summary>
    ''' The form is built and shown on the shared UI thread, so every later call on it goes through
    ''' TestScreen.OnUi.
    ''' </summary>
    Private Shared Function Start() As Form1
        Dim form As Form1 = Nothing
        TestScreen.OnUi(Sub()
                            form = New Form1
                            form.Show()
                        End Sub)
        Return form
    End Function

    <Fact>
    Public Sub OpenedMapIsShownKeptAndReopened()
        ' The user's stored map path is kept and then blanked, so the form starts with no map.
        Dim registry As New SystemReg("CursorCommander"), usersMap As String = registry.GetValue("MapFile", "")
        registry.SetValue("MapFile", "")
        Dim form = Start()
        TestScreen.OnUi(Sub() form.OpenMap(TwoRanges))
        ' The title shows the name from the map's root. There is one preview panel per range, in
        ' file order, with the range name as its tooltip.
        Assert.Equal("CursorCommander - Sample", form.Text)
        Assert.Equal({"A", "B"}, form.Field.FieldPanels.Select(Function(p) form.Field.ToolTip.GetToolTip(p)))
        TestScreen.OnUi(AddressOf form.Close)

        ' A new form finds the map again from the registry, where OpenMap stored its path.
        Dim again = Start()
        TestScreen.OnUi(AddressOf again.Close)
        ' Put back before the last asserts, so their failure cannot leave the test map stored for
        ' the user.
        registry.SetValue("MapFile", usersMap)
        Assert.Equal("CursorCommander - Sample", again.Text)
        Assert.Equal(2, again.Field.FieldPanels.Count)
    End Sub

    <Fact>
    Public Sub CommandOfTheEnteredRangeIsSentOnceToEveryClient()
        Dim registry As New SystemReg("CursorCommander"), usersMap As String = registry.GetValue("MapFile", "")
        ' With the map path in the registry, the form loads both ranges as it starts. The user's
        ' value is put back right after.
        registry.SetValue("MapFile", TwoRanges)
        Dim form = Start()
        registry.SetValue("MapFile", usersMap)
        Dim received As New Concurrent.BlockingCollection(Of String)
        Dim client As New ServerClient.VirtualClient
        AddHandler client.Event_ReceivedTextData, Sub(ByRef c As ServerClient.VirtualClient, text As String) received.Add(text)
        ' The form is expected to serve on port 50000. The pause gives it time to accept the
        ' client before monitoring starts.
        client.Initialize("127.0.0.1", 50000)
        client.Connect()
        Threading.Thread.Sleep(300)
        Try
            Cursor.Position = New Point(150, 150)
            TestScreen.OnUi(Sub() CType(form.Controls("MonitoringCheckBox"), CheckBox).Checked = True)
            Dim text As String = Nothing
            Assert.True(received.TryTake(text, 5000))
            Assert.Equal("open A", text)
            ' (299,199) is A's last pixel and also lies inside B, yet no second command arrives
            ' and A stays active.
            Cursor.Position = New Point(299, 199)
            Assert.False(received.TryTake(text, 600))
            Assert.Equal("A", form.Field.ActiveField.DimensionName)
            Assert.Equal(Color.FromArgb(40, 90, 60), CType(form.Field.ScreenPanel.BackgroundImage, Bitmap).GetPixel(0, 0))

            ' x 300 is just past A and inside B, so B becomes active and its command is sent once.
            Cursor.Position = New Point(300, 150)
            Assert.True(received.TryTake(text, 5000))
            Assert.Equal("open B", text)
            Assert.Equal("B", form.Field.ActiveField.DimensionName)
        Finally
            TestScreen.OnUi(AddressOf form.Close)
            client.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LoaderReadsRangesInFileOrderWithStartAsDefaultMode()
        ' A comes first and, having no mode attribute, reads as "Start".
        Dim map As New FileLoader With {.FilePath = TwoRanges}
        map.Load()
        Assert.True(map.IsLoaded)
        Assert.Equal("Sample", map.Name)
        Dim a = map.RangeItems(0)
        Assert.Equal({"A", "open A", "Start"}, {a.name, a.command, a.mode})
        Assert.Equal({100, 100, 200, 100}, {a.left, a.top, a.width, a.height})
        Assert.Equal("B", map.RangeItems(1).name)
    End Sub

    <Fact>
    Public Sub PreviewFitsTheScreenAndScalesRangesToAtLeastOnePixel()
        Dim screen As Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
        Dim wide As New FieldManagement(New Panel With {.Width = 800, .Height = 400})
        ' The 800 by 400 panel is wider than the screen's shape. The preview therefore takes the
        ' full height, gets its width from the aspect ratio, and is centred across.
        Dim height As Integer = 400, width As Integer = CInt(400 * screen.Width / screen.Height)
        Assert.Equal(New Rectangle((800 - width) \ 2, 0, width, height), wide.ScreenPanel.Bounds)
        Dim tall As New FieldManagement(New Panel With {.Width = 400, .Height = 800})
        height = CInt(400 * screen.Height / screen.Width)
        Assert.Equal(New Rectangle(0, (800 - height) \ 2, 400, height), tall.ScreenPanel.Bounds)

        Dim dimensions As New FieldManagement.Dimensions With {.left = 960, .top = 30, .width = 10, .height = 1}
        tall.AddFieldPanel("small", dimensions)
        Dim panel = tall.FieldPanels(0)
        ' Each value is divided by 2.7: 960 gives 355.6, so 356; 30 gives 11.1, so 11; 10 gives
        ' 3.7, so 4. A height of 1 gives 0.37 and is kept at 1, so the range stays visible.
        panel.Positioning(2.7)
        Assert.Equal(New Rectangle(356, 11, 4, 1), panel.Bounds)
        tall.Activate("small")
        Assert.Same(panel, tall.ActiveField)
        ' An unknown name clears ActiveField and leaves the earlier panel inactive.
        tall.Activate("none")
        Assert.Null(tall.ActiveField)
        Assert.False(panel.Active)
    End Sub

End Class
