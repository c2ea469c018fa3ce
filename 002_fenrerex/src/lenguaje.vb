''' <summary>
''' Sets the English captions of each form only when idioma is "English"; otherwise the Spanish
''' captions of the designer stay.
''' </summary>
Public Class lenguaje
    Public Sub lgj_frm_pri()
        If idioma = "English" Then
            Frm_pri.Text = "Send Mail Tellatra"
            Frm_pri.Label4.Text = "Mail Server"
            Frm_pri.HistoriaToolStripMenuItem.Text = "History"
        End If
    End Sub
    Public Sub lgj_frm_correo()
        If idioma = "English" Then
            frm_correo.Text = "Mail History"
        End If
    End Sub
End Class
