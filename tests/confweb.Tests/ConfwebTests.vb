' 004_confweb through its forms, started as the program starts (Frm_pri as main form).
Public Class ConfwebTests

    Sub New()
        Prepara()
    End Sub

    ' A fresh start: the process-wide state of Module1 as at launch, Frm_pri shown.
    Private Function Abre() As Frm_pri
        With Global.conf_web.My.MyProject.Forms
            .frm_acceso_web = Nothing : .Frm_cuentas = Nothing : .Frm_pri = Nothing
            If server_rst IsNot Nothing AndAlso server_rst.State > 0 Then server_rst.Close()
            If dbs.State > 0 Then dbs.Close()
            server_rst = New ADODB.Recordset : idioma = ""
            .Frm_pri.Show()
            Return .Frm_pri
        End With
    End Function

    ' Lets Timer1 tick (its 65 s shortened) until the pending list shows n rows.
    Private Sub Lista(ByVal f As Frm_pri, ByVal n As Integer)
        f.Timer1.Interval = 50
        Assert.True(Espera(Function() f.ListView1.Items.Count = n))
        f.Timer1.Interval = 65000
    End Sub

    Private Sub Elige(ByVal lv As ListView, ByVal i As Integer)
        lv.FocusedItem = lv.Items(i)
        lv.Items(i).Selected = True
    End Sub

    ' Raises a control's event as Windows Forms does (its protected On... method).
    Private Sub Dispara(ByVal c As Object, ByVal metodo As String, ByVal e As EventArgs)
        c.GetType().GetMethod(metodo, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    ' Runs accion while a timer answers, as the user would, the first window of type tipo it
    ' opens (MessageBoxForm: a MsgBox) with resultado; gives that MsgBox's text or what mira read.
    Private Function Ventana(ByVal accion As Action, Optional ByVal tipo As String = "MessageBoxForm", Optional ByVal resultado As DialogResult = DialogResult.OK, Optional ByVal mira As Func(Of Form, String) = Nothing) As String
        Dim visto As String = Nothing
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.GetType().Name = tipo AndAlso f.Visible Then
                                       t.Stop()
                                       visto = If(mira Is Nothing, CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)), mira(f))
                                       f.DialogResult = resultado
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        accion()
        t.Stop()
        Return visto
    End Function

    <Fact>
    Sub Lista_pendientes_sin_clave()
        Ejecuta("insert into accesso_php (nombres,apellidos,usuario,correo,clave) values ('Juan','Perez','jperez','j@x','') ,('Ana','Diaz','adiaz','a@x','12345678'),('',null,'nadie','n@x',null),('Juan','Perez','jperez','j@x',null)")
        Dim f = Abre()
        Lista(f, 1)
        Assert.Equal({"Juan", "Perez", "jperez", "j@x", "4"}, {f.ListView1.Items(0).Text, f.ListView1.Items(0).SubItems(1).Text, f.ListView1.Items(0).SubItems(4).Text, f.ListView1.Items(0).SubItems(5).Text, f.ListView1.Items(0).SubItems(8).Text})
        Assert.Empty(Filas("select id from accesso_php where cuenta = '@'"))
    End Sub

    <Fact>
    Sub Asignar_envia_clave_y_abre_cuentas()
        Ejecuta("insert into accesso_php (nombres,usuario,correo) values ('Juan','jperez','j@x')")
        Dim f = Abre()
        Lista(f, 1)
        Elige(f.ListView1, 0)
        Dim en_cuentas = Ventana(AddressOf f.Button1.PerformClick, "Frm_cuentas", , Function(c) CType(c, Frm_cuentas).ListView1.Items(0).SubItems(4).Text)
        Dim clave = Filas("select clave from accesso_php")(0)
        Assert.Matches("^[1-9][0-9]{7}$", clave)
        Assert.Equal(clave, en_cuentas)
        Assert.Equal({"ASIGNACION DE CLAVE DE ACCESSO WEB|" & clave & "|j@x|Usuario: jperez" & vbCrLf & "Password: " & clave & vbCrLf}, Filas("select tipo,codigo,mail,descripcion from correos"))
        Assert.Equal(0, f.ListView1.Items.Count)
    End Sub

    <Fact>
    Sub Asignar_sin_seleccion_solo_abre_cuentas()
        Ejecuta("insert into accesso_php (nombres,usuario,correo) values ('Juan','jperez','j@x')")
        Dim f = Abre()
        Lista(f, 1)
        Assert.Equal("Cuentas de Acceso Web", Ventana(AddressOf f.Button1.PerformClick, "Frm_cuentas", , Function(c) c.Text))
        Assert.Empty(Filas("select * from correos"))
        Assert.Equal({""}, Filas("select ifnull(clave,'') from accesso_php"))
    End Sub

    <Fact>
    Sub Eliminar_tras_confirmar()
        Ejecuta("insert into accesso_php (nombres,usuario,correo) values ('Juan','jperez','j@x')")
        Dim f = Abre()
        Lista(f, 1)
        Elige(f.ListView1, 0)
        Assert.Equal("Desea Eliminar la Solicitud del Listado de Acceso Web", Ventana(AddressOf f.Button2.PerformClick, , DialogResult.No))
        Assert.Single(Filas("select id from accesso_php where cuenta is null"))
        Ventana(AddressOf f.Button2.PerformClick, , DialogResult.Yes)
        Assert.Empty(Filas("select id from accesso_php where cuenta is null"))
        Assert.Equal(0, f.ListView1.Items.Count)
    End Sub

    <Fact>
    Sub Cuentas_lista_usuarios()
        Ejecuta("insert into accesso_php (nombres,apellidos,usuario,correo,clave) values ('Juan','Perez','jperez','j@x','11112222'),('Ana','Diaz','','a@x',null),('Eva','Gil',null,'e@x',null)")
        Abre()
        Dim c = Global.conf_web.My.MyProject.Forms.Frm_cuentas
        c.Show()
        Assert.Equal(1, c.ListView1.Items.Count)
        Assert.Equal({"1", "jperez", "Perez Juan", "j@x", "11112222"}, c.ListView1.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray())
    End Sub

    <Fact>
    Sub Cuentas_borra_usuario_y_recarga()
        Ejecuta("insert into accesso_php (nombres,usuario,correo) values ('Juan','jperez','j@x'),('Ana','adiaz','a@x')")
        Abre()
        Dim c = Global.conf_web.My.MyProject.Forms.Frm_cuentas
        c.Show()
        Elige(c.ListView1, 0)
        Dim usuario = c.ListView1.FocusedItem.SubItems(1).Text
        Dispara(c.ListView1, "OnMouseClick", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.Equal("Desdea Borrar el Registro", Ventana(Sub() Dispara(c.ContextMenuStrip1, "OnItemClicked", New ToolStripItemClickedEventArgs(c.ContextMenuStrip1.Items(0))), , DialogResult.Yes))
        c.ContextMenuStrip1.Close()
        Assert.Single(Filas("select id from accesso_php"))
        Assert.Equal(1, c.ListView1.Items.Count)
        Assert.NotEqual(usuario, c.ListView1.Items(0).SubItems(1).Text)
    End Sub

    <Fact>
    Sub Cuentas_doble_clic_abre_acceso_web()
        Ejecuta("insert into accesso_php (nombres,usuario,correo) values ('Juan','jperez','j@x')")
        Ejecuta("insert into web_conf (id_usr,cuenta_mst,nom_cuenta) values (1,'1001','Cliente Uno')")
        Abre()
        Dim c = Global.conf_web.My.MyProject.Forms.Frm_cuentas
        c.Show()
        Elige(c.ListView1, 0)
        Dim visto = Ventana(Sub() Dispara(c.ListView1, "OnDoubleClick", EventArgs.Empty), "frm_acceso_web", , Function(w) CType(w, frm_acceso_web).Label1.Text & "|" & CType(w, frm_acceso_web).Label2.Text & "|" & CType(w, frm_acceso_web).ListView1.Items(0).Text)
        Assert.Equal("1|jperez|1001", visto)
    End Sub

    ' frm_acceso_web for user 1, shown once Frm_pri has opened the database.
    Private Function Acceso() As frm_acceso_web
        Ejecuta("insert into accesso_php (nombres,usuario,correo) values ('Juan','jperez','j@x')")
        Ejecuta("insert into cliente (cuenta,nombre) values ('1001','Cliente Uno'),('1002','Cliente Dos')")
        Abre()
        Dim w = Global.conf_web.My.MyProject.Forms.frm_acceso_web
        w.cargar_web("1", "jperez")
        w.Show()
        Return w
    End Function

    <Fact>
    Sub Acceso_concede_cuenta()
        Dim w = Acceso()
        w.TextBox1.Text = "1001"
        w.Button1.PerformClick()
        Assert.Equal({"1|1001|Cliente Uno"}, Filas("select id_usr,cuenta_mst,nom_cuenta from web_conf"))
        Assert.Equal("1001", w.ListView1.Items(0).Text)
        Assert.Equal("", w.TextBox1.Text)
    End Sub

    <Fact>
    Sub Acceso_rechaza_vacia_desconocida_repetida_y_borrar_sin_eleccion()
        Ejecuta("insert into web_conf (id_usr,cuenta_mst,nom_cuenta) values (1,'1001','Cliente Uno')")
        Dim w = Acceso()
        For Each caso In {({"", "Ingrese la Cuenta para Acceso Web"}), ({"9999", "La cuenta no existe"}), ({"1001", "La Cuenta Ya esta Ingresada"})}
            w.TextBox1.Text = caso(0)
            Assert.Equal(caso(1), Ventana(AddressOf w.Button1.PerformClick))
        Next
        Assert.Single(Filas("select id from web_conf"))
        Assert.Equal("Debe Elejir un Número para Eliminar", Ventana(AddressOf w.Button2.PerformClick))
        Assert.Single(Filas("select id from web_conf"))
    End Sub

    <Fact>
    Sub Acceso_borra_cuenta_con_sus_tipos()
        Ejecuta("insert into web_conf (id_usr,cuenta_mst,nom_cuenta) values (1,'1001','Cliente Uno'),(1,'1002','Cliente Dos')")
        Ejecuta("insert into web_tipo (id_usr,cuenta_mst,tipo) values (1,'1001','ALARMA'),(1,'1001','APERTURA'),(1,'1002','ALARMA')")
        Dim w = Acceso()
        Elige(w.ListView1, 0)
        w.Button2.PerformClick()
        Assert.Equal({"1002"}, Filas("select cuenta_mst from web_conf"))
        Assert.Equal({"1002|ALARMA"}, Filas("select cuenta_mst,tipo from web_tipo"))
        Assert.Equal(1, w.ListView1.Items.Count)
        Assert.Equal(0, w.ListView2.Items.Count)
    End Sub

    <Fact>
    Sub Acceso_marca_y_desmarca_tipos()
        Ejecuta("insert into tipos (nombre) values ('ALARMA'),('APERTURA'),('CIERRE')")
        Ejecuta("insert into web_conf (id_usr,cuenta_mst,nom_cuenta) values (1,'1001','Cliente Uno')")
        Ejecuta("insert into web_tipo (id_usr,cuenta_mst,tipo) values (1,'1001','APERTURA')")
        Dim w = Acceso()
        Elige(w.ListView1, 0)
        Assert.Equal({"ALARMA:False", "APERTURA:True", "CIERRE:False"}, w.ListView2.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & ":" & i.Checked).ToArray())
        Assert.Single(Filas("select tipo from web_tipo"))
        w.ListView2.Items(0).Checked = True
        w.ListView2.Items(1).Checked = False
        Assert.Equal({"1|1001|ALARMA"}, Filas("select id_usr,cuenta_mst,tipo from web_tipo"))
    End Sub

    <Fact>
    Sub Textos_en_ingles()
        Prepara("English")
        Dim w = Acceso()
        Dim f = Global.conf_web.My.MyProject.Forms.Frm_pri
        Assert.Equal({"Configure Web Access Clients", "Assign", "Web Access Administration", "Save"}, {f.Text, f.Button1.Text, w.Text, w.Button1.Text})
        w.TextBox1.Text = ""
        Assert.Equal("Enter the Account for Web Access", Ventana(AddressOf w.Button1.PerformClick))
        Lista(f, 1)
        Elige(f.ListView1, 0)
        Assert.Equal("Web Access Accounts", Ventana(AddressOf f.Button1.PerformClick, "Frm_cuentas", , Function(c) c.Text))
        Assert.Equal({"ASSIGN OF WEB ACCESS KEY|MONITORING SYSTEM"}, Filas("select tipo,nom_cuenta from correos"))
    End Sub
End Class
