''' <summary>
''' Shared RegistryKey handles for the local-machine and current-user roots, built from their root
''' handle values.
''' </summary>
Public Class Registry

    Public Shared ReadOnly LocalMachine As _
    New RegistryKey(&H80000002UI, _
    "\HKEY_LOCAL_MACHINE", True, True)

    Public Shared ReadOnly CurrentUser As _
    New RegistryKey(&H80000001UI, _
    "\HKEY_CURRENT_USER", True, True)

 
End Class
