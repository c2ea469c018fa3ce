''' <summary>
''' Manages the web-access requests held in the accesso_php table. It lists the requests that have
''' no key yet, and lets the operator either assign a random eight-digit key or delete a request. On
''' load it opens a password-protected Jet database to read the interface language into idioma and
''' applies the form's texts. When carga_db returns True, it also fills the list and starts a
''' 65-second refresh timer. Assigning a key queues a notification row in correos through a
''' parameterised command, writes the key back to the request and rebuilds the list. The connections
''' and recordsets serv_cn, dbs and server_rst are declared outside this class and shared with it.
''' </summary>
Public Class Frm_pri
    ''' <summary>
    ''' Text-loading object; its lgj_frm_pri is called once during Load, after the language has been
    ''' read.
    ''' </summary>
    Dim lengua As New lenguaje
    Private Sub base_dat()
        Try
            ' The database file lives under the user's roaming application data folder.
            Dim base_datos As String = Environ("appdata") & "\tellatra\server.dll"
            serv_cn = New ADODB.Connection
            serv_cn.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & base_datos & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
            ' Only the row that is current right after opening, the first one, is consulted for
            ' the language.
            server_rst.Open("select * from serv_com", serv_cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            ' A null or empty value leaves idioma unchanged, so any earlier value stays in effect.
            If Not IsDBNull(server_rst.Fields("lenguaje").Value) Then
                If server_rst.Fields("lenguaje").Value.ToString <> "" Then
                    idioma = server_rst.Fields("lenguaje").Value.ToString
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a missing file or an empty table, is shown in a message box and
            ' loading continues, possibly with server_rst still closed.
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub
    Private Sub Frm_pri_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' A State above zero means the object is open; the check avoids calling Close on an object
        ' that is not open.
        If server_rst.State > 0 Then
            server_rst.Close()
            server_rst = Nothing
            ' rst_accesoweb is cleared only when server_rst was open.
            rst_accesoweb = Nothing
        End If
        If serv_cn.State > 0 Then
            serv_cn.Close()
            serv_cn = Nothing
        End If

    End Sub
    Private Sub Frm_pri_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Skips reopening when server_rst is already open, for example when the form is loaded a
        ' second time.
        If server_rst.State = 0 Then
            base_dat()
        End If
        lengua.lgj_frm_pri()
        ' When carga_db does not return True, the list stays empty and no timer refresh ever runs.
        If carga_db(dbs, "tellatra") Then
            base_datver()
            ' 65000 ms gives one refresh every 65 seconds.
            Timer1.Interval = 65000
            Timer1.Enabled = True
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer is stopped while the tick runs, so a slow query or an error message box cannot
        ' start an overlapping tick.
        Timer1.Enabled = False
        ' Writes a marker row with cuenta '@', which the following actualiza_lv1 deletes again
        ' while it walks the table.
        dbs.Execute("insert into accesso_php (cuenta)values('@')")
        actualiza_lv1()
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Rebuilds the list from scratch on every call. A row is shown only when clave is null and
    ''' nombres is non-empty, so requests that already have a key drop out. Subitems follow a fixed
    ''' order: 1 apellidos, 2 empresa, 3 cargo, 4 usuario, 5 correo, 6 telefono1, 7 telefono2, 8 id,
    ''' 9 mensaje. Button1 and Button2 read positions 4, 5 and 8.
    ''' </summary>
    Private Sub actualiza_lv1()
        Dim rst_look_acclist As New ADODB.Recordset
        Dim idu_acclis As Long
        ListView1.Items.Clear()
        Try
            rst_look_acclist.Open("select * from accesso_php", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
            While Not rst_look_acclist.EOF
                ' The id is read before the branch because the marker deletion needs it.
                idu_acclis = rst_look_acclist.Fields("id").Value
                If rst_look_acclist.Fields("cuenta").Value.ToString = "@" Then
                    dbs.Execute("delete from accesso_php where id = " & idu_acclis)
                ElseIf IsDBNull(rst_look_acclist.Fields("clave").Value) = True Then
                    ' Sounds one beep per pending request on each refresh.
                    Beep()

                    If IsDBNull(rst_look_acclist.Fields("nombres").Value) = False Then
                        If Not (rst_look_acclist.Fields("nombres").Value = "") Then
                            ' nombres becomes the item text, which is subitem 0.
                            With ListView1.Items.Add(rst_look_acclist.Fields("nombres").Value.ToString)
                                If IsDBNull(rst_look_acclist.Fields("apellidos").Value) = False Then
                                    If rst_look_acclist.Fields("apellidos").Value.ToString <> "" Then
                                        ' The number given to Add only becomes text that .Text
                                        ' replaces at once, so column position comes from the
                                        ' order of the Add calls. Null and empty values both
                                        ' become "", so every row gets all nine subitems.
                                        .SubItems.Add(1).Text = rst_look_acclist.Fields("apellidos").Value.ToString
                                    Else
                                        .SubItems.Add(1).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(1).Text = ""
                                End If
                                If IsDBNull(rst_look_acclist.Fields("empresa").Value) = False Then
                                    If rst_look_acclist.Fields("empresa").Value.ToString <> "" Then
                                        .SubItems.Add(2).Text = rst_look_acclist.Fields("empresa").Value.ToString
                                    Else
                                        .SubItems.Add(2).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(2).Text = ""
                                End If
                                If IsDBNull(rst_look_acclist.Fields("cargo").Value) = False Then
                                    If rst_look_acclist.Fields("cargo").Value.ToString <> "" Then
                                        .SubItems.Add(3).Text = rst_look_acclist.Fields("cargo").Value.ToString
                                    Else
                                        .SubItems.Add(3).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(3).Text = ""
                                End If
                                If IsDBNull(rst_look_acclist.Fields("usuario").Value) = False Then
                                    If rst_look_acclist.Fields("usuario").Value.ToString <> "" Then
                                        .SubItems.Add(4).Text = rst_look_acclist.Fields("usuario").Value.ToString
                                    Else
                                        .SubItems.Add(4).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(4).Text = ""
                                End If
                                If IsDBNull(rst_look_acclist.Fields("correo").Value) = False Then
                                    If rst_look_acclist.Fields("correo").Value.ToString <> "" Then
                                        .SubItems.Add(5).Text = rst_look_acclist.Fields("correo").Value.ToString
                                    Else
                                        .SubItems.Add(5).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(5).Text = ""
                                End If
                                If IsDBNull(rst_look_acclist.Fields("telefono1").Value) = False Then
                                    If rst_look_acclist.Fields("telefono1").Value.ToString <> "" Then
                                        .SubItems.Add(6).Text = rst_look_acclist.Fields("telefono1").Value.ToString
                                    Else
                                        .SubItems.Add(6).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(6).Text = ""
                                End If
                                If IsDBNull(rst_look_acclist.Fields("telefono2").Value) = False Then
                                    If rst_look_acclist.Fields("telefono2").Value.ToString <> "" Then
                                        .SubItems.Add(7).Text = rst_look_acclist.Fields("telefono2").Value.ToString
                                    Else
                                        .SubItems.Add(7).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(7).Text = ""
                                End If
                                ' The id goes into column 8, which the buttons later turn back
                                ' into a number to target the database row.
                                If IsDBNull(rst_look_acclist.Fields("id").Value) = False Then
                                    If rst_look_acclist.Fields("id").Value.ToString <> "" Then
                                        .SubItems.Add(8).Text = rst_look_acclist.Fields("id").Value.ToString
                                    Else
                                        .SubItems.Add(8).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(8).Text = ""
                                End If
                                If IsDBNull(rst_look_acclist.Fields("mensaje").Value) = False Then
                                    If rst_look_acclist.Fields("mensaje").Value.ToString <> "" Then
                                        .SubItems.Add(9).Text = rst_look_acclist.Fields("mensaje").Value.ToString
                                    Else
                                        .SubItems.Add(9).Text = ""
                                    End If
                                Else
                                    .SubItems.Add(9).Text = ""
                                End If
                            End With
                        End If
                    End If

                End If
                rst_look_acclist.MoveNext()
            End While
            rst_look_acclist.Close()
            rst_look_acclist = Nothing
        Catch ex As Exception
            ' On error the recordset is closed if it is open, and the rows added so far stay in
            ' the list.
            If rst_look_acclist.State > 0 Then
                rst_look_acclist.Close()
            End If
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Keeps letters, digits and control keys such as Backspace; setting Handled to True discards
    ''' every other character.
    ''' </summary>
    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Verificamos si la tecla pulsada es una letra o un dígito
        If Char.IsLetterOrDigit(e.KeyChar) Then
            e.Handled = False

            Exit Sub
        End If
        ' Verificamos si la tecla pulsada es Borrar o Retroceso
        If Char.IsControl(e.KeyChar) Then
            e.Handled = False

            Exit Sub
        End If
        e.Handled = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim llave As Long

        Dim f As Object

        If ListView1.Items.Count > 0 Then
            If ListView1.SelectedItems.Count > 0 Then
                Dim azar(3) As Byte
                Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                    rng.GetBytes(azar)
                End Using
                ' Four random bytes form a UInt32 from 0 to 4294967295. Mod binds tighter than +,
                ' so the result runs from 11111111 to 99999999 and is always eight digits.
                ' Example: 100000000 Mod 88888889 = 11111111, plus 11111111 gives 22222222.
                llave = BitConverter.ToUInt32(azar, 0) Mod 88888889 + 11111111
                ' f is passed ByRef as afectados, so ADO overwrites it with the number of records
                ' affected.
                f = ADODB.RecordTypeEnum.adSimpleRecord
                ' The three trailing strings bind to the ? placeholders from left to right.
                ' prioridad gets the user line, descripcion gets the user and password lines, and
                ' mail gets the address from column 5. The key is also placed directly into
                ' codigo.
                If idioma = "English" Then
                    ejecuta_sql("insert into correos (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,mail) VALUES ('0000','MONITORING SYSTEM','PRINCIPAL','ASSIGN OF WEB ACCESS KEY',?,'" & llave & "',?,'001',?)", f, "Your System User is: " & ListView1.FocusedItem.SubItems.Item(4).Text & vbCrLf, "User: " & ListView1.FocusedItem.SubItems.Item(4).Text & vbCrLf & "Password: " & llave & vbCrLf, ListView1.FocusedItem.SubItems.Item(5).Text)
                Else
                    ejecuta_sql("insert into correos (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,mail) VALUES ('0000','SISTEMA DE MONITOREO','PRINCIPAL','ASIGNACION DE CLAVE DE ACCESSO WEB',?,'" & llave & "',?,'001',?)", f, "Su Usuario del Sistema es : " & ListView1.FocusedItem.SubItems.Item(4).Text & vbCrLf, "Usuario: " & ListView1.FocusedItem.SubItems.Item(4).Text & vbCrLf & "Password: " & llave & vbCrLf, ListView1.FocusedItem.SubItems.Item(5).Text)
                End If
                ' Val of an empty id text gives 0, so the update would target id '0'. Once clave
                ' is set, the following refresh no longer shows this request.
                dbs.Execute("update accesso_php set clave = '" & llave & "' where id = '" & CLng(Val(ListView1.FocusedItem.SubItems.Item(8).Text)) & "'")
                actualiza_lv1()
                ' Frm_cuentas is opened in every branch, whether or not a key was assigned.
                Frm_cuentas.TopLevel = True
                Frm_cuentas.ShowDialog()
            Else
                Frm_cuentas.TopLevel = True
                Frm_cuentas.ShowDialog()
            End If
        Else
            Frm_cuentas.TopLevel = True
            Frm_cuentas.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Builds a command on dbs with one input parameter per value, appended in the order given, to
    ''' match the ? placeholders left to right.
    ''' </summary>
    Private Sub ejecuta_sql(ByVal sql As String, ByRef afectados As Object, ByVal ParamArray valores() As String)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = dbs
        cmd.CommandText = sql
        For Each valor As String In valores
            ' The declared size is the value's length but at least 1, so an empty string still
            ' gets a usable size.
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, valor.Length), valor))
        Next
        ' afectados receives the count of affected records from ADO.
        cmd.Execute(afectados, , ADODB.CommandTypeEnum.adCmdText)
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If ListView1.Items.Count > 0 Then
            If ListView1.SelectedItems.Count > 0 Then
                Dim quest As String
                If idioma = "English" Then
                    ' quest holds the MsgBox result as a string; comparing it with vbYes converts
                    ' it back to a number.
                    quest = MsgBox("You Want to Delete the Application List Web Access", vbYesNo, "Warning")
                Else
                    quest = MsgBox("Desea Eliminar la Solicitud del Listado de Acceso Web", vbYesNo, "Advertencia")
                End If
                If quest = vbYes Then
                    ' The id comes from column 8 with the same Val conversion as in Button1; the
                    ' list is then rebuilt so the deleted request disappears.
                    dbs.Execute("Delete from accesso_php where id = '" & CLng(Val(ListView1.FocusedItem.SubItems.Item(8).Text)) & "'")
                    actualiza_lv1()
                End If
            End If
        End If
    End Sub

    Private Sub Frm_pri_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged

    End Sub

    Private Sub MenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs)

    End Sub


End Class
