''' <summary>
''' Builds a scaled preview of the primary screen inside a host panel and overlays one child panel
''' for each named rectangle, so the rectangles can be seen and one picked out by name. The
''' constructor sizes ScreenPanel to fit the host without changing the screen's aspect ratio.
''' AddFieldPanel then places each rectangle by dividing its screen-pixel values by ScreenPanel's
''' StretchSize, so the constructor must run before any field is added. FieldPanels and
''' ScreenPanel.Controls hold the same panels and are filled and emptied together. Activate
''' highlights panels by name and records the match in ActiveField, and IsMonitoring swaps the
''' preview's background between two bitmaps.
''' </summary>
Public Class FieldManagement

#Region "変数定義"

    Public TopPanel As Panel
    Public ScreenPanel As FieldPanel
    ''' <summary>
    ''' Holds the same panels as ScreenPanel.Controls, in the order they were added; Activate walks
    ''' this list.
    ''' </summary>
    Public FieldPanels As New List(Of FieldPanel)
    Public ToolTip As New ToolTip
    ''' <summary>
    ''' Shown while IsMonitoring is True; pv_ScreenBitmap2 is shown otherwise and at start.
    ''' </summary>
    Private pv_ScreenBitmap1 As Bitmap
    Private pv_ScreenBitmap2 As Bitmap
    Private pv_IsMonitoring As Boolean = False

#End Region

#Region "公開プロパティの定義"

    ''' <summary>
    ''' The setter depends on ScreenPanel, which the constructor always creates, so the property can
    ''' be set at any time after construction.
    ''' </summary>
    Public Property IsMonitoring() As Boolean
        Get
            Return pv_IsMonitoring
        End Get
        Set(ByVal value As Boolean)
            pv_IsMonitoring = value
            If value Then
                ScreenPanel.BackgroundImage = pv_ScreenBitmap1
            Else
                ScreenPanel.BackgroundImage = pv_ScreenBitmap2
            End If
        End Set
    End Property

#End Region

#Region "非公開プロパティの定義"

    ''' <summary>
    ''' Changed only by Activate; it is Nothing until a name matches, and again after a call whose
    ''' name matches no panel.
    ''' </summary>
    Public Property ActiveField() As FieldPanel
        Get
            Return pv_ActiveField
        End Get
        Private Set(ByVal value As FieldPanel)
            pv_ActiveField = value
        End Set
    End Property
    Private pv_ActiveField As FieldPanel

#End Region

#Region "コンストラクタ"

    Public Sub New(ByRef argTopPanel As Panel)
        pv_ScreenBitmap1 = New Bitmap(My.Resources.Screen1)
        pv_ScreenBitmap2 = New Bitmap(My.Resources.Screen2)

        ToolTip.ShowAlways = True

        With Me
            .TopPanel = argTopPanel
            ' Empties the host so the preview is its only child.
            TopPanel.Controls.Clear()

            .ScreenPanel = New FieldPanel(TopPanel)
            With .ScreenPanel
                ' The preview's Dimensions is the whole primary screen in pixels, and StretchSize
                ' is later worked out from this width.
                .Dimensions.SetDimensions(New FileLoader.Range With {.left = 0, _
                                                                     .top = 0, _
                                                                     .width = Screen.PrimaryScreen.Bounds.Width, _
                                                                     .height = Screen.PrimaryScreen.Bounds.Height})
                .DimensionName = .Dimensions.width & "×" & .Dimensions.height
                ' A host wider than the screen's ratio fits by height and is centred across;
                ' otherwise it fits by width and is centred down. For a 800×400 host and a
                ' 1920×1080 screen: 2.0 > 1.78, so Height is 400, Width is 400×1.78 = 711 and Left
                ' is (800−711)/2, which rounds to 44.
                If TopPanel.Width / TopPanel.Height > .Dimensions.width / .Dimensions.height Then
                    .Height = TopPanel.Height
                    .Width = TopPanel.Height * (.Dimensions.width / .Dimensions.height)
                    .Top = 0
                    .Left = (TopPanel.Width - .Width) / 2
                Else
                    .Width = TopPanel.Width
                    .Height = TopPanel.Width * (.Dimensions.height / .Dimensions.width)
                    .Top = (TopPanel.Height - .Height) / 2
                    .Left = 0
                End If
                ' Matches the starting IsMonitoring value of False.
                .BackgroundImage = pv_ScreenBitmap2
            End With
            TopPanel.Controls.Add(.ScreenPanel)
            .ToolTip.SetToolTip(.ScreenPanel, .ScreenPanel.DimensionName)

        End With


    End Sub

#End Region

#Region "フィールドパネル関連の処理"

    ''' <summary>
    ''' Removes the panels from both the list and the preview, so the two stay in step, and
    ''' releases them and their tooltips.
    ''' </summary>
    Sub ClearFieldPanels()
        With Me
            For Each FieldPanel In .FieldPanels
                ' Removing the tooltip before Dispose stops the shared ToolTip from keeping a
                ' reference to a disposed control.
                .ToolTip.SetToolTip(FieldPanel, Nothing)
                FieldPanel.Dispose()
            Next
            .FieldPanels.Clear()
            .ScreenPanel.Controls.Clear()
        End With
    End Sub

    ''' <summary>
    ''' The panel keeps the Dimensions object it is given rather than a copy, so later changes to
    ''' that object take effect on the next Positioning call.
    ''' </summary>
    Sub AddFieldPanel(ByVal argName As String, ByRef argDimensions As Dimensions)
        Dim objFieldPanel As FieldPanel
        With Me
            objFieldPanel = New FieldPanel(.ScreenPanel)
            With objFieldPanel
                .DimensionName = argName
                .Dimensions = argDimensions

            End With
            .FieldPanels.Add(objFieldPanel)
            .ScreenPanel.Controls.Add(objFieldPanel)
            ' Runs after the panel is added to the preview. With the 711-pixel-wide preview above,
            ' StretchSize is 1920/711 ≈ 2.7, so a range 300 pixels wide is drawn about 111 pixels
            ' wide.
            objFieldPanel.Positioning(.ScreenPanel.StretchSize)
            objFieldPanel.Active = False
            .ToolTip.SetToolTip(objFieldPanel, objFieldPanel.DimensionName)
        End With


    End Sub

    ''' <summary>
    ''' Every panel whose name equals argName is made active and every other one inactive. If
    ''' several panels share that name, all of them light up and ActiveField ends on the last one in
    ''' the list.
    ''' </summary>
    Sub Activate(ByVal argName As String)
        Dim found As Boolean = False
        With Me
            For Each FieldPanel In .FieldPanels
                If argName = FieldPanel.DimensionName Then
                    FieldPanel.Active = True
                    .ActiveField = FieldPanel
                    found = True
                Else
                    FieldPanel.Active = False
                End If
            Next
            If Not found Then
                .ActiveField = Nothing
            End If
        End With
    End Sub

