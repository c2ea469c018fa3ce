Public Class frm_gpsMap
    Dim lengua As New lenguaje
    Private Sub base_dat()
        Try
            Dim base_datos As String = Environ("appdata") & "\tellatra\server.dll"
            serv_cn = New ADODB.Connection
            serv_cn.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & base_datos & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
            server_rst.Open("select * from serv_com", serv_cn, 2, 3)
            ' If lenguaje is null or empty, idioma keeps whatever value it already had.
            If Not IsDBNull(server_rst.Fields("lenguaje").Value) Then
                If server_rst.Fields("lenguaje").Value.ToString <> "" Then
                    idioma = server_rst.Fields("lenguaje").Value.ToString
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub
    Private Sub frm_gpsMap_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The server settings are read only if the recordset is not already open.
        If server_rst.State = 0 Then
            base_dat()
        End If
        lengua.lgj_frm_pri()
        ' base_ver is opened for carga_hst_db, which the history window uses.
        If carga_db(dbs, "tellatra") Then
            base_datver()
        End If
    End Sub

    Private Sub HistorialToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles HistorialToolStripMenuItem1.Click
        frm_gps_hst.Show()
    End Sub
End Class
