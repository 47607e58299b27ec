Imports System.Security.Principal

Public Class clsWindowsSecurity
   Implements IDisposable

   ''' <summary>
   ''' Only reports rights and changes nothing. Under UAC a non-elevated administrator process
   ''' returns False.
   ''' </summary>
   Public Function IsUserAnAdmin() As Boolean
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

      myApp.Dispose()
   End Sub

#Region "IDisposable Support"
   Private disposedValue As Boolean

   Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
      End If
      Me.disposedValue = True
   End Sub

   ' This code added by Visual Basic to correctly implement the disposable pattern.
   Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
   End Sub

#End Region

End Class
