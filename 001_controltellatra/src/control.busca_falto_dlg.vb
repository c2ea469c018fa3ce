' Handles a missed-signal event by queuing it for dispatch once. It first returns early if a
' matching row already sits in temporales or temporales_bkp. Then it resolves the client's station
' from cliente and estaciones, and attempts the SMS or mail notification. Finally it either
' inserts the event into temporales or, when the station appears in deshabilita_est, writes a
' history record through hist_dat. escapa_sql quotes every value placed into these inline SQL
' strings. valida_hora and sum_uno are separate helpers for time checks and counting.
Imports ADODB
Partial Module control

    ''' <summary>
    ''' datos must hold at least eight items, in this order: account, account name, partition, event
    ''' type, description, code, priority and partition number.
    ''' </summary>
    Private Sub busca_falto_dlg(ByVal datos() As Object)
        Dim cuenta_mst, nom_cuenta, particion, codigo, descripcion, num_part, tipo_evento As String
        Dim prioridad As Integer
        Dim est As String
        Dim rstTemp As Recordset
        Dim rstEstacOn As Recordset
        'Verifica que el despacho por falta de señal no se encuentre
        'registrado en la tabla temporales
        cuenta_mst = datos(0).ToString
        nom_cuenta = datos(1).ToString
        particion = datos(2).ToString
        tipo_evento = datos(3).ToString
        descripcion = datos(4).ToString
        codigo = datos(5).ToString
        ' This line runs before any Try, so a short datos array or a non-numeric priority raises
        ' straight to the caller.
        prioridad = CInt(datos(6).ToString)
        num_part = datos(7).ToString

        Try
            Dim rstCliente As Recordset
            Dim rstEstaciones As Recordset

            Try
                rstTemp = New Recordset
                With rstTemp
                    ' All five fields must match for a row to count as a duplicate. An event
                    ' differing only in description or priority is still treated as already
                    ' queued.
                    .Open("select * from temporales where " & _
                          "cuenta_mst = '" & escapa_sql(cuenta_mst) & "' and" & _
                          " nom_cuenta = '" & escapa_sql(nom_cuenta) & "' and" & _
                          " particion = '" & escapa_sql(particion) & "' and" & _
                          " codigo = '" & escapa_sql(codigo) & "' and" & _
                          " tipo = '" & escapa_sql(tipo_evento) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                    If Not (.EOF) Then
                        'ya existe
                        .Close()
                        rstTemp = Nothing
                        Exit Sub
                    End If
                    .Close()
                    rstTemp = Nothing
                End With
            Catch e As Exception
                ' A failed duplicate query is cleared and treated as "not found", so processing
                ' continues rather than dropping the event.
                Err.Clear()
            End Try

            Try
                rstTemp = New Recordset
                With rstTemp
                    ' The backup table is checked too, so an event already moved out of temporales
                    ' is not queued again.
                    .Open("select * from temporales_bkp where " & _
                          "cuenta_mst = '" & escapa_sql(cuenta_mst) & "' and" & _
                          " nom_cuenta = '" & escapa_sql(nom_cuenta) & "' and" & _
                          " particion = '" & escapa_sql(particion) & "' and" & _
                          " codigo = '" & escapa_sql(codigo) & "' and" & _
                          " tipo = '" & escapa_sql(tipo_evento) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                    If Not (.EOF) Then
                        'ya existe
                        .Close()
                        rstTemp = Nothing
                        Exit Sub
                    End If
                    .Close()
                    rstTemp = Nothing
                End With
            Catch e As Exception
                Err.Clear()
            End Try

            Try
                rstCliente = New Recordset
                rstCliente.Open("select * from cliente" & " where cuenta = '" & escapa_sql(cuenta_mst) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                If Not rstCliente.EOF Then
                    If Not (IsDBNull(rstCliente.Fields("estacion").Value)) And _
                       rstCliente.Fields("estacion").Value.ToString <> "" Then

                        rstEstaciones = New Recordset
                        rstEstaciones.Open("select * from estaciones where " & _
                             "numero = '" & escapa_sql(rstCliente.Fields("estacion").Value.ToString) & "'", _
                             dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

                        ' The client's station is kept only if it also exists in estaciones. For
                        ' example, cliente.estacion "12" with no estaciones row numbered '12'
                        ' yields est "0".
                        If rstEstaciones.EOF Then
                            est = "0"
                        Else
                            est = rstCliente.Fields("estacion").Value.ToString
                        End If
                        rstEstaciones.Close()
                    Else
                        est = "0"
                    End If
                Else
                    est = "0"
                End If
                rstCliente.Close()
                rstCliente = Nothing
            Catch e As Exception
                ' A failed lookup counts as no station, so the dispatch still goes out below.
                est = "0"
                errors_log(Err.Description.ToString, "Control de Eventos - control - busca_falto_dlg - estacion")
                Err.Clear()
            End Try

            Try
                'Verifica si el reporte sms, tu único seguro o correo esta habilitado
                'de ser así se envía un sms y/o un email
                verifica_group_sms_mail_notify(cuenta_mst, nom_cuenta, particion, tipo_evento, _
                                               prioridad, codigo, _
                                               descripcion, num_part, "")
            Catch e As Exception
                Err.Clear()
            End Try

            'Verifica si la estación está habilitada para recibir eventos
            Try
                rstEstacOn = New Recordset
                ' est is compared as text, as the station lookups do. "0" stands for no station.
                rstEstacOn.Open("select * from deshabilita_est where numero = '" & escapa_sql(est) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                ' No deshabilita_est row for est means the station accepts events. The insert
                ' stores est in the color column, "0" for receptor and linea, and the date and
                ' time as dd/MM/yyyy and HH:mm:ss text.
                If rstEstacOn.EOF Then
                    'ingresa nuevo registro en temporales
                    dbs.Execute("INSERT INTO temporales " & _
                    "(fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & escapa_sql(cuenta_mst) & "','" & escapa_sql(nom_cuenta) & "','" & escapa_sql(particion) & "','" & escapa_sql(tipo_evento) & "','" & prioridad & "','" & escapa_sql(codigo) & "','" & escapa_sql(descripcion) & "','" & escapa_sql(num_part) & "','" & escapa_sql(est) & "','0','0')")
                Else
                    ' The station is disabled, so the event is closed in history instead of being
                    ' queued. The Boolean result of hist_dat is not acted on in either language
                    ' branch.
                    If idioma = "English" Then
                        'guarda el despacho automático en Hist_dat
                        If hist_dat(cuenta_mst, num_part, codigo, tipo_evento, prioridad, descripcion, nom_cuenta, particion, CDate(FormatDateTime(Now, DateFormat.LongTime)), CDate(FormatDateTime(Now, DateFormat.ShortDate)), "Automatic Dispatch System - No Procedure Selected Event", "0", "0") Then
                        End If
                    Else
                        hist_dat(cuenta_mst, num_part, codigo, tipo_evento, prioridad, descripcion, nom_cuenta, particion, CDate(FormatDateTime(Now, DateFormat.LongTime)), CDate(FormatDateTime(Now, DateFormat.ShortDate)), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", "0", "0")
                    End If
                End If
            Catch e As Exception
                Err.Clear()
            End Try

            ' Normal-path cleanup: State greater than zero means the recordset is still open, so
            ' it is closed before the reference is released.
            If Not rstEstacOn Is Nothing Then
                If rstEstacOn.State > 0 Then
                    rstEstacOn.Close()
                End If
                rstEstacOn = Nothing
            End If

            If Not rstTemp Is Nothing Then
                If rstTemp.State > 0 Then
                    rstTemp.Close()
                End If
                rstTemp = Nothing
            End If

        Catch e As Exception

            ' Outer handler: it logs the error, and a failure while logging is itself swallowed.
            ' It then closes whatever recordsets are still open, as the normal path does.
            Try
                'saca el error de la variable err para su manipulación
                errors_log(Err.Description.ToString, "Control de Eventos - control - busca_falto_dlg")
            Catch
                Err.Clear()
            End Try
            If Not rstEstacOn Is Nothing Then
                If rstEstacOn.State > 0 Then
                    rstEstacOn.Close()
                End If
                rstEstacOn = Nothing
            End If

            If Not rstTemp Is Nothing Then
                If rstTemp.State > 0 Then
                    rstTemp.Close()
                End If
                rstTemp = Nothing
            End If

            Err.Clear()

        End Try

    End Sub

    'duplica las comillas simples de un valor de texto para la consulta
    Private Function escapa_sql(ByVal valor As String) As String
        ' Nothing is returned unchanged. Otherwise each quote is doubled, so a'b becomes a''b and
        ' the value stays inside its quoted SQL literal.
        If valor Is Nothing Then
            Return valor
        End If
        Return valor.Replace("'", "''")
    End Function

    'función estática que valida los horarios comparándolos entre sí
    Private Function valida_hora(ByVal hora_suma As String, _
        ByVal hora_int As String, ByVal fecha_ats As Date, ByVal hora_ini As String) As Boolean

        Try

            ' Times before 23:53:59 are passed through SumarHoras with 00:05:59 before any
            ' comparison. Later times are compared as they are.
            If System.TimeSpan.Parse(hora_int) < System.TimeSpan.Parse("23:53:59") Then
                hora_int = SumarHoras(Format(DateTime.Parse("00:05:59"), _
                    "HH:mm:ss"), Format(DateTime.Parse(hora_int), "HH:mm:ss"))
            End If
            ' A hora_suma later than the adjusted hora_int fails at once, whatever the date.
            If System.TimeSpan.Parse(hora_suma) > System.TimeSpan.Parse(hora_int) Then
                Return False
            End If

            ' The further checks apply only when fecha_ats falls on a different day than today.
            ' The days are compared as short-date strings in the current culture.
            If FormatDateTime(fecha_ats, DateFormat.ShortDate) <> _
                FormatDateTime(Now(), DateFormat.ShortDate) Then

                If System.TimeSpan.Parse(hora_int) > System.TimeSpan.Parse("23:52:00") Then

                    'convierto las horas cortas a larga de dia
                    If System.TimeSpan.Parse(hora_ini) < System.TimeSpan.Parse("23:53:59") Then
                        hora_ini = SumarHoras(Format(DateTime.Parse("00:05:59"), _
                            "HH:mm:ss"), Format(DateTime.Parse(hora_ini), "HH:mm:ss"))
                    End If
                    ' hora_ini, adjusted the same way as hora_int, must not be earlier than the
                    ' current clock time.
                    If System.TimeSpan.Parse(hora_ini) < _
                        System.TimeSpan.Parse(Format(Now, "HH:mm:ss")) Then
                        Return False
                    End If

                    If System.TimeSpan.Parse(hora_ini) > System.TimeSpan.Parse("23:59:59") Then
                        ' This branch only acts when fecha_ats plus two days is today. In that
                        ' case hora_ini is reset to 00:05:59 and compared against the current
                        ' time.
                        Dim fecha_fut As Date = DateAdd(DateInterval.Day, 2, fecha_ats)
                        If FormatDateTime(fecha_fut, DateFormat.ShortDate) = _
                            FormatDateTime(Now(), DateFormat.ShortDate) Then

                            hora_ini = "00:05:59"
                            If System.TimeSpan.Parse(hora_ini) < _
                                System.TimeSpan.Parse(Format(Now, "HH:mm:ss")) Then
                                Return False
                            End If

                        End If
                    End If
                End If
            End If

            Return True

        Catch e As Exception

            ' Any parse or SumarHoras failure lands here. The Catch returns nothing explicitly, so
            ' the function yields False, the Boolean default.
            Try
                'saca el error de la variable err para su manipulación
                errors_log(Err.Description.ToString, "Control de Eventos - control - valida_hora")
            Catch
                Err.Clear()
            End Try
            Err.Clear()

        End Try

    End Function

    Private Function sum_uno(ByVal numero As Integer) As Integer

        Try

            ' If the addition raises, for example on overflow at the Integer maximum, the Catch
            ' clears it and the function returns 0, the Integer default.
            numero = numero + 1
            Return numero

        Catch e As Exception
            Err.Clear()
        End Try

    End Function


End Module
