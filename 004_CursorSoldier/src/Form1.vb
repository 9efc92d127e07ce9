Imports AllaNo
Imports ServerClient

Public Class Form1

    ''' <summary>
    ''' Keeps the last settings path under "SettingFile". Without one, the default file beside the
    ''' executable is used.
    ''' </summary>
    Private ReadOnly Registry As New SystemReg("CursorSoldier")
    Private ReadOnly Settings As New SettingLoader
    ''' <summary>
    ''' Built from the settings root element on each successful load.
    ''' </summary>
    Private ReadOnly Checks As New ScreenCheckInfo
    ''' <summary>
    ''' WithEvents lets Udp_EventDataReceived handle incoming queries.
    ''' </summary>
    Private WithEvents Udp As New UdpVirtualClient

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The worker's thread can start only once in a run.
        ColorAbsorber.SharedInstance.StartReceiving()
        LoadSettings(Registry.GetValue("SettingFile", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CursorSoldierSettings.xml")))
    End Sub

    Private Sub OpenButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OpenButton.Click
        Using dialog As New OpenFileDialog With {.Filter = "CursorSoldier settings (*.xml)|*.xml|All files|*.*"}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                LoadSettings(dialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Loads the settings file, starts its screen checks and answers queries on its udp-port.
    ''' </summary>
    Public Sub LoadSettings(ByVal path As String)
        Settings.ConfigFilePath = path
        Settings.Load()
        If Settings.IsLoaded Then
            ' Checks is rebuilt from the new document and restarted on every successful load.
            Checks.Initialize(Settings.XmlDOM.DocumentElement)
            Checks.StartProcess()
            ' Closing before Initialize lets a reload bind the port named in the new file.
            Udp.Close()
            Udp.Initialize()
            Udp.StartListening(Settings.UdpPort)
            Text = "CursorSoldier - " & path
            Registry.SetValue("SettingFile", path)
        End If
    End Sub

    Private Sub Udp_EventDataReceived(ByVal argRemoteIP As String, ByVal argData As String) Handles Udp.EventDataReceived
        ' The reply goes to the sender's IP but at this side's own UdpPort, not at the sender's
        ' source port.
        Dim answer As String = Checks.Check(argData).ToString()
        Udp.SendTo(argRemoteIP, Settings.UdpPort, answer)
        If IsHandleCreated AndAlso Not IsDisposed Then
            ' BeginInvoke places the list update on the UI thread, whatever thread raises the
            ' event.
            BeginInvoke(New Action(Sub() QueryList.Items.Add(argRemoteIP & ": " & argData & " -> " & answer)))
        End If
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Checks and UDP stop before the shared absorber stops receiving.
        Checks.StopProcess()
        Udp.Close()
        ColorAbsorber.SharedInstance.StopReceiving()
    End Sub

End Class
