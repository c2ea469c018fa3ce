''' <summary>
''' Applies the language captions when the form loads, logging and clearing any error so the form
''' still opens, and closes itself from its exit menu item.
''' </summary>
Public Class Frm_rcb_intenet
    Dim lengua As New lenguaje

    Private Sub Frm_rcb_intenet_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lengua.lgj_frm_receiver_internet()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - Frm_rcb_intenet - Frm_rcb_intenet_Load")
            Err.Clear()
        End Try
    End Sub

    Private Sub SalirToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem1.Click
        Me.Close()
    End Sub
End Class
