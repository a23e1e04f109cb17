Imports System.Reflection

''' <summary>
''' Answers the message box that an action opens and returns its text (Mono's MessageBoxForm
''' keeps it in msgbox_text).
''' </summary>
Friend Module UiHelper
    Function AnswerMessageBox(ByVal act As Action, Optional ByVal answer As DialogResult = DialogResult.OK) As String
        Dim text As String = Nothing
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms
                                       If f.GetType().Name = "MessageBoxForm" Then
                                           text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                                           f.DialogResult = answer
                                           t.Stop()
                                           Exit For
                                       End If
                                   Next
                               End Sub
            t.Start()
            act()
        End Using
        Return text
    End Function

    ''' <summary>Pumps the message loop until the condition holds or the time is up.</summary>
    Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 30) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not cond() AndAlso sw.Elapsed.TotalSeconds < seconds
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return cond()
    End Function
End Module
