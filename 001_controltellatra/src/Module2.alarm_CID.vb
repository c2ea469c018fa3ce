' Processes an incoming alarm event for an account and partition, choosing its text from the zone
' table, the device tag or the incoming description. alarm_CID decides which description applies
' and passes the event to temp_dat_id, or, when the station number is listed in deshabilita_est,
' only to hist_dat_id with an automatic-dispatch note. The same text then goes to the account and
' group notification checks, and tagged devices are resolved by name through baston_gprs. When a
' longitude is present, the latest position per account and device is upserted into gps_reg and
' logged, and every path that does not fail ends at the autotest step. All SQL goes through
' comando_sql on the shared dbs connection, while module-level idioma, hora_mon and fecha_mon
' choose the note's language and stamp the rows.
Partial Module Module2
    ''' <summary>
    ''' Returns True only when the tag has a non-empty name and the station is not disabled; every
    ''' other outcome, including an error, returns False. An unknown tag is passed on with the plain
    ''' description, a known tag with an empty name records nothing, and a disabled station gets a
    ''' history row without notifications.
    ''' </summary>
    Private Function baston_gprs(ByVal cuenta As String, ByVal nom_cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal tag As String, ByVal num_est As String, ByVal tipo As String, ByVal prioridad As String, ByVal descripcion As String, ByVal particion As String, ByVal canal As String, ByVal procedimiento As String, ByVal receptor As String, ByVal linea As String, ByVal no_busca_zona As String, ByVal fecha_g As String, ByVal hora_g As String, ByVal longitud As String, ByVal latitud As String) As Boolean
        Try
            Dim tag_gprs As New ADODB.Recordset
            tag_gprs.Open(comando_sql("select * from tag_gprs where  tag = ?", tag), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
            If Not tag_gprs.EOF Then
                ' A null name gives an empty string from ToString, so null and empty names both
                ' skip to the False return without any record.
                If Not IsDBNull(tag_gprs.Fields("nombre").Value) And tag_gprs.Fields("nombre").Value.ToString <> "" Then
                    Dim deshab As New ADODB.Recordset
                    ' The disabled-station check is keyed by num_est, the same lookup alarm_CID
                    ' uses on its own paths.
                    deshab.Open(comando_sql("select * from deshabilita_est where numero = ?", num_est), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                    If deshab.EOF Then
                        ' The tag name goes into the description so the operator sees which device
                        ' raised the event. The suffix from mensaje_ixdalin is not added on this
                        ' path.
                        temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", descripcion & " - " & tag_gprs.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea)
                        ' Notifications are sent only on this enabled-station path; the disabled
                        ' branch below writes history and nothing else.
                        send_sms_msj_whats_group_gps(cuenta, num_part, nom_cuenta, tag, longitud, latitud, fecha_g, hora_g, tipo, prioridad, codigo, descripcion, particion, us_zn, tag_gprs.Fields("nombre").Value.ToString)
                        ' Both recordsets are closed here because the early Return skips the Close
                        ' calls further down.
                        deshab.Close()
                        tag_gprs.Close()
                        Return True
                    Else
                        ' idioma only chooses the language of the automatic-dispatch note; the
                        ' description text is built the same way in both branches.
                        If idioma = "English" Then
                            hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - " & tag_gprs.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea)
                        Else
                            hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - " & tag_gprs.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                        End If
                    End If
                    deshab.Close()
                End If
            Else
                ' An unregistered tag skips the deshabilita_est check and sends no notifications.
                temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea)
            End If
            tag_gprs.Close()
            Return False
        Catch ex As Exception
            ' The error is logged and the function falls out with its default False result.
            errors_log(Err.Description.ToString, "Servidor - Module2 - GRPS Event")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Queues the alert of a named tracker for the account's own contacts and for its groups'
    ''' contacts (mail, SMS, WhatsApp/Telegram), with the tracker's position as the map link.
    ''' </summary>
    Private Function send_sms_msj_whats_group_gps(ByVal cuenta As String, ByVal num_part As String, ByVal nom_cuenta As String, ByVal tag As String, ByVal longitud As String, ByVal latitud As String, ByVal fecha_g As String, ByVal hora_g As String, ByVal tipo As String, ByVal prioridad As String, ByVal codigo As String, ByVal descripcion As String, ByVal particion As String, ByVal us_zn As String, ByVal nombre As String) As Boolean
        Try
            ' The text matches the description given to temp_dat_id in baston_gprs. For example,
            ' "Panic", tag name "Unit 4" and zone "12" give "Panic - Unit 4 - (12)".
            Dim texto As String = descripcion & " - " & nombre & " - (" & us_zn & ")"
            verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, texto, num_part, us_zn, longitud, latitud)
            verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, texto, num_part, us_zn, longitud, latitud)
            ' The result is True only when both notification checks finish without an exception;
            ' otherwise the default False is returned.
            send_sms_msj_whats_group_gps = True
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Servidor - Module2 - send_sms_msj_whats_group_gps")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Builds the suffix appended to zone and event descriptions. Only the first positive value in
    ''' the order id, rg, pi, ti, ai, level, ph, cf selects a branch, and zero or negative values
    ''' count as absent. For example, id 0, rg 0, pi 0, ti 0, ai 0, level 2, value 0 and path 5 give
    ''' " - LEVEL:2 - PATH:5"; all zeros give "".
    ''' </summary>
    Private Function mensaje_ixdalin(ByVal cuenta_mst As String, ByVal num_part As Integer, ByVal id_bosh As Integer, ByVal level_bosh As Integer, ByVal value_bosh As Integer, ByVal ph_ixdalin As Integer, ByVal cf_ixdalin As Integer, ByVal rg_ixdalin As Integer, ByVal pi_ixdalin As Integer, ByVal ai_ixdalin As Integer, ByVal ti_ixdalin As Integer, ByVal pa_ixdalin As Integer) As String
        Dim mensaje As String = ""
        Dim usuarios As ADODB.Recordset
        Try
            If id_bosh > 0 Then
                usuarios = New ADODB.Recordset
                ' id_bosh is bound as text, so user 57 is matched as "57" against usr.
                usuarios.Open(comando_sql("select usr,nombre from usuarios where usr = ?", id_bosh), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                If Not usuarios.EOF Then
                    ' With user 57 found under the name "Guard", the suffix becomes " - ID: Guard
                    ' - 57", and the CRD part below is still added, giving " - ID: Guard - 57 -
                    ' CRD: 57".
                    mensaje &= " - ID: " & usuarios.Fields("nombre").Value.ToString & " - " & id_bosh
                End If
                usuarios.Close()
                usuarios = Nothing

                mensaje &= " - CRD: " & id_bosh

                ' Inside the id branch, TIME and SKED may both be appended, unlike the
                ' single-choice cascade below.
                If ti_ixdalin > 0 Then
                    mensaje &= " - TIME:" & ti_ixdalin
                End If
                If ai_ixdalin > 0 Then
                    mensaje &= " - SKED:" & ai_ixdalin
                End If
            ElseIf rg_ixdalin > 0 Then
                mensaje &= " - RG:" & rg_ixdalin
                ' SDI follows RG only inside this branch; on its own it is reached only when rg is
                ' not positive.
                If pi_ixdalin > 0 Then
                    mensaje &= " - SDI:" & pi_ixdalin
                End If
            ElseIf pi_ixdalin > 0 Then
                mensaje &= " - SDI:" & pi_ixdalin
            ElseIf ti_ixdalin > 0 Then
                mensaje &= " - TIME:" & ti_ixdalin
            ElseIf ai_ixdalin > 0 Then
                mensaje &= " - SKED:" & ai_ixdalin
            ElseIf level_bosh > 0 Then
                mensaje &= " - LEVEL:" & level_bosh
                ' VALUE takes precedence over PATH, so at most one of them follows LEVEL.
                If value_bosh > 0 Then
                    mensaje &= " - VALUE:" & value_bosh
                ElseIf pa_ixdalin > 0 Then
                    mensaje &= " - PATH:" & pa_ixdalin
                End If
            ElseIf ph_ixdalin > 0 Then
                mensaje &= " - PH:" & ph_ixdalin
            ElseIf cf_ixdalin > 0 Then
                mensaje &= " - ICF:" & cf_ixdalin
            End If

            Return mensaje
        Catch ex As Exception
            ' On error the String result is Nothing, which & treats as an empty string in the
            ' callers.
            Err.Clear()
        End Try
    End Function
    Public Function alarm_CID(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal num_est As String, ByVal tag As String, ByVal canal As String, ByVal procedimiento As String, ByVal receptor As String, ByVal linea As String, ByVal no_busca_zona As Boolean, ByVal codigo_SIA As String, ByVal fecha_g As String, ByVal hora_g As String, ByVal longitud As String, ByVal latitud As String, ByVal id_disp As String, ByVal id_bosh As Integer, ByVal level_bosh As Integer, ByVal value_bosh As Integer, ByVal ph_ixdalin As Integer, ByVal cf_ixdalin As Integer, ByVal rg_ixdalin As Integer, ByVal pi_ixdalin As Integer, ByVal ai_ixdalin As Integer, ByVal ti_ixdalin As Integer, ByVal pa_ixdalin As Integer) As Boolean


        ' Computed before the Try. mensaje_ixdalin catches its own errors.
        Dim mensaje As String = mensaje_ixdalin(cuenta, num_part, id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin)

        Dim zonas As New ADODB.Recordset
        Dim deshab As ADODB.Recordset

        Try
            ' Zones are loaded up front for the account and partition, even on paths that never
            ' read them, so that both exits can close them.
            zonas.Open(comando_sql("select * from zonas where cuenta_mst = ? and num_part = ?", cuenta, num_part), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
            ' The zone path is tried only when codigo_SIA is shorter than three characters and
            ' verifica_evento accepts the code. Otherwise, or when no zone matches, control falls
            ' to the tag or general handling below with the raw description.
            If Len(codigo_SIA) < 3 Then
                If verifica_evento(codigo, tipo) = True Then
                    If no_busca_zona = False Then
                        ' The loop stops at the first zone that us_zn1_id matches; if none
                        ' matches, it ends normally and the tag or general handling below runs.
                        While Not zonas.EOF
                            ' CInt on a non-numeric zona raises an exception, so the Catch
                            ' abandons the whole event, including the GPS and autotest steps.
                            If us_zn1_id(CInt(zonas.Fields("zona").Value.ToString), us_zn) = True Then
                                ' The field's text is compared with "True". An inactive zone gets
                                ' only a history row prefixed "Deactivate" or "Desactivada", with
                                ' no notifications, and skips the GPS step.
                                If zonas.Fields("inactiva").Value.ToString = "True" Then
                                    If idioma = "English" Then
                                        If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, "Deactivate - " & zonas.Fields("descripcion").Value.ToString & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then

                                        End If
                                    Else
                                        hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, "Desactivada - " & zonas.Fields("descripcion").Value.ToString & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                    End If
                                    ' Leaving the While with GoTo is allowed. zonas is closed
                                    ' after the autotest step.
                                    GoTo salto_autotest
                                Else
                                    deshab = New ADODB.Recordset
                                    deshab.Open(comando_sql("select * from deshabilita_est where numero = ?", num_est), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                    If deshab.EOF Then


                                        ' The zone description replaces the incoming description.
                                        ' For example, zone "Front door", suffix " - RG:3" and
                                        ' zone "5" give "Front door - RG:3 - (5)".
                                        If temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", zonas.Fields("descripcion").Value.ToString & mensaje & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea) = True Then

                                        End If

                                    Else
                                        If idioma = "English" Then
                                            If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, zonas.Fields("descripcion").Value.ToString & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then

                                            End If
                                        Else

                                            hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, zonas.Fields("descripcion").Value.ToString & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)

                                        End If
                                    End If
                                    deshab.Close()
                                    ' Unlike baston_gprs, notifications are sent here whether or
                                    ' not the station is disabled.
                                    verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, zonas.Fields("descripcion").Value.ToString & mensaje & " - (" & us_zn & ")", num_part, us_zn, longitud, latitud)
                                    If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, zonas.Fields("descripcion").Value.ToString & mensaje & " - (" & us_zn & ")", num_part, us_zn, longitud, latitud) = True Then

                                    End If
                                    ' Jumping to salto_gps skips the tag handling, so with a
                                    ' matched zone id_disp is not defaulted to the tag.
                                    GoTo salto_gps
                                End If
                            End If
                            zonas.MoveNext()
                        End While
                    Else
                        ' With zone search turned off, the same disabled check, record and
                        ' notification steps run using the incoming description.
                        deshab = New ADODB.Recordset
                        deshab.Open(comando_sql("select * from deshabilita_est where numero = ?", num_est), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                        If deshab.EOF Then
                            If temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", descripcion & mensaje & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea) = True Then

                            End If
                        Else
                            If idioma = "English" Then
                                If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then

                                End If
                            Else
                                hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                            End If
                        End If
                        deshab.Close()
                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & mensaje & " - (" & us_zn & ")", num_part, us_zn, longitud, latitud)
                        If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & mensaje & " - (" & us_zn & ")", num_part, us_zn, longitud, latitud) = True Then

                        End If
                        GoTo salto_gps
                    End If

                End If
            End If

            If tag <> "" Then
                ' The result of baston_gprs is ignored; that method does its own recording and
                ' notifying, without the mensaje suffix.
                baston_gprs(cuenta, nom_cuenta, num_part, codigo, us_zn, tag, num_est, tipo, prioridad, descripcion, particion, canal, procedimiento, receptor, linea, no_busca_zona, fecha_g, hora_g, longitud, latitud)
                If id_disp = "" Then
                    ' Defaulting id_disp to the tag keys the gps_reg row by device when no
                    ' separate id was sent.
                    id_disp = tag
                End If
            Else

                ' With no tag, the steps are the same as on the no-zone-search path.
                deshab = New ADODB.Recordset
                deshab.Open(comando_sql("select * from deshabilita_est where numero = ?", num_est), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                If deshab.EOF Then
                    If temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", descripcion & mensaje & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea) = True Then

                    End If
                Else
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then

                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & mensaje & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If
                End If
                deshab.Close()
                verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & mensaje & " - (" & us_zn & ")", num_part, us_zn, longitud, latitud)
                If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & mensaje & " - (" & us_zn & ")", num_part, us_zn, longitud, latitud) = True Then

                End If
            End If

