' Stand-in for the maker's WinZendavexTools2.RegistryTool, which is not to be had: reads a string
' value below HKEY_LOCAL_MACHINE\SOFTWARE. Under Mono that registry is kept as files below
' MONO_REGISTRY_PATH (default /etc/mono/registry).
Imports Microsoft.Win32

Namespace WinZendavexTools2

    Public Class RegistryTool

        ''' <summary>The value ValueName of HKLM\SOFTWARE\Key, or "" when the key or the value is missing.</summary>
        Public Shared Function get_String(Key As String, ValueName As String) As String
            Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\" & Key)
                If oKey Is Nothing Then Return ""
                Return CStr(oKey.GetValue(ValueName, ""))
            End Using
        End Function

    End Class

End Namespace
