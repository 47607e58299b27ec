''' <summary>
''' Runs a script or program given by the kit's options.
''' </summary>
Public Class clsScriptFile
    Implements IDisposable

    ''' <summary>
    ''' Returns "" when the script started (and, with WaitForCompletion, ended), or the error text.
    ''' </summary>
    Public Function RunScript(ByVal ScriptFilename As String, ByVal Arguments As String, ByVal ShowWindow As Boolean, ByVal WaitForCompletion As Boolean) As String
        myLog.WriteLine(vbTab & "-> Running script: " & ScriptFilename & " " & Arguments)
        Try
            Using myProcess As Process = Process.Start(New ProcessStartInfo(ScriptFilename, Arguments) With {
                    .WindowStyle = IIf(ShowWindow, ProcessWindowStyle.Normal, ProcessWindowStyle.Hidden)})
                If WaitForCompletion Then
                    myProcess.WaitForExit()
                    myLog.WriteLine(vbTab & "-> Script exit code: " & myProcess.ExitCode.ToString)
                End If
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsScriptFile", "RunScript")
            Return ex.Message
        End Try
    End Function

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
