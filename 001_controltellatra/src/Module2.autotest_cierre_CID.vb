' Handles autotest and closing events from monitored accounts. It writes their effects into the
' autotest, cierre, apertura and horario tables, and into either the event history or the
' temporary-order queue. cierre_CID and cierre_NT first try to match the event's user/zone against
' the account's usuarios rows, so the record can carry that user's nombre; when no user matches,
' they fall back to the received descripcion. Both then call varios_cierre to mark the partition
' closed and run the single and group notification checks. Texts depend on the shared idioma
' setting, and history and cierre timestamps come from the shared hora_mon and fecha_mon values,
' so these must be set before any call. Each method logs its errors through errors_log and then
' swallows them.
Imports ADODB

Partial Module Module2

    ''' <summary>
    ''' Handles an autotest report in three steps. It restarts the partition's autotest timer when
    ''' an autotest row exists, records the event in history as an automatic dispatch, and then
    ''' removes the pending ATNR temporary orders for the partition.
    ''' </summary>
    Public Function autotest_CID(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Dim rs_ As New ADODB.Recordset
        Try
            ' Apostrophes are doubled in each key before concatenation, so an account or partition
            ' value containing a quote still forms a valid SQL literal. The recordset is only used
            ' to test whether the row exists.
            rs_.Open("select * from autotest where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' When no autotest row exists, nothing is inserted; only partitions that already have
            ' a row get their timer restarted.
            If Not rs_.EOF Then
                'Actualizo temporizadores de autotest de la cuenta afectada
                dbs.Execute("update autotest set temp1 = '0', hor_ini = '" & FormatDateTime(Now, DateFormat.LongTime) & "', fecha = '" & Format(Now, "dd/MM/yyyy") & "' where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'")
            End If
            ' Setting rs_ to Nothing right after closing lets the Catch block's Nothing check skip
            ' it if the later history or cleanup calls fail.
            rs_.Close()
            rs_ = Nothing
            'Registro Evento Automático en Histórico
            If idioma = "English" Then
                ' The English text starts with a space and the Spanish one does not. History uses
                ' the shared hora_mon and fecha_mon, while the timer reset above used the current
                ' clock (Now) in long-time format with a day-first, four-digit-year date.
                If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System", receptor, linea) Then
                End If
            Else
                hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema", receptor, linea)
            End If
            'Elimino las ordenes temporales y le anulo el reporte correspondiente
            elim_tmp(cuenta, num_part, nom_cuenta, particion, "ATNR")
        Catch ex As Exception
            ' The recordset is closed here only if the failure happened while it was still open.
            If Not rs_ Is Nothing AndAlso rs_.State > 0 Then
                rs_.Close()
                rs_ = Nothing
            End If
            ' The error is logged with this location tag and swallowed, so the caller carries on
            ' as if the event was handled, and any step after the failing one is skipped.
            errors_log(Err.Description.ToString, "Servidor - Module2 - autotest_CID")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Processes a closing event for an account partition. A matched user labels the record with
    ''' its nombre; otherwise descripcion is used. Whether the record goes to the temporary-order
    ''' queue or straight to history depends on whether the station num_est is listed in
    ''' deshabilita_est. Whichever path is taken, the partition is then marked closed and
    ''' notifications are checked.
    ''' </summary>
    Public Function cierre_CID(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String,
                                ByVal particion As String, ByVal num_est As String, ByVal canal As String, ByVal procedimiento As String, ByVal receptor As String, ByVal linea As String, ByVal codigo_SIA As String, ByVal id_bosh As Integer) As Boolean
        Dim rs_ As New ADODB.Recordset
        Dim rs_delsta As ADODB.Recordset 'Recordset que determina cuando deshabilita la estacion
        Try
            ' A zero or non-numeric us_zn is replaced by id_bosh when id_bosh is positive. For
            ' example, us_zn "000" with id_bosh 12 becomes "12", and an empty us_zn behaves the
            ' same way. Because us_zn is ByVal, the caller's value is unchanged.
            If Val(us_zn) = 0 And id_bosh > 0 Then
                us_zn = id_bosh
            End If
            ' This recordset is opened for every event, even when the user scan below is skipped;
            ' in that case it stays open until SALIDA closes it.
            rs_.Open("select * from usuarios where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' A codigo_SIA of three or more characters skips user matching entirely, and thanks to
            ' AndAlso verifica_evento is then never called. An event that verifica_evento rejects
            ' is also sent to the descripcion-labelled path further down.
            If Len(codigo_SIA) < 3 AndAlso verifica_evento(codigo, tipo) = True Then
                Do While Not rs_.EOF
                    ' usr goes through CInt, so a null or non-numeric usr raises an error that
                    ' ends processing in the Catch block. The first user that us_zn1_id accepts is
                    ' the only one used.
                    If us_zn1_id(CInt(rs_.Fields("usr").Value.ToString), us_zn) Then
                        'Estación que va controlar el guardado en el cual me manda para mi historial de eventos
                        rs_delsta = New ADODB.Recordset
                        ' No row means the station is not disabled, so the event is queued with
                        ' temp_dat_id. A row means the event goes directly to history, marked as
                        ' having no procedure selected.
                        rs_delsta.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                        If rs_delsta.EOF Then
                            If pasada_cierre(cuenta, num_part) = True Then
                                If idioma = "English" Then
                                    ' When pasada_cierre reports a late closing, the received tipo
                                    ' is replaced by a fixed language-specific label. The event
                                    ' text pairs codigo with canal: code X on channel 3 gives "X -
                                    ' (3)". The user text is nombre followed by us_zn in
                                    ' parentheses, such as "<nombre> - (12)".
                                    If temp_dat_id(cuenta, nom_cuenta, particion, "CLOSING TIME PAST", prioridad, codigo & " - (" & canal & ")", rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea) Then
                                    End If
                                Else
                                    temp_dat_id(cuenta, nom_cuenta, particion, "CIERRE PASADO DE HORARIO", prioridad, codigo & " - (" & canal & ")", rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea)
                                End If
                            Else
                                ' On-time closings keep the received tipo unchanged in both
                                ' languages, so no idioma check is needed here.
                                temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea)
                            End If

                            ' varios_cierre runs in both branches, after the queue or history
                            ' entry is written, so the partition is marked closed whatever the
                            ' station state.
                            If varios_cierre(cuenta, num_part, nom_cuenta, particion) Then
                            End If
                        Else
                            If pasada_cierre(cuenta, num_part) = True Then
                                If idioma = "English" Then
                                    If hist_dat_id(cuenta, num_part, codigo, "CLOSING TIME PAST", prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                                    End If
                                Else
                                    hist_dat_id(cuenta, num_part, codigo, "CIERRE PASADO DE HORARIO", prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                End If
                            Else
                                If idioma = "English" Then
                                    If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                                    End If
                                Else
                                    hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                End If
                            End If
                            varios_cierre(cuenta, num_part, nom_cuenta, particion)
                        End If
                        ' The notification checks below run whether the event was queued or
                        ' written to history, and they use the same user label.
                        rs_delsta.Close()
                        'Chequeando si envio de SMS a teléfono seleccionado en caso de evento simple
                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                        'Chequeando si envio de SMS a teléfono seleccionado en caso de evento grupo
                        If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
                        End If
                        ' Jumping to SALIDA skips the descripcion fallback, so a matched event is
                        ' recorded only once. rs_ is still open at this point and is closed at
                        ' SALIDA.
                        GoTo SALIDA
                    End If

                    rs_.MoveNext()
                Loop
                ' Reached only when no user matched. rs_ is released and set to Nothing so that
                ' the SALIDA cleanup skips it.
                If Not rs_ Is Nothing Then
                    If rs_.State > 0 Then
                        rs_.Close()
                    End If
                    rs_ = Nothing
                End If
            End If

            'Estación que nunca manda un foco para Scada; sólo envia el informe de lo que ha pasado en el guardia
            rs_delsta = New ADODB.Recordset
            ' Fallback for unmatched events and for events whose user scan was skipped. It makes
            ' the same queue-or-history choice as above, but labels the record with descripcion
            ' and us_zn instead of a user's nombre.
            rs_delsta.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If rs_delsta.EOF Then
                If pasada_cierre(cuenta, num_part) = True Then
                    If idioma = "English" Then
                        If temp_dat_id(cuenta, nom_cuenta, particion, "CLOSING TIME PAST", prioridad, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea) Then
                        End If
                    Else
                        temp_dat_id(cuenta, nom_cuenta, particion, "CIERRE PASADO DE HORARIO", prioridad, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea)
                    End If
                Else
                    temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "", procedimiento, receptor, linea)
                End If
                If varios_cierre(cuenta, num_part, nom_cuenta, particion) Then
                End If
            Else
                If pasada_cierre(cuenta, num_part) = True Then
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, "CLOSING TIME PAST", prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, "CIERRE PASADO DE HORARIO", prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If
                Else
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If

                End If
                varios_cierre(cuenta, num_part, nom_cuenta, particion)
            End If
            rs_delsta.Close()
            'Chequeando si envio de SMS a teléfono seleccionado en caso de evento simple
            verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
            'Chequeando si envio de SMS a teléfono seleccionado en caso de evento grupo
            If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
            End If
' Shared exit for both paths. rs_ may still be open here (matched user or skipped scan) or may
' already be Nothing.
SALIDA:
            If Not rs_ Is Nothing Then
                If rs_.State > 0 Then
                    rs_.Close()
                End If
                rs_ = Nothing
            End If
        Catch ex As Exception
            If Not rs_ Is Nothing Then
                If rs_.State > 0 Then
                    rs_.Close()
                End If
                rs_ = Nothing
            End If
            ' The error is logged and swallowed, so steps after the failing one, such as
            ' varios_cierre or the notification checks, do not run for this event.
            errors_log(Err.Description.ToString, "Servidor - Module2 - Cierre_CID")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Applies the closed state to a partition. It upserts the cierre row with cierre '1' and the
    ''' shared fecha_mon and hora_mon, clears apertura, and sets horario to closed. It then removes
    ''' pending CINR and RPCI temporary orders and restarts the autotest timer for non-synchronous
    ''' rows. Missing apertura, horario and autotest rows are left absent; only cierre is ever
    ''' inserted.
    ''' </summary>
    Private Function varios_cierre(ByVal cuenta As String, ByVal num_part As String, ByVal nom_cuenta As String, ByVal particion As String) As Boolean
        Dim Rs_aper As New ADODB.Recordset
        Dim Rs_cier As New ADODB.Recordset
        Dim Rs_hor As New ADODB.Recordset
        Dim rs_auto As New ADODB.Recordset
        Try
            'Inserta el cierre en el sistema
            Rs_cier = New ADODB.Recordset
            ' Only the existence of the row matters here; the actual update or insert is issued
            ' separately through dbs.Execute.
            Rs_cier.Open("select cuenta_mst,num_part from cierre where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not Rs_cier.EOF Then
                'Actualizo cierre
                dbs.Execute("update cierre set cierre = '1', fecha = '" & Replace(fecha_mon, "'", "''") & "', hora = '" & Replace(hora_mon, "'", "''") & "' where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'")
            Else
                'El cierre no existe se proceder a insertar el evento
                dbs.Execute("insert into cierre (cuenta_mst,num_part,cierre,nom_cuenta,particion,fecha,hora) values ('" & Replace(cuenta, "'", "''") & "','" & Replace(num_part, "'", "''") & "','1','" & Replace(nom_cuenta, "'", "''") & "','" & Replace(particion, "'", "''") & "','" & Replace(fecha_mon, "'", "''") & "','" & Replace(hora_mon, "'", "''") & "')")
            End If
            Rs_cier.Close()
            Rs_cier = Nothing
            'Actualiza la apertura en el sistema
            Rs_aper = New ADODB.Recordset
            ' apertura is only cleared, never created, so an account partition without an apertura
            ' row stays without one.
            Rs_aper.Open("select cuenta_mst,num_part from apertura where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not Rs_aper.EOF Then
                'Actualizo apertura
                dbs.Execute("update apertura set apertura = '0' where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'")
            End If
            Rs_aper.Close()
            Rs_aper = Nothing
            'Actualizo horario
            Rs_hor = New ADODB.Recordset
            ' horario gets both flags at once, apertura '0' and cierre '1', keeping the two
            ' consistent for the partition.
            Rs_hor.Open("select cuenta_mst,num_part from horario where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not Rs_hor.EOF Then
                'Actualizo horario
                dbs.Execute("update horario set apertura = '0', cierre = '1' where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'")
            End If
            Rs_hor.Close()
            Rs_hor = Nothing
            'Elimino las ordenes temporales y le anulo el reporte correspondiente
            elim_tmp(cuenta, num_part, nom_cuenta, particion, "CINR", "RPCI")
            'Controlar bandera de Autotest
            rs_auto = New ADODB.Recordset
            rs_auto.Open("select * from autotest where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' A null sincronico leaves the timer untouched, and so does True; only an explicit
            ' False resets it. For example, a row with sincronico False gets temp1 '0', hor_ini
            ' set to the current long time, and fecha set to today's date.
            If Not rs_auto.EOF Then
                If Not IsDBNull(rs_auto.Fields("sincronico").Value) Then
                    If rs_auto.Fields("sincronico").Value = False Then
                        'Actualizo temporizadores de autotest de la cuenta afectada al no ser sincrónico
                        dbs.Execute("update autotest set temp1 = '0', hor_ini = '" & FormatDateTime(Now, DateFormat.LongTime) & "', fecha = '" & Format(Now, "dd/MM/yyyy") & "' where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'")
                    End If
                End If
            End If
            rs_auto.Close()
            rs_auto = Nothing
        Catch ex As Exception
            ' Each recordset is checked for Nothing and open state, because on the success path
            ' the earlier ones were already closed and released before the failure point.
            If Not Rs_aper Is Nothing AndAlso Rs_aper.State > 0 Then
                Rs_aper.Close()
                Rs_aper = Nothing
            End If
            If Not Rs_cier Is Nothing AndAlso Rs_cier.State > 0 Then
                Rs_cier.Close()
                Rs_cier = Nothing
            End If
            If Not Rs_hor Is Nothing AndAlso Rs_hor.State > 0 Then
                Rs_hor.Close()
                Rs_hor = Nothing
            End If
            If Not rs_auto Is Nothing AndAlso rs_auto.State > 0 Then
                rs_auto.Close()
            End If
            ' The failure is logged and swallowed here, so a caller such as cierre_CID or
            ' cierre_NT still goes on to its notification checks.
            errors_log(Err.Description.ToString, "Servidor - Module2 - varios_cierre")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same user-matching flow as cierre_CID, but every record goes straight to history
    ''' as an automatic dispatch with no procedure selected. There is no station check and no
    ''' temp_dat_id queueing.
    ''' </summary>
    Public Function cierre_NT(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String,
                               ByVal particion As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String, ByVal codigo_SIA As String, ByVal id_bosh As Integer) As Boolean
        'cierre de tiempo no triggereado cuando la central no tiene reloj
        Dim rs_ As New ADODB.Recordset
        Try
            ' Same substitution as in cierre_CID: a zero or non-numeric us_zn takes the value of
            ' id_bosh when id_bosh is positive.
            If Val(us_zn) = 0 And id_bosh > 0 Then
                us_zn = id_bosh
            End If
            rs_.Open("select * from usuarios where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Len(codigo_SIA) < 3 AndAlso verifica_evento(codigo, tipo) = True Then
                Do While Not rs_.EOF
                    ' The first user that us_zn1_id accepts wins, and its nombre labels both the
                    ' history entry and the notifications. A null or non-numeric usr makes CInt
                    ' fail and sends control to the Catch block.
                    If us_zn1_id(CInt(rs_.Fields("usr").Value.ToString), us_zn) Then
                        If pasada_cierre(cuenta, num_part) = True Then
                            If idioma = "English" Then
                                If hist_dat_id(cuenta, num_part, codigo, "CLOSING TIME PAST", prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                                End If
                            Else
                                hist_dat_id(cuenta, num_part, codigo, "CIERRE PASADO DE HORARIO", prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                            End If
                        Else
                            If idioma = "English" Then
                                If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                                End If
                            Else
                                hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                            End If
                        End If

                        'cierre de tiempo no triggereado cuando la central tiene reloj
                        varios_cierre(cuenta, num_part, nom_cuenta, particion)
                        'Chequeando si envio de SMS a teléfono seleccionado en caso de evento simple
                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                        'Chequeando si envio de SMS a teléfono seleccionado en caso de evento compuesto
                        If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, rs_.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
                        End If
                        ' Skips the descripcion fallback so that the closing is recorded only
                        ' once; rs_ is closed at SALIDA.
                        GoTo SALIDA
                    End If

                    rs_.MoveNext()
                Loop
                ' Reached only when no user matched; setting rs_ to Nothing keeps the SALIDA
                ' cleanup from closing it again.
                If Not rs_ Is Nothing Then
                    If rs_.State > 0 Then
                        rs_.Close()
                    End If
                    rs_ = Nothing
                End If
            End If
            ' Fallback path, also taken directly when codigo_SIA has three or more characters or
            ' verifica_evento rejects the event. The history label becomes descripcion followed by
            ' us_zn in parentheses.
            If pasada_cierre(cuenta, num_part) = True Then
                If idioma = "English" Then
                    If hist_dat_id(cuenta, num_part, codigo, "CLOSING TIME PAST", prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                    End If
                Else
                    hist_dat_id(cuenta, num_part, codigo, "CIERRE PASADO DE HORARIO", prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                End If
            Else
                If idioma = "English" Then
                    If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                    End If
                Else

                    hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                End If
            End If
            'cierre de tiempo no triggereado cuando la central tiene reloj
            varios_cierre(cuenta, num_part, nom_cuenta, particion)
            'Chequeando si envio de SMS a teléfono seleccionado en caso de evento simple
            verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
            'Chequeando si envio de SMS a teléfono seleccionado en caso de evento compuesto
            If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
            End If
' Common exit; rs_ may still be open when the user scan was skipped or a user matched.
SALIDA:
            If Not rs_ Is Nothing Then
                If rs_.State > 0 Then
                    rs_.Close()
                End If
                rs_ = Nothing
            End If
        Catch ex As Exception
            If Not rs_ Is Nothing Then
                If rs_.State > 0 Then
                    rs_.Close()
                End If
                rs_ = Nothing
            End If
            ' The error is logged with this location tag and swallowed; history, closing and
            ' notification steps after the failing one are not run.
            errors_log(Err.Description.ToString, "Servidor - Module2 - cierre_NT")
            Err.Clear()
        End Try
    End Function

End Module
