' Reads an XML map file into a map name and a list of Range records, each one a named screen
' rectangle with a command and a mode. Load empties RangeItems first and then adds one record for
' each Range child of a CursorCommanderMap root. A missing file, a wrong root or any read or parse
' error is reported in a message box and sets IsLoaded to False. IsLoaded becomes True only after
' at least one Range is read, so a valid file with no Range elements leaves it at its previous
' value.
Imports System.IO
Imports System.Xml

Public Class FileLoader

    Private pv_FilePath As String
    Private pv_XmlDOM As New XmlDocument
    Private pv_Name As String
    Private pv_RangeItems As New List(Of Range)

    ''' <summary>
    ''' Field values come straight from the attributes of a Range element. The four numbers are in
    ''' screen pixels.
    ''' </summary>
    Class Range
        Public name As String
        Public command As String
        Public left As Integer
        Public top As Integer
        Public width As Integer
        Public height As Integer
        Public mode As String
    End Class

    Public Property FilePath() As String
        Get
            Return pv_FilePath
        End Get
        Set(ByVal value As String)
            pv_FilePath = value
        End Set
    End Property

    Public Property XmlDOM() As XmlDocument
        Get
            Return pv_XmlDOM
        End Get
        Set(ByVal value As XmlDocument)
            pv_XmlDOM = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return pv_Name
        End Get
        Set(ByVal value As String)
            pv_Name = value
        End Set
    End Property

    Public Property RangeItems() As List(Of Range)
        Get
            Return pv_RangeItems
        End Get
        Set(ByVal value As List(Of Range))
            pv_RangeItems = value
        End Set
    End Property

    Private pv_IsLoaded As Boolean = False
    Public Property IsLoaded() As Boolean
        Get
            Return pv_IsLoaded
        End Get
        Private Set(ByVal value As Boolean)
            pv_IsLoaded = value
        End Set
    End Property

    Sub Load()
        Dim Node As XmlNode
        Dim RangeItem As Range

        ' Emptied before the file is checked, so a failed load leaves no stale records. Records
        ' added before an error in the same file do stay in the list.
        RangeItems.Clear()

        If File.Exists(FilePath) Then
            Try
                With XmlDOM
                    ' With no resolver, references to external DTDs or entities in the file are
                    ' not fetched.
                    .XmlResolver = Nothing
                    .Load(FilePath)
                    ' The root element, with or without an XML declaration or comments before it.
                    If .DocumentElement.Name = "CursorCommanderMap" Then
                        ' A missing name attribute makes ItemOf return Nothing, and the exception
                        ' this causes is reported by the outer error box.
                        Name = .DocumentElement.Attributes.ItemOf("name").Value
                        ' ChildNodes also returns comments and whitespace nodes; anything not
                        ' named Range is skipped.
                        For Each Node In .DocumentElement.ChildNodes
                            If Node.Name = "Range" Then
                                RangeItem = New Range
                                With RangeItem
                                    .name = Node.Attributes.ItemOf("name").Value
                                    ' The attribute strings are converted to Integer implicitly. A
                                    ' non-numeric value throws, which ends the whole load through
                                    ' the outer handler.
                                    .left = Node.Attributes.ItemOf("left").Value
                                    .top = Node.Attributes.ItemOf("top").Value
                                    .width = Node.Attributes.ItemOf("width").Value
                                    .height = Node.Attributes.ItemOf("height").Value
                                    .command = Node.Attributes.ItemOf("command").Value
                                    ' mode is optional; when it is missing, the lookup returns
                                    ' Nothing, the access throws, and the value falls back to
                                    ' "Start".
                                    Try
                                        .mode = Node.Attributes.ItemOf("mode").Value
                                    Catch ex As Exception
                                        .mode = "Start"
                                    End Try
                                End With
                                RangeItems.Add(RangeItem)
                                IsLoaded = True
                            End If
                        Next
                    Else
                        MsgBox("CursorCommander用のファイルではありません。" & vbCrLf & FilePath, MsgBoxStyle.Critical)
                        IsLoaded = False
                    End If
                End With
            Catch ex As Exception
                MsgBox("XMLファイルの読込・解析処理でエラーが発生しました。" & vbCrLf & FilePath, MsgBoxStyle.Critical)
                IsLoaded = False
            End Try

        Else
            MsgBox("指定されたパスに該当するファイルが見つかりませんでした。" & FilePath, MsgBoxStyle.Critical)
            IsLoaded = False
        End If
    End Sub

End Class
