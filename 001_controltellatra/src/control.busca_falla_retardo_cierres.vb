' Polls a schedule table in an endless loop and raises a "closing not received" alert for each
' active account partition whose opening has been recorded but whose closing has not, once the
' per-day delay has passed. busca_falla_retardo_cierres reads every horario row on each pass and
' picks today's delay column. It passes the account, partition and delay to
' sin_apertura_ret_cierr, which queries the apertura and cierre tables through the shared
' connection dbs. When the limit has passed, inicia_thread_busca_falto_dlg fills a shared array
' and starts busca_falto_dlg on its own thread with a copy of that array. An error on one row is
' dropped and the scan goes on, while an error outside the row loop is logged and control passes
' to inicia_busca_falla_retardo_cierres.
Imports System.Threading

Partial Module control

    ''' <summary>
    ''' Never returns on its own: the outer While 1 = 1 runs until an exception escapes the row
    ''' loop, and the Catch then ends this call after handing off. Each pass opens a fresh
    ''' recordset, so rows added or changed in horario between passes are seen on the next pass.
    ''' </summary>
    Friend Sub busca_falla_retardo_cierres()

        ' Recordset over the whole horario table, created anew each pass and set to Nothing after
        ' closing, so the outer Catch can tell whether one is still open.
        Dim cursor_horario As ADODB.Recordset

        ' Flags taken from the apertura and cierre columns of the current row; a null or empty
        ' column gives 0.
        Dim num_apertura As Integer
        Dim num_cierre As Integer

        ' Delay from today's weekday column, held as a time of day truncated to whole minutes;
        ' midnight stands for no delay set.
        Dim hora_ret_cierre As Date
        Dim d_semana As Integer
        Dim hora_actual As Date

        d_semana = 0
        num_apertura = 0
        num_cierre = 0
        hora_ret_cierre = Nothing
        hora_actual = Nothing

        Try
            While 1 = 1

                ' With Monday as the first day, Weekday returns 1 for Monday through 7 for Sunday,
                ' which the seven If blocks below map to ret_cie_lun through ret_cie_dom. For
                ' example, on a Wednesday d_semana is 3 and only the ret_cie_mie block runs.
                d_semana = Weekday(Now, FirstDayOfWeek.Monday)
                hora_actual = FormatDateTime(Now, DateFormat.ShortTime)
                cursor_horario = New ADODB.Recordset
                ' Read-only query of every schedule row; filtering by active flag and weekday
                ' happens row by row in code, not in the SQL.
                cursor_horario.Open("select * from horario", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                While cursor_horario.EOF = False
                    ' This Try covers a single row: any error from a bad value or from
                    ' sin_apertura_ret_cierr is cleared and the loop moves to the next row, so one
                    ' faulty row does not stop the scan.
                    Try
                        ' Compares the text form of the field, so only a value that prints as
                        ' "True" enables the check; null, false or any other text skips the row.
                        If cursor_horario.Fields("ret_cie_activo").Value.ToString = "True" Then
                            If d_semana = 1 Then
                                ' verifica si existe Hora de Retardo de Cierre Lunes
                                If Not IsDBNull(cursor_horario.Fields("ret_cie_lun").Value) And Not cursor_horario.Fields("ret_cie_lun").Value.ToString = "00:00:00" Then
                                    ' The stored delay is parsed with CDate, formatted by
                                    ' FormatDateTime ShortTime as hh:mm and converted back to
                                    ' Date, which drops the seconds and any date part. Example:
                                    ' "01:30:45" becomes 01:30. A null column or "00:00:00" gives
                                    ' midnight, which sin_apertura_ret_cierr treats as no delay.
                                    hora_ret_cierre = FormatDateTime(CDate(cursor_horario.Fields("ret_cie_lun").Value.ToString), DateFormat.ShortTime)
                                Else
                                    hora_ret_cierre = CDate("00:00:00")
                                End If
                                ' And evaluates both sides even for a null field; DBNull prints as
                                ' an empty string, so the text test does not throw. The text is
                                ' converted implicitly to Integer, and a non-numeric value throws
                                ' and sends the row to the inner Catch.
                                If Not IsDBNull(cursor_horario.Fields("apertura").Value) And Not cursor_horario.Fields("apertura").Value.ToString = "" Then
                                    num_apertura = cursor_horario.Fields("apertura").Value.ToString
                                Else
                                    num_apertura = "0"
                                End If
                                If Not IsDBNull(cursor_horario.Fields("cierre").Value) And Not cursor_horario.Fields("cierre").Value.ToString = "" Then
                                    num_cierre = cursor_horario.Fields("cierre").Value.ToString
                                Else
                                    num_cierre = "0"
                                End If

                                ' Row values go over as text, with the delay and both flags after
                                ' them; sin_apertura_ret_cierr looks up apertura and cierre rows
                                ' by cuenta_mst and num_part.
                                sin_apertura_ret_cierr(cursor_horario.Fields("cuenta_mst").Value.ToString, cursor_horario.Fields("particion").Value.ToString, cursor_horario.Fields("nom_cuenta").Value.ToString, cursor_horario.Fields("num_part").Value.ToString, hora_ret_cierre, num_apertura, num_cierre)

                            End If

                            ' Tuesday block, the same steps as Monday with ret_cie_mar; only one
                            ' block runs per row because d_semana holds a single value per pass.
                            If d_semana = 2 Then
                                ' verifica si existe Hora de Retardo de Cierre Martes
                                If Not IsDBNull(cursor_horario.Fields("ret_cie_mar").Value) And Not cursor_horario.Fields("ret_cie_mar").Value.ToString = "00:00:00" Then
                                    hora_ret_cierre = FormatDateTime(CDate(cursor_horario.Fields("ret_cie_mar").Value.ToString), DateFormat.ShortTime)
                                Else
                                    hora_ret_cierre = CDate("00:00:00")
                                End If
                                If Not IsDBNull(cursor_horario.Fields("apertura").Value) And Not cursor_horario.Fields("apertura").Value.ToString = "" Then
                                    num_apertura = cursor_horario.Fields("apertura").Value.ToString
                                Else
                                    num_apertura = "0"
                                End If
                                If Not IsDBNull(cursor_horario.Fields("cierre").Value) And Not cursor_horario.Fields("cierre").Value.ToString = "" Then
                                    num_cierre = cursor_horario.Fields("cierre").Value.ToString
                                Else
                                    num_cierre = "0"
                                End If

                                sin_apertura_ret_cierr(cursor_horario.Fields("cuenta_mst").Value.ToString, cursor_horario.Fields("particion").Value.ToString, cursor_horario.Fields("nom_cuenta").Value.ToString, cursor_horario.Fields("num_part").Value.ToString, hora_ret_cierre, num_apertura, num_cierre)
                            End If

                            ' Wednesday block with ret_cie_mie, otherwise identical to the Monday
                            ' steps.
                            If d_semana = 3 Then
                                ' verifica si existe Hora de Retardo de Cierre Miercoles
                                If Not IsDBNull(cursor_horario.Fields("ret_cie_mie").Value) And Not cursor_horario.Fields("ret_cie_mie").Value.ToString = "00:00:00" Then
                                    hora_ret_cierre = FormatDateTime(CDate(cursor_horario.Fields("ret_cie_mie").Value.ToString), DateFormat.ShortTime)
                                Else
                                    hora_ret_cierre = CDate("00:00:00")
                                End If
                                If Not IsDBNull(cursor_horario.Fields("apertura").Value) And Not cursor_horario.Fields("apertura").Value.ToString = "" Then
                                    num_apertura = cursor_horario.Fields("apertura").Value.ToString
                                Else
                                    num_apertura = "0"
                                End If
                                If Not IsDBNull(cursor_horario.Fields("cierre").Value) And Not cursor_horario.Fields("cierre").Value.ToString = "" Then
                                    num_cierre = cursor_horario.Fields("cierre").Value.ToString
                                Else
                                    num_cierre = "0"
                                End If

                                sin_apertura_ret_cierr(cursor_horario.Fields("cuenta_mst").Value.ToString, cursor_horario.Fields("particion").Value.ToString, cursor_horario.Fields("nom_cuenta").Value.ToString, cursor_horario.Fields("num_part").Value.ToString, hora_ret_cierre, num_apertura, num_cierre)
                            End If

                            ' Thursday block with ret_cie_jue.
                            If d_semana = 4 Then
                                ' verifica si existe Hora de Retardo de Cierre Jueves
                                If Not IsDBNull(cursor_horario.Fields("ret_cie_jue").Value) And Not cursor_horario.Fields("ret_cie_jue").Value.ToString = "00:00:00" Then
                                    hora_ret_cierre = FormatDateTime(CDate(cursor_horario.Fields("ret_cie_jue").Value.ToString), DateFormat.ShortTime)
                                Else
                                    hora_ret_cierre = CDate("00:00:00")
                                End If
                                If Not IsDBNull(cursor_horario.Fields("apertura").Value) And Not cursor_horario.Fields("apertura").Value.ToString = "" Then
                                    num_apertura = cursor_horario.Fields("apertura").Value.ToString
                                Else
                                    num_apertura = "0"
                                End If
                                If Not IsDBNull(cursor_horario.Fields("cierre").Value) And Not cursor_horario.Fields("cierre").Value.ToString = "" Then
                                    num_cierre = cursor_horario.Fields("cierre").Value.ToString
                                Else
                                    num_cierre = "0"
                                End If

                                sin_apertura_ret_cierr(cursor_horario.Fields("cuenta_mst").Value.ToString, cursor_horario.Fields("particion").Value.ToString, cursor_horario.Fields("nom_cuenta").Value.ToString, cursor_horario.Fields("num_part").Value.ToString, hora_ret_cierre, num_apertura, num_cierre)
                            End If

                            ' Friday block with ret_cie_vie.
                            If d_semana = 5 Then
                                ' verifica si existe Hora de Retardo de Cierre Viernes
                                If Not IsDBNull(cursor_horario.Fields("ret_cie_vie").Value) And Not cursor_horario.Fields("ret_cie_vie").Value.ToString = "00:00:00" Then
                                    hora_ret_cierre = FormatDateTime(CDate(cursor_horario.Fields("ret_cie_vie").Value.ToString), DateFormat.ShortTime)
                                Else
                                    hora_ret_cierre = CDate("00:00:00")
                                End If
                                If Not IsDBNull(cursor_horario.Fields("apertura").Value) And Not cursor_horario.Fields("apertura").Value.ToString = "" Then
                                    num_apertura = cursor_horario.Fields("apertura").Value.ToString
                                Else
                                    num_apertura = "0"
                                End If
                                If Not IsDBNull(cursor_horario.Fields("cierre").Value) And Not cursor_horario.Fields("cierre").Value.ToString = "" Then
                                    num_cierre = cursor_horario.Fields("cierre").Value.ToString
                                Else
                                    num_cierre = "0"
                                End If
                                sin_apertura_ret_cierr(cursor_horario.Fields("cuenta_mst").Value.ToString, cursor_horario.Fields("particion").Value.ToString, cursor_horario.Fields("nom_cuenta").Value.ToString, cursor_horario.Fields("num_part").Value.ToString, hora_ret_cierre, num_apertura, num_cierre)
                            End If

                            ' Saturday block with ret_cie_sab.
                            If d_semana = 6 Then
                                ' verifica si existe Hora de Retardo de Cierre Sabado
                                If Not IsDBNull(cursor_horario.Fields("ret_cie_sab").Value) And Not cursor_horario.Fields("ret_cie_sab").Value.ToString = "00:00:00" Then
                                    hora_ret_cierre = FormatDateTime(CDate(cursor_horario.Fields("ret_cie_sab").Value.ToString), DateFormat.ShortTime)
                                Else
                                    hora_ret_cierre = CDate("00:00:00")
                                End If
                                If Not IsDBNull(cursor_horario.Fields("apertura").Value) And Not cursor_horario.Fields("apertura").Value.ToString = "" Then
                                    num_apertura = cursor_horario.Fields("apertura").Value.ToString
                                Else
                                    num_apertura = "0"
                                End If
                                If Not IsDBNull(cursor_horario.Fields("cierre").Value) And Not cursor_horario.Fields("cierre").Value.ToString = "" Then
                                    num_cierre = cursor_horario.Fields("cierre").Value.ToString
                                Else
                                    num_cierre = "0"
                                End If
                                sin_apertura_ret_cierr(cursor_horario.Fields("cuenta_mst").Value.ToString, cursor_horario.Fields("particion").Value.ToString, cursor_horario.Fields("nom_cuenta").Value.ToString, cursor_horario.Fields("num_part").Value.ToString, hora_ret_cierre, num_apertura, num_cierre)
                            End If

                            ' Sunday block with ret_cie_dom; Weekday returns 7 for Sunday because
                            ' Monday was given as the first day.
                            If d_semana = 7 Then
                                ' verifica si existe Hora de Retardo de Cierre Domingo
                                If Not IsDBNull(cursor_horario.Fields("ret_cie_dom").Value) And Not cursor_horario.Fields("ret_cie_dom").Value.ToString = "00:00:00" Then
                                    hora_ret_cierre = FormatDateTime(CDate(cursor_horario.Fields("ret_cie_dom").Value.ToString), DateFormat.ShortTime)
                                Else
                                    hora_ret_cierre = CDate("00:00:00")
                                End If
                                If Not IsDBNull(cursor_horario.Fields("apertura").Value) And Not cursor_horario.Fields("apertura").Value.ToString = "" Then
                                    num_apertura = cursor_horario.Fields("apertura").Value.ToString
                                Else
                                    num_apertura = "0"
                                End If
                                If Not IsDBNull(cursor_horario.Fields("cierre").Value) And Not cursor_horario.Fields("cierre").Value.ToString = "" Then
                                    num_cierre = cursor_horario.Fields("cierre").Value.ToString
                                Else
                                    num_cierre = "0"
                                End If
                                sin_apertura_ret_cierr(cursor_horario.Fields("cuenta_mst").Value.ToString, cursor_horario.Fields("particion").Value.ToString, cursor_horario.Fields("nom_cuenta").Value.ToString, cursor_horario.Fields("num_part").Value.ToString, hora_ret_cierre, num_apertura, num_cierre)

                            End If

                        End If

                    Catch q_error As Exception
                        Err.Clear()
                    End Try
                    ' MoveNext sits after the inner Try, so a row that failed still advances;
                    ' without it the loop would retry the same row forever.
                    cursor_horario.MoveNext()

                End While
                ' The recordset is closed and dropped at the end of each pass, so none stays open
                ' during the sleep.
                cursor_horario.Close()
                cursor_horario = Nothing
                ' Pause between full passes; times are compared at minute precision, so the same
                ' check repeats many times within one minute.
                Thread.Sleep(500)
            End While

        Catch q_error As Exception
            Try
                ' State above 0 means the recordset is not closed (adStateClosed is 0), so only an
                ' open cursor is closed.
                If Not cursor_horario Is Nothing Then
                    If cursor_horario.State > 0 Then
                        cursor_horario.Close()
                    End If
                    cursor_horario = Nothing
                End If
            Catch sb_err As Exception
                Err.Clear()
            End Try

            Try
                Dim fechaActual As String
                Dim horaActual As String
                fechaActual = Format(Now, "dd/MM/yyyy")
                horaActual = Format(Now, "HH:mm:ss")
                ' Logs the description held by the Err object under a label naming this method; a
                ' failure while logging is cleared, so the handoff below still runs.
                errors_log(Err.Description.ToString, "Control de Eventos - control - busca_falla_retardo_cierres")
            Catch ex_log As Exception
                Err.Clear()

            End Try
            Err.Clear()
            ' Half-second wait before handing off, so a failure that repeats at once is not
            ' retried in a tight loop.
            Thread.Sleep(500)
            ' Control passes to inicia_busca_falla_retardo_cierres and this call then returns,
            ' leaving the scan to whatever that method starts.
            inicia_busca_falla_retardo_cierres()
        End Try
    End Sub
    ''' <summary>
    ''' Starts busca_falto_dlg on a new thread with the alert data. Any error here, including a
    ''' failed start, is cleared without logging, and then no alert goes out.
    ''' </summary>
    Private Function inicia_thread_busca_falto_dlg(cuenta As String, nom_cuenta As String, particion As String, tipo As String, turno As String, codigo As String, prioridad As String, num_part As String) As Boolean


        Try
            ' Every call writes into the same module-level array, under a lock because several
            ' threads raise alerts, and hands the new thread its own copy, so a later call cannot
            ' change the alert of a thread that has not read it yet. Slots 0 to 7 are read by
            ' busca_falto_dlg by position, so the order must stay as written.
            SyncLock busca_falto_dlg_array
            busca_falto_dlg_array(0) = cuenta
            busca_falto_dlg_array(1) = nom_cuenta
            busca_falto_dlg_array(2) = particion
            busca_falto_dlg_array(3) = tipo
            busca_falto_dlg_array(4) = turno
            busca_falto_dlg_array(5) = codigo
            busca_falto_dlg_array(6) = prioridad
            busca_falto_dlg_array(7) = num_part

            ' thread_busca_falto_dlg refers only to the newest thread; earlier threads keep
            ' running but can no longer be reached through this field.
            thread_busca_falto_dlg = New Thread(AddressOf busca_falto_dlg)
            ' Start(Object) passes the clone as the thread's parameter, so busca_falto_dlg takes a
            ' single Object argument.
            thread_busca_falto_dlg.Start(busca_falto_dlg_array.Clone())
            End SyncLock

        Catch ex_thread As Exception
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Decides for one partition whether to raise the closing alert. It needs the opening flag set
    ''' to 1 and a delay other than midnight, an opening row in apertura and no closing row in
    ''' cierre. It then compares the limit built from the opening hour and the delay with the
    ''' current minute. Every error ends in the Catch, which logs it and returns.
    ''' </summary>
    Private Function sin_apertura_ret_cierr(cuenta As String, particion As String, nom_cuenta As String, num_part As String, hora_ret_cie As Date, aper_1 As Integer, cier_1 As Integer) As Boolean

        ' Both cursors are checked for Nothing in the Catch, because an error can occur before
        ' either has been created.
        Dim cursor_apertura As ADODB.Recordset
        Dim cursor_cierre As ADODB.Recordset
        Dim fecha_apertura As Date
        Dim hora As Date
        Dim hora_cero As Date
        Dim hora_ret_cierre As Date
        Dim hora_actual As Date
        Dim cursor_evento As ADODB.Recordset
        fecha_apertura = Nothing
        hora = Nothing
        hora_cero = Nothing
        hora_ret_cierre = Nothing
        hora_actual = Nothing
        cursor_evento = New ADODB.Recordset
        Try
            ' Midnight as hh:mm, the value the caller passes when no delay is configured.
            hora_cero = FormatDateTime(CDate("00:00:00"), DateFormat.ShortTime)
            ' Current time at minute precision with no date part, so the comparison below is by
            ' time of day only.
            hora_actual = FormatDateTime(Now, DateFormat.ShortTime)
            '........VALIDA APERTURA....'

            If aper_1 = "1" Then
                ' verifica si existe Hora de Cierre
                If hora_ret_cie <> hora_cero = True Or IsDBNull(hora_ret_cie) Then

                    ' Reached only when the caller's flag is 1 and the delay differs from
                    ' midnight; hora_ret_cie is a Date, so IsDBNull on it is never true and the
                    ' delay comparison alone decides.
                    cursor_apertura = New ADODB.Recordset
                    Dim cmd_apertura As New ADODB.Command
                    cmd_apertura.ActiveConnection = dbs
                    ' The two question marks are filled by position from the parameters appended
                    ' below, both bound as Unicode strings of up to 255 characters.
                    cmd_apertura.CommandText = "select * from apertura where cuenta_mst = ? and num_part = ? and apertura = '1'"
                    cmd_apertura.Parameters.Append(cmd_apertura.CreateParameter("cuenta_mst", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, cuenta))
                    cmd_apertura.Parameters.Append(cmd_apertura.CreateParameter("num_part", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, num_part))
                    cursor_apertura.Open(cmd_apertura, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                    ' Only the first matching opening row is read; with several matches, the
                    ' recordset order decides which hour is used.
                    If cursor_apertura.EOF = False Then
                        ' verifica si existe un cierre en  la hora esperada + min y max 
                        fecha_apertura = FormatDateTime(CDate(cursor_apertura.Fields("fecha").Value.ToString), DateFormat.ShortDate)
                        ' Opening hour reduced to hh:mm, the same precision as the delay and the
                        ' current time.
                        hora = FormatDateTime(CDate(cursor_apertura.Fields("hora").Value.ToString), DateFormat.ShortTime)

                        cursor_cierre = New ADODB.Recordset
                        Dim cmd_cierre As New ADODB.Command
                        cmd_cierre.ActiveConnection = dbs
                        ' The query matches on account, partition and the flag only, so any
                        ' closing row found stops the check whatever its time.
                        cmd_cierre.CommandText = "select * from cierre WHERE cuenta_mst = ? and num_part = ? and cierre = '1'"
                        cmd_cierre.Parameters.Append(cmd_cierre.CreateParameter("cuenta_mst", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, cuenta))
                        cmd_cierre.Parameters.Append(cmd_cierre.CreateParameter("num_part", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 255, num_part))
                        cursor_cierre.Open(cmd_cierre, , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)

                        ' A closing is already recorded, so both cursors are closed and the
                        ' function ends without an alert.
                        If cursor_cierre.EOF = False Then

                            cursor_apertura.Close()
                            cursor_apertura = Nothing
                            cursor_cierre.Close()
                            cursor_cierre = Nothing

                            Exit Function

                        End If


                        cursor_cierre.Close()
                        cursor_cierre = Nothing

                        ' The limit is computed by SumarHoras from the opening hour and the
                        ' configured delay.
                        hora_ret_cierre = SumarHoras(hora, hora_ret_cie)

                        ' Strictly earlier: with a limit of 09:30, the alert is raised from 09:31
                        ' on and never at 09:30. Nothing here records that an alert went out, so
                        ' while an opening stands without a closing, every pass that reaches this
                        ' line starts another alert thread.
                        If hora_ret_cierre < hora_actual Then

                            ' idioma selects only the message text; code CINR and priority 6 are
                            ' the same in both languages.
                            If idioma = "English" Then
                                If inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "CLOSING NOT RECEIVED", "CLOSING NOT RECEIVED", "CINR", "6", num_part) = True Then

                                Else

                                End If
                            Else
                                inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "CIERRE NO RECIBIDO", "CIERRE NO RECIBIDO", "CINR", "6", num_part)
                            End If
                            ' On the alert path the opening cursor is closed before leaving; the
                            ' closing cursor was already closed above.
                            cursor_apertura.Close()
                            cursor_apertura = Nothing


                            Exit Function


                        End If
                    End If
                    ' Reached with no opening row or before the limit: the cursor is closed here.
                    cursor_apertura.Close()
                    cursor_apertura = Nothing

                End If
            End If


        Catch ex As Exception
            ' Cleanup sits in its own Try so that a failure while closing a cursor does not skip
            ' the logging step.
            Try
                If Not cursor_apertura Is Nothing Then
                    If cursor_apertura.State > 0 Then
                        cursor_apertura.Close()
                    End If
                    cursor_apertura = Nothing
                End If
                If Not cursor_cierre Is Nothing Then
                    If cursor_cierre.State > 0 Then
                        cursor_cierre.Close()
                    End If
                    cursor_cierre = Nothing
                End If
            Catch sb_err As Exception
                Err.Clear()
            End Try
            Try
                ' Logs under this method's label and returns, so the caller's row loop goes on
                ' with the next schedule row.
                errors_log(Err.Description.ToString, "Control de Eventos - control - sin_apertura_ret_cierr")
            Catch ex_log As Exception
                Err.Clear()

            End Try
            Err.Clear()
            Exit Function
        End Try

    End Function

End Module
