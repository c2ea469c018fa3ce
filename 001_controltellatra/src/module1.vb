' Shared data-access and helper routines for an event-monitoring program. They open an Access
' configuration store and MySQL connections, append per-account history rows to monthly MySQL
' databases, queue mail, SMS and messaging rows for an account and its groups, and record errors
' in an errors_log database. base_dat has to run first, because carga_db and base_datver build
' their connection strings from the current row of server_rst. base_datver then opens base_ver on
' information_schema, which Existe, crear_basdat, hist_dat and errors_log query, while dbs carries
' every configuration lookup and queue insert and idioma switches the fixed texts between English
' and Spanish. Most methods that touch a database catch their own exceptions, usually logging them
' through errors_log, and hand back False or Nothing instead of throwing.
Imports ADODB
Imports System.IO
Module Module1
    ''' <summary>
    ''' Rows of the serv_com table from the Access store. base_dat opens it and leaves it open.
    ''' carga_db and base_datver read server, port, user and password from whatever row is current,
    ''' so it must be open and positioned on a row before either runs.
    ''' </summary>
    Public server_rst As New Recordset
    Public fecha_mon As String
    Public hora_mon As String
    ''' <summary>
    ''' Connection to MySQL's information_schema, opened by base_datver. hist_dat closes and
    ''' rebuilds it when a schema lookup fails, so a reference copied elsewhere can end up pointing
    ''' to a closed connection.
    ''' </summary>
    Public base_ver As New Connection
    ''' <summary>
    ''' Main MySQL connection. It has to be open before cuenta_deshabilita, cuenta_desh, sms_msj,
    ''' verifica_group_sms_mail_notify or registra_falla runs, since every lookup and queue insert
    ''' in them goes through it.
    ''' </summary>
    Public dbs As New Connection
    ''' <summary>
    ''' Access connection that database_rec opens on receiber.dll in the user's roaming
    ''' application-data folder.
    ''' </summary>
    Public dbs_receiber As Connection
    Public control_tst As Integer = 0
    ''' <summary>
    ''' Access connection to server.dll beside the executable, opened by base_dat; server_rst reads
    ''' through it and needs it to stay open.
    ''' </summary>
    Public serv_cn As Connection
    Private rs As Recordset
    Public rst_rec_sia As Recordset
    Public rst_rec_zeus As Recordset
    Public rst_sia_ixdalin As Recordset
    Public contador_rec_SIA As Integer
    Public contador_rec_SIA_ixdalin As Integer
    Public contador_rec_ip3_zeus As Integer
    ''' <summary>
    ''' Set by base_dat to the database path followed by the exception message when opening the
    ''' Access store or serv_com fails.
    ''' </summary>
    Public ubicacion As String
    ''' <summary>
    ''' Only the exact text "English" selects the English strings in cuenta_desh, hist_dat and
    ''' registra_falla; any other value, including the initial one, selects Spanish.
    ''' </summary>
    Public idioma As String = ""
    Public telefono As Boolean = False
    '
    Private Function txt_sql(ByVal valor As String) As String
        If valor Is Nothing Then
            Return ""
        End If
        Return valor.Replace("\", "\\").Replace("'", "''")
    End Function
    '
    Private Function nombre_id(ByVal valor As String) As String
        If valor Is Nothing Then
            valor = ""
        End If
        Return "`" & valor.Replace("`", "``") & "`"
    End Function
    '
    Public Function cuenta_deshabilita(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Dim rst_des As New Recordset
        Try
            ' Cursor type 2 with lock type 1 gives a dynamic, read-only cursor on dbs. Only EOF is
            ' checked, so one matching row or several give the same result.
            rst_des.Open("select * from deshabilitada where cuenta_mst = '" & txt_sql(cuenta) & "'", dbs, 2, 1)
            If Not rst_des.EOF Then
                ' The history write happens before the recordset is closed, and its return value
                ' is not looked at.
                cuenta_desh(cuenta, num_part, codigo, us_zn, canal, receptor, linea)
                rst_des.Close()
                rst_des = Nothing
                cuenta_deshabilita = True
                Exit Function
            Else
                cuenta_deshabilita = False
                rst_des.Close()
                rst_des = Nothing
                Exit Function
            End If
        Catch ex As Exception
            If Not rst_des Is Nothing Then
                ' A State above adStateClosed means the recordset is still open and has to be
                ' closed before it is released.
                If rst_des.State > ObjectStateEnum.adStateClosed Then
                    rst_des.Close()
                End If
                rst_des = Nothing
            End If
            Err.Clear()
        End Try
    End Function
    '
    Public Sub database_rec()
        dbs_receiber = New Connection
        Dim path As String = Environ("appdata") + "\tellatra\receiber.dll"
        dbs_receiber.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & path & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
    End Sub
    '
    Private Function cuenta_desh(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Dim rst_part As New Recordset
        Try
            rst_part.Open("select * from particiones where cuenta_mst = '" & txt_sql(cuenta) & "' and num_part = '" & txt_sql(num_part) & "'", dbs, 2, 1)
            If Not rst_part.EOF Then
                If idioma = "English" Then
                    ' Prioridad "9" is converted to the Integer parameter of hist_dat. The current
                    ' time goes as both Date parameters; hist_dat formats them as HH:mm:ss and
                    ' dd/MM/yyyy itself.
                    If hist_dat(cuenta, num_part, codigo, "ACCOUNT DISABLED", "9", "ACCOUNT DISABLED", rst_part.Fields("nom_cuenta").Value.ToString, rst_part.Fields("particion").Value.ToString, Now(), Now(), "Automatic Dispatch System", receptor, linea) Then
                    End If
                Else
                    hist_dat(cuenta, num_part, codigo, "CUENTA DESHABILITADA", "9", "CUENTA DESHABILITADA", rst_part.Fields("nom_cuenta").Value.ToString, rst_part.Fields("particion").Value.ToString, Now(), Now(), "Despacho Automático del Sistema", receptor, linea)
                End If
            Else
                If idioma = "English" Then
                    If hist_dat(cuenta, num_part, codigo, "ACCOUNT DISABLED", "9", "ACCOUNT DISABLED", "NO FOUND", "NO FOUND", Now(), Now(), "Automatic Dispatch System", receptor, linea) Then
                    End If
                Else
                    hist_dat(cuenta, num_part, codigo, "CUENTA DESHABILITADA", "9", "CUENTA DESHABILITADA", "NO ENCONTRADO", "NO ENCONTRADO", Now(), Now(), "Despacho Automático del Sistema", receptor, linea)
                End If
            End If
            rst_part.Close()
            rst_part = Nothing
        Catch ex As Exception
            ' Only an exception from the lookup or the Fields reads lands here, because hist_dat
            ' handles its own failures; the recordset is closed only if it is still open.
            If rst_part.State > ObjectStateEnum.adStateClosed Then
                rst_part.Close()
                rst_part = Nothing
            End If
            ' Logged under a location tag naming this module and method.
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - cuenta_desh")
            Err.Clear()
        End Try
    End Function
    '
    Public Sub base_dat()
        Dim path As String
        Try
            path = AppDomain.CurrentDomain.BaseDirectory & "server.dll"
            serv_cn = New Connection
            serv_cn.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & path & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
            server_rst.Open("select * from serv_com", serv_cn, 2, 3)
        Catch ex As Exception
            ubicacion = "Base Datos Access " & path & ex.Message
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - base_dat")
            Err.Clear()
        End Try
    End Sub
    '
    Public Function carga_db(ByVal connection As Connection, ByVal db_file As String) As Boolean
        Try
            connection.Open("Driver={mysql odbc 5.1 driver}; Server=" & server_rst.Fields("campo_srv").Value & "; PORT=" & server_rst.Fields("campo_port").Value & "; Database=" & db_file & "; UID=" & server_rst.Fields("campo_usr").Value & "; PWD=" & server_rst.Fields("campo_psw").Value)
            carga_db = True
            Exit Function
        Catch ex As Exception
            carga_db = False
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - carga_db")
            Err.Clear()
        End Try
    End Function
    '
    Public Function Existe(ByVal La_Tabla As String, ByVal base As String) As Boolean
        Try
            Existe = False
            Dim rst_ver As New Recordset
            ' The unqualified name tables resolves because information_schema is base_ver's
            ' default database.
            rst_ver.Open("select table_name from tables WHERE table_name = '" & txt_sql(La_Tabla) & "' and table_schema = '" & txt_sql(base) & "'", base_ver)
            If Not rst_ver.EOF Then
                Existe = True
            End If
            rst_ver.Close()
            rst_ver = Nothing
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - existe")
            Err.Clear()
        End Try
    End Function
    '
    Public Function Existe_acc(ByVal dbs_his_dat As Connection, ByVal La_Tabla As String) As Boolean
        Try
            Existe_acc = False
            Dim Rd As Recordset, Lista() As String, n As Integer
            Rd = dbs_his_dat.OpenSchema(SchemaEnum.adSchemaTables)
            If Not Rd.EOF Then
                Lista = Split(Rd.GetString(StringFormatEnum.adClipString), vbTab)
                For n = 0 To UBound(Lista)
                    If Trim(UCase(Lista(n))) = Trim(UCase(La_Tabla)) Then
                        Existe_acc = True
                        Exit For
                    End If
                Next
            End If
            Rd.Close()
            Rd = Nothing
        Catch ex As Exception
            Err.Clear()
        End Try
    End Function
    '
    Public Function SumarHoras(ByVal h1 As String, ByVal h2 As String) As String
        Dim ts As TimeSpan = TimeSpan.Zero
        ts = TimeSpan.Parse(h1) + TimeSpan.Parse(h2)
        SumarHoras = ts.ToString
    End Function
    '
    Public Function RestarHoras_sap(ByVal h1 As String, ByVal h2 As String) As String
        Dim ts As TimeSpan
        Dim fechaMenor As DateTime
        Dim fechaMayor As DateTime
        DateTime.TryParse(h1, fechaMayor)
        DateTime.TryParse(h2, fechaMenor)
        ts = fechaMayor - fechaMenor
        RestarHoras_sap = ts.ToString
    End Function
    '
    Public Function RestarHoras_tst(ByVal h1 As String, ByVal h2 As String) As String
        Try
            ' Each value goes through long-time text and back to Date, so all three carry the same
            ' date part and are compared on time of day alone.
            Dim horaMax As DateTime = (FormatDateTime(DateTime.Parse("23:59:59"), DateFormat.LongTime))
            Dim horaMin As DateTime = (FormatDateTime(DateTime.Parse(h1), DateFormat.LongTime))
            Dim horaMed As DateTime = (FormatDateTime(DateTime.Parse(h2), DateFormat.LongTime))
            If horaMed < horaMax And horaMed < horaMin Then
                ' The branches compute with TimeSpan.Parse on the raw strings rather than on the
                ' converted values, so h1 and h2 must also be in a form TimeSpan accepts.
                RestarHoras_tst = (TimeSpan.Parse(h1) - TimeSpan.Parse(h2)).ToString
            ElseIf horaMed < horaMax And horaMed > horaMin Then
                Dim ts As TimeSpan = TimeSpan.Parse("23:59:59")
                RestarHoras_tst = (ts - TimeSpan.Parse(h2) + TimeSpan.Parse(h1)).ToString
            End If
        Catch ex As Exception
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Queues one SMS row in table sms_msj_&lt;puerto&gt; on dbs. It does so only when sms_conf has
    ''' every serial setting for that port filled: puerto, num_bits, pariedad, velocidad and bits,
    ''' none of them null or empty. Ports 1 to 4 are handled, and any other number queues nothing.
    ''' There is no handler, so a query or insert failure throws to the caller.
    ''' </summary>
    Public Function sms_msj(ByVal cuenta As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal tipo As String, ByVal prioridad As String, ByVal codigo As String, ByVal descripcion As String, ByVal num_part As String, ByVal num_sms As String, ByVal puerto As String, ByVal url As String) As Boolean
        ' The table name uses puerto exactly as given, while the branches below compare it as a
        ' number, so "01" passes the port-1 checks but writes to sms_msj_01.
        Dim tablas As String = nombre_id("sms_msj_" & puerto)
        Dim txt_mensaje As New Recordset
        ' Only the first sms_conf row is read, so all ports take their settings from that one row.
        txt_mensaje.Open("select * from sms_conf", dbs, 2, 1)
        If Not txt_mensaje.EOF Then
            ' puerto is text compared with a number, so it is converted to a number first, and
            ' non-numeric text throws here. The four inserts below are identical; only the
            ' configuration columns checked before them differ.
            If puerto = 1 Then
                If Not IsDBNull(txt_mensaje.Fields("puerto1").Value) Then
                    If txt_mensaje.Fields("puerto1").Value.ToString <> "" Then
                        If Not IsDBNull(txt_mensaje.Fields("puerto1").Value) Then
                            If txt_mensaje.Fields("puerto1").Value.ToString <> "" Then
                                If Not IsDBNull(txt_mensaje.Fields("num_bits1").Value) Then
                                    If txt_mensaje.Fields("num_bits1").Value.ToString <> "" Then
                                        If Not IsDBNull(txt_mensaje.Fields("pariedad1").Value) Then
                                            If txt_mensaje.Fields("pariedad1").Value.ToString <> "" Then
                                                If Not IsDBNull(txt_mensaje.Fields("velocidad1").Value) Then
                                                    If txt_mensaje.Fields("velocidad1").Value.ToString <> "" Then
                                                        If Not IsDBNull(txt_mensaje.Fields("bits1").Value) Then
                                                            If txt_mensaje.Fields("bits1").Value.ToString <> "" Then
                                                                ' The caller's number goes into num_sms1, and the
                                                                ' date and time of queuing are stored as dd/MM/yyyy
                                                                ' and HH:mm:ss text.
                                                                dbs.Execute("insert into " & tablas & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(descripcion) & "','" & txt_sql(num_part) & "','" & txt_sql(url) & "','" & txt_sql(num_sms) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "')")
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf puerto = 2 Then
                ' Port 2 repeats the port-1 checks on the columns ending in 2; ports 3 and 4 below
                ' do the same with their own suffix.
                If Not IsDBNull(txt_mensaje.Fields("puerto2").Value) Then
                    If txt_mensaje.Fields("puerto2").Value.ToString <> "" Then
                        If Not IsDBNull(txt_mensaje.Fields("puerto2").Value) Then
                            If txt_mensaje.Fields("puerto2").Value.ToString <> "" Then
                                If Not IsDBNull(txt_mensaje.Fields("num_bits2").Value) Then
                                    If txt_mensaje.Fields("num_bits2").Value.ToString <> "" Then
                                        If Not IsDBNull(txt_mensaje.Fields("pariedad2").Value) Then
                                            If txt_mensaje.Fields("pariedad2").Value.ToString <> "" Then
                                                If Not IsDBNull(txt_mensaje.Fields("velocidad2").Value) Then
                                                    If txt_mensaje.Fields("velocidad2").Value.ToString <> "" Then
                                                        If Not IsDBNull(txt_mensaje.Fields("bits2").Value) Then
                                                            If txt_mensaje.Fields("bits2").Value.ToString <> "" Then
                                                                dbs.Execute("insert into " & tablas & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(descripcion) & "','" & txt_sql(num_part) & "','" & txt_sql(url) & "','" & txt_sql(num_sms) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "')")
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf puerto = 3 Then
                If Not IsDBNull(txt_mensaje.Fields("puerto3").Value) Then
                    If txt_mensaje.Fields("puerto3").Value.ToString <> "" Then
                        If Not IsDBNull(txt_mensaje.Fields("puerto3").Value) Then
                            If txt_mensaje.Fields("puerto3").Value.ToString <> "" Then
                                If Not IsDBNull(txt_mensaje.Fields("num_bits3").Value) Then
                                    If txt_mensaje.Fields("num_bits3").Value.ToString <> "" Then
                                        If Not IsDBNull(txt_mensaje.Fields("pariedad3").Value) Then
                                            If txt_mensaje.Fields("pariedad3").Value.ToString <> "" Then
                                                If Not IsDBNull(txt_mensaje.Fields("velocidad3").Value) Then
                                                    If txt_mensaje.Fields("velocidad3").Value.ToString <> "" Then
                                                        If Not IsDBNull(txt_mensaje.Fields("bits3").Value) Then
                                                            If txt_mensaje.Fields("bits3").Value.ToString <> "" Then
                                                                dbs.Execute("insert into " & tablas & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(descripcion) & "','" & txt_sql(num_part) & "','" & txt_sql(url) & "','" & txt_sql(num_sms) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "')")
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf puerto = 4 Then
                If Not IsDBNull(txt_mensaje.Fields("puerto4").Value) Then
                    If txt_mensaje.Fields("puerto4").Value.ToString <> "" Then
                        If Not IsDBNull(txt_mensaje.Fields("puerto4").Value) Then
                            If txt_mensaje.Fields("puerto4").Value.ToString <> "" Then
                                If Not IsDBNull(txt_mensaje.Fields("num_bits4").Value) Then
                                    If txt_mensaje.Fields("num_bits4").Value.ToString <> "" Then
                                        If Not IsDBNull(txt_mensaje.Fields("pariedad4").Value) Then
                                            If txt_mensaje.Fields("pariedad4").Value.ToString <> "" Then
                                                If Not IsDBNull(txt_mensaje.Fields("velocidad4").Value) Then
                                                    If txt_mensaje.Fields("velocidad4").Value.ToString <> "" Then
                                                        If Not IsDBNull(txt_mensaje.Fields("bits4").Value) Then
                                                            If txt_mensaje.Fields("bits4").Value.ToString <> "" Then
                                                                dbs.Execute("insert into " & tablas & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(descripcion) & "','" & txt_sql(num_part) & "','" & txt_sql(url) & "','" & txt_sql(num_sms) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "')")
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        txt_mensaje.Close()
        txt_mensaje = Nothing
    End Function
    '
    Public Function crear_basdat(ByVal base As Connection, ByVal nom_base As String) As Boolean
        Try
            base_ver.Execute("create database " & nombre_id(nom_base) & ";")
            crear_basdat = True
            Exit Function
        Catch ex As Exception
            crear_basdat = False
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - crear_basdat")
            Err.Clear()
        End Try
    End Function
    '
    Public Sub base_datver()
        Try
            base_ver = New Connection
            base_ver.Open("Driver={mysql odbc 5.1 driver}; Server=" & server_rst.Fields("campo_srv").Value & "; PORT=" & server_rst.Fields("campo_port").Value & "; Database=information_schema; UID=" & server_rst.Fields("campo_usr").Value & "; PWD=" & server_rst.Fields("campo_psw").Value)
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - base_datver")
            Err.Clear()
        End Try
    End Sub
    '
    Private Function val_cuenta(ByVal cuenta As String) As String
        Dim t_carac As String = ""
        Dim cuen_val As String = ""
        Dim n As Integer
        For n = 1 To Len(cuenta)
            t_carac = Mid(cuenta, n, 1)
            If t_carac <> " " Then
                cuen_val = cuen_val & t_carac
            End If
        Next n
        val_cuenta = cuen_val
    End Function
    '
    Public Function hist_dat(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora_d As Date, ByVal fecha_d As Date, ByVal comentario As String, ByVal receptor As String, ByVal linea As String, Optional ByVal reintento As Boolean = False) As Boolean
        Dim fecha As String = Format(fecha_d, "dd/MM/yyyy")
        Dim hora As String = Format(hora_d, "HH:mm:ss")
        Dim dbs_his_dat As New Connection
        Dim rst_ver As Recordset = Nothing
        Try
            ' The cleaned value is used both for the table name and for cuenta_mst, so account "12
            ' 34" is written to `t_1234historia` with cuenta_mst 1234.
            cuenta = val_cuenta(cuenta)
            Dim tabla_hist As String = nombre_id("t_" & cuenta & "historia")
            ' The month is not zero-padded: month 3 gives "hst_3" followed by the four-digit year,
            ' and month 11 gives "hst_11" followed by it. The database is chosen by the moment of
            ' writing, not by fecha_d.
            Dim nombre_basdat As String = "hst_" & Format(Now(), "Myyyy")
            ' This loop repeats until the schema lookup and connect step run without an exception.
            ' After each failure it drops base_ver and reopens it with base_datver, so a dropped
            ' information_schema connection is rebuilt here before the write goes on. If it can't
            ' be reopened the loop ends, and the write fails to the outer handler.
            While 1 = 1
                Try
                    rst_ver = New Recordset
                    ' The name is made only of the fixed prefix and digits, so it goes into the
                    ' literal without escaping.
                    rst_ver.Open("select schema_name from schemata WHERE schema_name = '" & nombre_basdat & "'", base_ver)
                    ' If crear_basdat fails here, dbs_his_dat is never opened, so the CREATE TABLE
                    ' below throws and sends the write to the outer handler and its single retry.
                    ' A failed carga_db ends the same way, since its result is not checked.
                    If rst_ver.EOF Then
                        If crear_basdat(base_ver, nombre_basdat) Then
                            carga_db(dbs_his_dat, nombre_basdat)
                        End If
                    Else
                        carga_db(dbs_his_dat, nombre_basdat)
                    End If
                    rst_ver.Close()
                    rst_ver = Nothing
                    Exit While
                Catch ex As Exception
                    If Not rst_ver Is Nothing Then
                        If rst_ver.State > ObjectStateEnum.adStateClosed Then
                            rst_ver.Close()
                            rst_ver = Nothing
                        Else
                            rst_ver = Nothing
                        End If
                    End If
                    Err.Clear()
                    If Not base_ver Is Nothing Then
                        If base_ver.State > ObjectStateEnum.adStateClosed Then
                            ' An open base_ver is only closed here, because base_datver replaces
                            ' the object in both cases.
                            base_ver.Close()
                        Else
                            base_ver = Nothing
                        End If
                    Else
                        base_ver = Nothing
                    End If
                    base_datver()
                    If base_ver.State = ObjectStateEnum.adStateClosed Then Exit While
                End Try
            End While
            Dim opr As String = ""
            If idioma = "English" Then
                opr = "Automatic Control System"
            Else
                opr = "Control Automático del Sistema"
            End If
            ' Creates the table on first use. fecha and fecha_d are text columns, while hora and
            ' hora_d are TIME columns that receive HH:mm:ss text.
            dbs_his_dat.Execute("CREATE TABLE if not exists " & tabla_hist & " (fecha  VARCHAR(255)  NULL,hora  TIME  NULL,fecha_d  VARCHAR(255)   NULL,hora_d  TIME   NULL,nombre  VARCHAR(255)  NULL,particion  VARCHAR(255)  NULL,tipo  VARCHAR(255)  NULL,codigo  VARCHAR(255)  NULL,descripcion  VARCHAR(1000)  NULL,comentario  VARCHAR(1000)  NULL,num_part  VARCHAR(255)  NULL,cuenta_mst  VARCHAR(255)  NULL,prioridad  VARCHAR(255)  NULL,receptor  VARCHAR(5)  NULL,linea  VARCHAR(5)  NULL,opr  VARCHAR(255)  NULL)")
            Try
                ' Adds receptor and linea to a table that was created without them. On a table
                ' that already has them, MySQL rejects the duplicate column and the empty handler
                ' ignores the error.
                dbs_his_dat.Execute("alter table " & tabla_hist & "  add receptor VARCHAR(5) NULL")
            Catch ex As Exception
            End Try
            Try
                dbs_his_dat.Execute("alter table " & tabla_hist & "  add linea VARCHAR(5) NULL")
            Catch ex As Exception
            End Try
            ' prioridad is an Integer and goes into the statement unescaped; the last argument 1
            ' tells ADO the command is text.
            dbs_his_dat.Execute("insert into " & tabla_hist & " (cuenta_mst,fecha,prioridad,hora,nombre,particion,tipo,codigo,descripcion,num_part,hora_d,fecha_d,comentario,opr,receptor,linea) VALUES ('" & txt_sql(cuenta) & "','" & fecha & "','" & prioridad & "','" & hora & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(codigo) & "','" & txt_sql(descripcion) & "','" & txt_sql(num_part) & "','" & Format(Now(), "HH:mm:ss") & "','" & Format(Now(), "dd/MM/yyyy") & "','" & txt_sql(comentario) & "','" & opr & "','" & txt_sql(receptor) & "','" & txt_sql(linea) & "')", , 1)
            dbs_his_dat.Close()
            dbs_his_dat = Nothing
        Catch ex As Exception
            ' Closes the per-call history connection only if it was opened; each call creates its
            ' own, so nothing is shared between writes.
            If dbs_his_dat.State > ObjectStateEnum.adStateClosed Then
                dbs_his_dat.Close()
                dbs_his_dat = Nothing
            End If
            ' A failure of the first write retries the whole write once with the same arguments,
            ' and a failed retry is not retried. The error is logged only after that retry returns.
            If Not reintento Then re_hist_dat(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_d, fecha_d, comentario, receptor, linea)
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - hist_dat")
            Err.Clear()
        End Try
    End Function
    '
    Private Sub re_hist_dat(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora_d As Date, ByVal fecha_d As Date, ByVal comentario As String, ByVal receptor As String, ByVal linea As String)
        hist_dat(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_d, fecha_d, comentario, receptor, linea, True)
    End Sub
    '
    Public Function borra_space(ByVal texto As String) As String
        Dim quita_espacio As String
        Dim n As Integer
        For n = 1 To Len(texto)
            If Mid(texto, n, 1) = " " Then
                quita_espacio = quita_espacio & "+"
            Else
                quita_espacio = quita_espacio & Mid(texto, n, 1)
            End If
        Next
        borra_space = quita_espacio
    End Function
    '
    Public Function verifica_group_sms_mail_notify(ByVal cuenta As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal tipo As String, ByVal prioridad As String, ByVal codigo As String, ByVal turno As String, ByVal num_part As String, ByVal us_zn As String) As Boolean
        Try
            Dim map As String = ""
            Dim rst_Clientes As New Recordset
            ' Only the first cliente row is read; with no row or an empty maps_google, the link
            ' stays empty.
            rst_Clientes.Open("select cuenta,nombre,maps_google from cliente where cuenta = '" & txt_sql(cuenta) & "'", dbs, 2, 1)
            If Not rst_Clientes.EOF Then
                If Not IsDBNull(rst_Clientes.Fields("maps_google").Value) Then
                    If rst_Clientes.Fields("maps_google").Value.ToString <> "" Then
                        ' Spaces become "+", and EscapeDataString then percent-encodes that "+",
                        ' so a space reaches the link as %2B.
                        Dim maps_google As String = borra_space(rst_Clientes.Fields("maps_google").Value.ToString)
                        map = "https://www.google.com/maps?q=" & System.Uri.EscapeDataString(maps_google)
                    End If
                End If
            End If
            rst_Clientes.Close()
            rst_Clientes = Nothing
            '
            Try
                Dim rst_mail_conf As New Recordset
                ' Each correos_conf row is one mail recipient with an id. The inner lookup in
                ' correos_tipo decides whether that recipient takes this event type.
                rst_mail_conf.Open("select * from correos_conf where cuenta = '" & txt_sql(cuenta) & "'", dbs, 2, 1)
                While Not rst_mail_conf.EOF
                    Dim rst_mail_recip As New Recordset
                    ' The id is compared through its text form, and tipo is the event type passed
                    ' in.
                    rst_mail_recip.Open("select * from correos_tipo where cuenta = '" & txt_sql(cuenta) & "' and id_mail = '" & rst_mail_conf.Fields("id").Value.ToString & "' and tipo = '" & txt_sql(tipo) & "'", dbs, 2, 1)
                    If Not rst_mail_recip.EOF Then
                        ' One row is queued in correos for each subscribed recipient, with the
                        ' recipient's address in mail and the map link in url.
                        dbs.Execute("insert into correos (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,mail,fecha,hora) VALUES ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(turno) & "','" & txt_sql(num_part) & "','" & txt_sql(map) & "','" & txt_sql(rst_mail_conf.Fields("mail").Value.ToString) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "')", RecordTypeEnum.adSimpleRecord, 1)
                    End If
                    rst_mail_recip.Close()
                    rst_mail_recip = Nothing
                    rst_mail_conf.MoveNext()
                End While
                rst_mail_conf.Close()
                rst_mail_conf = Nothing
            Catch ex As Exception
                Err.Clear()
                errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - mail")
            End Try
            '
            Try
                Dim rst_sms_txt_msj As New Recordset
                rst_sms_txt_msj.Open("select * from sms_msj_conf where cuenta = '" & txt_sql(cuenta) & "'", dbs, 2, 1)
                While Not rst_sms_txt_msj.EOF
                    Dim rst_sms_txt_recip As New Recordset
                    rst_sms_txt_recip.Open("select * from sms_msj_tipo where cuenta = '" & txt_sql(cuenta) & "' and id_sms = '" & rst_sms_txt_msj.Fields("id").Value.ToString & "' and tipo = '" & txt_sql(tipo) & "'", dbs, 2, 1)
                    If Not rst_sms_txt_recip.EOF Then
                        ' sms_msj receives turno as its description together with this
                        ' configuration's number and port, and the port's serial settings decide
                        ' whether a row is actually queued.
                        sms_msj(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, turno, num_part, rst_sms_txt_msj.Fields("num_sms").Value.ToString, rst_sms_txt_msj.Fields("puerto").Value.ToString, map)
                    End If
                    rst_sms_txt_recip.Close()
                    rst_sms_txt_recip = Nothing
                    rst_sms_txt_msj.MoveNext()
                End While
                rst_sms_txt_msj.Close()
                rst_sms_txt_msj = Nothing
            Catch ex As Exception
                Err.Clear()
                errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - sms")
            End Try
            '
            Try
                Dim whats_msj_conf As New Recordset
                whats_msj_conf.Open("select * from whats_msj_conf where cuenta = '" & txt_sql(cuenta) & "'", dbs, 2, 1)
                While Not whats_msj_conf.EOF
                    Dim service As String = ""
                    ' service is chosen from two flags read as text. When both are "True", the
                    ' WhatsApp check runs last and wins; when neither is, service stays empty.
                    If Not IsDBNull(whats_msj_conf.Fields("send_telegram").Value) Then
                        If whats_msj_conf.Fields("send_telegram").Value.ToString <> "" Then
                            If whats_msj_conf.Fields("send_telegram").Value.ToString = "True" Then
                                service = "Telegram"
                            End If
                        End If
                    End If
                    If Not IsDBNull(whats_msj_conf.Fields("send_whatsapp").Value) Then
                        If whats_msj_conf.Fields("send_whatsapp").Value.ToString <> "" Then
                            If whats_msj_conf.Fields("send_whatsapp").Value.ToString = "True" Then
                                service = "Whatsapp"
                            End If
                        End If
                    End If
                    '
                    Dim rst_sms_txt_recip As New Recordset
                    rst_sms_txt_recip.Open("select * from whats_msj_tipo where cuenta = '" & txt_sql(cuenta) & "' and id_sms = '" & whats_msj_conf.Fields("id").Value.ToString & "' and tipo = '" & txt_sql(tipo) & "'", dbs, 2, 1)
                    If Not rst_sms_txt_recip.EOF Then
                        ' One whats_msj row is queued per subscribed messaging recipient, carrying
                        ' the chosen service name.
                        dbs.Execute("insert into whats_msj (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,fecha,hora,num_sms1,service) VALUES ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(turno) & "','" & txt_sql(num_part) & "','" & txt_sql(map) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & txt_sql(whats_msj_conf.Fields("num_sms").Value.ToString) & "','" & service & "')", RecordTypeEnum.adSimpleRecord, 1)
                    End If
                    rst_sms_txt_recip.Close()
                    rst_sms_txt_recip = Nothing
                    whats_msj_conf.MoveNext()
                End While
                whats_msj_conf.Close()
                whats_msj_conf = Nothing
            Catch ex As Exception
                Err.Clear()
                errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - whats")
            End Try
            '
            Dim baserst_grp_clientes As New Recordset
            ' Returns one row per group the account belongs to, joining the membership rows in
            ' grupos1 to grupos; the group's nombre then keys every group-level table below.
            baserst_grp_clientes.Open("select * from grupos, grupos1 where grupos1.cuenta_mst = '" & txt_sql(cuenta) & "' and grupos1.id_grupo =  grupos.id", dbs, 2, 1)
            While Not baserst_grp_clientes.EOF
                ' The group channels repeat the account-level steps against the group
                ' configuration and type tables. A failure is logged per channel, and the loop
                ' goes on with the next channel and the next group.
                Try
                    Dim rst_mail_conf As New Recordset
                    rst_mail_conf.Open("select * from correos_group_conf where grupo = '" & txt_sql(baserst_grp_clientes.Fields("nombre").Value.ToString) & "'", dbs, 2, 1)
                    While Not rst_mail_conf.EOF
                        Dim rst_mail_recip As New Recordset
                        rst_mail_recip.Open("select * from correos_group_tipo where grupo = '" & txt_sql(baserst_grp_clientes.Fields("nombre").Value.ToString) & "' and id_mail = '" & rst_mail_conf.Fields("id").Value.ToString & "' and tipo = '" & txt_sql(tipo) & "'", dbs, 2, 1)
                        If Not rst_mail_recip.EOF Then
                            dbs.Execute("insert into correos (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,mail,fecha,hora) VALUES ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(turno) & "','" & txt_sql(num_part) & "','" & txt_sql(map) & "','" & txt_sql(rst_mail_conf.Fields("mail").Value.ToString) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "')", RecordTypeEnum.adSimpleRecord, 1)
                        End If
                        rst_mail_recip.Close()
                        rst_mail_recip = Nothing
                        rst_mail_conf.MoveNext()
                    End While
                    rst_mail_conf.Close()
                    rst_mail_conf = Nothing
                Catch ex As Exception
                    Err.Clear()
                    errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - mail group")
                End Try
                '
                Try
                    Dim rst_sms_txt_msj As New Recordset
                    rst_sms_txt_msj.Open("select * from sms_msj_group_conf where grupo = '" & txt_sql(baserst_grp_clientes.Fields("nombre").Value.ToString) & "'", dbs, 2, 1)
                    While Not rst_sms_txt_msj.EOF
                        Dim rst_sms_txt_recip As New Recordset
                        rst_sms_txt_recip.Open("select * from sms_msj_group_tipo where grupo = '" & txt_sql(baserst_grp_clientes.Fields("nombre").Value.ToString) & "' and id_sms = '" & rst_sms_txt_msj.Fields("id").Value.ToString & "' and tipo = '" & txt_sql(tipo) & "'", dbs, 2, 1)
                        If Not rst_sms_txt_recip.EOF Then
                            ' The group's number is queued separately from any account-level row,
                            ' so a number configured in both places can get two rows for the same
                            ' event.
                            sms_msj(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, turno, num_part, rst_sms_txt_msj.Fields("num_sms").Value.ToString, rst_sms_txt_msj.Fields("puerto").Value.ToString, map)
                        End If
                        rst_sms_txt_recip.Close()
                        rst_sms_txt_recip = Nothing
                        rst_sms_txt_msj.MoveNext()
                    End While
                    rst_sms_txt_msj.Close()
                    rst_sms_txt_msj = Nothing
                Catch ex As Exception
                    Err.Clear()
                    errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - sms group")
                End Try
                '
                Try
                    Dim whats_msj_conf As New Recordset
                    whats_msj_conf.Open("select * from whats_msj_group_conf where grupo = '" & txt_sql(baserst_grp_clientes.Fields("nombre").Value.ToString) & "'", dbs, 2, 1)
                    While Not whats_msj_conf.EOF
                        Dim service As String = ""
                        If Not IsDBNull(whats_msj_conf.Fields("send_telegram").Value) Then
                            If whats_msj_conf.Fields("send_telegram").Value.ToString <> "" Then
                                If whats_msj_conf.Fields("send_telegram").Value.ToString = "True" Then
                                    service = "Telegram"
                                End If
                            End If
                        End If
                        If Not IsDBNull(whats_msj_conf.Fields("send_whatsapp").Value) Then
                            If whats_msj_conf.Fields("send_whatsapp").Value.ToString <> "" Then
                                If whats_msj_conf.Fields("send_whatsapp").Value.ToString = "True" Then
                                    service = "Whatsapp"
                                End If
                            End If
                        End If
                        '
                        Dim rst_sms_txt_recip As New Recordset
                        rst_sms_txt_recip.Open("select * from whats_msj_group_tipo where grupo = '" & txt_sql(baserst_grp_clientes.Fields("nombre").Value.ToString) & "' and id_sms = '" & whats_msj_conf.Fields("id").Value.ToString & "' and tipo = '" & txt_sql(tipo) & "'", dbs, 2, 1)
                        If Not rst_sms_txt_recip.EOF Then
                            dbs.Execute("insert into whats_msj (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,fecha,hora,num_sms1,service) VALUES ('" & txt_sql(cuenta) & "','" & txt_sql(nom_cuenta) & "','" & txt_sql(particion) & "','" & txt_sql(tipo) & "','" & txt_sql(prioridad) & "','" & txt_sql(codigo) & "','" & txt_sql(turno) & "','" & txt_sql(num_part) & "','" & txt_sql(map) & "','" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & txt_sql(whats_msj_conf.Fields("num_sms").Value.ToString) & "','" & service & "')", RecordTypeEnum.adSimpleRecord, 1)
                        End If
                        rst_sms_txt_recip.Close()
                        rst_sms_txt_recip = Nothing
                        whats_msj_conf.MoveNext()
                    End While
                    whats_msj_conf.Close()
                    whats_msj_conf = Nothing
                Catch ex As Exception
                    Err.Clear()
                    errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - whats group")
                End Try
                '
                baserst_grp_clientes.MoveNext()
            End While
            baserst_grp_clientes.Close()
            baserst_grp_clientes = Nothing
        Catch ex As Exception
            ' Reached for failures in the cliente lookup or the group query; failures inside a
            ' channel are handled by that channel's own handler.
            errors_log(Err.Description.ToString, "Control de Eventos - module1 - verifica_group_sms_mail_notify")
            Err.Clear()
        End Try
    End Function
    '
    Public Function valida_textbox(ByVal text As String)
        Dim output As String = ""
        For i As Integer = 1 To Len(text)
            If Mid(text, i, 1) = ControlChars.Quote Then
                Continue For
            ElseIf Mid(text, i, 1) = "&" Then
                Continue For
            ElseIf Mid(text, i, 1) = "/" Then
                Continue For
            ElseIf Mid(text, i, 1) = "\" Then
                Continue For
            ElseIf Mid(text, i, 1) = "{" Then
                Continue For
            ElseIf Mid(text, i, 1) = "}" Then
                Continue For
            ElseIf Mid(text, i, 1) = "[" Then
                Continue For
            ElseIf Mid(text, i, 1) = "]" Then
                Continue For
            ElseIf Mid(text, i, 1) = "|" Then
                Continue For
            Else
                output = output & Mid(text, i, 1)
            End If
        Next
        valida_textbox = output
    End Function
    '
    Public Function escribe_archivo(ByVal text As String, ByVal canal As String) As Boolean
        Try
            escribe_archivo = False
            If Not Directory.Exists(Environ("appdata") & "\tellatra\hst_receiber") Then
                Directory.CreateDirectory(Environ("appdata") & "\tellatra\hst_receiber")
            End If
            Dim path_hst As String = Environ("appdata") & "\tellatra\hst_receiber\" & canal & " - " & Format(Now, "ddMMyyyy") & ".txt"
            Dim file As System.IO.StreamWriter
            ' A StreamWriter opened with append True creates the file when it is missing and
            ' otherwise writes at its end.
            file = New System.IO.StreamWriter(path_hst, True)
            ' The prefix uses the current culture's short date and long time, unlike the fixed
            ' formats stored in the database rows.
            file.WriteLine(FormatDateTime(Now(), DateFormat.ShortDate) & " " & FormatDateTime(Now(), DateFormat.LongTime) & " " & text)
            file.Close()
            escribe_archivo = True
        Catch ex As Exception
            Err.Clear()
            escribe_archivo = False
        End Try
    End Function
    '
    Public Function valida_code(ByVal trama As String) As Boolean
        Try
            Dim code As Integer
            For char_asci = 1 To trama.Length
                code = Asc(Mid(trama, char_asci, 1))
                ' Char.IsLetterOrDigit goes by Unicode categories, so accented and non-Latin
                ' letters and digits pass as well.
                If Char.IsLetterOrDigit(Mid(trama, char_asci, 1)) Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = ControlChars.Quote Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "#" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "-" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "[" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "]" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "|" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "_" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = ":" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "." Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "," Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = vbLf Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = ChrW(14) Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = vbCr Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = ChrW(20) Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = " " Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "@" Then
                    Continue For
                ElseIf Mid(trama, char_asci, 1) = "/" Then
                    Continue For
                Else
                    valida_code = False
                    Exit Function
                End If
            Next
            valida_code = True
        Catch ex As Exception
            Err.Clear()
            valida_code = False
        End Try
    End Function
    '
    Public Sub registra_falla(ByVal puerto As String)
        Dim falla_recep As New Recordset
        Try
            falla_recep.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, 2, 1)
            If Not falla_recep.EOF Then
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now(), "dd/MM/yyyy") & "','" & Format(Now(), "HH:mm:ss") & "','0000','" & txt_sql(falla_recep.Fields("nom_cuenta").Value.ToString) & "','" & txt_sql(falla_recep.Fields("particion").Value.ToString) & "','FAILURE RECEPTION PORT','1','FPRI','FAILURE " & txt_sql(puerto) & " RECEPTION PORT','" & txt_sql(falla_recep.Fields("num_part").Value.ToString) & "','0','','','01','000')", RecordTypeEnum.adSimpleRecord, 1)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now(), "dd/MM/yyyy") & "','" & Format(Now(), "HH:mm:ss") & "','0000','" & txt_sql(falla_recep.Fields("nom_cuenta").Value.ToString) & "','" & txt_sql(falla_recep.Fields("particion").Value.ToString) & "','FALLA DE PUERTO DE RECEPCION','1','FPRI','FALLA DE PUERTO DE RECEPCION " & txt_sql(puerto) & "','" & txt_sql(falla_recep.Fields("num_part").Value.ToString) & "','0','','','01','000')", RecordTypeEnum.adSimpleRecord, 1)
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now(), "dd/MM/yyyy") & "','" & Format(Now(), "HH:mm:ss") & "','0000','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','1','FPRI','FAILURE " & txt_sql(puerto) & " RECEPTION PORT','001','0','','','01','000')", RecordTypeEnum.adSimpleRecord, 1)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now(), "dd/MM/yyyy") & "','" & Format(Now(), "HH:mm:ss") & "','0000','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','1','FPRI','FALLA DE PUERTO DE RECEPCION " & txt_sql(puerto) & "','001','0','','','01','000')", RecordTypeEnum.adSimpleRecord, 1)
                End If
            End If
            falla_recep.Close()
            falla_recep = Nothing
        Catch ex As Exception
            falla_recep = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_RISCO")
            Err.Clear()
        End Try
    End Sub
    '
    Public Function valida_textbox_excel(ByVal text As String)
        Dim output As String = ""
        For i As Integer = 1 To Len(text)
            If Mid(text, i, 1) = "<" Then
                Continue For
            ElseIf Mid(text, i, 1) = ">" Then
                Continue For
            Else
                output = output & Mid(text, i, 1)
            End If
        Next
        valida_textbox_excel = output
    End Function
    '
    Public Function RestarHoras(ByVal h1 As String, ByVal h2 As String) As String
        Try
            Dim ts As TimeSpan
            Dim fechaMenor As DateTime
            Dim fechaMayor As DateTime
            DateTime.TryParse(h1, fechaMayor)
            DateTime.TryParse(h2, fechaMenor)
            ts = fechaMayor - fechaMenor
            RestarHoras = ts.ToString
        Catch ex As Exception
            Err.Clear()
            Dim ts As TimeSpan
            Dim fechaMenor As DateTime
            Dim fechaMayor As DateTime
            DateTime.TryParse(h1, fechaMayor)
            DateTime.TryParse("00:00:00", fechaMenor)
            ts = fechaMayor - fechaMenor
            RestarHoras = ts.ToString
        End Try
    End Function
    '
    Public Function errors_log(ByVal msg_error As String, ByVal campo_err As String) As Boolean
        Dim rst_ver As New Recordset
        Dim dbs_log_err As New Connection
        Try
            ' Without an errors_log schema, nothing is written and no error is raised.
            rst_ver.Open("select schema_name from schemata WHERE schema_name = 'errors_log'", base_ver)
            If Not rst_ver.EOF Then
                If carga_db(dbs_log_err, "errors_log") Then
                    dbs_log_err.Execute("insert into errors_hst (fecha,hora,mensaje,evento) values ('" & Format(Now(), "dd/MM/yyyy") & "','" & Format(Now(), "HH:mm:ss") & "','" & txt_sql(valida_textbox(msg_error)) & "','" & txt_sql(campo_err) & "')")
                End If
            End If
            If Not rst_ver Is Nothing Then
                If rst_ver.State > ObjectStateEnum.adStateClosed Then
                    rst_ver.Close()
                End If
                rst_ver = Nothing
            End If
            If Not dbs_log_err Is Nothing Then
                If dbs_log_err.State > ObjectStateEnum.adStateClosed Then
                    dbs_log_err.Close()
                End If
                dbs_log_err = Nothing
            End If
        Catch ex As Exception
            If Not rst_ver Is Nothing Then
                If rst_ver.State > ObjectStateEnum.adStateClosed Then
                    rst_ver.Close()
                End If
                rst_ver = Nothing
            End If
            If Not dbs_log_err Is Nothing Then
                If dbs_log_err.State > ObjectStateEnum.adStateClosed Then
                    dbs_log_err.Close()
                End If
                dbs_log_err = Nothing
            End If
            Err.Clear()
        End Try
    End Function
End Module
