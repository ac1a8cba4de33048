Public Class Registry

    ''' <summary>
    ''' &amp;H80000002 is the Win32 predefined HKEY_LOCAL_MACHINE handle value.
    ''' </summary>
    Public Shared ReadOnly LocalMachine As _
    New RegistryKey(Convert.ToUInt32(&H80000002L), _
    "\HKEY_LOCAL_MACHINE", True, True)

    Public Shared ReadOnly CurrentUser As _
    New RegistryKey(Convert.ToUInt32(&H80000001L), _
    "\HKEY_CURRENT_USER", True, True)

 
End Class
