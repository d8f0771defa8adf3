''' <summary>
''' The Windows version and bitness, as .NET reports them.
''' </summary>
Module m_WindowsEnv
   Public Function IsWin10() As Boolean
     Return Environment.OSVersion.Version.Major = 10
   End Function

   Public Function Is64bit() As Boolean
     Return Environment.Is64BitOperatingSystem
   End Function

   Public Function Is64bitProcess() As Boolean
     Return Environment.Is64BitProcess
   End Function

   Public Function GetWinVersionExtended() As String
     Return Environment.OSVersion.VersionString
   End Function
End Module
