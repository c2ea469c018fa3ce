' Takes one received alarm event and sends it to the handler that its account's partition and code
' table name, or records it as not found. event_CID first normalizes the account and the partition
' and stops early for accounts listed in deshabilitada. It then picks a station number and reads
' the account's partitions from particiones. The code is looked up in the partition's tabla, first
' by exact match and then by scanning every row with bus_cod1. A matched row's nin_tra, entrada,
' salida and autotest flags choose among the apertura, cierre, autotest and alarm handlers, and
' unmatched events go to temp_dat_id or hist_dat_id depending on whether the station is in
' deshabilita_est. The module-level fecha_mon, hora_mon and idioma are shared with those writers,
' and Valor_text supplies the letters of the code as valor_cod.
Partial Module Module2
    ''' <summary>
    ''' fecha, hora and tag choose one of three description layouts used throughout: all three
    ''' non-empty, fecha and hora without tag, or anything else. latitud, longitud, fecha_g and
    ''' hora_g drive the GPS record for permanent no-procedure events and are also forwarded to
    ''' alarm_CID. The integer fields are used only by mensaje_ixdalin and the handlers; id_bosh
    ''' reaches every apertura and cierre call.
    ''' </summary>
    Function event_CID(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal fecha As String, ByVal hora As String, ByVal tag As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String, ByVal fecha_g As String, ByVal hora_g As String, ByVal latitud As String, ByVal longitud As String, ByVal id_bosh As Integer, ByVal level_bosh As Integer, ByVal value_bosh As Integer, ByVal ph_ixdalin As Integer, ByVal cf_ixdalin As Integer, ByVal rg_ixdalin As Integer, ByVal pi_ixdalin As Integer, ByVal ai_ixdalin As Integer, ByVal ti_ixdalin As Integer, ByVal pa_ixdalin As Integer) As Boolean
        ' Declared at function level rather than inside the lookup Try blocks, so that
        ' fin_particiones and the outer Catch can still reach it and close it after a GoTo or an
        ' exception.
        Dim tabla As ADODB.Recordset = Nothing
        Dim num_part_val As Integer = 0
        ' Station number sent to every handler and used as the key into deshabilita_est. The block
        ' below sets it to the client's station or "0". If that block throws first, it keeps this
        ' empty string.
        Dim num_est As String = ""
        ' Filled from the first particiones row of the account. It stands in for the account name
        ' when no partition row matches num_part.
        Dim contacto As String = ""
        ' Stays 0 unless the matched partition's llamada field reads exactly "True". In that case
        ' it becomes 6 and is given to apertura_NT or apertura_CID in the argument where the
        ' table's prioridad otherwise goes.
        Dim call_ct As Integer
        ' Procedure text from the matched code row, or empty if the row has none. Only
        ' apertura_CID, cierre_CID and alarm_CID receive it.
        Dim det_proc_ct As String = ""
        ' Holds the text "False" unless the matched row has a non-empty no_busca_zona, whose value
        ' then replaces it. alarm_CID is the only handler that receives it.
        Dim zone_num As String = "False"
        Dim cliente As ADODB.Recordset
        Dim deshabilitada As New ADODB.Recordset
        cliente = New ADODB.Recordset
        Dim deshabilita_est As ADODB.Recordset
        Dim estaciones As New ADODB.Recordset
        ' Created up front so the Close at fin_particiones and the State check in the outer Catch
        ' always have an object to work on.
        Dim reg_part As New ADODB.Recordset
        call_ct = 0
        ' Worked out once from the code exactly as received, before any lookup. For example,
        ' "E130" gives "E" and the all-digit "1130" gives "". The result is passed to the
        ' apertura, cierre and alarm handlers as valor_cod.
        Dim valor_cod As String = Valor_text(codigo)
        Dim mensa As String
        Dim gps_reg As ADODB.Recordset

        Try
            ' Receipt date and time, stored in module-level fields rather than locals. The
            ' hist_dat_id calls and the gps_reg writes below read them, so every record of this
            ' event carries the same stamp.
            fecha_mon = Format(Now, "dd/MM/yyyy")
            hora_mon = Format(Now, "HH:mm:ss")
            ' Every later query, record and handler call uses the account in the form
            ' val_cuenta_id returns, not the raw text.
            cuenta = val_cuenta_id(cuenta)
            ' mensaje_ixdalin gets num_part before it is padded below, so it sees the partition
            ' exactly as received. Moving this call after the padding would change its input.
            mensa = mensaje_ixdalin(cuenta, num_part, id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin)
            ' Val reads only a leading number, so a non-numeric single character gives 0. That
            ' value takes the Len = 1 path and becomes "000".
            num_part_val = Val(num_part)
            ' A one-character partition gets two zeros: "5" becomes "005". "0" is first replaced
            ' by partition 1, so it becomes "001". Values of three or more characters pass through
            ' unchanged.
            If Len(num_part) = 1 Then
                If num_part = "0" Then
                    num_part_val = "1"
                End If
                num_part = "00" & num_part_val
            ElseIf Len(num_part) = 2 Then
                ' The & operator joins text here, so 0 & 12 yields "012", the three-character form
                ' that is compared with particiones.num_part below.
                num_part = 0 & num_part_val
            End If

            'VERIFICA SI LA CUENTA ESTA DESHABILITADA
            Try
                deshabilitada = New ADODB.Recordset
                ' Doubling each single quote keeps a value that contains a quote inside one SQL
                ' string literal. Every query in this function builds its text the same way.
                deshabilitada.Open("select * from deshabilitada where cuenta_mst = '" & Replace(cuenta, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                ' A listed account goes to cuenta_desh, and the event goes no further: there is no
                ' station lookup, no partition lookup and no routing.
                If deshabilitada.EOF = False Then
                    cuenta_desh(cuenta, num_part, codigo, us_zn, canal, receptor, linea)
                    ' Exit Function skips both the Close below and fin_particiones, so this is the
                    ' only place this recordset is closed on that path.
                    deshabilitada.Close()
                    Exit Function
                End If
                deshabilitada.Close()
                deshabilitada = Nothing

                'VERIFICA SI SE ENCUENTRA EN UNA ESTACION PARA ULTILIZAR EL ID EN LOS AVSIOS
                cliente = New ADODB.Recordset
                ' A station number is used only when the client row names one and that number also
                ' exists in estaciones.
                cliente.Open("select * from cliente where cuenta = '" & Replace(cuenta, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                ' For example, a client with estacion "14" gets num_est "14" only if estaciones
                ' has a row numbered "14". An unknown client, a Null or empty estacion, or a
                ' station missing from estaciones all give "0".
                If cliente.EOF = False Then
                    If IsDBNull(cliente.Fields("estacion").Value) = False And cliente.Fields("estacion").Value.ToString <> "" Then
                        estaciones = New ADODB.Recordset
                        estaciones.Open("select * from estaciones where numero = '" & Replace(cliente.Fields("estacion").Value.ToString, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                        If estaciones.EOF = True Then
                            num_est = "0"
                        Else
                            num_est = cliente.Fields("estacion").Value.ToString
                        End If
                        estaciones.Close()
                        estaciones = Nothing
                    Else
                        num_est = "0"
                    End If
                Else
                    num_est = "0"
                End If

                cliente.Close()
                estaciones = Nothing
            Catch ex As Exception
                ' A failure anywhere in the disabled-account or station checks is logged and the
                ' event still continues to the partition lookup. num_est may then still be empty.
                errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID - Deshabilitada")
                Err.Clear()
            End Try

            Try
                reg_part = New ADODB.Recordset
                ' Reads every partition row of the account. The first row's nom_cuenta becomes
                ' contacto, and the loop below looks for the row whose num_part equals the padded
                ' partition.
                reg_part.Open("select * from particiones where cuenta_mst = '" & Replace(cuenta, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                ' If the account has no partitions at all, nothing is routed to a handler. The
                ' event is recorded as not found, with "NO FOUND" (or "NO ENCONTRADO") in place of
                ' both the account name and the partition name.
                If reg_part.EOF = True Then
                    ' With all three parts present the description reads "NO FOUND - " followed by
                    ' mensa, fecha, " - ", hora, " - ", tag and the zone or user in parentheses.
                    ' For example, tag "T1" and us_zn "003" give an ending of " - T1 - (003)".
                    If fecha <> "" And hora <> "" And tag <> "" Then
                        deshabilita_est = New ADODB.Recordset
                        deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                        ' A station that has no deshabilita_est row sends the record to
                        ' temp_dat_id. A listed station writes it straight to history through
                        ' hist_dat_id with the automatic-dispatch note and the receipt stamp.
                        If deshabilita_est.EOF = True Then
                            If idioma = "English" Then
                                ' The code is sent with the channel appended, so "E130" on channel
                                ' "2" becomes "E130 - (2)". The priority is the fixed text "2",
                                ' and the result of the call changes nothing here.
                                If temp_dat_id(cuenta, "NO FOUND", "NO FOUND", "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                End If
                            Else
                                If temp_dat_id(cuenta, "NO ENCONTRADO", "NO ENCONTRADO", "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                End If
                            End If
                        Else
                            If idioma = "English" Then
                                ' hist_dat_id gets the code and the partition separately, "NO
                                ' FOUND" as both type and names, and hora_mon and fecha_mon as the
                                ' dispatch time. The English note begins with a space and the
                                ' Spanish one does not.
                                hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", "NO FOUND", "NO FOUND", hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea)
                            Else
                                hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", "NO ENCONTRADO", "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                            End If
                        End If
                        ' Closed inside each of the three branches, because nothing after this
                        ' point closes deshabilita_est on the normal path.
                        deshabilita_est.Close()
                        deshabilita_est = Nothing
                    ElseIf fecha <> "" And hora <> "" And tag = "" Then
                        deshabilita_est = New ADODB.Recordset
                        deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                        If deshabilita_est.EOF = True Then
                            If idioma = "English" Then
                                If temp_dat_id(cuenta, "NO FOUND", "NO FOUND", "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                End If
                            Else
                                If temp_dat_id(cuenta, "NO ENCONTRADO", "NO ENCONTRADO", "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                End If
                            End If
                        Else
                            If idioma = "English" Then
                                hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", "NO FOUND", "NO FOUND", hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea)
                            Else
                                hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", "NO ENCONTRADO", "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                            End If
                        End If
                        deshabilita_est.Close()
                        deshabilita_est = Nothing
                    Else
                        ' The remaining case covers a missing fecha or hora. Neither value is
                        ' shown, and "NO FOUND" is joined to mensa with no separator.
                        Try
                            deshabilita_est = New ADODB.Recordset
                            deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                            If deshabilita_est.EOF = True Then
                                If idioma = "English" Then
                                    If temp_dat_id(cuenta, "NO FOUND", "NO FOUND", "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND" & mensa & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                Else
                                    If temp_dat_id(cuenta, "NO ENCONTRADO", "NO ENCONTRADO", "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO" & mensa & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                End If
                            Else
                                If idioma = "English" Then
                                    If hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND" & mensa & " - (" & us_zn & ")", "NO FOUND", "NO FOUND", hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
                                    End If
                                Else
                                    hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO" & mensa & " - (" & us_zn & ")", "NO ENCONTRADO", "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                End If
                            End If
                            deshabilita_est.Close()
                            deshabilita_est = Nothing
                        Catch ex As Exception
                            ' An error in this last branch is logged under its own label. Control
                            ' then leaves through the outer Try's normal path to fin_particiones.
                            errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID - Deshabilitada NO ENCONTRADO")
                            Err.Clear()
                        End Try
                    End If
                Else
                    Try
                        ' Read before the loop advances, so contacto always comes from the first
                        ' partition row whether or not that row matches.
                        contacto = reg_part.Fields("nom_cuenta").Value.ToString
                        ' Only the first row whose num_part equals the padded partition is
                        ' handled, because that branch always ends with a GoTo. If no row matches,
                        ' the loop runs out and the fallback after the Catch records the event.
                        While reg_part.EOF = False
                            ' This is a text comparison, so the stored value must have the same
                            ' three-character form. A stored "1" would not match "001".
                            If reg_part.Fields("num_part").Value.ToString = num_part Then
                                If IsDBNull(reg_part.Fields("fecha_inact").Value) = False AndAlso reg_part.Fields("fecha_inact").Value.ToString <> "" Then
                                    ' Both sides are reduced to short dates before comparing, so
                                    ' the time of day is ignored. If the stored value cannot be
                                    ' read as a date, the exception goes to the PARTICIONES Catch,
                                    ' and the event then falls to the not-found fallback after it.
                                    If CDate(FormatDateTime(Now, DateFormat.ShortDate)) > CDate(FormatDateTime(reg_part.Fields("fecha_inact").Value.ToString, DateFormat.ShortDate)) Then
                                        ' A partition whose fecha_inact is earlier than today has
                                        ' it moved forward to today, written as day/month/year
                                        ' text. A date of today or later is left unchanged.
                                        dbs.Execute("update particiones  set fecha_inact = '" & Format(Now, "dd/MM/yyyy") & "'where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'")
                                    End If
                                End If
                                If IsDBNull(reg_part.Fields("llamada").Value) = False AndAlso reg_part.Fields("llamada").Value.ToString <> "" Then
                                    ' Only the exact text "True" counts, so "1", "Yes" or a Null
                                    ' leave call_ct at 0.
                                    If reg_part.Fields("llamada").Value.ToString = "True" Then
                                        call_ct = 6
                                    End If
                                End If

                                Try
                                    tabla = New ADODB.Recordset
                                    ' First lookup: the code table named by this partition, with
                                    ' the code matched exactly as received. Only the first row
                                    ' returned is used.
                                    tabla.Open("select * from tabla where tabla = '" & Replace(reg_part.Fields("tabla").Value.ToString, "'", "''") & "' and codigo = '" & Replace(codigo, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                    ' If no row matches, control reaches the Close below and then
                                    ' the bus_cod1 scan. A matched row always jumps away through
                                    ' one of the GoTo statements.
                                    If tabla.EOF = False Then
                                        'verifica si el evento tiene comprobación
                                        If IsDBNull(tabla.Fields("no_busca_zona").Value) = False AndAlso tabla.Fields("no_busca_zona").Value.ToString <> "" Then
                                            zone_num = tabla.Fields("no_busca_zona").Value.ToString
                                        End If
                                        'verifica si el evento tiene un procedimiento
                                        If IsDBNull(tabla.Fields("procedimiento").Value) = False AndAlso tabla.Fields("procedimiento").Value.ToString <> "" Then
                                            det_proc_ct = tabla.Fields("procedimiento").Value.ToString
                                        End If
                                        'detecta que tipo de evento es para ejecutar el NO Trámite en el caso de ser necesario
                                        'ejecuta el proceso con No trámite permanente
                                        If tabla.Fields("nin_tra").Value = True Then
                                            If tabla.Fields("entrada").Value = True Then
                                                'registra el primer codigo de Apertura
                                                If call_ct = 6 Then
                                                    If apertura_NT(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, call_ct, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, receptor, linea, valor_cod, id_bosh) = True Then
                                                    End If
                                                Else
                                                    apertura_NT(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, receptor, linea, valor_cod, id_bosh)
                                                End If
                                                'si va salir se ejecuta el codigo de Cierre
                                            ElseIf tabla.Fields("salida").Value = True Then
                                                cierre_NT(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, canal, receptor, linea, valor_cod, id_bosh)
                                            Else
                                                ' Only longitud is tested. latitud, fecha_g and
                                                ' hora_g are used as they are, even when empty.
                                                If longitud <> "" Then
                                                    'PARA IXDALIN GPS
                                                    gps_reg = New ADODB.Recordset
                                                    gps_reg.Open("select cuenta_mst from gps_reg where cuenta_mst = '" & Replace(cuenta, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                                    ' gps_reg keeps one row per account. The first
                                                    ' position inserts the full row, and later ones
                                                    ' update the time, position, code and type but keep
                                                    ' the name, partition, priority, receiver and line
                                                    ' from the insert.
                                                    If gps_reg.EOF = True Then
                                                        dbs.Execute("insert into gps_reg (fecha,hora,fecha_d,hora_d,nom_cuenta,particion,tipo,codigo,descripcion,num_part,cuenta_mst,prioridad,latitud,longitud,receptor,linea) values ('" & fecha_mon & "','" & hora_mon & "','" & Replace(fecha_g, "'", "''") & "','" & Replace(hora_g, "'", "''") & "','" & Replace(reg_part.Fields("nom_cuenta").Value.ToString, "'", "''") & "','" & Replace(reg_part.Fields("particion").Value.ToString, "'", "''") & "','" & Replace(tabla.Fields("tipo").Value.ToString, "'", "''") & "','" & Replace(codigo, "'", "''") & "','" & Replace(tabla.Fields("descripcion").Value.ToString, "'", "''") & "','" & Replace(num_part, "'", "''") & "','" & Replace(cuenta, "'", "''") & "','" & Replace(tabla.Fields("prioridad").Value.ToString, "'", "''") & "','" & Replace(latitud, "'", "''") & "','" & Replace(longitud, "'", "''") & "','" & Replace(receptor, "'", "''") & "','" & Replace(linea, "'", "''") & "')")
                                                    Else
                                                        dbs.Execute("update gps_reg set fecha = '" & fecha_mon & "',hora = '" & hora_mon & "',fecha_d = '" & Replace(fecha_g, "'", "''") & "',hora_d = '" & Replace(hora_g, "'", "''") & "',latitud = '" & Replace(latitud, "'", "''") & "',longitud = '" & Replace(longitud, "'", "''") & "',tipo = '" & Replace(tabla.Fields("tipo").Value.ToString, "'", "''") & "',codigo = '" & Replace(codigo, "'", "''") & "', descripcion = '" & Replace(tabla.Fields("descripcion").Value.ToString, "'", "''") & "' where cuenta_mst = '" & Replace(cuenta, "'", "''") & "'")
                                                    End If
                                                    gps_reg.Close()
                                                    gps_reg = Nothing
                                                    ' hora_g must look like "14:05.30" (a dot before the
                                                    ' seconds) and fecha_g must be eight digits, year
                                                    ' first. Otherwise ParseExact throws after gps_reg
                                                    ' has already changed. The Catch below then logs the
                                                    ' error, and control goes on into the second lookup
                                                    ' instead of fin_particiones.
                                                    hist_dat_gps(cuenta, num_part, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, DateTime.ParseExact(hora_g, "HH:mm.ss", Nothing), DateTime.ParseExact(fecha_g, "yyyyMMdd", Nothing), latitud, longitud, codigo, tabla.Fields("tipo").Value.ToString, tabla.Fields("descripcion").Value.ToString, tabla.Fields("prioridad").Value.ToString, receptor, linea, "")
                                                End If
                                                ' This history row is written whether or not a GPS
                                                ' position was present. It uses the table's type,
                                                ' priority and description and the partition's
                                                ' names.
                                                If idioma = "English" Then
                                                    If hist_dat_id(cuenta, num_part, codigo, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
                                                    End If
                                                Else
                                                    hist_dat_id(cuenta, num_part, codigo, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                                End If
                                            End If
                                            ' This branch closes tabla before jumping; for the
                                            ' others fin_particiones closes it.
                                            If tabla IsNot Nothing Then
                                                If tabla.State > 0 Then
                                                    tabla.Close()
                                                End If
                                                tabla = Nothing
                                            End If
                                            GoTo fin_particiones
                                            'ejecuta el proceso  con trámite, sin trámite temporal, autotest
                                        ElseIf tabla.Fields("entrada").Value = True Then
                                            ' Opening events that use a procedure go to
                                            ' apertura_CID. It receives det_proc_ct in addition to
                                            ' what apertura_NT gets, and the same call-flag
                                            ' substitution of 6 for priority applies.
                                            If call_ct = 6 Then
                                                If apertura_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, call_ct, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, det_proc_ct, receptor, linea, valor_cod, id_bosh) = True Then
                                                End If
                                            Else
                                                apertura_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, det_proc_ct, receptor, linea, valor_cod, id_bosh)
                                            End If
                                            ' Jumps past the second lookup and the fallbacks.
                                            ' tabla is still open here and is closed at
                                            ' fin_particiones.
                                            GoTo fin_particiones
                                        ElseIf tabla.Fields("salida").Value = True Then
                                            ' Closing events that use a procedure. The table's own
                                            ' priority is always used here, because call_ct only
                                            ' affects openings.
                                            cierre_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, det_proc_ct, receptor, linea, valor_cod, id_bosh)
                                            GoTo fin_particiones
                                        ElseIf tabla.Fields("autotest").Value = True Then
                                            ' Self-test codes. autotest_CID receives neither the
                                            ' station number nor the procedure.
                                            autotest_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, canal, receptor, linea)
                                            GoTo fin_particiones
                                        ElseIf tabla.Fields("entrada").Value = False And tabla.Fields("salida").Value = False And tabla.Fields("autotest").Value = False And tabla.Fields("nin_tra").Value = False Then
                                            If fecha <> "" And hora <> "" And tag <> "" Then
                                                ' The date, time and tag are added to the table's
                                                ' description. tag is also passed separately,
                                                ' together with the GPS fields and every integer
                                                ' field.
                                                If alarm_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString & " - " & fecha & " - " & hora & " - " & tag, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, tag, canal, det_proc_ct, receptor, linea, zone_num, valor_cod, fecha_g, hora_g, longitud, latitud, "", id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin) = True Then
                                                End If
                                            ElseIf fecha <> "" And hora <> "" And tag = "" Then
                                                ' Without a tag, the description gets only the date
                                                ' and time, and an empty tag is passed.
                                                If alarm_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString & " - " & fecha & " - " & hora, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, "", canal, det_proc_ct, receptor, linea, zone_num, valor_cod, fecha_g, hora_g, longitud, latitud, "", id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin) = True Then
                                                End If
                                            Else
                                                ' Without a date and time, the table's description
                                                ' goes through unchanged.
                                                alarm_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, "", canal, det_proc_ct, receptor, linea, zone_num, valor_cod, fecha_g, hora_g, longitud, latitud, "", id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin)
                                            End If
                                            GoTo fin_particiones
                                        End If
                                    End If
                                    ' Reached only when the exact lookup found no row or found a
                                    ' row that matched none of the branches. The recordset is
                                    ' released before tabla is reused below.
                                    If tabla IsNot Nothing Then
                                        If tabla.State > 0 Then
                                            tabla.Close()
                                        End If
                                        tabla = Nothing
                                    End If
                                Catch ex As Exception
                                    ' An exception in the exact lookup is logged and the event
                                    ' still gets the bus_cod1 scan. If the exception came after a
                                    ' handler ran, that scan can run a handler again for the same
                                    ' code.
                                    errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID - Primera Opcion Codigo")
                                    Err.Clear()
                                End Try

                                '' NUEVA OPCION PARA BUSCAR CODIGO CON ONIX
                                Try
                                    tabla = New ADODB.Recordset
                                    ' Second lookup: every row of the partition's table, tested
                                    ' one at a time with bus_cod1. This catches a digit-qualified
                                    ' Contact ID code such as "1130" against a stored "E130", and
                                    ' codes that differ only in case or outer spaces.
                                    tabla.Open("select * from tabla where tabla = '" & Replace(reg_part.Fields("tabla").Value.ToString, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                    While tabla.EOF = False
                                        'BUSCA LOS CODIGOS CON ONIX
                                        If IsDBNull(tabla.Fields("codigo").Value.ToString) = False AndAlso bus_cod1(codigo, tabla.Fields("codigo").Value.ToString) = True Then
                                            'verifica si el evento tiene comprobación de zona
                                            If IsDBNull(tabla.Fields("no_busca_zona").Value) = False AndAlso tabla.Fields("no_busca_zona").Value.ToString <> "" Then
                                                zone_num = tabla.Fields("no_busca_zona").Value.ToString
                                            End If
                                            'verifica si el evento tiene un procedimiento
                                            If IsDBNull(tabla.Fields("procedimiento").Value) = False AndAlso tabla.Fields("procedimiento").Value.ToString <> "" Then
                                                det_proc_ct = tabla.Fields("procedimiento").Value.ToString
                                            End If
                                            'detecta que tipo de evento es para ejecutar el NO Trámite en el caso de ser necesario
                                            'ejecuta el proceso con No trámite permanente
                                            If tabla.Fields("nin_tra").Value = True Then
                                                If tabla.Fields("entrada").Value = True Then
                                                    'registra el primer codigo de Apertura
                                                    If call_ct = 6 Then
                                                        If apertura_NT(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, call_ct, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, receptor, linea, valor_cod, id_bosh) = True Then
                                                        End If
                                                    Else
                                                        apertura_NT(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, receptor, linea, valor_cod, id_bosh)
                                                    End If
                                                    'si va salir se ejecuta el codigo de Cierre
                                                ElseIf tabla.Fields("salida").Value = True Then
                                                    cierre_NT(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, canal, receptor, linea, valor_cod, id_bosh)
                                                Else
                                                    If longitud <> "" Then
                                                        'PARA IXDALIN GPS
                                                        gps_reg = New ADODB.Recordset
                                                        gps_reg.Open("select cuenta_mst from gps_reg where cuenta_mst = '" & Replace(cuenta, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                                        If gps_reg.EOF = True Then
                                                            dbs.Execute("insert into gps_reg (fecha,hora,fecha_d,hora_d,nom_cuenta,particion,tipo,codigo,descripcion,num_part,cuenta_mst,prioridad,latitud,longitud,receptor,linea) values ('" & fecha_mon & "','" & hora_mon & "','" & Replace(fecha_g, "'", "''") & "','" & Replace(hora_g, "'", "''") & "','" & Replace(reg_part.Fields("nom_cuenta").Value.ToString, "'", "''") & "','" & Replace(reg_part.Fields("particion").Value.ToString, "'", "''") & "','" & Replace(tabla.Fields("tipo").Value.ToString, "'", "''") & "','" & Replace(codigo, "'", "''") & "','" & Replace(tabla.Fields("descripcion").Value.ToString, "'", "''") & "','" & Replace(num_part, "'", "''") & "','" & Replace(cuenta, "'", "''") & "','" & Replace(tabla.Fields("prioridad").Value.ToString, "'", "''") & "','" & Replace(latitud, "'", "''") & "','" & Replace(longitud, "'", "''") & "','" & Replace(receptor, "'", "''") & "','" & Replace(linea, "'", "''") & "')")
                                                        Else
                                                            dbs.Execute("update gps_reg set fecha = '" & fecha_mon & "',hora = '" & hora_mon & "',fecha_d = '" & Replace(fecha_g, "'", "''") & "',hora_d = '" & Replace(hora_g, "'", "''") & "',latitud = '" & Replace(latitud, "'", "''") & "',longitud = '" & Replace(longitud, "'", "''") & "',tipo = '" & Replace(tabla.Fields("tipo").Value.ToString, "'", "''") & "',codigo = '" & Replace(codigo, "'", "''") & "', descripcion = '" & Replace(tabla.Fields("descripcion").Value.ToString, "'", "''") & "' where cuenta_mst = '" & Replace(cuenta, "'", "''") & "'")
                                                        End If
                                                        gps_reg.Close()
                                                        gps_reg = Nothing
                                                        ' The same hora_g and fecha_g formats apply here. A
                                                        ' ParseExact failure is logged under "Tercera
                                                        ' Opcion", and the event then falls through to the
                                                        ' code-not-found record.
                                                        hist_dat_gps(cuenta, num_part, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, DateTime.ParseExact(hora_g, "HH:mm.ss", Nothing), DateTime.ParseExact(fecha_g, "yyyyMMdd", Nothing), latitud, longitud, codigo, tabla.Fields("tipo").Value.ToString, tabla.Fields("descripcion").Value.ToString, tabla.Fields("prioridad").Value.ToString, receptor, linea, "")
                                                    End If
                                                    If idioma = "English" Then
                                                        If hist_dat_id(cuenta, num_part, codigo, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
                                                        End If
                                                    Else
                                                        hist_dat_id(cuenta, num_part, codigo, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                                    End If
                                                End If
                                                If tabla IsNot Nothing Then
                                                    If tabla.State > 0 Then
                                                        tabla.Close()
                                                    End If
                                                    tabla = Nothing
                                                End If
                                                GoTo fin_particiones
                                                'ejecuta el proceso  con trámite, sin trámite temporal, autotest
                                            ElseIf tabla.Fields("entrada").Value = True Then
                                                If call_ct = 6 Then
                                                    If apertura_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, call_ct, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, det_proc_ct, receptor, linea, valor_cod, id_bosh) = True Then
                                                    End If
                                                Else
                                                    apertura_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, det_proc_ct, receptor, linea, valor_cod, id_bosh)
                                                End If
                                                GoTo fin_particiones
                                            ElseIf tabla.Fields("salida").Value = True Then
                                                cierre_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, canal, det_proc_ct, receptor, linea, valor_cod, id_bosh)
                                                GoTo fin_particiones
                                            ElseIf tabla.Fields("autotest").Value = True Then
                                                autotest_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, canal, receptor, linea)
                                                GoTo fin_particiones
                                            ElseIf tabla.Fields("entrada").Value = False And tabla.Fields("salida").Value = False And tabla.Fields("autotest").Value = False And tabla.Fields("nin_tra").Value = False Then
                                                If fecha <> "" And hora <> "" And tag <> "" Then
                                                    If alarm_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString & " - " & fecha & " - " & hora & " - " & tag, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, tag, canal, det_proc_ct, receptor, linea, zone_num, valor_cod, fecha_g, hora_g, longitud, latitud, "", id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin) = True Then
                                                    End If
                                                ElseIf fecha <> "" And hora <> "" And tag = "" Then
                                                    If alarm_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString & " - " & fecha & " - " & hora, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, "", canal, det_proc_ct, receptor, linea, zone_num, valor_cod, fecha_g, hora_g, longitud, latitud, "", id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin) = True Then
                                                    End If
                                                Else
                                                    alarm_CID(cuenta, num_part, codigo, us_zn, tabla.Fields("tipo").Value.ToString, tabla.Fields("prioridad").Value.ToString, tabla.Fields("descripcion").Value.ToString, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, num_est, "", canal, det_proc_ct, receptor, linea, zone_num, valor_cod, fecha_g, hora_g, longitud, latitud, "", id_bosh, level_bosh, value_bosh, ph_ixdalin, cf_ixdalin, rg_ixdalin, pi_ixdalin, ai_ixdalin, ti_ixdalin, pa_ixdalin)
                                                End If
                                                GoTo fin_particiones
                                            End If
                                        End If
                                        ' Moves to the next table row only when the current one
                                        ' does not match. A matched row always leaves the loop
                                        ' with a GoTo.
                                        tabla.MoveNext()
                                    End While
                                    ' Reached when no row of the table matched the code, or when
                                    ' the table has no rows at all.
                                    If tabla IsNot Nothing Then
                                        If tabla.State > 0 Then
                                            tabla.Close()
                                        End If
                                        tabla = Nothing
                                    End If
                                Catch ex As Exception
                                    ' After this Catch, the code-not-found record below is still
                                    ' written for the matched partition.
                                    errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID - Tercera Opcion de Codigo")
                                    Err.Clear()
                                End Try

                                ' The partition exists but the code matched nothing. Unlike the
                                ' no-partition case, the record carries the partition's nom_cuenta
                                ' and particion instead of "NO FOUND", and mensa is still included
                                ' in the description.
                                If fecha <> "" And hora <> "" And tag <> "" Then
                                    deshabilita_est = New ADODB.Recordset
                                    deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                    ' As in the other not-found paths, deshabilita_est decides
                                    ' between temp_dat_id and a direct history entry with the
                                    ' automatic-dispatch note.
                                    If deshabilita_est.EOF = True Then
                                        If idioma = "English" Then
                                            If temp_dat_id(cuenta, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                            End If
                                        Else
                                            If temp_dat_id(cuenta, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                            End If
                                        End If
                                    Else
                                        If idioma = "English" Then
                                            hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea)
                                        Else
                                            hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                        End If
                                    End If

                                    ' Unlike the other branches, this one leaves deshabilita_est
                                    ' set after closing it, but nothing reads it afterwards.
                                    deshabilita_est.Close()
                                ElseIf fecha <> "" And hora <> "" And tag = "" Then
                                    deshabilita_est = New ADODB.Recordset
                                    deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                    If deshabilita_est.EOF = True Then
                                        If idioma = "English" Then
                                            If temp_dat_id(cuenta, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                            End If
                                        Else
                                            If temp_dat_id(cuenta, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                            End If
                                        End If
                                    Else
                                        If idioma = "English" Then
                                            hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea)
                                        Else
                                            hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO - " & mensa & fecha & " - " & hora & " - (" & us_zn & ")", reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                        End If
                                    End If
                                    deshabilita_est.Close()
                                Else
                                    ' The last case covers a missing fecha or hora. The
                                    ' description is only "NO FOUND", mensa and the zone in
                                    ' parentheses.
                                    deshabilita_est = New ADODB.Recordset
                                    deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                    If deshabilita_est.EOF = True Then
                                        If idioma = "English" Then
                                            If temp_dat_id(cuenta, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND" & mensa & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                            End If
                                        Else
                                            If temp_dat_id(cuenta, reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO" & mensa & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                            End If
                                        End If
                                    Else
                                        If idioma = "English" Then
                                            If hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND" & mensa & " - (" & us_zn & ")", reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
                                            End If
                                        Else
                                            hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO" & mensa & " - (" & us_zn & ")", reg_part.Fields("nom_cuenta").Value.ToString, reg_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                        End If
                                    End If
                                    deshabilita_est.Close()
                                End If
                                ' Skips both the next partition row and the fallback after the
                                ' loop, so a matched partition never gets a second record.
                                GoTo fin_particiones
                            End If
                            ' Advances only when this row's num_part differs. After the last row,
                            ' EOF ends the loop and the fallback below runs.
                            reg_part.MoveNext()
                        End While
                    Catch ex As Exception
                        ' An exception anywhere in the partition loop is logged, and execution
                        ' continues into the fallback below. The fallback then writes a not-found
                        ' record, even if a handler already ran before the exception.
                        errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID - PARTICIONES")
                        Err.Clear()
                    End Try

                    Try
                        ' No partition row carried this partition number. The record uses contacto
                        ' (the first partition's account name), puts "NO FOUND" in the partition
                        ' column, and leaves out mensa.
                        If fecha <> "" And hora <> "" And tag <> "" Then
                            deshabilita_est = New ADODB.Recordset
                            deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                            If deshabilita_est.EOF = True Then
                                If idioma = "English" Then
                                    ' For example, tag "T1" and us_zn "003" give "NO FOUND - "
                                    ' followed by fecha, " - ", hora, " - T1 - (003)".
                                    If temp_dat_id(cuenta, contacto, "NO FOUND", "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND - " & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                Else
                                    If temp_dat_id(cuenta, contacto, "NO ENCONTRADO", "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO - " & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                End If
                            Else
                                If idioma = "English" Then
                                    hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND - " & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", contacto, "NO FOUND", hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea)
                                Else
                                    hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO - " & fecha & " - " & hora & " - " & tag & " - (" & us_zn & ")", contacto, "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                End If
                            End If
                            deshabilita_est.Close()
                        ElseIf fecha <> "" And hora <> "" And tag = "" Then
                            deshabilita_est = New ADODB.Recordset
                            deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                            If deshabilita_est.EOF = True Then
                                If idioma = "English" Then
                                    If temp_dat_id(cuenta, contacto, "NO FOUND", "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND - " & fecha & " - " & hora & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                Else
                                    If temp_dat_id(cuenta, contacto, "NO ENCONTRADO", "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO - " & fecha & " - " & hora & " - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                End If
                            Else
                                If idioma = "English" Then
                                    hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND - " & fecha & " - " & hora & " - (" & us_zn & ")", contacto, "NO FOUND", hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea)
                                Else
                                    hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO - " & fecha & " - " & hora & " - (" & us_zn & ")", contacto, "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                End If
                            End If
                            deshabilita_est.Close()
                        Else
                            deshabilita_est = New ADODB.Recordset
                            deshabilita_est.Open("select * from deshabilita_est where numero = '" & Replace(num_est, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                            If deshabilita_est.EOF = True Then
                                If idioma = "English" Then
                                    ' With no date or time, the description is only the zone, as
                                    ' in "NO FOUND - (003)".
                                    If temp_dat_id(cuenta, contacto, "NO FOUND", "NO FOUND", "2", codigo & " - (" & canal & ")", "NO FOUND - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                Else
                                    If temp_dat_id(cuenta, contacto, "NO ENCONTRADO", "NO ENCONTRADO", "2", codigo & " - (" & canal & ")", "NO ENCONTRADO - (" & us_zn & ")", num_part, num_est, "", "", receptor, linea) = True Then
                                    End If
                                End If
                            Else
                                If idioma = "English" Then
                                    If hist_dat_id(cuenta, num_part, codigo, "NO FOUND", "2", "NO FOUND - (" & us_zn & ")", contacto, "NO FOUND", hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
                                    End If
                                Else
                                    hist_dat_id(cuenta, num_part, codigo, "NO ENCONTRADO", "2", "NO ENCONTRADO - (" & us_zn & ")", contacto, "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                End If
                            End If
                            deshabilita_est.Close()
                        End If
                    Catch ex As Exception
                        ' A failure while writing the fallback record is logged under its own
                        ' label, and the event is then closed out at fin_particiones.
                        errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID - TAG NO ENCONTRADO")
                        Err.Clear()
                    End Try
                End If
            Catch ex As Exception
                ' Catches failures while opening particiones and anything the inner handlers do
                ' not catch. After logging, control still reaches fin_particiones.
                errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID - Particiones")
                Err.Clear()
            End Try

' Every routed branch and the normal fall-through meet here. The routed branches jump here with
' tabla still open, so it is closed here too.
fin_particiones:
            ' On the normal fall-through, tabla has already been closed and set to Nothing, so
            ' this check only closes it after a routed jump.
            If tabla IsNot Nothing AndAlso tabla.State > 0 Then tabla.Close()
            ' reg_part is closed here on every path that reaches the label. deshabilita_est is not
            ' handled here and is closed inside its own branches.
            reg_part.Close()
        Catch ex As Exception
            ' Reached when something outside the inner Try blocks throws, including a Close at
            ' fin_particiones. Each recordset is closed only if it is still open, so a partly
            ' finished event does not leave cursors on dbs.
            If tabla IsNot Nothing AndAlso tabla.State > 0 Then
                tabla.Close()
            End If
            If reg_part IsNot Nothing AndAlso reg_part.State > 0 Then
                reg_part.Close()
            End If
            If deshabilitada IsNot Nothing AndAlso deshabilitada.State > 0 Then
                deshabilitada.Close()
            End If
            If cliente IsNot Nothing AndAlso cliente.State > 0 Then
                cliente.Close()
            End If
            If estaciones IsNot Nothing AndAlso estaciones.State > 0 Then
                estaciones.Close()
            End If
            ' The event's remaining steps are abandoned. Only this general label is logged, and
            ' the caller receives no exception.
            errors_log(Err.Description.ToString, "Servidor - Module2 - Event_CID")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Keeps the letters of an event code: a Contact ID code "E130" gives "E", a SIA code "BA" gives
    ''' "BA", "1130" gives "" and "APNR" gives "APNR". Handlers match a zone or user only when this is
    ''' under three characters long.
    ''' </summary>
    Function Valor_text(ByVal codigo As String) As String
        ' Built up one character at a time, in the original order, so "E1R3" gives "ER". An empty
        ' or missing code gives "".
        Dim texto As String = ""
        Dim n As Integer
        For n = 1 To Len(codigo)
            ' Mid returns a one-character string, and index 0 tests that character. Any Unicode
            ' letter counts, not just A to Z.
            If Char.IsLetter(Mid(codigo, n, 1), 0) Then
                texto &= Mid(codigo, n, 1)
            End If
        Next
        ' Letters keep their original case, because no conversion to upper or lower case is done
        ' here.
        Valor_text = texto
    End Function

    ''' <summary>
    ''' Second code lookup: a Contact ID code whose qualifier comes as a digit (1 new event, 3 restore,
    ''' 6 repeated) matches the code tabla holds with the letter (E, R, P), so "1130" matches "E130"
    ''' and "3401" matches "R401". Any other code must equal tabla's, ignoring case and outer spaces.
    ''' </summary>
    Private Function bus_cod1(ByVal codigo As String, ByVal codigo_tabla As String) As Boolean
        ' Only the local copy changes, since the parameter is ByVal, and event_CID keeps using the
        ' code as received. Trimming and upper-casing first means " e130" and "E130" compare
        ' equal.
        codigo = UCase(Trim(codigo))
        ' Only four-character values that IsNumeric accepts are rewritten. A leading digit other
        ' than 1, 3 or 6, such as "2130", keeps its digit and can only match a stored "2130".
        If Len(codigo) = 4 AndAlso IsNumeric(codigo) Then
            Select Case Left(codigo, 1)
                Case "1"
                    ' Mid(codigo, 2) keeps the last three characters, so "1130" becomes "E130"
                    ' before the comparison.
                    codigo = "E" & Mid(codigo, 2)
                Case "3"
                    codigo = "R" & Mid(codigo, 2)
                Case "6"
                    codigo = "P" & Mid(codigo, 2)
            End Select
        End If
        ' The table value is trimmed and upper-cased in the same way as the code. The emptiness
        ' test stops an empty code from matching a blank table row.
        bus_cod1 = (codigo_tabla.Trim <> "" AndAlso codigo = UCase(Trim(codigo_tabla)))
    End Function

End Module