#End Region

#Region "フィールドパネルの拡張クラス"

    Class FieldPanel
        Inherits Panel

        Public ParentPanel As Panel
        Public Dimensions As New Dimensions
        Public DimensionName As String

#Region "フィールドパネルのBackColorの設定"

        ''' <summary>
        ''' Both colours are translucent, so the preview image still shows through an active or an
        ''' inactive field.
        ''' </summary>
        Public Property Active() As Boolean
            Get
                Return pv_Active
            End Get
            Set(value As Boolean)
                pv_Active = value
                If value Then
                    Me.BackColor = Color.FromArgb(220, 250, 200, 0)
                Else
                    Me.BackColor = Color.FromArgb(180, 50, 150, 250)
                End If
            End Set
        End Property
        Private pv_Active As Boolean

#End Region

#Region "フィールドパネルのBindワード定義"

        Public ReadOnly Property MySelf() As FieldPanel
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Screen pixels per displayed pixel. It is a Double, so a Width of zero gives Infinity
        ''' rather than an error.
        ''' </summary>
        Public ReadOnly Property StretchSize() As Double
            Get
                Return Me.Dimensions.width / Me.Width
            End Get
        End Property

#End Region

#Region "コンストラクタ"

        Public Sub New(ByRef argParentPanel As Panel)
            Me.ParentPanel = argParentPanel
            Me.TabStop = False
        End Sub

#End Region

#Region "フィールドパネルのポジショニング処理"

        ''' <summary>
        ''' Divides all four screen-pixel values by the same factor. Width and height are raised to
        ''' at least 1 so a very small range stays visible, but left and top are not limited.
        ''' </summary>
        Public Sub Positioning(ByVal argStretchSize As Double)
            With Me
                .Width = .Dimensions.width / argStretchSize
                .Height = .Dimensions.height / argStretchSize
                .Left = .Dimensions.left / argStretchSize
                .Top = .Dimensions.top / argStretchSize
                If .Width < 1 Then
                    .Width = 1
                End If
                If .Height < 1 Then
                    .Height = 1
                End If
            End With
        End Sub

#End Region

    End Class

#End Region

    ''' <summary>
    ''' A rectangle in screen pixels. SetDimensions copies only the four numbers from a Range and
    ''' drops its name, command and mode.
    ''' </summary>
    Class Dimensions

        Public left As Integer
        Public top As Integer
        Public width As Integer
        Public height As Integer

        Sub SetDimensions(ByRef argRange As FileLoader.Range)
            With argRange
                left = .left
                top = .top
                width = .width
                height = .height
            End With
        End Sub


    End Class

End Class
