''' <summary>
''' Writes a plain-text log and keeps a stack of routine names for error reports. A run opens the
''' file with OpenFile_ForWrite (by default a time-stamped name in the TEMP folder), adds
''' WriteHeader's application and system details, logs through WriteLine, ChangeFile and WriteError,
''' and ends with CloseFile_ForWrite, which adds a footer. CallStackPush and CallStackPop wrap
''' routines, logging start and end lines while IsVerbose is True, and WriteError prints the whole
''' stack. One file is open at a time: mvarFileName holds its path, and tsIsOpen, shared by the read
''' and write paths, tells the Close methods to act.
''' </summary>
Public Class clsLogFile : Implements IDisposable

    ' Private variables to track function calls
    ' supporting public properties

    Private disposedValue As Boolean = False        ' To detect redundant calls

    Private tsIn As System.IO.StreamReader = Nothing

    ''' <summary>
    ''' tsIsOpen is shared with tsIn: a Close method closes its own stream whenever the flag is set,
    ''' whichever Open call set it.
    ''' </summary>
    Private tsOut As System.IO.StreamWriter = Nothing

    Private tsIsOpen As Boolean = False

    Private mvarFileName As String = ""

    ''' <summary>
    ''' A VB Collection, indexed from 1, so the top of the stack is the item at index Count.
    ''' </summary>
    Private myCallStack As Collection = New Collection

    ''' <summary>
    ''' Starts True, so Push and Pop log start and end lines unless IsVerbose is cleared.
    ''' </summary>
    Private verboseMode As Boolean = True

    ' Property - IsVerbose
    Public Property IsVerbose() As Boolean

        Get
            IsVerbose = verboseMode
        End Get

        Set(ByVal value As Boolean)
            verboseMode = value
        End Set

    End Property

    ' Open and Close Methods ////////////////
    ' Private
    Friend Function CloseFile_ForWrite() As Boolean

        ' Functions here start with a False result and set True only after the work succeeds;
        ' exceptions are swallowed.
        CloseFile_ForWrite = False

        Try

            ' The footer is written only when a file is open; otherwise the name is still cleared
            ' and True returned.
            If tsIsOpen Then
                tsOut.WriteLine("")
                tsOut.WriteLine("")
                tsOut.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!")
                tsOut.WriteLine("End of log file for: " &
                                My.Application.Info.Title)
                tsOut.WriteLine(vbTab & "Version: " &
                                My.Application.Info.Version.ToString())
                tsOut.WriteLine(vbTab & "Date: " & Now.ToLongDateString)
                tsOut.WriteLine(vbTab & "Time: " & Now.ToLongTimeString)
                tsOut.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!")
                tsOut.WriteLine("")
                tsOut.Close()
                End If

            mvarFileName = ""
            CloseFile_ForWrite = True

        Catch ex As Exception
            'Do Nothing
        Finally
            ' Runs even when the footer throws, so IsOpen is False after any close attempt and the
            ' writer is released.
            tsIsOpen = False
            tsOut = Nothing
        End Try

    End Function

    Friend Function CloseFile_ForRead() As Boolean

        CloseFile_ForRead = False

        Try

            If tsIsOpen Then _
                tsIn.Close()

            mvarFileName = ""
            CloseFile_ForRead = True

        Catch ex As Exception
            'Do Nothing
        Finally
            tsIsOpen = False
            tsIn = Nothing
        End Try

    End Function

    ''' <summary>
    ''' An empty fileName builds a stamped name in TEMP. Any existing file at the path is deleted
    ''' first, so each run starts a fresh log; a path that cannot be opened gives False without
    ''' throwing.
    ''' </summary>
    Friend Function OpenFile_ForWrite(Optional fileName As String = "") As Boolean

        Dim checkForFilename As String
        Dim strDate As String
        Dim strTime As String

        OpenFile_ForWrite = False

        Try

            If Len(fileName) = 0 Then
                'Add Date/Time Stamp
                ' Obtain File Name
                Dim strArr() As String
                ' Parts 0 and 1 are padded to two digits and placed after part 2, giving
                ' year-month-day from a month/day/year date, whatever the culture's own date
                ' format. That way the file names sort by date.
                strArr = Split(Now.ToString("M/d/yyyy", Globalization.CultureInfo.InvariantCulture), "/")
                If Len(strArr(0)) = 1 Then strArr(0) = "0" & strArr(0)
                If Len(strArr(1)) = 1 Then strArr(1) = "0" & strArr(1)
                strDate = strArr(2) & "-" & strArr(0) & "-" & strArr(1)

                ' Colons are not allowed in Windows file names, so a long time such as 2:05:07 PM
                ' becomes 2^05^07 PM.
                strTime = Replace(Now.ToLongTimeString, ":", "^")
                checkForFilename = My.Application.Info.Title

                ' Gives TEMP\Title_yyyy-MM-dd_time.log, with Title the application title and time
                ' the stamp built above.
                mvarFileName = Environment.GetEnvironmentVariable("TEMP") & "\" & checkForFilename & "_" & strDate & "_" & strTime & ".log"
            Else
                'Use Public File Name
                mvarFileName = fileName
            End If

            If IO.File.Exists(mvarFileName) Then
                IO.File.Delete(mvarFileName)
            End If

            tsOut = New IO.StreamWriter(mvarFileName)
            tsIsOpen = True
            OpenFile_ForWrite = True

        Catch ex As Exception
            ' tsIsOpen keeps its old value here.
            tsOut = Nothing
        End Try

    End Function
    ' Private
    Friend Function OpenFile_ForRead(Optional fileName As String = "") As Boolean

        OpenFile_ForRead = False

        Try

            'Try To Open the Text File
            If Len(fileName) = 0 Then
                'Use Default File Name
                mvarFileName = Environment.GetEnvironmentVariable("TEMP") & "\" & My.Application.Info.Title & ".log"
            Else
                'Use Public File Name
                mvarFileName = fileName
            End If
            'make sure the file exists!
            If IO.File.Exists(mvarFileName) Then
                tsIn = New IO.StreamReader(mvarFileName)
                'consider it open?
                tsIsOpen = True
                OpenFile_ForRead = True
            Else
                'fail
                tsIn = Nothing
            End If

        Catch ex As Exception
            tsIn = Nothing
        End Try

    End Function

    ' Public
    Public Function WriteHeader() As Boolean
        Dim strVersionNumber As String = My.Application.Info.Version.ToString

        WriteHeader = False

        ' Expects an open writer: with no file open the first write throws, the exception is
        ' caught and False is returned.
        Try

            ' Write the standard text file header
            tsOut.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!")
            tsOut.WriteLine("Log file for: " &
                            My.Application.Info.Title)
            tsOut.WriteLine(vbTab & "Version: " &
                            My.Application.Info.Version.ToString())
            tsOut.WriteLine(vbTab & "Name: " & mvarFileName)
            tsOut.WriteLine(vbTab & "Date: " & Now.ToLongDateString)
            tsOut.WriteLine(vbTab & "Time: " & Now.ToLongTimeString)
            tsOut.WriteLine(vbTab & "User: " & Environment.UserName)
            tsOut.WriteLine(vbTab & "Computer: " & My.Computer.Name)
            tsOut.WriteLine("!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!!")
            tsOut.WriteLine("")
            tsOut.WriteLine("")
            tsOut.WriteLine("''''''''''''''''''''''''''''''''''''''''''''''''''''''''")
            tsOut.WriteLine("'''''''''''''''''' System Information ''''''''''''''''''")
            tsOut.WriteLine("''''''''''''''''''''''''''''''''''''''''''''''''''''''''")
            tsOut.WriteLine("Operating System: " & My.Computer.Info.OSFullName)
            tsOut.WriteLine("Physical Memory: " & My.Computer.Info.TotalPhysicalMemory.ToString)
            tsOut.WriteLine("Available Memory: " & My.Computer.Info.AvailablePhysicalMemory.ToString)
            tsOut.WriteLine("Number of Processors = " & Environment.GetEnvironmentVariable("NUMBER_OF_PROCESSORS"))
            tsOut.WriteLine("Temp Folder = " & Environment.GetEnvironmentVariable("TEMP"))
            tsOut.WriteLine("All Users Profile = " & Environment.GetEnvironmentVariable("ALLUSERSPROFILE"))
            tsOut.WriteLine("Application Data = " & Environment.GetEnvironmentVariable("APPDATA"))
            tsOut.WriteLine("Local Application Data = " & Environment.GetEnvironmentVariable("LOCALAPPDATA"))
            tsOut.WriteLine("''''''''''''''''''''''''''''''''''''''''''''''''''''''''")
            tsOut.WriteLine("")
            tsOut.WriteLine("")

            WriteHeader = True

        Catch ex As Exception
            'Do nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes a separator and an "Opening File" line naming FileName into the current log; the log
    ''' file itself stays the same.
    ''' </summary>
    Public Function ChangeFile(FileName As String) As Boolean

        ChangeFile = False

        Try

            tsOut.WriteLine(
                "-----------------------------------------------------------------------------------")
            tsOut.WriteLine("")
            tsOut.WriteLine("Opening File: " & FileName)
            tsOut.WriteLine("")
            ChangeFile = True

        Catch ex As Exception
            'Do nothing
        End Try

    End Function

    ' Public
    Public Function WriteLine(strLine As String) As Boolean

        WriteLine = False

        ' Checked first so logging with no open file just returns False, which lets CallStackPush
        ' and CallStackPop log without a file.
        If tsOut Is Nothing Then
            WriteLine = False
        Else
            Try
                tsOut.WriteLine(strLine)
                WriteLine = True
            Catch ex As Exception
                'Do nothing
            End Try
        End If

    End Function

    ''' <summary>
    ''' Writes a banner block with exMessage, every routine still on the call stack and the current
    ''' time; with no file open it returns False.
    ''' </summary>
    Public Function WriteError(exMessage As String, Optional ClassName As String = "",
                               Optional SubFuncName As String = "") As Boolean

        WriteError = False

        Try

            tsOut.WriteLine("")
            tsOut.WriteLine(
                "#########################################################")
            tsOut.WriteLine(
                "#########################################################")
            tsOut.WriteLine("                          ERROR")
            tsOut.WriteLine(
                "#########################################################")
            tsOut.WriteLine(
                "#########################################################")
            tsOut.WriteLine("")
            tsOut.WriteLine("Exception: " & exMessage)
            Dim strRoutine As String
            tsOut.WriteLine("Call Stack:")
            ' A Collection enumerates in the order items were added, so the outermost routine
            ' comes first and the innermost last.
            For Each strRoutine In myCallStack
                tsOut.WriteLine(vbTab & strRoutine)
            Next strRoutine
            tsOut.WriteLine("")
            tsOut.WriteLine("")
            tsOut.WriteLine(Now.ToLongTimeString)
            tsOut.WriteLine(
                "#########################################################")
            tsOut.WriteLine("")
            WriteError = True

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Each push is matched by a CallStackPop as the routine ends, so the stack mirrors the
    ''' routines still running.
    ''' </summary>
    Public Sub CallStackPush(strName As String)

        myCallStack.Add(strName)

        If verboseMode Then
            WriteLine("")
            WriteLine("Routine Start ->> " & strName)
        End If

    End Sub

    ''' <summary>
    ''' Removes and returns the newest name. Example: after pushing A then B, Count is 2, Item(2) is
    ''' B, and the pop leaves only A. Popping an empty stack throws, because index 0 is not valid in
    ''' a Collection.
    ''' </summary>
    Public Function CallStackPop() As String

        Dim strRoutineName As String
        strRoutineName = CType(myCallStack.Item(myCallStack.Count), String)
        myCallStack.Remove(myCallStack.Count)

        If verboseMode Then
            WriteLine("Routine End ->> " & strRoutineName)
            WriteLine("")
        End If

        CallStackPop = strRoutineName

    End Function

    Public Function CallStackPeek() As String

        ' Same read as CallStackPop without removing, so it too throws on an empty stack.
        CallStackPeek = CType(myCallStack.Item(myCallStack.Count), String)

    End Function

    Public Function CallStackCount() As Integer

        CallStackCount = myCallStack.Count

    End Function

    ''' <summary>
    ''' True only between a successful Open call and the next Close.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean

        Get
            IsOpen = tsIsOpen
        End Get

    End Property

#Region "IDisposable Support"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' The streams are closed, so buffered lines are not lost; only the Close methods write
            ' the footer.
            If tsIn IsNot Nothing Then tsIn.Close()
            If tsOut IsNot Nothing Then tsOut.Close()
            tsIn = Nothing
            tsOut = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
