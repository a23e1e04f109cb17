''' <summary>
''' An upload failure that is final: the caller gets FailedCompletely.
''' </summary>
Public Class UnrecoverableException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
