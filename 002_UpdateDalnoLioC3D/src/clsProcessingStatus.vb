''' <summary>
''' Declares an empty class with no fields, members or behaviour.
''' </summary>
Public Class clsProcessingStatus

End Class