salto_gps:
            ' Only longitud is checked, so an empty latitud is still stored when a longitude is
            ' present.
            If longitud <> "" Then
                Dim gps As New ADODB.Recordset
                ' gps_reg keeps one row per account and id_disp; the query only tests whether that
                ' row exists.
                gps.Open(comando_sql("select cuenta_mst from gps_reg where cuenta_mst = ? and id_disp = ?", cuenta, id_disp), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                If gps.EOF Then
                    ' fecha and hora come from the monitor globals, while fecha_d and hora_d are
                    ' the device's own date and time; prioridad is bound as text.
                    comando_sql("insert into gps_reg (fecha,hora,fecha_d,hora_d,nom_cuenta,particion,tipo,codigo,descripcion,num_part,cuenta_mst,prioridad,latitud,longitud,receptor,linea,id_disp) values (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", fecha_mon, hora_mon, fecha_g, hora_g, nom_cuenta, particion, tipo, codigo, descripcion, num_part, cuenta, prioridad, latitud, longitud, receptor, linea, id_disp).Execute()
                Else
                    ' The update refreshes only the position, times and event fields; nom_cuenta,
                    ' particion, prioridad, receptor and linea keep their first inserted values.
                    comando_sql("update gps_reg set fecha = ?,hora = ?,fecha_d = ?,hora_d = ?,latitud = ?,longitud = ?,tipo = ?,codigo = ?, descripcion = ?, id_disp = ? where cuenta_mst = ? and id_disp = ?", fecha_mon, hora_mon, fecha_g, hora_g, latitud, longitud, tipo, codigo, descripcion, id_disp, cuenta, id_disp).Execute()
                End If
                gps.Close()
                gps = Nothing
                ' The history row is written on every positioned event, so the trail survives
                ' while gps_reg holds only the latest point.
                hist_dat_gps(cuenta, num_part, nom_cuenta, particion, hora_g, fecha_g, latitud, longitud, codigo, tipo, descripcion, prioridad, receptor, linea, id_disp)
            End If

' Every path that does not fail reaches this step, including the inactive-zone jump.
salto_autotest:
            Dim rs1 As New ADODB.Recordset
            rs1.Open(comando_sql("select * from autotest where cuenta_mst = ? and num_part = ?", cuenta, num_part), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
            If rs1.EOF = False Then
                If IsDBNull(rs1.Fields("sincronico").Value) = False Then
                    ' Only a non-null, false sincronico triggers the reset; a missing row or a
                    ' synchronous one is left unchanged.
                    If rs1.Fields("sincronico").Value = False Then
                        ' temp1 returns to '0' and hor_ini to the current time, with the date
                        ' written day first (dd/MM/yyyy).
                        comando_sql("update autotest set temp1 = '0', hor_ini = ?, fecha = ? where cuenta_mst = ? and num_part = ?", FormatDateTime(Now, DateFormat.LongTime), Format(Now, "dd/MM/yyyy"), cuenta, num_part).Execute()
                    End If
                End If
            End If
            rs1.Close()
            rs1 = Nothing

            ' zonas is closed on both the normal and the error exit.
            If zonas IsNot Nothing Then
                ' A State above zero means the recordset is still open; closing a closed one would
                ' raise an error.
                If zonas.State > 0 Then
                    zonas.Close()
                End If
                zonas = Nothing
            End If

        Catch ex As Exception
            If zonas IsNot Nothing Then
                If zonas.State > 0 Then
                    zonas.Close()
                End If
                zonas = Nothing
            End If
            ' Errors are logged with Err.Description, and the caller gets the function's default
            ' result.
            errors_log(Err.Description.ToString, "Servidor - Module2 - Alarm_CID")
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Binds each value in order to the ? placeholders, so the number and order of values must
    ''' match the SQL. Every value is sent as Unicode text; Nothing becomes "", and 3 becomes "3".
    ''' The declared size is the text length but never below 1, so "ABC" has size 3 and "" has size
    ''' 1. The caller either passes the command to Recordset.Open or calls Execute on it.
    ''' </summary>
    Friend Function comando_sql(ByVal sql As String, ByVal ParamArray valores() As Object) As ADODB.Command
        Dim comando As New ADODB.Command
        comando.ActiveConnection = dbs
        comando.CommandText = sql
        For Each valor As Object In valores
            Dim texto As String = If(valor Is Nothing, "", valor.ToString)
            comando.Parameters.Append(comando.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, texto.Length), texto))
        Next
        Return comando
    End Function

End Module
