Imports System.IO
Imports System.Xml

Public Class SettingLoader

	#Region "メンバ"
	Private pv_ConfigFilePath As String
	Public Property ConfigFilePath() As String
		Get
			Return pv_ConfigFilePath
		End Get
		Set(ByVal value As String)
			pv_ConfigFilePath = value
		End Set
	End Property

	Private pv_XmlDOM As New XmlDocument
	Public Property XmlDOM() As XmlDocument
		Get
			Return pv_XmlDOM
		End Get
		Set(ByVal value As XmlDocument)
			pv_XmlDOM = value
		End Set
	End Property

	Private pv_UdpPort As Integer
	''' <summary>
	''' Udp-Portを設定する
	''' </summary>
	Public Property UdpPort() As Integer
		Get
			Return pv_UdpPort
		End Get
		Set(ByVal value As Integer)
			pv_UdpPort = value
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
	#End Region

	#Region "メソッド"
	''' <summary>
	''' 設定を読み込む
	''' </summary>
	Public Sub Load()
		Dim strBuf As String

		If File.Exists(ConfigFilePath) Then
			Try
				' ファイルの読込
				XmlDOM.XmlResolver = Nothing
				XmlDOM.Load(ConfigFilePath)
				With XmlDOM
					' ヘッダ部の設定
					' The root element, with or without an XML declaration or comments before it.
					With .DocumentElement
						If .Name = "CursorSoldierSettings" Then
							' A missing udp-port attribute throws and is reported by the Catch
							' below.
							strBuf = .Attributes("udp-port").Value
							If IsNumeric(strBuf) Then
								Me.UdpPort = strBuf
								Me.IsLoaded = True
							Else
								MsgBox("udp-portの値が不適切です。" & vbCrLf & Me.ConfigFilePath, MsgBoxStyle.Critical)
								Me.IsLoaded = False
							End If
						Else
							MsgBox("CursorSoldier用の設定ファイルではありません。" & vbCrLf & Me.ConfigFilePath, MsgBoxStyle.Critical)
							Me.IsLoaded = False
						End If
					End With
				End With
			Catch ex As Exception
				' XMLファイルの解析処理でエラーが発生した
				MsgBox("XMLファイルの読込・解析処理でエラーが発生しました。" & vbCrLf & Me.ConfigFilePath, MsgBoxStyle.Critical)
				Me.IsLoaded = False
			End Try
		Else
			' 該当するXMLファイルが見つかりませんでした
			MsgBox("指定されたパスに該当するファイルが見つかりませんでした。" & vbCrLf & Me.ConfigFilePath, MsgBoxStyle.Critical)
			Me.IsLoaded = False
		End If
	End Sub

#End Region

End Class
