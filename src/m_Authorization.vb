Module m_Authorization
   ''' <summary>
   ''' True when the current Windows identity is in the Administrators role.
   ''' </summary>
   Public Function IsAdministrator() As Boolean
     Return New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
   End Function
End Module
