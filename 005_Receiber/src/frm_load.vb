''' <summary>
''' Startup form: on load it reads the server settings, opens the databases and applies the
''' captions, and its menu then opens the serial, IP, GPRS and internet windows.
''' </summary>
Public Class frm_load
    Dim lengua As New lenguaje

    Private Sub base_dat()
        Try
            Dim aux As String
            ' The settings sit in an Access file under the user's application data folder, opened
            ' with the Jet provider.
            aux = Environ("appdata") & "\tellatra\server.dll"
            serv_cn = New ADODB.Connection()
            serv_cn.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & aux & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER")
            ' Only the current row of serv_com is read, and a null or empty lenguaje keeps idioma
            ' as it was.
            server_rst.Open("select * from serv_com", serv_cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not IsDBNull(server_rst.Fields("lenguaje").Value) Then
                If server_rst.Fields("lenguaje").Value.ToString <> "" Then
                    idioma = server_rst.Fields("lenguaje").Value.ToString
                End If
            End If
        Catch ex As Exception
            ' Errors here show in a message box instead of the log, and loading continues.
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub

    Private Sub frm_load_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' base_dat runs first so idioma is set before lgj_frm_load applies the captions; an
            ' error in any step skips the steps after it, captions included.
            base_dat()
            carga_db(dbs, "tellatra")
            base_datver()
            database_rec()
            lengua.lgj_frm_load()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_load - frm_load_Load")
            Err.Clear()
        End Try
    End Sub

    Private Sub ReceiberSerialToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReceiberSerialToolStripMenuItem1.Click
        frm_rec_serial.Show()
    End Sub

    Private Sub ReceiberIPToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReceiberIPToolStripMenuItem.Click
        frm_rcb_IP.Show()
    End Sub

    Private Sub ToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        frm_rcb_IP2.Show()
    End Sub

    Private Sub ReceiberGPRSToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReceiberGPRSToolStripMenuItem.Click
        frm_rec_gprs.Show()
    End Sub

    ''' <summary>
    ''' This item opens the internet window, not the GPRS one.
    ''' </summary>
    Private Sub ReceiberGPRSToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReceiberGPRSToolStripMenuItem1.Click
        Frm_rcb_intenet.Show()
    End Sub
End Class
