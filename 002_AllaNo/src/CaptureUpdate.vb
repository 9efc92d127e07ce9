Partial Public Class Capture

    ''' <summary>
    ''' One pass over TargetRange: reads its pixels (with Interlace, only the even or only the odd
    ''' rows, in turn; the others keep their last colour), averages all of them into
    ''' CurrentAverageColor, and counts a match when no channel differs from StandardColor by more
    ''' than ReLimit.
    ''' </summary>
    Private Sub UpdateCapture()
        Dim pv_Average As New AverageColor
        Dim pv_X, pv_Y As Integer

        With TargetRange
            .Initialize()
            For pv_Y = 0 To .RowCount
                For pv_X = 0 To .ColumnCount
                    If Not Interlace OrElse pv_Y Mod 2 = pv_InterlaceType1 Then
                        SetPixelColor(.Pixels(pv_X, pv_Y))
                    End If
                    pv_Average.Add(.Pixels(pv_X, pv_Y).Color)
                Next
            Next
        End With
        If Interlace Then
            pv_InterlaceType1 = 1 - pv_InterlaceType1
        End If

        CurrentAverageColor = pv_Average.GetAverageColor()
        With CurrentAverageColor
            ReValue = Math.Max(Math.Abs(CInt(.R) - StandardColor.R), _
                      Math.Max(Math.Abs(CInt(.G) - StandardColor.G), Math.Abs(CInt(.B) - StandardColor.B)))
        End With
        If ReValue <= ReLimit Then
            TrueCount += 1
            FalseCount = 0
        Else
            FalseCount += 1
            TrueCount = 0
        End If
    End Sub

End Class
