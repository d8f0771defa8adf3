Imports Xunit

''' <summary>
''' Starts the program as a user does, the built exe under Mono, with the Windows stand-ins that
''' README's test command loads, and reads the log that it writes beside the exe.
''' </summary>
Public Class ProgramTests
   ''' <summary>
   ''' Key path that Value puts into every registry line, so all of a test's values sit under the
   ''' same key.
   ''' </summary>
   Const Drivers32 As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32"
   ''' <summary>
   ''' Text looked for in the captured standard output: expected after a fix is written, and absent
   ''' when nothing was fixed.
   ''' </summary>
   Const RestartLine As String = "Windows would now ask to restart"

   ''' <summary>
   ''' The log, the registry file and the exe are all found in the test assembly's own folder.
   ''' </summary>
   Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory
   Private ReadOnly logPath As String = IO.Path.Combine(folder, "VoiceModemsTapi_Fix.txt")
   Private ReadOnly registryPath As String = IO.Path.Combine(folder, "registry.txt")

   ''' <summary>
   ''' Runs the exe as the given Windows version (Nothing: this machine's own) until its log ends in
   ''' "Finished!", then ends it. Returns the log; output gets what the stand-ins printed.
   ''' </summary>
   Private Function Run(windowsVersion As String, ByRef output As String) As String()
     ' Deleting the old log first keeps the wait loop below from stopping on an earlier run's
     ' "Finished!".
     IO.File.Delete(logPath)
     Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(folder, "FixVoiceModemsTapi1903.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
     info.EnvironmentVariables("WINDOWS_REGISTRY") = registryPath
     ' Removing the variable first means Nothing leaves the child on its machine's version instead
     ' of one inherited from the test runner.
     info.EnvironmentVariables.Remove("WINDOWS_VERSION")
     If windowsVersion IsNot Nothing Then info.EnvironmentVariables("WINDOWS_VERSION") = windowsVersion

     Using program As Process = Process.Start(info)
       ' Standard output is drained asynchronously from the start, so the child cannot block on a
       ' full pipe while the loop polls the log.
       Dim stdout = program.StandardOutput.ReadToEndAsync()
       Dim deadline As Date = Now.AddSeconds(60)
       ' Stops at whichever comes first: "Finished!" in the log, the child exiting, or 60 seconds;
       ' with 200 ms sleeps that is about 300 polls at most.
       Do Until (IO.File.Exists(logPath) AndAlso IO.File.ReadAllText(logPath).Contains("Finished!")) OrElse program.HasExited OrElse Now > deadline
         Threading.Thread.Sleep(200)
       Loop
       ' The restart is asked for right after "Finished!".
       Threading.Thread.Sleep(500)
       ' The child may still be at the restart prompt, so it is killed; the pipe then closes and
       ' Result can complete.
       If Not program.HasExited Then program.Kill()
       output = stdout.Result
     End Using
     ' If the program never wrote a log, for example after a timeout, this throws and the test
     ' fails.
     Return IO.File.ReadAllLines(logPath)
   End Function

   ''' <summary>
   ''' Builds one tab-separated line: view, key, name, type, data, e.g. Value(64, "wave1", 1,
   ''' "wdmaud.drv") gives "64", Drivers32, "wave1", "1", "wdmaud.drv" joined by tabs.
   ''' </summary>
   Private Function Value(view As Integer, name As String, type As Integer, data As String) As String
     Return String.Join(vbTab, view, Drivers32, name, type, data)
   End Function

   <Fact>
   Public Sub StartOnThisMachinesVersionLogsThatNoFixIsNeeded()
     Dim log As String() = Run(Nothing, "")

     Assert.StartsWith("Operation System: ", log(1))
     Assert.Equal({"Environment: x64", "Running under Administrator account: yes"}, log.Skip(2).Take(2))
     Assert.StartsWith("The fix is ", log(6))
     Assert.EndsWith("not required for your Windows version.", log(6))
     Assert.Equal("Finished!", log.Last())
   End Sub

   <Fact>
   Public Sub FixWritesTheNextFreeNumberIntoTheViewThatLacksTheValue()
     Dim view32 As String = Value(32, "wave", 1, "SERWVDRV.DLL")
     ' The 64-bit view lacks serwvdrv.dll; with wave1 taken the expected new name is wave2,
     ' although wave7 exists with type 4.
     IO.File.WriteAllLines(registryPath, {Value(64, "wave1", 1, "wdmaud.drv"), Value(64, "wavemapper", 1, "msacm32.drv"), Value(64, "wave7", 4, "0"), view32})
     Dim output As String = Nothing
     Dim log As String() = Run("10.0.19045", output)

     Dim registry As String() = IO.File.ReadAllLines(registryPath)
     Assert.Contains(Value(64, "wave2", 1, "serwvdrv.dll"), registry)
     ' The 32-bit view already holds the value under "wave", so it must stay exactly that one
     ' line.
     Assert.Equal({view32}, registry.Where(Function(line) line.StartsWith("32")))
     Assert.Contains("Errors were detected and fixed. A system reboot is required.", log)
     Assert.Contains(RestartLine, output)
   End Sub

   <Fact>
   Public Sub NothingIsWrittenWhenBothViewsHoldTheValue()
     IO.File.WriteAllLines(registryPath, {Value(64, "wave1", 1, "serwvdrv.dll"), Value(32, "wave", 1, "serwvdrv.dll")})
     Dim before As String = IO.File.ReadAllText(registryPath)
     Dim log As String() = Run("10.0.19045", "")

     Assert.Equal(before, IO.File.ReadAllText(registryPath))
     Assert.Contains("No errors detected. No fixes are required.", log)
   End Sub

   <Fact>
   Public Sub AMissingKeyIsReportedAndNotFixed()
     ' An empty registry file means Drivers32 is absent, so opening it fails with Win32 error 2.
     IO.File.WriteAllText(registryPath, "")
     Dim output As String = Nothing
     Dim log As String() = Run("10.0.19045", output)

     Assert.Contains(log, Function(line) line.StartsWith("    Failed. Error code: 2 ("))
     Assert.Contains("Failed. Not fixed.", log)
     Assert.Contains("Errors were detected but not fixed.", log)
     ' Still empty: the missing key was not created.
     Assert.Equal("", IO.File.ReadAllText(registryPath))
     Assert.DoesNotContain(RestartLine, output)
   End Sub
End Class
