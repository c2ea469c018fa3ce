''' <summary>
''' Main window of the event server. Its Load opens the settings and the databases and starts the
''' background threads, the IP receivers and the backup timer; closing it ends the process.
''' </summary>
Public Class Frm_pri

    Private Sub Frm_pri_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            base_dat()
            idioma = server_rst.Fields("lenguaje").Value.ToString
            telefono = (server_rst.Fields("justphone").Value.ToString = "True")
            If idioma = "English" Then
                Me.Text = "Event Control"
            Else
                Me.Text = "Control de Eventos"
            End If
            carga_db(dbs, "tellatra")
            base_datver()
            database_rec()
            inicia_crt_apt_cie()
            inicia_busca_falla_retardo_cierres()
            inicia_inactividad()
            inicia_autotest()
            inicia_elimina_aper_cie()
            base_rcb_IP3()
            escuchar()
            base_rcb_zeus()
            escuchar_zeus()
            start_ixdalin_sia()
            tmr_backup.Enabled = True
            inicia_tramas()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Control de Eventos - Frm_pri - Frm_pri_Load")
            Err.Clear()
        End Try
    End Sub

    ' The backup table decides whether a backup is due.
    Private Sub tmr_backup_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr_backup.Tick
        backup_db()
    End Sub

    ' The threads are foreground threads, so the process is ended here.
    Private Sub Frm_pri_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        End
    End Sub
End Class
