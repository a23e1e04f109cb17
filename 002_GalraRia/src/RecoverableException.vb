''' <summary>
''' An upload failure that may be retried: the caller gets Failed.
''' </summary>
Public Class RecoverableException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
