' Checks and repairs the registry entries under Drivers32 that map a 'wave' value to serwvdrv.dll.
' When the form is shown, FixVoiceModemsTapi deletes the old log and skips systems before Windows
' 10 build 18362 (version 1903). It then scans the native view, and on 64-bit systems also the
' WOW6432Node view, with CheckDriver32RegKey, which returns a next free 'wave' number through a
' ByRef argument. ConfigureDriver32RegKey writes serwvdrv.dll under that number in each view that
' still lacks it. A reboot prompt follows only if those writes succeed.
Imports System.Text

Public Class frm1
   Const ERROR_SUCCESS As Long = 0
   Const ERROR_MORE_DATA As Integer = 234
   Const ERROR_NO_MORE_ITEMS As Integer = 259

#Region "Fix VoiceModemsTapi"
   Public Sub FixVoiceModemsTapi()
     If IO.File.Exists(IO.Path.Combine(Application.StartupPath, "VoiceModemsTapi_Fix.txt")) Then
       IO.File.Delete(IO.Path.Combine(Application.StartupPath, "VoiceModemsTapi_Fix.txt"))
     End If

     Dim runUnderAdmin As Boolean = m_Authorization.IsAdministrator()

     ' This uses the same build threshold as Main, which only runs the form below it for
     ' administrators.
     If (Not sys_Win10) Or (Environment.OSVersion.Version.Build < 18362) Then
       AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
       AddFixVoiceModemsTapiLog("Operation System: " & m_WindowsEnv.GetWinVersionExtended)

       If sys_x64 Then
         AddFixVoiceModemsTapiLog("Environment: x64")
       Else
         AddFixVoiceModemsTapiLog("Environment: Win32")
       End If

       AddFixVoiceModemsTapiLog("Running under Administrator account: " & IIf(runUnderAdmin, "yes", "no"))

       AddFixVoiceModemsTapiLog("")
       AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
       AddFixVoiceModemsTapiLog("The fix is " & ChrW(&H200B) & ChrW(&H200B) & "not required for your Windows version.")
       AddFixVoiceModemsTapiLog("Finished!")

       Exit Sub
     End If

     AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
     AddFixVoiceModemsTapiLog("Operation System: " & m_WindowsEnv.GetWinVersionExtended & " (v.1903 or later)")
     If sys_x64 Then
       AddFixVoiceModemsTapiLog("Environment: x64")
     Else
       AddFixVoiceModemsTapiLog("Environment: Win32")
     End If
     AddFixVoiceModemsTapiLog("Running under Administrator account: " & IIf(runUnderAdmin, "yes", "no"))

     Dim result As Boolean, cfg As Boolean, found As Boolean, found32 As Boolean


     'Fix Driver32
     Dim wNextIndex As Integer = 0
     ' On a 64-bit system sys_x64 makes the scan open the 64-bit registry view explicitly.
     ' Otherwise the default view is read.
     found = CheckDriver32RegKey(wNextIndex, sys_x64)


     Dim wNextIndex32 As Integer = 0
     ' Starts as True so that on 32-bit systems only the native scan decides the result.
     found32 = True
     If sys_x64 Then
       found32 = CheckDriver32RegKey(wNextIndex32, False, True)
     End If

     ' A fix is attempted if either view lacks the value. A view that already has it returned
     ' index 0 and is skipped by ConfigureDriver32RegKey.
     result = (found And found32)

     cfg = result
     If Not result Then
       cfg = ConfigureDriver32RegKey(wNextIndex, wNextIndex32)

       AddFixVoiceModemsTapiLog("")
       AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
       If cfg = True Then
         AddFixVoiceModemsTapiLog("Errors were detected and fixed. A system reboot is required.")
       Else
         AddFixVoiceModemsTapiLog("Errors were detected but not fixed.")
       End If
     Else
       AddFixVoiceModemsTapiLog("")
       AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
       AddFixVoiceModemsTapiLog("No errors detected. No fixes are required.")
       AddFixVoiceModemsTapiLog("If you just installed a modem and your TAPI application reports 'Failed to get modem wave out ID' error, try to restart your computer.")
     End If

     AddFixVoiceModemsTapiLog("Finished!")

     If Not result Then
       If cfg = True Then
         ' Only reached when a fix was needed and every required write succeeded.
         m_Shell.SetupPromptReboot(IntPtr.Zero, IntPtr.Zero, False)
       End If
     End If

   End Sub

   ''' <summary>
   ''' An index of 0 means that view needs no write. The result starts True, so it stays True when
   ''' there is nothing to do, and each write is ANDed into it. For example, if the native scan saw
   ''' wave1=a.dll and wave2=b.dll, wNextIndex is 3 and "wave3" is written.
   ''' </summary>
   Public Function ConfigureDriver32RegKey(wNextIndex As Integer, wNextIndex32 As Integer) As Boolean
     Dim result As Boolean = True

     If wNextIndex > 0 Then
       Dim ThisValue As String = "wave" & wNextIndex
       Dim ThisData As String

       Dim written As Boolean

       AddFixVoiceModemsTapiLog("")
       AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
       AddFixVoiceModemsTapiLog("Fixing registry value ...")
       AddFixVoiceModemsTapiLog("  Registry key: \HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32")

       ThisData = "serwvdrv.dll"
       ' This call and the WOW6432Node write below use the same key path. Only the last two flags
       ' differ, and they choose the view, matching the access flags used when the key is read.
       written = m_Reestr.SetRegValue(&H80000002, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32", ThisValue, ThisData, sys_x64, False)
       AddFixVoiceModemsTapiLog("    REG_SZ: " & ThisValue & "='serwvdrv.dll'")

       If written Then
         AddFixVoiceModemsTapiLog("OK. Fixed.")
       Else
         AddFixVoiceModemsTapiLog("Failed. Not fixed.")
       End If
       result = result And written
     End If

     ' The 32-bit view is written only on 64-bit systems, the same condition under which it was
     ' scanned.
     If wNextIndex32 > 0 AndAlso sys_x64 Then
       Dim ThisValue As String = "wave" & wNextIndex32
       Dim ThisData As String

       Dim written As Boolean

       AddFixVoiceModemsTapiLog("")
       AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
       AddFixVoiceModemsTapiLog("Fixing registry value (WOW6432Node) ...")
       AddFixVoiceModemsTapiLog("  Registry key: \HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\Windows NT\CurrentVersion\Drivers32")

       ThisData = "serwvdrv.dll"
       written = m_Reestr.SetRegValue(&H80000002, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32", ThisValue, ThisData, False, True)
       AddFixVoiceModemsTapiLog("    REG_SZ: " & ThisValue & "='serwvdrv.dll'")

       If written Then
         AddFixVoiceModemsTapiLog("OK. Fixed.")
       Else
         AddFixVoiceModemsTapiLog("Failed. Not fixed.")
       End If
       result = result And written
     End If

     Return result
   End Function


   ''' <summary>
   ''' Returns True if any REG_SZ value named "wave" or "wave" plus a number holds serwvdrv.dll,
   ''' compared without case, and then sets wNextIndex to 0. Otherwise wNextIndex ends one past the
   ''' highest numbered wave value holding other data, with 1 as the minimum. For example,
   ''' wave1=a.dll and wave4=b.dll give 5. If the key cannot be opened, it returns False with
   ''' wNextIndex 1.
   ''' </summary>
   Private Function CheckDriver32RegKey(ByRef wNextIndex As Integer, Optional reg64 As Boolean = False, Optional reg32 As Boolean = False) As Boolean
     Dim nameBuffer As StringBuilder
     Dim nameLength As Integer

     Dim dataLength As Integer
     Dim lpdwDataType As Integer
     Dim hKey As IntPtr
     Dim eData As String
     Dim ValNum As Integer = 0
     Dim ValCaption As String

     ' The count starts at 1, so a fix never reuses the bare name "wave".
     wNextIndex = 1
     Dim result As Boolean = False

     'Объект ключа - перечисляемое значение
     Const HKEY_LOCAL_MACHINE As Integer = &H80000002

     Dim keyPath As String = IIf(reg32, "\HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\Windows NT\CurrentVersion\Drivers32", "\HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32")

     AddFixVoiceModemsTapiLog("")
     AddFixVoiceModemsTapiLog("-------------------------" & Now.ToString & "-------------------------")
     AddFixVoiceModemsTapiLog("Looking for registry values" & IIf(reg32, " (WOW6432Node)", "") & " ...")
     AddFixVoiceModemsTapiLog("  Searching for registry key " & keyPath & " ...")

     Dim retVal As Integer
     If reg64 Then
       ' These are Win32 access masks: &H1 is KEY_QUERY_VALUE, and &H100 or &H200 add
       ' KEY_WOW64_64KEY or KEY_WOW64_32KEY to pick the 64-bit or 32-bit registry view.
       retVal = m_Reestr.RegOpenKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32", 0, &H101, hKey)
     Else
       If reg32 Then
         retVal = m_Reestr.RegOpenKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32", 0, &H201, hKey)
       Else
         retVal = m_Reestr.RegOpenKeyEx(HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Drivers32", 0, &H1, hKey)
       End If
     End If

     If retVal <> ERROR_SUCCESS Then
       'RegOpenKey fails if not exists!
       AddFixVoiceModemsTapiLog("    Failed. Error code: " & m_CommonFunctions.RaiseAPIErrorByNumber(retVal))
       result = False

     Else
       AddFixVoiceModemsTapiLog("    OK.")

       'Loop through them

       AddFixVoiceModemsTapiLog("  Searching for 'wave', 'wave1', 'wave2' etc. REG_SZ values ...")

       Dim i As Integer = 0
       ' 16383 characters is the registry's maximum value-name length, so any name fits.
       nameBuffer = New StringBuilder(16383)
       Do
         ' RegEnumValue overwrites nameLength with the actual name length, so it is reset before
         ' every call.
         nameLength = 16383
         ' This first pass requests only the name and type, with no data buffer, to filter
         ' candidates cheaply.
         retVal = m_Reestr.RegEnumValue(hKey, i, nameBuffer, nameLength, 0, lpdwDataType, Nothing, 0)

         If retVal = ERROR_NO_MORE_ITEMS Then
           Exit Do
         ElseIf retVal <> ERROR_SUCCESS Then
         End If

         ValCaption = nameBuffer.ToString()

         Dim isWaveValue As Boolean = True
         ' Type 1 is REG_SZ. Other types are ignored even when the name matches.
         If lpdwDataType <> 1 Then
           isWaveValue = False
         Else
           ' The prefix is compared without case. The bare "wave" is accepted, and any suffix must
           ' pass IsItNumber before it is read as the value's number.
           If LCase(Strings.Left(ValCaption, 4)) <> "wave" Then
             isWaveValue = False
           Else
             If Len(ValCaption) > 4 Then
               Dim numberPart As String = Strings.Right(ValCaption, Len(ValCaption) - 4)
               If Not m_MyFunctions.IsItNumber(numberPart) Then
                 isWaveValue = False
               Else
                 ValNum = CInt(Val(numberPart))
               End If
             End If
           End If
         End If

         If isWaveValue Then
           'Looking for value
           dataLength = 0
           Dim res As Integer
           ' An empty buffer with size 0 makes the call return ERROR_MORE_DATA and put the data
           ' size, in bytes, into dataLength.
           Dim dataBuffer As New StringBuilder(0) 'Null
           nameLength = 16383
           res = m_Reestr.RegEnumValue(hKey, i, nameBuffer, nameLength, 0, lpdwDataType, dataBuffer, dataLength)

           If res = ERROR_MORE_DATA Then
             ' The size reported by the previous call sizes the buffer. nameLength is reset again
             ' because that call rewrote it.
             dataBuffer.Capacity = dataLength
             nameLength = 16383
             res = m_Reestr.RegEnumValue(hKey, i, nameBuffer, nameLength, 0, lpdwDataType, dataBuffer, dataLength)

             eData = dataBuffer.ToString()

             If LCase(eData) = "serwvdrv.dll" Then
               result = True
               AddFixVoiceModemsTapiLog("    REG_SZ: " & ValCaption & "='" & eData & "' (OK)")
             Else
               ' This is the same as ValNum >= wNextIndex, so the index keeps moving past the
               ' highest number seen. Values that already hold serwvdrv.dll do not raise it.
               If ValNum = wNextIndex Or ValNum > wNextIndex Then
                 wNextIndex = ValNum + 1
               End If

               AddFixVoiceModemsTapiLog("    REG_SZ: " & ValCaption & "='" & eData & "'")
             End If
           End If

         End If
         ' Every value is visited once by index, whether or not it matched.
         i += 1
       Loop

       ' The handle is closed only on the success path, because it was never opened otherwise.
       m_Reestr.RegCloseKey(hKey)
     End If

     If result Then
       ' 0 tells ConfigureDriver32RegKey that this view needs no write.
       wNextIndex = 0
       AddFixVoiceModemsTapiLog("OK. Required value(s) found.")
     Else
       AddFixVoiceModemsTapiLog("Failed. Required value(s) 'wave*'='serwvdrv.dll' not found. Fix required.")
     End If
     Return result
   End Function

#End Region


#Region "Event handlers"
   ''' <summary>
   ''' The whole check runs at once on the UI thread when the form first appears, so the log textbox
   ''' fills as it goes.
   ''' </summary>
   Private Sub frm1_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
     Call FixVoiceModemsTapi()
   End Sub

#End Region

End Class
