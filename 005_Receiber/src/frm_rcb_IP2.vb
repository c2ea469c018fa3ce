''' <summary>
''' On load, applies this window's captions through lgj_frm_receiver_ip2, logging and clearing any
''' failure; the exit menu item closes the window.
''' </summary>
Public Class frm_rcb_IP2
    Dim lengua As New lenguaje

    Private Sub frm_rcb_IP2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lengua.lgj_frm_receiver_ip2()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rcb_IP2 - frm_rcb_IP2_Load")
            Err.Clear()
        End Try
    End Sub

    Private Sub SalirToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem1.Click
        Me.Close()
    End Sub
End Class
