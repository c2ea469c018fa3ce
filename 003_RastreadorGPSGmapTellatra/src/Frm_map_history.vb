' Stand-in for the map window: the map library is not to be had, so Label1 shows the chosen
' position (latitude, longitude) as text.
Public Class Frm_map_history
    Dim lengua As New lenguaje
    Private Sub Frm_map_history_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lengua.lgj_frm_map_history()
    End Sub

    Private Sub SalirToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SalirToolStripMenuItem.Click
        Me.Close()
    End Sub
End Class
