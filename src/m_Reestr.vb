Module m_Reestr
   Const KEY_SET_VALUE As Integer = &H2
   Const KEY_WOW64_64KEY As Integer = &H100
   Const KEY_WOW64_32KEY As Integer = &H200
   Const REG_SZ As Integer = 1

   Public Declare Auto Function RegOpenKeyEx Lib "advapi32.dll" (hKey As IntPtr, lpSubKey As String, ulOptions As Integer, samDesired As Integer, ByRef phkResult As IntPtr) As Integer
   Public Declare Auto Function RegEnumValue Lib "advapi32.dll" (hKey As IntPtr, dwIndex As Integer, lpValueName As Text.StringBuilder, ByRef lpcchValueName As Integer, lpReserved As IntPtr, ByRef lpType As Integer, lpData As Text.StringBuilder, ByRef lpcbData As Integer) As Integer
   Public Declare Auto Function RegSetValueEx Lib "advapi32.dll" (hKey As IntPtr, lpValueName As String, Reserved As Integer, dwType As Integer, lpData As String, cbData As Integer) As Integer
   Public Declare Auto Function RegCloseKey Lib "advapi32.dll" (hKey As IntPtr) As Integer

   ''' <summary>
   ''' Writes data as the REG_SZ valueName under subKey, in the 64-bit view when reg64 or the 32-bit
   ''' one when reg32. True when the write succeeded.
   ''' </summary>
   Public Function SetRegValue(hKey As Integer, subKey As String, valueName As String, data As String, reg64 As Boolean, reg32 As Boolean) As Boolean
     Dim key As IntPtr
     If RegOpenKeyEx(hKey, subKey, 0, KEY_SET_VALUE Or If(reg64, KEY_WOW64_64KEY, 0) Or If(reg32, KEY_WOW64_32KEY, 0), key) <> 0 Then Return False

     ' cbData is in bytes and counts the terminating null, as RegSetValueExW takes it.
     Dim retVal As Integer = RegSetValueEx(key, valueName, 0, REG_SZ, data, (Len(data) + 1) * 2)
     RegCloseKey(key)
     Return retVal = 0
   End Function
End Module
