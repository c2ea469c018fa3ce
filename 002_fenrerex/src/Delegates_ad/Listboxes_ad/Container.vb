Namespace Delegates_ad.Listboxes_ad
Public Module Container

    Private Delegate Sub DELappendText(ByRef Frm As Form, ByRef Box As ListBox, ByRef Text As String)



    Public Sub appendText(ByRef Frm As Form, ByRef Box As ListBox, ByRef Text As String)
        Try

            If Frm Is Nothing Then
                Exit Sub
            End If
            If Frm.IsDisposed Then
                Exit Sub
            End If
            If Box Is Nothing Then
                Exit Sub
            End If
            If Box.IsDisposed Then
                Exit Sub
            End If
            ' Off the UI thread, Invoke reruns this method on the form's thread and waits for it
            ' to finish.
            If Frm.InvokeRequired Then
                Dim LE As New DELappendText(AddressOf appendText)
                Frm.Invoke(LE, New Object() {Frm, Box, Text})
            Else
                carga_hst_db(Format(Now(), "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), Text)
                Box.Items.Add(FormatDateTime(Now(), DateFormat.ShortDate) & "  " & FormatDateTime(Now(), DateFormat.ShortTime) + " " + Text)
                ' Each call adds one item, so removing the oldest one keeps the list at 200.
                If Box.Items.Count > 200 Then Box.Items.RemoveAt(0)
            End If
        Catch ex As Exception
            ' Errors go into the list instead of being raised, and skip the history database. When
            ' Invoke itself fails (the form is closing), this runs off the form's thread and the
            ' list is left alone.
            If Not Box.InvokeRequired Then
                Box.Items.Add(FormatDateTime(Now(), DateFormat.ShortDate) & "  " & FormatDateTime(Now(), DateFormat.ShortTime) + " " + ex.Message)
                If Box.Items.Count > 200 Then Box.Items.RemoveAt(0)
            End If
            Err.Clear()
        End Try
    End Sub

End Module
End Namespace
