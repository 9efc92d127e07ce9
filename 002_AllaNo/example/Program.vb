Imports AllaNo

''' <summary>
''' Example caller of AllaNo: "X1 Y1 X2 Y2" watches that screen rectangle for one pass, prints the
''' colour at (X1, Y1) and its average colour, and saves capture.png and average.png.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: X1 Y1 X2 Y2")
            Return 2
        End If
        Dim capture As New Capture
        With capture.TargetRange
            .StartPosition.X = CInt(args(0))
            .StartPosition.Y = CInt(args(1))
            .EndPosition.X = CInt(args(2))
            .EndPosition.Y = CInt(args(3))
        End With
        Dim corner As Drawing.Color = ColorAbsorber.SharedInstance(CInt(args(0)), CInt(args(1)))
        Console.WriteLine("at " & args(0) & "," & args(1) & ": " & corner.R & "," & corner.G & "," & corner.B)
        Dim updated As New Threading.ManualResetEvent(False)
        AddHandler capture.EventUpdated, Sub(ByRef c As Capture) updated.Set()

        ColorAbsorber.SharedInstance.StartReceiving()
        capture.UpdateEnable = True
        capture.StartThread()
        updated.WaitOne()
        capture.UpdateEnable = False
        capture.StopThread()

        With capture.CurrentAverageColor
            Console.WriteLine("average: " & .R & "," & .G & "," & .B)
        End With
        ColorAbsorber.SharedInstance.StopReceiving()

        capture.CreateBitmap().Save("capture.png", Drawing.Imaging.ImageFormat.Png)
        capture.CreateColorBitmap(capture.CurrentAverageColor).Save("average.png", Drawing.Imaging.ImageFormat.Png)
        Console.WriteLine("saved capture.png and average.png")
        Return 0
    End Function

End Module
