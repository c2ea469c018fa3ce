Public Class frm_gps_hst
    Dim lengua As New lenguaje
    Private Sub frm_gps_hst_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lengua.lgj_frm_hst()
    End Sub

    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        ' Enter lists the account typed in the box.
        If e.KeyCode = Keys.Enter Then carga_lv1()
    End Sub

    ''' <summary>
    ''' Lists the track of the account in the box for the current month: 001's hist_dat_gps keeps it
    ''' in t_&lt;account&gt;gps of the schema hst_&lt;M&gt;&lt;yyyy&gt;. An account with no table lists nothing.
    ''' </summary>
    Friend Sub carga_lv1()
        ListView1.Items.Clear()
        Try
            Dim tabla As String = "t_" & Trim(TextBox1.Text) & "gps"
            If carga_hst_db("hst_" & Format(Now(), "Myyyy")) Then
                If Existe(dbs1, tabla) Then
                    rst_gps = New ADODB.Recordset
                    rst_gps.Open("select fecha, hora, cuenta_mst, nom_cuenta, latitud, longitud from `" & Replace(tabla, "`", "``") & "`", dbs1, 2, 1)
                    While Not rst_gps.EOF
                        Dim item As New ListViewItem(rst_gps.Fields("fecha").Value.ToString)
                        item.SubItems.Add(rst_gps.Fields("hora").Value.ToString)
                        item.SubItems.Add(rst_gps.Fields("cuenta_mst").Value.ToString)
                        item.SubItems.Add(rst_gps.Fields("nom_cuenta").Value.ToString)
                        item.SubItems.Add(rst_gps.Fields("latitud").Value.ToString)
                        item.SubItems.Add(rst_gps.Fields("longitud").Value.ToString)
                        ListView1.Items.Add(item)
                        rst_gps.MoveNext()
                    End While
                    rst_gps.Close()
                End If
            End If
        Catch ex As Exception
            Err.Clear()
        End Try
        ' carga_hst_db opens dbs1 on every call, so it is closed here for the next one.
        If dbs1.State > 0 Then dbs1.Close()
    End Sub

    Private Sub ListView1_DoubleClick(sender As Object, e As EventArgs) Handles ListView1.DoubleClick
        ' The chosen row's latitude and longitude go to the map window.
        If ListView1.SelectedItems.Count > 0 Then
            Frm_map_history.Label1.Text = ListView1.SelectedItems(0).SubItems(4).Text & ", " & ListView1.SelectedItems(0).SubItems(5).Text
            Frm_map_history.Show()
        End If
    End Sub
End Class
