' Saves and reads string settings under HKEY_CURRENT_USER\Software\ plus Directory. Errors are
' swallowed: a failed write does nothing, and a failed read returns the caller's default.
Imports System.Windows.Forms

Public Class SystemReg

    Private pv_Directory As String
    Public Property Directory() As String
        Get
            Return pv_Directory
        End Get
        Set(ByVal value As String)
            pv_Directory = value

        End Set
    End Property

    Sub New(ByVal argDirectory As String)
        Directory() = argDirectory
    End Sub

    Sub SetValue(ByVal argName As String, ByVal argValue As String)
        Dim newDir As Microsoft.Win32.RegistryKey
        With My.Computer.Registry.CurrentUser
            Try
                ' CreateSubKey opens the key if it already exists and creates it otherwise.
                newDir = .CreateSubKey("Software\" & Directory)
                Using newDir
                    newDir.SetValue(argName, argValue, Microsoft.Win32.RegistryValueKind.String)
                End Using
            Catch ex As Exception
            End Try
        End With
    End Sub

    Function GetValue(ByVal argName As String, ByVal argDefault As String) As String
        With My.Computer.Registry.CurrentUser
            Try
                ' When the key does not exist, OpenSubKey returns Nothing. Dir.GetValue then
                ' throws, and the handler below returns argDefault.
                Using Dir = .OpenSubKey("Software\" & Directory)
                    GetValue = Dir.GetValue(argName, argDefault)
                End Using
            Catch ex As Exception
                GetValue = argDefault
            End Try
        End With
    End Function

End Class
