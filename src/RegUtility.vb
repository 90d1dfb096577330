Imports Microsoft.Win32

''' <summary>
''' Reads and writes string values under HKEY_LOCAL_MACHINE or HKEY_CURRENT_USER.
''' </summary>
Public Module RegUtility

    Public Enum AURegHkey
        AULocalMachine
        AUCurrentUser
    End Enum

    Private Function RootKey(ByVal hkey As AURegHkey) As RegistryKey
        If hkey = AURegHkey.AUCurrentUser Then Return Registry.CurrentUser
        Return Registry.LocalMachine
    End Function

    ''' <summary>
    ''' Returns String.Empty when the key or the value is absent.
    ''' </summary>
    Public Function GetRegString(ByVal path As String, ByVal key As String, ByVal hkey As AURegHkey) As String
        Using regKey As RegistryKey = RootKey(hkey).OpenSubKey(path)
            If regKey Is Nothing Then Return String.Empty
            Return CStr(regKey.GetValue(key, String.Empty))
        End Using
    End Function

    Public Sub SetRegString(ByVal path As String, ByVal key As String, ByVal value As String, ByVal hkey As AURegHkey)
        Using regKey As RegistryKey = RootKey(hkey).CreateSubKey(path)
            regKey.SetValue(key, value)
        End Using
    End Sub

End Module
