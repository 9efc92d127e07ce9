Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports AllaNo
Imports CursorSoldier
Imports Xunit

Public Class CursorSoldierTests

    ''' <summary>
    ''' Screen rectangle 700 to 719 by 600 to 619 for the lamp form. The check reads the 8 by 8
    ''' block at 702 to 709 and 602 to 609 inside it.
    ''' </summary>
    Private Shared ReadOnly Lamp As New Rectangle(700, 600, 20, 20)

    ''' <summary>
    ''' The root attributes give the UDP port the form answers on and the interval each CheckItem
    ''' takes (Interval 20, as the Initialize test asserts).
    ''' </summary>
    Private Shared Function Settings(ByVal port As Integer, ByVal checks As String) As XmlDocument
        Dim document As New XmlDocument
        document.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
                         "<CursorSoldierSettings udp-port=""" & port & """ interval=""20"">" & checks & "</CursorSoldierSettings>")
        Return document
    End Function

    ''' <summary>
    ''' Builds one check with the given code over one red 8 by 8 item. It needs 2 matches to turn
    ''' true and 3 misses to turn false, and its rem-limit becomes Capture.ReLimit.
    ''' </summary>
    Private Shared Function LampCheck(ByVal code As String, ByVal opposition As Integer) As String
        Return "<ScreenCheck name=""Lamp"" code=""" & code & """ true-detect=""2"" false-detect=""3"">" &
               "<CheckItem name=""lamp"" range=""702,602,709,609"" color=""255,0,0"" rem-limit=""30"" opposition=""" & opposition & """ /></ScreenCheck>"
    End Function

    Private Shared Function Ask(ByVal port As Integer, ByVal code As String) As String
        Using socket As New UdpClient
            ' ReuseAddress lets this socket bind the same port the form listens on. The test
            ' expects the answer at this socket's own endpoint.
            socket.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            socket.Client.Bind(New IPEndPoint(IPAddress.Loopback, port))
            ' Receive throws after five seconds instead of hanging when no answer comes.
            socket.Client.ReceiveTimeout = 5000
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(code)
            socket.Send(bytes, bytes.Length, "127.0.0.2", port)
            Return Encoding.UTF8.GetString(socket.Receive(Nothing))
        End Using
    End Function

    <Fact>
    Public Sub QueriesAreAnsweredWithTheStateOfTheScreen()
        Dim port As Integer = ServerClientTests.FreePort()
        Dim path As String = IO.Path.GetTempFileName()
        Settings(port, LampCheck("LAMP", 0)).Save(path)
        ' The Finally deletes the value when this read gives Nothing, and otherwise writes the
        ' user's path back.
        Dim registry As New SystemReg("CursorSoldier"), usersSettings As String = registry.GetValue("SettingFile", Nothing)
        registry.SetValue("SettingFile", path)
        Dim lampForm = TestScreen.Paint(Color.Red, Lamp)
        ' A fresh worker, not started here. After the form closes it is expected to be stopped, as
        ' the last assert checks.
        ColorAbsorber.SharedInstance = New ColorAbsorber
        Dim form As Form1 = Nothing
        TestScreen.OnUi(Sub()
                            form = New Form1
                            form.Show()
                        End Sub)
        Try
            ' One second covers many 20 ms passes, which is enough for the two matches that
            ' true-detect needs.
            Threading.Thread.Sleep(1000)
            Assert.Equal("True", Ask(port, "LAMP"))
            ' An unknown code is answered "False", and each query is logged as "sender: code ->
            ' answer".
            Assert.Equal("False", Ask(port, "UNKNOWN"))
            TestScreen.Recolor(lampForm, Color.Blue)
            Threading.Thread.Sleep(1000)
            Assert.Equal("False", Ask(port, "LAMP"))
            Dim list = CType(form.Controls("QueryList"), ListBox)
            TestScreen.OnUi(Sub() Assert.Equal("127.0.0.1: UNKNOWN -> False", list.Items(1)))

            Dim other As String = IO.Path.GetTempFileName()
            Settings(ServerClientTests.FreePort(), "").Save(other)
            TestScreen.OnUi(Sub() form.LoadSettings(other))
            ' LoadSettings stores the path of the newly loaded file in the registry.
            Assert.Equal(other, registry.GetValue("SettingFile", ""))
        Finally
            TestScreen.OnUi(AddressOf form.Close)
            If usersSettings Is Nothing Then
                Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\CursorSoldier", True).DeleteValue("SettingFile")
            Else
                registry.SetValue("SettingFile", usersSettings)
            End If
            TestScreen.Close(lampForm)
        End Try
        Assert.False(ColorAbsorber.SharedInstance.ReceiveProcessIsRunning)
    End Sub

    ''' <summary>The Results that the item shows after each of its next passes over the lamp.</summary>
    Private Shared Function Results(ByVal item As ScreenCheckInfo.ScreenCheck.CheckItem, ByVal passes As Integer) As String
        Dim seen As New List(Of Boolean)
        Dim done As New Threading.ManualResetEvent(False)
        Dim handler As ScreenCheckInfo.ScreenCheck.CheckItem.EventStateChangedEventHandler =
            Sub(state As Boolean)
                seen.Add(state)
                ' Once the requested number of results is in, updates stop, so no further results
                ' arrive before the handler is removed and the next call starts the item again.
                If seen.Count = passes Then
                    item.Capture.UpdateEnable = False
                    done.Set()
                End If
            End Sub
        AddHandler item.EventStateChanged, handler
        item.Start()
        Assert.True(done.WaitOne(10000))
        RemoveHandler item.EventStateChanged, handler
        Return String.Join(",", seen)
    End Function

    <Fact>
    Public Sub ResultTurnsOnlyAtItsThresholdsAndFalseWinsAtZero()
        Dim lampForm = TestScreen.Paint(Color.Red, Lamp)
        TestScreen.StartAbsorber()
        Try
            Dim info As New ScreenCheckInfo
            info.Initialize(Settings(0, LampCheck("LAMP", 0)).DocumentElement)
            Dim item = info.ScreenCheckList(0).CheckItems(0)
            ' With true-detect 2, the first red pass still reports False and the second reports
            ' True.
            Assert.Equal("False,True", Results(item, 2))
            TestScreen.Recolor(lampForm, Color.Blue)
            ' With false-detect 3, the first two blue passes keep True and the third reports
            ' False.
            Assert.Equal("True,True,False", Results(item, 3))

            TestScreen.Recolor(lampForm, Color.Red)
            item.FalseDetect = 0
            item.TrueDetect = 0
            ' With both thresholds at 0, a red pass, which matches, still reports False.
            Assert.Equal("False", Results(item, 1))
            info.StopProcess()
        Finally
            ColorAbsorber.SharedInstance.StopReceiving()
            TestScreen.Close(lampForm)
        End Try
    End Sub

    <Fact>
    Public Sub InitializeReadsEveryCheckAndFailsOnAMissingAttribute()
        Dim info As New ScreenCheckInfo
        Dim document = Settings(0, LampCheck("A", 0) & LampCheck("B", 1))
        info.Initialize(document.DocumentElement)
        Assert.True(info.Initialized)
        ' The two checks keep their own opposition: 0 for A and 1 for B.
        Assert.Equal({CByte(0), CByte(1)}, info.ScreenCheckList.Select(Function(c) c.CheckItems(0).Opposition))
        With info.ScreenCheckList(1).CheckItems(0)
            ' Interval comes from the root, TrueDetect and FalseDetect from the check, and ReLimit
            ' from the item's rem-limit. The 702 to 709 range gives an 8 by 8 picture.
            Assert.Equal({20, 2, 3, 30}, {.Interval, .TrueDetect, .FalseDetect, .Capture.ReLimit})
            Assert.False(.Capture.Interlace)
            Assert.Equal(New Size(8, 8), .Capture.CreateBitmap().Size)
        End With
        ' An interlace attribute of 1 on the root turns interlacing on for the items; without it
        ' interlacing is off.
        document.DocumentElement.SetAttribute("interlace", "1")
        info.Initialize(document.DocumentElement)
        Assert.True(info.ScreenCheckList(0).CheckItems(0).Capture.Interlace)

        document.DocumentElement.RemoveAttribute("interval")
        info.Initialize(document.DocumentElement)
        ' A missing required attribute leaves Initialized False rather than throwing.
        Assert.False(info.Initialized)
    End Sub

    Private Shared Function Item(ByVal result As Boolean, ByVal opposition As Byte) As ScreenCheckInfo.ScreenCheck.CheckItem
        Return New ScreenCheckInfo.ScreenCheck.CheckItem With {.Result = result, .Opposition = opposition}
    End Function

    ''' <summary>Adds a ScreenCheck of those items to info and returns its own Check.</summary>
    Private Shared Function AddCheck(ByVal info As ScreenCheckInfo, ByVal code As String, ByVal ParamArray items() As ScreenCheckInfo.ScreenCheck.CheckItem) As Boolean
        Dim screenCheck As New ScreenCheckInfo.ScreenCheck With {.Code = code}
        screenCheck.CheckItems.AddRange(items)
        info.ScreenCheckList.Add(screenCheck)
        Return screenCheck.Check()
    End Function

    <Fact>
    Public Sub CheckFollowsOppositionAndTheLastCheckOfACodeDecides()
        Dim info As New ScreenCheckInfo
        ' Opposition 0 needs a True result and opposition 1 needs a False one, so X passes.
        Assert.True(AddCheck(info, "X", Item(True, 0), Item(False, 1)))
        Assert.False(AddCheck(info, "Y", Item(False, 0)))
        Assert.False(AddCheck(info, "Y", Item(True, 1)))
        ' With opposition 2 the item fails with a True result here, and also with a False one
        ' further down.
        Assert.False(AddCheck(info, "Y", Item(True, 2)))
        ' A check without items passes.
        Assert.True(AddCheck(info, "Y"))
        ' Check(code) follows the last check added under that code. It is true here though the
        ' earlier Y checks failed, and false for X below though the first X passed.
        Assert.True(info.Check("Y"))
        Assert.False(AddCheck(info, "X", Item(False, 2)))
        Assert.False(info.Check("X"))
    End Sub

End Class
