''' <summary>
''' A key of the device's registry under a Win32 root handle (&amp;H80000001 HKEY_CURRENT_USER,
''' otherwise HKEY_LOCAL_MACHINE). Writes go to the framework's registry for that hive.
''' </summary>
Public Class RegistryKey

    Private ReadOnly m_key As Microsoft.Win32.RegistryKey

    Public Sub New(ByVal hKey As UInteger, ByVal name As String, ByVal writable As Boolean, ByVal isRoot As Boolean)
        If hKey = &H80000001UI Then
            m_key = Microsoft.Win32.Registry.CurrentUser
        Else
            m_key = Microsoft.Win32.Registry.LocalMachine
        End If
    End Sub

    Private Sub New(ByVal key As Microsoft.Win32.RegistryKey)
        m_key = key
    End Sub

    Public Function CreateSubKey(ByVal subkey As String) As RegistryKey
        Return New RegistryKey(m_key.CreateSubKey(subkey))
    End Function

    Public Sub SetValue(ByVal name As String, ByVal value As Object)
        m_key.SetValue(name, value)
    End Sub

    Public Sub Close()
        m_key.Close()
    End Sub

End Class
