Imports System.Security.Principal

Public Class clsWindowsSecurity

   ''' <summary>
   ''' Only reports rights and changes nothing. Under UAC a non-elevated administrator process
   ''' returns False.
   ''' </summary>
   Public Function MakeUserAdmin() As Boolean
      Try
         Dim identity = WindowsIdentity.GetCurrent()
         Dim principal = New WindowsPrincipal(identity)

         'the following works with Vista and above and returns True, if running with admin rights, otherwise: False
         Return principal.IsInRole(WindowsBuiltInRole.Administrator)

      Catch ex As UnauthorizedAccessException
         Return False
      Catch ex As Exception
         Return False
      End Try
   End Function

   Public Sub RunAsAdmin(ByVal strFileName As String, ByVal WaitForCompletion As Boolean)
      'Does a call to ShellExecute passing in "runas"
      Dim myApp As Process = New Process()

      myApp.StartInfo.FileName = strFileName
      myApp.StartInfo.UseShellExecute = True
      ' The "runas" verb needs UseShellExecute and shows the elevation prompt. If the user
      ' cancels, Start throws.
      myApp.StartInfo.Verb = "runas"
      myApp.Start()

      If WaitForCompletion = True Then
         myApp.WaitForExit()
      End If

      myApp = Nothing
   End Sub

End Class
