''' <summary>
''' Wraps the window whose handle is passed in and turns its cursor-setting and left-button-down
''' messages into message 0 before default handling, so that window never sees these clicks or
''' cursor changes.
''' </summary>
Public Class ListViewHeader
    Inherits NativeWindow

    Private Const WM_SETCURSOR As Integer = &H20
    Private Const WM_LBUTTONDOWN As Integer = &H201

    Private ReadOnly ptrHWnd As IntPtr

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case WM_SETCURSOR
                m.Msg = 0
            Case WM_LBUTTONDOWN
                m.Msg = 0
        End Select
        MyBase.WndProc(m)
    End Sub

    Public Sub New(ByVal ControlHandle As IntPtr)
        ptrHWnd = ControlHandle
        AssignHandle(ptrHWnd)
    End Sub
End Class
