' Fans one alarm event out to an account's notification queues. For e-mail it inserts rows into
' correos, for SMS it hands each number to sms_msj, and for WhatsApp or Telegram it inserts rows
' into whats_msj and mirrors the event into eventos_app through carga_db_app.
' verifica_single_sms_mail_notify reads recipients configured directly on the account, while
' verifica_group_sms_mail_notify walks each group the account belongs to and reads the recipients
' configured on that group. Both first build a Google Maps link from the client's stored location
' or from passed coordinates, then run the three channels in order, each in its own Try so a
' failure in one is logged and the next still runs. All queries share the module connection dbs,
' and text values pass through sql_texto before being spliced into SQL.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Module Module2
    ''' <summary>
    ''' Copies texto one character at a time, turning every space into "+"; for example "Av 5 Sur"
    ''' becomes "Av+5+Sur". For an empty string the loop never runs and the function returns
    ''' Nothing.
    ''' </summary>
    Public Function borra_space(ByVal texto As String) As String
        Dim y, z As Integer
        y = 1
        For z = y To Len(texto)
            If Mid(texto, z, 1) = " " Then
                borra_space = borra_space & "+"
            Else
                borra_space = borra_space & Mid(texto, z, 1)
            End If
        Next
    End Function
    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a '...' SQL literal without ending it;
    ''' it's becomes it''s.
    ''' </summary>
    Private Function sql_texto(ByVal valor As String) As String
        sql_texto = Replace(valor, "'", "''")
    End Function
    ''' <summary>
    ''' Queues notifications for every group linked to the account through grupos1.cuenta_mst. For
    ''' each group, recipients are looked up by the group's nombre, and a recipient is notified only
    ''' when its channel's *_group_tipo table has a row for that group, that recipient id and the
    ''' event tipo. Link building, channel order and error handling follow the same pattern as
    ''' verifica_single_sms_mail_notify.
    ''' </summary>
    Private Function verifica_group_sms_mail_notify(ByVal cuenta As String,
                                                    ByVal nom_cuenta As String,
                                                    ByVal particion As String,
                                                    ByVal tipo As String,
                                                    ByVal prioridad As String,
                                                    ByVal codigo As String,
                                                    ByVal descripcion As String,
                                                    ByVal num_part As String,
                                                    ByVal us_zn As String,
                                                    ByVal longitud As String,
                                                    ByVal latitud As String) As Boolean
        Dim grupos As ADODB.Recordset
        Dim correos_group_conf As ADODB.Recordset
        Dim sms_msj_group_conf As ADODB.Recordset
        Dim mail_group As ADODB.Recordset
        Dim sms_group As ADODB.Recordset
        Dim aux_group_conf As ADODB.Recordset
        Dim aux_group As ADODB.Recordset
        Dim url_google As String
        Dim url_shorten As String
        Dim whats_msj_group_conf As ADODB.Recordset
        Dim whats_group As ADODB.Recordset


        Try

            ' Both stay empty when neither a stored location nor coordinates are available, so the
            ' queued rows then carry an empty url.
            url_google = ""
            url_shorten = ""
            Dim cliente As ADODB.Recordset
            cliente = New ADODB.Recordset
            ' Only the first matching client row is read; if the account has no client row, or
            ' maps_google is null or empty, the link is left empty.
            cliente.Open("select cuenta,nombre,maps_google from cliente where cuenta = '" & sql_texto(cuenta) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If cliente.EOF = False Then
                If IsDBNull(cliente.Fields("maps_google").Value) = False Then
                    If CStr(cliente.Fields("maps_google").Value) <> "" Then
                        ' Spaces become "+" before escaping, and EscapeDataString then encodes
                        ' that "+" too: a stored "19.4 -99.1" yields q=19.4%2B-99.1.
                        url_google = borra_space(CStr(cliente.Fields("maps_google").Value))
                        url_shorten = "https://www.google.com/maps?q=" & System.Uri.EscapeDataString(url_google)
                    End If
                End If
            End If
            cliente.Close()
            cliente = Nothing
            ' Passed coordinates take precedence over the client's stored location, and both must
            ' be non-empty. Longitude is placed first: longitud "-99.13" and latitud "19.43" give
            ' q=-99.13%2C19.43, because the comma is escaped.
            If longitud <> "" And latitud <> "" Then
                url_google = borra_space(longitud & "," & latitud)
                url_shorten = "https://www.google.com/maps?q=" & System.Uri.EscapeDataString(url_google)
            End If
            grupos = New ADODB.Recordset
            ' Joins groups to the account's membership rows, so a group is processed once for each
            ' membership row that points at it.
            grupos.Open("select * from grupos, grupos1 where grupos1.cuenta_mst = '" & sql_texto(cuenta) & "' and grupos1.id_grupo =  grupos.id", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            Do While grupos.EOF = False
                ' Each channel has its own Try. An error in the mail step is logged with a "-
                ' mail" suffix, and the SMS and WhatsApp steps for the same group still run.
                Try
                    mail_group = New ADODB.Recordset
                    ' Mail recipients configured for this group, matched by the group's name
                    ' rather than its id.
                    mail_group.Open("select * from correos_group_conf where grupo = '" & sql_texto(CStr(grupos.Fields("nombre").Value)) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    Do While mail_group.EOF = False
                        correos_group_conf = New ADODB.Recordset
                        ' Type filter: the recipient is mailed only if correos_group_tipo has a
                        ' row for this group, this recipient id and the event tipo; otherwise it
                        ' is skipped.
                        correos_group_conf.Open("select * from correos_group_tipo where grupo = '" & sql_texto(CStr(grupos.Fields("nombre").Value)) & "' and id_mail = '" & sql_texto(CStr(mail_group.Fields("id").Value)) & "' and tipo = '" & sql_texto(tipo) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                        If correos_group_conf.EOF = False Then
                            ' Queues one e-mail row per matching recipient, stamped with the
                            ' shared fecha_mon and hora_mon and carrying the map link.
                            dbs.Execute("insert into correos (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,mail,fecha,hora) VALUES ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url_shorten) & "','" & sql_texto(CStr(mail_group.Fields("mail").Value)) & "','" & fecha_mon & "','" & hora_mon & "')")
                        End If
                        ' The per-recipient filter recordset is closed before MoveNext and
                        ' recreated on the next pass, so only one is open at a time.
                        correos_group_conf.Close()
                        mail_group.MoveNext()
                    Loop
                    mail_group.Close()
                Catch ex As Exception
                    Err.Clear()
                    errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - mail")
                End Try
                Try
                    sms_msj_group_conf = New ADODB.Recordset
                    sms_msj_group_conf.Open("select * from sms_msj_group_conf where grupo = '" & sql_texto(CStr(grupos.Fields("nombre").Value)) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    Do While sms_msj_group_conf.EOF = False
                        sms_group = New ADODB.Recordset
                        sms_group.Open("select * from sms_msj_group_tipo where grupo = '" & sql_texto(CStr(grupos.Fields("nombre").Value)) & "' and id_sms = '" & sql_texto(CStr(sms_msj_group_conf.Fields("id").Value)) & "' and tipo = '" & sql_texto(tipo) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                        If sms_group.EOF = False Then
                            ' Calls sms_msj once per matching number, passing the number and its
                            ' puerto. A null num_sms or puerto makes CStr throw, which ends the
                            ' SMS step for this group and logs it with the "- sms" suffix.
                            sms_msj(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion, num_part, CStr(sms_msj_group_conf.Fields("num_sms").Value), CStr(sms_msj_group_conf.Fields("puerto").Value), url_shorten)
                        End If
                        sms_group.Close()
                        sms_msj_group_conf.MoveNext()
                    Loop
                    sms_msj_group_conf.Close()
                Catch ex As Exception
                    Err.Clear()
                    errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - sms")
                End Try
                Try
                    whats_msj_group_conf = New ADODB.Recordset
                    whats_msj_group_conf.Open("select * from whats_msj_group_conf where grupo = '" & sql_texto(CStr(grupos.Fields("nombre").Value)) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    ' Each recipient row carries its own send_telegram and send_whatsapp flags,
                    ' read as text and compared with "True".
                    Do While whats_msj_group_conf.EOF = False
                        Dim service As String
                        service = ""
                        If IsDBNull(whats_msj_group_conf.Fields("send_telegram").Value) = False Then
                            If CStr(whats_msj_group_conf.Fields("send_telegram").Value) <> "" Then
                                If CStr(whats_msj_group_conf.Fields("send_telegram").Value) = "True" Then
                                    service = "Telegram"
                                End If
                            End If
                        End If
                        ' WhatsApp is checked after Telegram, so when both flags are "True" the
                        ' row gets "Whatsapp". When neither flag is set, the service column is
                        ' written empty.
                        If IsDBNull(whats_msj_group_conf.Fields("send_whatsapp").Value) = False Then
                            If CStr(whats_msj_group_conf.Fields("send_whatsapp").Value) <> "" Then
                                If CStr(whats_msj_group_conf.Fields("send_whatsapp").Value) = "True" Then
                                    service = "Whatsapp"
                                End If
                            End If
                        End If
                        whats_group = New ADODB.Recordset
                        ' The WhatsApp/Telegram type table is keyed by id_sms, like the SMS table,
                        ' and matched against this recipient's id.
                        whats_group.Open("select * from whats_msj_group_tipo where grupo = '" & sql_texto(CStr(grupos.Fields("nombre").Value)) & "' and id_sms = '" & sql_texto(CStr(whats_msj_group_conf.Fields("id").Value)) & "' and tipo = '" & sql_texto(tipo) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                        If whats_group.EOF = False Then
                            ' This row is stamped with the current clock formatted dd/MM/yyyy and
                            ' HH:mm:ss, unlike the mail rows, which use fecha_mon and hora_mon.
                            dbs.Execute("insert into whats_msj (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,fecha,hora,num_sms1,service) VALUES ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url_shorten) & "','" & Format(VB.DateAndTime.Now, "dd/MM/yyyy") & "','" & Format(VB.DateAndTime.Now, "HH:mm:ss") & "','" & sql_texto(CStr(whats_msj_group_conf.Fields("num_sms").Value)) & "','" & service & "')")
                            ' Runs once per matching recipient, so an event that reaches two
                            ' WhatsApp/Telegram recipients adds two eventos_app rows.
                            carga_db_app(codigo, descripcion, cuenta, nom_cuenta, num_part, particion, tipo)
                        End If
                        whats_group.Close()
                        whats_msj_group_conf.MoveNext()
                    Loop
                    whats_msj_group_conf.Close()
                Catch ex As Exception
                    Err.Clear()
                    errors_log(ex.Message, "Servidor - Module2 - verifica_group_sms_mail_notify - whats")
                End Try
                ' grupos advances only after all three channels, so every channel works on the
                ' same group name within one pass.
                grupos.MoveNext()
            Loop
            grupos.Close()
        Catch ex As Exception
            ' Reached for errors outside the per-channel handlers, such as a failure reading the
            ' client or the group list. Every recordset whose State is not closed (0) is closed
            ' before the error is logged.
            If grupos IsNot Nothing AndAlso grupos.State > 0 Then grupos.Close()
            If mail_group IsNot Nothing AndAlso mail_group.State > 0 Then mail_group.Close()
            If correos_group_conf IsNot Nothing AndAlso correos_group_conf.State > 0 Then correos_group_conf.Close()
            If sms_msj_group_conf IsNot Nothing AndAlso sms_msj_group_conf.State > 0 Then sms_msj_group_conf.Close()
            If sms_group IsNot Nothing AndAlso sms_group.State > 0 Then sms_group.Close()
            If aux_group_conf IsNot Nothing AndAlso aux_group_conf.State > 0 Then aux_group_conf.Close()
            If aux_group IsNot Nothing AndAlso aux_group.State > 0 Then aux_group.Close()
            If whats_msj_group_conf IsNot Nothing AndAlso whats_msj_group_conf.State > 0 Then whats_msj_group_conf.Close()
            If whats_group IsNot Nothing AndAlso whats_group.State > 0 Then whats_group.Close()
            errors_log(Err.Description.ToString(), "Servidor - Module2 - verifica_group_sms_mail_notify")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same sequence as the group version, but recipients come from the per-account
    ''' tables correos_conf, sms_msj_conf and whats_msj_conf, filtered by cuenta. Each recipient is
    ''' then checked against the matching *_tipo table for this account, its id and the event tipo.
    ''' </summary>
    Private Function verifica_single_sms_mail_notify(ByVal cuenta As String,
                                                    ByVal nom_cuenta As String,
                                                    ByVal particion As String,
                                                    ByVal tipo As String,
                                                    ByVal prioridad As String,
                                                    ByVal codigo As String,
                                                    ByVal descripcion As String,
                                                    ByVal num_part As String,
                                                    ByVal us_zn As String,
                                                    ByVal longitud As String,
                                                    ByVal latitud As String) As Boolean
        Dim correos_conf As ADODB.Recordset
        Dim cliente As ADODB.Recordset
        Dim sms_msj_conf As ADODB.Recordset
        Dim correos_tipo As ADODB.Recordset
        Dim sms_tipo As ADODB.Recordset
        Dim aux_conf As ADODB.Recordset
        Dim aux_tipo As ADODB.Recordset
        Dim url_google As String
        Dim url_shorten As String
        Dim whats_msj_conf As ADODB.Recordset
        Dim whats_tipo As ADODB.Recordset
        Try

            ' url_google is only read after one of the two branches below assigns it.
            url_shorten = ""
            cliente = New ADODB.Recordset
            cliente.Open("select cuenta,nombre,maps_google from cliente where cuenta = '" & sql_texto(cuenta) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If cliente.EOF = False Then
                If IsDBNull(cliente.Fields("maps_google").Value) = False Then
                    If CStr(cliente.Fields("maps_google").Value) <> "" Then
                        url_google = borra_space(CStr(cliente.Fields("maps_google").Value))
                        url_shorten = "https://www.google.com/maps?q=" & System.Uri.EscapeDataString(url_google)
                    End If
                End If
            End If
            cliente.Close()
            cliente = Nothing
            ' As in the group version, passed coordinates override the client's stored location.
            If longitud <> "" And latitud <> "" Then
                url_google = borra_space(longitud & "," & latitud)
                url_shorten = "https://www.google.com/maps?q=" & System.Uri.EscapeDataString(url_google)
            End If
            Try
                correos_conf = New ADODB.Recordset
                correos_conf.Open("select * from correos_conf where cuenta = '" & sql_texto(cuenta) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                Do While correos_conf.EOF = False
                    correos_tipo = New ADODB.Recordset
                    ' The recipient is mailed only when correos_tipo has a row for this account,
                    ' this recipient id and the event tipo.
                    correos_tipo.Open("select * from correos_tipo where cuenta = '" & sql_texto(cuenta) & "' and id_mail = '" & sql_texto(CStr(correos_conf.Fields("id").Value)) & "' and tipo = '" & sql_texto(tipo) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    If correos_tipo.EOF = False Then
                        ' Queues one e-mail row per matching recipient, with the monitor's date
                        ' and time and the map link.
                        dbs.Execute("insert into correos (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,mail,fecha,hora) VALUES ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url_shorten) & "','" & sql_texto(CStr(correos_conf.Fields("mail").Value)) & "','" & fecha_mon & "','" & hora_mon & "')")
                    End If
                    correos_tipo.Close()
                    correos_conf.MoveNext()
                Loop
                correos_conf.Close()
            Catch ex As Exception
                Err.Clear()
                errors_log(ex.Message, "Servidor - Module2 - verifica_single_sms_mail_notify - mail")
            End Try
            Try
                sms_msj_conf = New ADODB.Recordset
                sms_msj_conf.Open("select * from sms_msj_conf where cuenta = '" & sql_texto(cuenta) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                Do While sms_msj_conf.EOF = False
                    sms_tipo = New ADODB.Recordset
                    sms_tipo.Open("select * from sms_msj_tipo where cuenta = '" & sql_texto(cuenta) & "' and id_sms = '" & sql_texto(CStr(sms_msj_conf.Fields("id").Value)) & "' and tipo = '" & sql_texto(tipo) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    If sms_tipo.EOF = False Then
                        ' Hands each matching number and its puerto to sms_msj together with the
                        ' event fields and the map link.
                        sms_msj(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion, num_part, CStr(sms_msj_conf.Fields("num_sms").Value), CStr(sms_msj_conf.Fields("puerto").Value), url_shorten)
                    End If
                    sms_tipo.Close()
                    sms_msj_conf.MoveNext()
                Loop
                ' A null field read through CStr in this loop throws, which skips the remaining
                ' SMS recipients and logs the error with the "- sms" suffix.
                sms_msj_conf.Close()
            Catch ex As Exception
                Err.Clear()
                errors_log(ex.Message, "Servidor - Module2 - verifica_single_sms_mail_notify - sms")
            End Try
            Try
                whats_msj_conf = New ADODB.Recordset
                whats_msj_conf.Open("select * from whats_msj_conf where cuenta = '" & sql_texto(cuenta) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                ' Service is chosen per recipient as in the group version: "Whatsapp" wins when
                ' both flags are "True", and the value is empty when neither is.
                Do While whats_msj_conf.EOF = False
                    Dim service As String
                    service = ""
                    If IsDBNull(whats_msj_conf.Fields("send_telegram").Value) = False Then
                        If CStr(whats_msj_conf.Fields("send_telegram").Value) <> "" Then
                            If CStr(whats_msj_conf.Fields("send_telegram").Value) = "True" Then
                                service = "Telegram"
                            End If
                        End If
                    End If
                    If IsDBNull(whats_msj_conf.Fields("send_whatsapp").Value) = False Then
                        If CStr(whats_msj_conf.Fields("send_whatsapp").Value) <> "" Then
                            If CStr(whats_msj_conf.Fields("send_whatsapp").Value) = "True" Then
                                service = "Whatsapp"
                            End If
                        End If
                    End If
                    whats_tipo = New ADODB.Recordset
                    whats_tipo.Open("select * from whats_msj_tipo where cuenta = '" & sql_texto(cuenta) & "' and id_sms = '" & sql_texto(CStr(whats_msj_conf.Fields("id").Value)) & "' and tipo = '" & sql_texto(tipo) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                    If whats_tipo.EOF = False Then
                        ' Here the WhatsApp row uses fecha_mon and hora_mon, so it carries the
                        ' same stamp as the mail rows and the eventos_app row written just after.
                        dbs.Execute("insert into whats_msj (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,fecha,hora,num_sms1,service) VALUES ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url_shorten) & "','" & fecha_mon & "','" & hora_mon & "','" & sql_texto(CStr(whats_msj_conf.Fields("num_sms").Value)) & "','" & service & "')")
                        ' Called once per matching WhatsApp/Telegram recipient, not once per
                        ' event.
                        carga_db_app(codigo, descripcion, cuenta, nom_cuenta, num_part, particion, tipo)
                    End If
                    whats_tipo.Close()
                    whats_msj_conf.MoveNext()
                Loop
                whats_msj_conf.Close()

            Catch ex As Exception
                Err.Clear()
                errors_log(ex.Message, "Servidor - Module2 - verifica_single_sms_mail_notify - whats")
            End Try
        Catch ex As Exception
            ' Reached only for errors outside the three channel handlers. Recordsets still open
            ' (State greater than 0) are closed before logging.
            If correos_conf IsNot Nothing AndAlso correos_conf.State > 0 Then correos_conf.Close()
            If correos_tipo IsNot Nothing AndAlso correos_tipo.State > 0 Then correos_tipo.Close()
            If sms_msj_conf IsNot Nothing AndAlso sms_msj_conf.State > 0 Then sms_msj_conf.Close()
            If sms_tipo IsNot Nothing AndAlso sms_tipo.State > 0 Then sms_tipo.Close()
            If aux_conf IsNot Nothing AndAlso aux_conf.State > 0 Then aux_conf.Close()
            If aux_tipo IsNot Nothing AndAlso aux_tipo.State > 0 Then aux_tipo.Close()
            If whats_msj_conf IsNot Nothing AndAlso whats_msj_conf.State > 0 Then whats_msj_conf.Close()
            If whats_tipo IsNot Nothing AndAlso whats_tipo.State > 0 Then whats_tipo.Close()
            errors_log(Err.Description.ToString(), "Servidor - Module2 - verifica_single_sms_mail_notify")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Loads the event that was just queued for WhatsApp/Telegram into eventos_app, the table the
    ''' messaging app reads, stamped with the monitor's date and time. Errors are logged.
    ''' </summary>
    Private Function carga_db_app(ByVal codigo As String, ByVal descripcion As String, ByVal cuenta As String, ByVal nom_cuenta As String, ByVal num_part As String, ByVal particion As String, ByVal tipo As String) As Boolean
        Try
            ' Values are passed to comando_sql as arguments rather than spliced into the text, so
            ' sql_texto is not applied. They bind to the ? placeholders by position and must stay
            ' in the same order as the column list.
            comando_sql("insert into eventos_app (fecha,hora,cuenta,nom_cuenta,num_part,particion,codigo,tipo,descripcion) values (?,?,?,?,?,?,?,?,?)", fecha_mon, hora_mon, cuenta, nom_cuenta, num_part, particion, codigo, tipo, descripcion).Execute()
            ' The function returns True only after Execute completes; if the insert throws, it
            ' keeps the default False.
            carga_db_app = True
        Catch ex As Exception
            ' Logs Err.Description, which Visual Basic fills from the caught exception.
            errors_log(Err.Description.ToString(), "Servidor - Module2 - carga_db_app")
            Err.Clear()
        End Try
    End Function

End Module
