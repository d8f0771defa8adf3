Module m_MyFunctions
   ''' <summary>
   ''' True when s is one or more decimal digits.
   ''' </summary>
   Public Function IsItNumber(s As String) As Boolean
     Return s <> "" AndAlso Not s Like "*[!0-9]*"
   End Function
End Module
