Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms
Imports AllaNo

''' <summary>
''' What the screen tests share: one UI thread with a message loop, borderless forms of a known
''' colour at a known place, and a fresh ColorAbsorber worker.
''' </summary>
Friend Module TestScreen

    Private Host As Control

    Friend Sub OnUi(ByVal action As Action)
        If Host Is Nothing Then
            Dim ready As New ManualResetEvent(False)
            Dim ui As New Thread(Sub()
                                     Host = New Control
                                     Host.CreateControl()
                                     ready.Set()
                                     Application.Run()
                                 End Sub)
            ui.IsBackground = True
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            ready.WaitOne()
        End If
        Host.Invoke(action)
    End Sub

    Friend Function Paint(ByVal color As Color, ByVal bounds As Rectangle) As Form
        Dim form As Form = Nothing
        OnUi(Sub()
                 form = New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual,
                                       .ShowInTaskbar = False, .BackColor = color}
                 form.Show()
                 form.Bounds = bounds
                 form.Refresh()
             End Sub)
        ' The first form of a run can take longer than that to show.
        Dim deadline As Date = Now.AddSeconds(5)
        Thread.Sleep(300)
        While ColorAbsorber.SharedInstance(bounds.X, bounds.Y).ToArgb() <> color.ToArgb() AndAlso Now < deadline
            Thread.Sleep(100)
        End While
        Return form
    End Function

    Friend Sub Recolor(ByVal form As Form, ByVal color As Color)
        OnUi(Sub()
                 form.BackColor = color
                 form.Refresh()
             End Sub)
        Thread.Sleep(300)
    End Sub

    Friend Sub Close(ByVal form As Form)
        OnUi(AddressOf form.Close)
    End Sub

    ''' <summary>The worker's thread starts once per instance, so each test takes a new one.</summary>
    Friend Sub StartAbsorber()
        ColorAbsorber.SharedInstance = New ColorAbsorber
        ColorAbsorber.SharedInstance.StartReceiving()
    End Sub

End Module
