''' <summary>
''' Starts the program: on Windows 10 build 18362 or later without administrator rights it passes
''' its own executable path to m_Shell.ExecuteProcessAndExit and returns. Otherwise it stores the
''' platform bitness in shared fields and runs frm1. The logging routine writes to that form, so
''' Form1 must be set before any log call.
''' </summary>
Module ModuleMain
	Public Form1 As frm1
   Public sys_Win10 As Boolean
   Public sys_x64 As Boolean
   Public process_x64 As Boolean

   <STAThread>
   Public Sub Main()
     sys_Win10 = m_WindowsEnv.IsWin10()

     If m_Authorization.IsAdministrator() Or (Not sys_Win10) Or (Environment.OSVersion.Version.Build < 18362) Then
       sys_x64 = m_WindowsEnv.Is64bit()
       process_x64 = m_WindowsEnv.Is64bitProcess()

       System.Windows.Forms.Application.EnableVisualStyles()

       Form1 = New frm1
       System.Windows.Forms.Application.Run(Form1)
     Else
       m_Shell.ExecuteProcessAndExit(System.Windows.Forms.Application.ExecutablePath, ProcessWindowStyle.Normal, Nothing, True)
       Exit Sub
     End If
   End Sub

#Region "Textbox output"
   Public Sub AddLog(str As String)
   End Sub

   Public Sub AddFixVoiceModemsTapiLog(the_str As String)
     Form1.TextBoxDebug.Text = Form1.TextBoxDebug.Text & the_str & vbCrLf
     Form1.TextBoxDebug.SelectionStart = Len(Form1.TextBoxDebug.Text)
     Form1.TextBoxDebug.ScrollToCaret()

     Try
       ' Opened in append mode, so lines build up until frm1 deletes the file. Write errors are
       ' swallowed so the on-screen log still works.
       Using writer As New System.IO.StreamWriter(System.IO.Path.Combine(Application.StartupPath, "VoiceModemsTapi_Fix.txt"), True, System.Text.Encoding.UTF8)
         'Data to write to the file
         writer.WriteLine(the_str)
       End Using
     Catch

     End Try
   End Sub

#End Region


End Module
