Namespace Delegates_progressbar.Listboxes_progressbar
Public Module Container

    Private Delegate Sub DELappendText(ByRef Frm As Form, ByRef Bar As ProgressBar, ByRef Valor As Integer)

    ''' <summary>
    ''' Sets a modem's signal bar from its sender thread: off the UI thread, Invoke reruns this
    ''' method on the form's thread.
    ''' </summary>
    Public Sub appendText(ByRef Frm As Form, ByRef Bar As ProgressBar, ByRef Valor As Integer)
        Try
            If Frm Is Nothing Then
                Exit Sub
            End If
            If Frm.IsDisposed Then
                Exit Sub
            End If
            If Bar Is Nothing Then
                Exit Sub
            End If
            If Frm.InvokeRequired Then
                Dim LE As New DELappendText(AddressOf appendText)
                Frm.Invoke(LE, New Object() {Frm, Bar, Valor})
            Else
                Bar.Value = Valor
            End If
        Catch ex As Exception
            errors_log(Err.Description.ToString, "SMS Mesaje - Container - appendText")
            Err.Clear()
        End Try
    End Sub

End Module
End Namespace
