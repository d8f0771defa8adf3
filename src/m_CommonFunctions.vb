Module m_CommonFunctions
   ''' <summary>
   ''' The Win32 error code with the system's message for it, e.g. "2 (Cannot find the specified file)".
   ''' </summary>
   Public Function RaiseAPIErrorByNumber(code As Integer) As String
     Return code & " (" & New ComponentModel.Win32Exception(code).Message & ")"
   End Function
End Module
