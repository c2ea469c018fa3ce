''' <summary>
''' When the global idioma is exactly "English", each method overwrites the title and some menu
''' captions of one form's default instance with English text. Any other value, including Nothing,
''' leaves the designer texts unchanged. Each method must be called again after a change to idioma.
''' </summary>
Public Class lenguaje
    Sub lgj_frm_load()
        If idioma = "English" Then
            frm_load.Text = "Receiver Tellatra 2.0"
            frm_load.ReceiberSerialToolStripMenuItem.Text = "Receiver"
            frm_load.ReceiberSerialToolStripMenuItem1.Text = "Serial Receiver"
            frm_load.ReceiberIPToolStripMenuItem.Text = "IP Receiver 1"
            ' ToolStripMenuItem1 becomes the second IP receiver entry, next to
            ' ReceiberIPToolStripMenuItem as the first.
            frm_load.ToolStripMenuItem1.Text = "IP Receiver 2"
            frm_load.ReceiberGPRSToolStripMenuItem.Text = "GPRS Receiver"
            frm_load.ReceiberGPRSToolStripMenuItem1.Text = "Internet Receiver"
        End If
    End Sub
    Sub lgj_frm_receiver_ip()
        If idioma = "English" Then
            frm_rcb_IP.Text = "IP Receiver"
            frm_rcb_IP.SalirToolStripMenuItem1.Text = "Exit"
            frm_rcb_IP.ConectarToolStripMenuItem.Text = "Connect"
        End If
    End Sub
    Sub lgj_frm_receiver_ip2()
        If idioma = "English" Then
            ' This form gets the same title as frm_rcb_IP, so both windows read "IP Receiver".
            frm_rcb_IP2.Text = "IP Receiver"
            frm_rcb_IP2.SalirToolStripMenuItem1.Text = "Exit"
            frm_rcb_IP2.ConectarToolStripMenuItem.Text = "Connect"
        End If
    End Sub
    Sub lgj_frm_receiver_ademco_ip1()
        If idioma = "English" Then
            ' The ademco form also takes the generic "IP Receiver" title.
            frm_rcb_ademco_ip1.Text = "IP Receiver"
            frm_rcb_ademco_ip1.SalirToolStripMenuItem1.Text = "Exit"
            frm_rcb_ademco_ip1.ConectarToolStripMenuItem.Text = "Connect"
        End If
    End Sub
    Sub lgj_frm_receiver_internet()
        If idioma = "English" Then
            Frm_rcb_intenet.Text = "Internet Receiver"
            Frm_rcb_intenet.SalirToolStripMenuItem1.Text = "Exit"
            ' On this form the Puerto item, not a Conectar item, gets "Connect".
            Frm_rcb_intenet.PuertoToolStripMenuItem.Text = "Connect"
        End If
    End Sub
    Sub lgj_frm_receiver_gprs()
        If idioma = "English" Then
            frm_rec_gprs.Text = "GPRS Receiver"
            frm_rec_gprs.SalirToolStripMenuItem.Text = "Exit"
            frm_rec_gprs.PuertoToolStripMenuItem.Text = "Connect"
        End If
    End Sub
    Sub lgj_frm_receiver_serial()
        If idioma = "English" Then
            frm_rec_serial.Text = "Serial Port Receiver"
            frm_rec_serial.SalirToolStripMenuItem.Text = "Exit"
            ' This form gets no Connect caption; its Actualizar item becomes "Refresh".
            frm_rec_serial.ActualizarToolStripMenuItem.Text = "Refresh"
        End If
    End Sub
End Class
