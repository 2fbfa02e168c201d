Imports Microsoft.Win32

Module Regedit_Module
    ''' <summary>
    ''' The string stored as sItem under key sPath of hive hKey (a RegistryHive value),
    ''' or Nothing when none is stored.
    ''' </summary>
    Function GetString(ByVal hKey As Integer, ByVal sPath As String, ByVal sItem As String) As String
        Using k As RegistryKey = RegistryKey.OpenBaseKey(CType(hKey, RegistryHive), RegistryView.Default).OpenSubKey(sPath)
            If k Is Nothing Then Return Nothing
            Return CStr(k.GetValue(sItem))
        End Using
    End Function

    ''' <summary>
    ''' Stores sValue as sItem under key sPath of hive hKey, creating the key when missing.
    ''' </summary>
    Sub SetString(ByVal hKey As Integer, ByVal sPath As String, ByVal sItem As String, ByVal sValue As String)
        Using k As RegistryKey = RegistryKey.OpenBaseKey(CType(hKey, RegistryHive), RegistryView.Default).CreateSubKey(sPath)
            k.SetValue(sItem, sValue)
        End Using
    End Sub
End Module
