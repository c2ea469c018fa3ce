''' <summary>
''' Applies this window's captions through lgj_frm_receiver_ademco_ip1 when it loads; a failure is
''' logged and cleared so the form opens anyway, and the exit item closes it.
''' </summary>
Public Class frm_rcb_ademco_ip1
    Dim lengua As New lenguaje

    Private Sub frm_rcb_ademco_ip1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lengua.lgj_frm_receiver_ademco_ip1()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rcb_ademco_ip1 - frm_rcb_ademco_ip1_Load")
            Err.Clear()
        End Try
    End Sub

    Private Sub SalirToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem1.Click
        Me.Close()
    End Sub
End Class
