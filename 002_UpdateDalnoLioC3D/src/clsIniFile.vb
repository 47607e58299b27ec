' Reads and writes single values in INI-format files through the ANSI Win32 profile-string
' functions in kernel32.dll; each call names the file, section and key, and no state is kept
' between calls.
Imports System.Text

Public Class clsIniFile : Implements IDisposable

    Private disposedValue As Boolean

    ''' <summary>
    ''' The A variants marshal strings as ANSI, so characters outside the system code page do not
    ''' survive a round trip.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (lpApplicationName As String, lpKeyName As String, lpDefault As String,
                                                    lpReturnedString As StringBuilder, nSize As Integer, lpFileName As String) As Integer

    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (lpApplicationName As String, lpKeyName As String, lpString As String, lpFileName As String) As Integer

    Public Sub New()
        'init
    End Sub

    Public Function GetINIString(iniFile As String, SectionName As String, keyName As String, defalutValue As String) As String

        ' The buffer holds 500 characters, so longer values come back cut short; a missing file,
        ' section or key returns defalutValue.
        Dim sTmp As New StringBuilder(500)
        Call GetPrivateProfileString(SectionName, keyName, defalutValue, sTmp, sTmp.Capacity, iniFile)
        Return sTmp.ToString

    End Function

    Public Function SetINIString(iniFile As String, SectionName As String, keyName As String, keyValue As String) As Boolean

        Try
            WritePrivateProfileString(SectionName, keyName, keyValue, iniFile)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

#Region "IDisposable Support"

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
