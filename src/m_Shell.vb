Module m_Shell
   ''' <summary>
   ''' Asks the user to restart Windows.
   ''' </summary>
   Public Declare Function SetupPromptReboot Lib "setupapi.dll" (FileQueue As IntPtr, Owner As IntPtr, ScanOnly As Boolean) As Integer

   ''' <summary>
   ''' Starts path with args through the shell, with the "runas" verb when runAsAdmin, then ends
   ''' this process, also when the user refuses the elevation.
   ''' </summary>
   Public Sub ExecuteProcessAndExit(path As String, windowStyle As ProcessWindowStyle, args As String, runAsAdmin As Boolean)
     Dim info As New ProcessStartInfo(path, args) With {.UseShellExecute = True, .WindowStyle = windowStyle}
     If runAsAdmin Then info.Verb = "runas"
     Try
       Process.Start(info)
     Catch ex As ComponentModel.Win32Exception
       ' The elevation was refused; there is nothing to run.
     End Try
     Environment.Exit(0)
   End Sub
End Module
