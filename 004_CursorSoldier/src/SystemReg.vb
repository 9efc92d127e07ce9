' Stores and reads string values under HKEY_CURRENT_USER\Software\ plus the directory given to the
' constructor. Failures never reach the caller: SetValue drops a failed write silently, and
' GetValue returns the supplied default.
Imports Microsoft.VisualBasic.Strings
Imports System.IO
Imports Microsoft.Win32

Public Class SystemReg

	Private pv_Directory As String
	''' <summary>
	''' Get/Set レジストリ保存ディレクトリ
	''' </summary>
	Public Property Directory() As String
		Get
			Return pv_Directory
		End Get
		Set(ByVal value As String)
			pv_Directory = value
		End Set
	End Property

	Sub New(ByVal argDirectory As String)
		Me.Directory = argDirectory
	End Sub

	''' <summary>
	''' 値を保存する
	''' </summary>
	''' <param name="argName">ネーム</param>
	''' <param name="argValue">バリュー</param>
	Public Sub SetValue(ByVal argName As String, ByVal argValue As String)
		Dim rk As Microsoft.Win32.RegistryKey
		Dim reg As Microsoft.Win32.RegistryKey
		reg = My.Computer.Registry.CurrentUser
		Try
			' CreateSubKey opens the key or creates it, so the first write needs no prior setup.
			rk = reg.CreateSubKey("Software\" & Me.Directory)
			Using rk
				rk.SetValue(argName, argValue, RegistryValueKind.String)
			End Using
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' 初期化された値を取得
	''' </summary>
	''' <param name="argName">ネーム</param>
	''' <param name="argDefault">デフォルト値</param>
	Public Function GetValue(ByVal argName As String, ByVal argDefault As String) As String
		Dim rk As Microsoft.Win32.RegistryKey
		Dim reg As Microsoft.Win32.RegistryKey
		reg = My.Computer.Registry.CurrentUser
		Try
			' A missing key leaves rk Nothing, so rk.GetValue throws and the Catch returns
			' argDefault. A missing value under an existing key returns argDefault through
			' GetValue's default parameter.
			rk = reg.OpenSubKey("Software\" & Me.Directory)
			Using rk
				GetValue = rk.GetValue(argName, argDefault)
			End Using
		Catch ex As Exception
			GetValue = argDefault
		End Try

	End Function

End Class
