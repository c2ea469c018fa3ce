''' <summary>
''' Loading sets this window's captions for the chosen language, with any error logged and cleared;
''' the exit menu item closes the window.
''' </summary>
Public Class frm_rec_gprs
    Dim lengua As New lenguaje

    Private Sub frm_rec_gprs_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lengua.lgj_frm_receiver_gprs()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_gprs - frm_rec_gprs_Load")
            Err.Clear()
        End Try
    End Sub

    Private Sub SalirToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem.Click
        Me.Close()
    End Sub
End Class
