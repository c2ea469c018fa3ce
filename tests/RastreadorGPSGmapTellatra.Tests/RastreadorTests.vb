' 003_RastreadorGPSGmapTellatra through its forms, started as the program starts (frm_gpsMap as main form).
Public Class RastreadorTests

    ' A fresh start in the given language: Module1's state as at launch, frm_gpsMap shown.
    Private Function Abre(Optional ByVal lenguaje As String = "Español") As frm_gpsMap
        ' Prepara runs first, so the forms below are built after the language has been prepared.
        Prepara(lenguaje)
        With Global.Rastreador_GPS_Gmap_Tellatra.My.MyProject.Forms
            ' Setting a My.Forms default instance to Nothing disposes that form, and the next
            ' access builds a new one, so no form from an earlier test carries over.
            .frm_gpsMap = Nothing : .frm_gps_hst = Nothing : .Frm_map_history = Nothing
            ' Each is closed only when its State is above zero (open). On the first start nothing
            ' is open, so both Close calls are skipped.
            If server_rst.State > 0 Then server_rst.Close()
            If dbs.State > 0 Then dbs.Close()
            ' Clearing idioma keeps the previous test's language out of this start.
            idioma = ""
            ' Reading .frm_gpsMap after it was set to Nothing creates a fresh instance, and Show
            ' runs its startup.
            .frm_gpsMap.Show()
            Return .frm_gpsMap
        End With
    End Function

    ' Opens History from the main menu, types the account and lists it.
    Private Function Lista(ByVal cuenta As String) As frm_gps_hst
        ' h is the default instance taken before the click. The menu item is expected to show this
        ' same instance, so the text typed into h reaches the shown window.
        Dim h = Global.Rastreador_GPS_Gmap_Tellatra.My.MyProject.Forms.frm_gps_hst
        Global.Rastreador_GPS_Gmap_Tellatra.My.MyProject.Forms.frm_gpsMap.HistorialToolStripMenuItem1.PerformClick()
        h.TextBox1.Text = cuenta
        ' carga_lv1 fills ListView1 for the account in TextBox1. Calling it again on the same form
        ' replaces the earlier listing.
        h.carga_lv1()
        Return h
    End Function

    ' The month's track of account 1234 as 001's hist_dat_gps writes it.
    Private Sub Rastro()
        ' "Myyyy" gives the month without a leading zero and then the four-digit year: January
        ' 2026 makes hst_12026 and December 2026 makes hst_122026.
        Dim tabla As String = "hst_" & Format(Now(), "Myyyy") & ".t_1234gps"
        Ejecuta("create database if not exists hst_" & Format(Now(), "Myyyy"))
        Ejecuta("create table " & tabla & " (fecha VARCHAR(255),hora VARCHAR(255),cuenta_mst VARCHAR(255),nom_cuenta VARCHAR(255),num_part VARCHAR(255),particion VARCHAR(255),latitud VARCHAR(255),longitud VARCHAR(255),codigo VARCHAR(255),tipo VARCHAR(255),descripcion VARCHAR(255),prioridad VARCHAR(255),receptor VARCHAR(255),linea VARCHAR(255),id_disp VARCHAR(255))")
        ' Only six columns are filled, and the rest stay NULL. The two rows are five minutes
        ' apart, and their order of insertion is the order the listing shows them in.
        Ejecuta("insert into " & tabla & " (fecha,hora,cuenta_mst,nom_cuenta,latitud,longitud) values ('01/12/2026','10:00:00','1234','Tienda','-12.05','-77.04'),('01/12/2026','10:05:00','1234','Tienda','-12.06','-77.03')")
    End Sub

    <Theory>
    <InlineData("Español", "Archivo", "Historial", "Rastreo")>
    <InlineData("English", "File", "History", "Tracking")>
    Sub Ventana_principal_en_su_idioma(ByVal lenguaje As String, ByVal archivo As String, ByVal historial As String, ByVal rastreo As String)
        Dim f = Abre(lenguaje)
        ' All three captions are checked in one assertion, so a mismatch shows the whole set.
        Assert.Equal({archivo, historial, rastreo}, {f.HistorialToolStripMenuItem.Text, f.HistorialToolStripMenuItem1.Text, f.Label1.Text})
        ' State 1 is open, so the start left the database connection open.
        Assert.Equal(1, dbs.State)
    End Sub

    <Fact>
    Sub Historial_lista_el_rastro_de_la_cuenta()
        Abre("English")
        ' With no schema of the month yet, carga_hst_db makes it and nothing is listed.
        Dim h = Lista("9999")
        Assert.Empty(h.ListView1.Items)
        ' The empty first listing still creates the month's schema, and it must exist exactly
        ' once.
        Assert.Single(Filas("select schema_name from information_schema.schemata where schema_name = 'hst_" & Format(Now(), "Myyyy") & "'"))
        Assert.Equal("Client Name", h.ListView1.Columns(3).Text)
        Rastro()
        Lista("1234")
        ' Items(1) is the second inserted row. Its first six subitems follow fecha, hora,
        ' cuenta_mst, nom_cuenta, latitud, longitud.
        Assert.Equal({"01/12/2026", "10:05:00", "1234", "Tienda", "-12.06", "-77.03"}, h.ListView1.Items(1).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
        ' Two items mean the earlier, empty listing added nothing that stayed.
        Assert.Equal(2, h.ListView1.Items.Count)
    End Sub

    <Fact>
    Sub Posicion_abre_el_mapa_y_Salir_lo_cierra()
        Abre("English")
        Rastro()
        Dim lv = Lista("1234").ListView1
        lv.Items(0).Selected = True
        ' OnDoubleClick is protected, so it is invoked through reflection to raise DoubleClick on
        ' the selected first row, as a user's double-click would.
        lv.GetType().GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lv, {EventArgs.Empty})
        Dim m = Global.Rastreador_GPS_Gmap_Tellatra.My.MyProject.Forms.Frm_map_history
        Assert.True(m.Visible)
        ' Label1 joins the first row's latitud and longitud with ", ".
        Assert.Equal({"-12.05, -77.04", "Exit"}, {m.Label1.Text, m.SalirToolStripMenuItem.Text})
        m.SalirToolStripMenuItem.PerformClick()
        ' IsDisposed shows that Exit closes the map form rather than hiding it.
        Assert.True(m.IsDisposed)
    End Sub

    <Fact>
    Sub Obten_cta_y_obten_id_disp_leen_el_texto()
        ' obten_cta takes the digits before "(" and after "|" when there is one. obten_id_disp
        ' takes the text between "(" and ")".
        Assert.Equal({"1234", "5678", "AB"}, {obten_cta("X|1234(AB)"), obten_cta("5678(CD)"), obten_id_disp("X|1234(AB)")})
        ' A missing "|" or ")" gives Nothing.
        Assert.Null(obten_id_disp("1234(AB)"))
        Assert.Null(obten_id_disp("X|1234(AB"))
    End Sub

    <Fact>
    Sub Existe_busca_la_tabla_sin_mayusculas_ni_espacios()
        Abre()
        ' " CLIENTE " still finds the cliente table.
        Assert.True(Existe(dbs, " CLIENTE "))
        Assert.False(Existe(dbs, "nada"))
        ' A closed connection is an error: False.
        Assert.False(Existe(New ADODB.Connection, "cliente"))
    End Sub
End Class
