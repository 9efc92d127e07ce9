Imports System.IO
Imports System.Xml

Public Class SettingLoader

    Private pv_ConfigFilePath As String
    Private pv_XmlDOM As New XmlDocument
    ''' <summary>
    ''' Held as text. Load writes the converted integer back as a string.
    ''' </summary>
    Private pv_TcpPort As String

    ''' <summary>
    ''' Only Load changes this flag, so it reflects the most recent Load call.
    ''' </summary>
    Private pv_IsLoaded As Boolean = False
    Public Property IsLoaded() As Boolean
        Get
            Return pv_IsLoaded
        End Get
        Private Set(ByVal value As Boolean)
            pv_IsLoaded = value
        End Set
    End Property

    Public Property ConfigFilePath() As String
        Get
            Return pv_ConfigFilePath
        End Get
        Set(ByVal value As String)
            pv_ConfigFilePath = value
        End Set
    End Property

    Public Property XmlDOM() As XmlDocument
        Get
            ' After a successful Load this holds the parsed settings file. The same document
            ' object is reused by every Load.
            Return pv_XmlDOM
        End Get
        Set(ByVal value As XmlDocument)
            pv_XmlDOM = value
        End Set
    End Property

    Public Property TcpPort() As String
        Get
            Return pv_TcpPort
        End Get
        Set(ByVal value As String)
            pv_TcpPort = value
        End Set
    End Property

    ''' <summary>
    ''' On any failure TcpPort keeps its previous value and IsLoaded is false.
    ''' </summary>
    Sub Load()
        Dim TcpPortText As String

        ' A missing file is reported in a message box rather than thrown.
        If File.Exists(ConfigFilePath) Then
            Try
                With XmlDOM
                    ' No external DTDs or entities are resolved while loading.
                    .XmlResolver = Nothing
                    .Load(ConfigFilePath)
                    ' The root element, with or without an XML declaration before it.
                    With .DocumentElement
                        If .Name = "CursorCommanderSettings" Then
                            ' ItemOf returns Nothing for a missing attribute, so .Value throws.
                            ' The Catch below then reports it as a parse error.
                            TcpPortText = .Attributes.ItemOf("tcp-port").Value
                            ' IsNumeric also accepts decimals and large values. "8080.6" becomes
                            ' 8081, and a value beyond Int32 throws and is reported as a parse
                            ' error. The port is stored back as text.
                            If IsNumeric(TcpPortText) Then
                                ' The value is not range-checked, so "-1" or "70000" are stored
                                ' and passed on as they are.
                                TcpPort = CInt(TcpPortText)
                                IsLoaded = True
                            Else
                                MsgBox("tcp-portの値が不適切です。" & vbCrLf & ConfigFilePath, MsgBoxStyle.Critical)
                                IsLoaded = False
                            End If
                        Else
                            MsgBox("CursorCommander用の設定ファイルではありません。" & vbCrLf & ConfigFilePath, MsgBoxStyle.Critical)
                            IsLoaded = False
                        End If
                    End With
                End With
            Catch ex As Exception
                ' Catches every exception from parsing or reading attributes, including
                ' XmlException for malformed files.
                MsgBox("XMLファイルの読込・解析処理でエラーが発生しました。" & vbCrLf & ConfigFilePath, MsgBoxStyle.Critical)
                IsLoaded = False
            End Try

        Else
            MsgBox("指定されたパスに該当するファイルが見つかりませんでした。" & ConfigFilePath, MsgBoxStyle.Critical)
            IsLoaded = False
        End If
    End Sub

End Class
