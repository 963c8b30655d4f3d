''' <summary>
''' Reads the settings that the service and its data layer keep under HKEY_LOCAL_MACHINE. The
''' counterpart of WinService.SetRegKey.
''' </summary>
Public Module modRegistry
    ''' <summary>
    ''' The value as String; "" when the key or the value is missing.
    ''' </summary>
    Public Function GetRegKey(ByVal KeyAddress As String, ByVal DataName As String) As String
        Try
            Dim sk As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyAddress)
            If sk Is Nothing Then Return ""
            Dim Value As Object = sk.GetValue(DataName, "")
            sk.Close()
            Return CStr(Value)
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
