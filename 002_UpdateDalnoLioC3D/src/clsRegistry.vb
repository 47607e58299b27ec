Imports Microsoft.Win32

''' <summary>
''' Reads a .reg export file and creates, updates and removes keys and values under
''' HKEY_CURRENT_USER and HKEY_LOCAL_MACHINE. Methods return "" on success or the error text.
''' </summary>
Public Class clsRegistry
    Implements IDisposable

    ''' <summary>
    ''' One line of a .reg file: a key line has an empty KeyName; a value line names its key in
    ''' KeyPath. KeyPath is relative to the hive that isCurrentUser tells.
    ''' </summary>
    Public Structure RegInfo
        Dim KeyPath As String
        Dim KeyName As String
        Dim KeyValue As Object
        Dim KeyValueKind As RegistryValueKind
        Dim isCurrentUser As Boolean
    End Structure

    Public Function ReadRegistryTextFile(ByVal RegFilename As String) As List(Of RegInfo)
        Dim myList As New List(Of RegInfo)
        Dim myEntry As New RegInfo
        Using reader As New IO.StreamReader(RegFilename, True)
            While Not reader.EndOfStream
                Dim strLine As String = Trim(reader.ReadLine)
                Select Case True
                    Case Left(strLine, 1) = "[" And Right(strLine, 1) = "]"
                        Dim strKey As String = Mid(strLine, 2, strLine.Length - 2)
                        myEntry.isCurrentUser = strKey.StartsWith("HKEY_CURRENT_USER\", StringComparison.OrdinalIgnoreCase)
                        myEntry.KeyPath = Mid(strKey, InStr(strKey, "\") + 1)
                        myEntry.KeyName = ""
                        myEntry.KeyValue = Nothing
                        myList.Add(myEntry)
                    Case Left(strLine, 1) = """" And InStr(strLine, """=") > 0
                        Dim iSplit As Integer = InStr(strLine, """=")
                        Dim strValue As String = Mid(strLine, iSplit + 2)
                        myEntry.KeyName = Mid(strLine, 2, iSplit - 2)
                        If LCase(Left(strValue, 6)) = "dword:" Then
                            myEntry.KeyValueKind = RegistryValueKind.DWord
                            myEntry.KeyValue = Convert.ToInt32(Mid(strValue, 7), 16)
                        Else
                            myEntry.KeyValueKind = RegistryValueKind.String
                            myEntry.KeyValue = Replace(Replace(Mid(strValue, 2, strValue.Length - 2), "\""", """"), "\\", "\")
                        End If
                        myList.Add(myEntry)
                End Select
            End While
        End Using
        Return myList
    End Function

    Public Function CreateSubKey_HKCU(ByVal KeyPath As String) As String
        Return CreateSubKey(Registry.CurrentUser, KeyPath)
    End Function

    Public Function CreateSubKey_HKLM(ByVal KeyPath As String) As String
        Return CreateSubKey(Registry.LocalMachine, KeyPath)
    End Function

    Public Function UpdateKeyValue_HKCU(ByVal KeyPath As String, ByVal KeyName As String, ByVal KeyValue As Object, ByVal KeyValueKind As RegistryValueKind, ByVal CreateKey As Boolean) As String
        Return UpdateKeyValue(Registry.CurrentUser, KeyPath, KeyName, KeyValue, KeyValueKind, CreateKey)
    End Function

    Public Function UpdateKeyValue_HKLM(ByVal KeyPath As String, ByVal KeyName As String, ByVal KeyValue As Object, ByVal KeyValueKind As RegistryValueKind, ByVal CreateKey As Boolean) As String
        Return UpdateKeyValue(Registry.LocalMachine, KeyPath, KeyName, KeyValue, KeyValueKind, CreateKey)
    End Function

    ''' <summary>
    ''' KeyPath is relative to HKEY_CURRENT_USER. A key is removed with all its values and sub keys;
    ''' a path whose last part is a value name removes that value. A path that names neither is left
    ''' as it is.
    ''' </summary>
    Public Function RemoveKeyPath_HKCU(ByVal KeyPath As String) As String
        Try
            Using myKey As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyPath)
                If myKey IsNot Nothing Then
                    myKey.Close()
                    Registry.CurrentUser.DeleteSubKeyTree(KeyPath)
                    Return ""
                End If
            End Using
            Dim iSplit As Integer = InStrRev(KeyPath, "\")
            Using myKey As RegistryKey = Registry.CurrentUser.OpenSubKey(Left(KeyPath, iSplit - 1), True)
                If myKey IsNot Nothing Then myKey.DeleteValue(Mid(KeyPath, iSplit + 1), False)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "RemoveKeyPath_HKCU")
            Return ex.Message
        End Try
    End Function

    Private Function CreateSubKey(ByVal Hive As RegistryKey, ByVal KeyPath As String) As String
        Try
            Hive.CreateSubKey(KeyPath).Close()
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "CreateSubKey")
            Return ex.Message
        End Try
    End Function

    Private Function UpdateKeyValue(ByVal Hive As RegistryKey, ByVal KeyPath As String, ByVal KeyName As String, ByVal KeyValue As Object, ByVal KeyValueKind As RegistryValueKind, ByVal CreateKey As Boolean) As String
        Try
            Dim myKey As RegistryKey = Hive.OpenSubKey(KeyPath, True)
            If myKey Is Nothing And CreateKey Then myKey = Hive.CreateSubKey(KeyPath)
            If myKey Is Nothing Then Return "Registry key not found: " & KeyPath
            Using myKey
                myKey.SetValue(KeyName, KeyValue, KeyValueKind)
            End Using
            Return ""
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsRegistry", "UpdateKeyValue")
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
