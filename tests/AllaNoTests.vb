Imports System.Drawing
Imports System.Threading
Imports AllaNo
Imports Xunit

''' <summary>
''' Screen tests of the capture library: each paints a coloured form over Area, lets a Capture read
''' it on its own thread, and checks colours, match counts and pictures.
''' </summary>
Public Class AllaNoTests

    ''' <summary>
    ''' Screen rectangle covered by the test form, pixels 200 to 239 across and 150 to 179 down;
    ''' every range watched below lies inside it.
    ''' </summary>
    Private Shared ReadOnly Area As New Rectangle(200, 150, 40, 30)

    ''' <summary>Runs exactly one UpdateCapture on the capture's own thread.</summary>
    Private Shared Sub Pass(ByVal capture As Capture)
        Dim done As New ManualResetEvent(False)
        ' The handler stops further updates before signalling, so the counts asserted later grow
        ' by one per call.
        Dim handler As Capture.EventUpdatedEventHandler = Sub(ByRef c As Capture)
                                                               c.UpdateEnable = False
                                                               done.Set()
                                                           End Sub
        ' Attached before the thread starts, so the first update cannot be missed.
        AddHandler capture.EventUpdated, handler
        capture.Interval = 10
        capture.UpdateEnable = True
        capture.StartThread()
        ' Fails the test instead of hanging when no update arrives within ten seconds.
        Assert.True(done.WaitOne(10000))
        ' Detached so that a later Pass on the same capture is not also signalled through this
        ' call's handler.
        RemoveHandler capture.EventUpdated, handler
    End Sub

    ''' <summary>Runs the test with a form of that colour over Area and a running ColorAbsorber worker.</summary>
    Private Shared Sub OnScreen(ByVal color As Color, ByVal test As Action(Of Windows.Forms.Form))
        Dim form = TestScreen.Paint(color, Area)
        TestScreen.StartAbsorber()
        Try
            test(form)
        Finally
            ' Stopped and closed in Finally, so a failing assert leaves no worker or form behind
            ' for the next test.
            ColorAbsorber.SharedInstance.StopReceiving()
            TestScreen.Close(form)
        End Try
    End Sub

    Private Shared Function Watch(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer) As Capture
        Dim capture As New Capture
        With capture.TargetRange
            .StartPosition.X = x1
            .StartPosition.Y = y1
            .EndPosition.X = x2
            .EndPosition.Y = y2
        End With
        Return capture
    End Function

    Private Shared Function Rgb(ByVal c As Capture.Pixel.PixelColor) As String
        Return c.R & "," & c.G & "," & c.B
    End Function

    <Fact>
    Public Sub ScreenPixelIsReadDirectlyAndByTheWorker()
        OnScreen(Color.FromArgb(255, 128, 0),
                 Sub(form)
                     ' The indexer reads one screen pixel directly.
                     Dim direct As Color = ColorAbsorber.SharedInstance(Area.X + 5, Area.Y + 5)
                     Assert.Equal({255, 128, 0}, {CInt(direct.R), CInt(direct.G), CInt(direct.B)})
                     Dim pixel As New Capture.Pixel
                     pixel.Position.X = Area.X + 1
                     pixel.Position.Y = Area.Y + 1
                     ' SetPixelColor fills the pixel's Color from the screen at its Position;
                     ' (201,151) lies inside the orange form.
                     Call New Capture().SetPixelColor(pixel)
                     Assert.Equal("255,128,0", Rgb(pixel.Color))
                 End Sub)
    End Sub

    <Fact>
    Public Sub RegionWatchCountsMatchesAndMissesAndMakesPictures()
        OnScreen(Color.Red,
                 Sub(form)
                     ' The corners are given end first: (239,179) and (230,172) span 10 columns
                     ' and 8 rows, which is the picture size asserted below.
                     Dim capture = Watch(Area.Right - 1, Area.Bottom - 1, Area.X + 30, Area.Y + 22)
                     capture.StandardColorString = "250,10,0"
                     capture.ReLimit = 10
                     Pass(capture)
                     Pass(capture)
                     Assert.Equal("255,0,0", Rgb(capture.CurrentAverageColor))
                     ' ReValue matches the largest channel difference from the standard colour:
                     ' |0-10| = 10 here, and |255-0| = 255 after the switch to blue. A difference
                     ' equal to ReLimit still counts as a match.
                     Assert.Equal(10, capture.ReValue)
                     ' Two matching passes give a TrueCount of 2. After the blue pass TrueCount is
                     ' back to 0 and FalseCount is 1, so each count holds only the current run.
                     Assert.Equal({2L, 0L}, {capture.TrueCount, capture.FalseCount})

                     Dim picture As Bitmap = capture.CreateBitmap()
                     Assert.Equal(New Size(10, 8), picture.Size)
                     Assert.Equal(Color.Red.ToArgb(), picture.GetPixel(9, 7).ToArgb())
                     Dim swatch As Bitmap = capture.CreateColorBitmap(capture.StandardColor)
                     Assert.Equal(New Size(16, 16), swatch.Size)
                     Assert.Equal(Color.FromArgb(250, 10, 0).ToArgb(), swatch.GetPixel(15, 15).ToArgb())

                     TestScreen.Recolor(form, Color.Blue)
                     Pass(capture)
                     Assert.Equal(255, capture.ReValue)
                     Assert.Equal({0L, 1L}, {capture.TrueCount, capture.FalseCount})
                     capture.StopThread()
                 End Sub)
    End Sub

    <Fact>
    Public Sub DefaultReLimitNeverMatchesEvenAnExactColour()
        OnScreen(Color.Black,
                 Sub(form)
                     Dim capture = Watch(Area.X, Area.Y, Area.X + 1, Area.Y + 1)
                     capture.StandardColorString = "0,0,0"
                     Pass(capture)
                     ' A 2 by 2 all-black range compared with "0,0,0" gives a ReValue of 0. With
                     ' the default ReLimit the pass still counts as a miss.
                     Assert.Equal(0, capture.ReValue)
                     Assert.Equal({0L, 1L}, {capture.TrueCount, capture.FalseCount})
                     capture.StopThread()
                 End Sub)
    End Sub

    <Fact>
    Public Sub InterlaceReadsEvenThenOddRowsAndKeepsTheOthers()
        OnScreen(Color.Red,
                 Sub(form)
                     ' The range is one column over rows 150 and 151. The first interlaced pass
                     ' reads only row 0 (red) while row 1 is still 0,0,0, so the average is 255/2
                     ' = 127.5, rounded to 128.
                     Dim capture = Watch(Area.X, Area.Y, Area.X, Area.Y + 1)
                     capture.Interlace = True
                     Pass(capture)
                     Assert.Equal("128,0,0", Rgb(capture.CurrentAverageColor))
                     TestScreen.Recolor(form, Color.Blue)
                     ' The second pass reads only row 1, now blue, and keeps row 0's red, so
                     ' (255,0,0) and (0,0,255) average to 128,0,128.
                     Pass(capture)
                     Assert.Equal("128,0,128", Rgb(capture.CurrentAverageColor))
                     capture.StopThread()
                 End Sub)
    End Sub

    <Fact>
    Public Sub RangeHoldsBothCornersInEitherOrderAndRebuildsOnlyOnChange()
        Dim range As New Capture.Range
        range.StartPosition.X = 13
        range.StartPosition.Y = 5
        range.EndPosition.X = 10
        range.EndPosition.Y = 7
        range.Initialize()
        ' ColumnCount and RowCount are the differences between the corners (13-10 = 3, 7-5 = 2).
        ' Pixels runs from 0 to each of them inclusive, so it holds 4 by 3 pixels starting at the
        ' smaller corner.
        Assert.Equal({3, 2}, {range.ColumnCount, range.RowCount})
        Assert.Equal({10, 5}, {range.Pixels(0, 0).Position.X, range.Pixels(0, 0).Position.Y})
        Assert.Equal({13, 7}, {range.Pixels(3, 2).Position.X, range.Pixels(3, 2).Position.Y})
        Dim built = range.Pixels
        range.EndPosition.X = 10
        range.Initialize()
        ' Initialize with unchanged corners keeps the same array, while changing a corner builds a
        ' new one.
        Assert.Same(built, range.Pixels)
        range.EndPosition.X = 11
        range.Initialize()
        Assert.NotSame(built, range.Pixels)
        Assert.Equal(2, range.ColumnCount)
    End Sub

    <Fact>
    Public Sub AverageRoundsHalfToEven()
        Dim average As New Capture.AverageColor
        For Each value In {255, 0, 2, 3}
            average.Add(New Capture.Pixel.PixelColor With {.R = CByte(value), .G = CByte(value Mod 2), .B = 1})
        Next
        ' R is (255+0+2+3)/4 = 65. G is (1+0+0+1)/4 = 0.5, which rounds to the even 0. B stays 1.
        Assert.Equal("65,0,1", Rgb(average.GetAverageColor()))
        average.Clear()
        average.Add(New Capture.Pixel.PixelColor With {.R = 255})
        average.Add(New Capture.Pixel.PixelColor)
        ' 255 and 0 average to 127.5, which rounds up to the even 128.
        Assert.Equal("128,0,0", Rgb(average.GetAverageColor()))
        average.Clear()
        ' An empty average returns 0,0,0 rather than failing on a zero count.
        Assert.Equal("0,0,0", Rgb(average.GetAverageColor()))
    End Sub

    <Fact>
    Public Sub StandardColorStringSetsTheColourOnlyFromThreeParts()
        Dim capture As New Capture
        capture.StandardColorString = "10,20,30"
        Assert.Equal("10,20,30", Rgb(capture.StandardColor))
        capture.StandardColorString = "1,2"
        ' A two-part string is rejected whole, so both the string and the colour keep their old
        ' values.
        Assert.Equal("10,20,30", capture.StandardColorString)
        capture.StandardColorString = "1,2,3,4"
        ' A four-part string is kept as text, but the colour only takes three parts, so it stays
        ' 10,20,30.
        Assert.Equal("1,2,3,4", capture.StandardColorString)
        Assert.Equal("10,20,30", Rgb(capture.StandardColor))
    End Sub

End Class
