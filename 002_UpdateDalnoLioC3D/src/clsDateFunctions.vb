Public Class clsDateFunctions
    Implements IDisposable
    ''' <summary>
    ''' Reads the same in month-first and day-first formats. It is the fallback date when a file
    ''' cannot be dated.
    ''' </summary>
    Public Const DATE_MIN As String = "01/01/1900"

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Strictly later. Equal dates give False.
    ''' </summary>
    Public Function IsDateNewer(ByVal Date1 As Date, ByVal Date2 As Date) As Boolean
        Return Date1 > Date2
    End Function

    Public Function AreDatesEqual(ByVal Date1 As Date, ByVal Date2 As Date) As Boolean
        Return Date1 = Date2
    End Function

    ''' <summary>
    ''' Returns only the date part of the last-write time, or DATE_MIN when the file is missing or
    ''' an error is logged.
    ''' </summary>
    Public Function GetAlternateDate(ByVal FileName As String) As Date
        Dim Exists As Boolean = True
        Dim td As Date = DATE_MIN
        Try
            ' Compares True with File.Exists, so the date is read only when the file exists.
            If Exists = IO.File.Exists(FileName) Then
                td = (FileDateTime(FileName).Date)

            End If
        Catch ex As Exception
            myLog.WriteError(ex.Message, "clsDateFunctions", "GetAlternateDate")
        End Try
        Return td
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
