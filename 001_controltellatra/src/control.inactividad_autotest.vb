' Runs two endless background polling loops on their own threads, and has a starter for a third
' routine, crt_aper_cie. The inactivity loop scans particiones every half second and raises a TIEX
' event for any partition whose stored date is older than its allowed number of inactive days. The
' autotest loop scans the autotest table every second and raises an ATNR event when valida_hora
' reports that a partition's interval has lapsed. Both loops share the connection dbs and the
' idioma setting, and push the partition's timestamp forward before raising the event so it fires
' once per period. Each loop routes the event by whether the client's station appears in
' deshabilita_est, and restarts itself on a new thread through its inicia_ function after an
' unexpected error.
Imports ADODB
Imports System.Threading
Partial Module control
    '###################################################################################################################################################################
    '############################################################APERTURA Y CIERRE######################################################################################
    Friend Function inicia_crt_apt_cie() As Boolean
        ' Starts crt_aper_cie on a new thread held in thread_aper_cie. If creating or starting it
        ' throws, the error is cleared and one more attempt is made; a second failure propagates
        ' to the caller.
        Try
            thread_aper_cie = New Thread(AddressOf crt_aper_cie)
            thread_aper_cie.Start()
        Catch es As Exception
            Err.Clear()
            thread_aper_cie = New Thread(AddressOf crt_aper_cie)
            thread_aper_cie.Start()
        End Try
    End Function
    '###################################################################################################################################################################
    '############################################################AUTOTEST###############################################################################################
    Friend Function inicia_autotest() As Boolean
        ' Starts the autotest loop below on a new thread stored in thread_autotest, retrying once
        ' if the first start throws; autotest also calls this to replace its own thread after a
        ' failure.
        Try
            thread_autotest = New Thread(AddressOf autotest)
            thread_autotest.Start()
        Catch es As Exception
            Err.Clear()
            thread_autotest = New Thread(AddressOf autotest)
            thread_autotest.Start()
        End Try
    End Function
    '###################################################################################################################################################################
    '############################################################INACTIVIDAD############################################################################################
    Friend Sub inactividad()
        ' Runs forever on the thread started by inicia_inactividad. The per-row Try skips a
        ' failing row and carries on with MoveNext, while errors outside it reach the outer Catch,
        ' which ends this thread after launching a replacement.
        Dim rs_part As ADODB.Recordset
        Dim rs_cli As ADODB.Recordset
        Dim rs_est As ADODB.Recordset
        Dim estacion As String
        Try
            Do While True
                Dim fecha_inact As Date = Nothing
                ' Today's date with the time stripped, taken once per pass and used as the second
                ' guard in the comparison below.
                Dim fecha_actual_texto As Date = CDate(FormatDateTime(Now, DateFormat.ShortDate))
                Dim fecha_resta As Date = Nothing
                Dim fecha_actual As Date = Nothing
                Dim inact As Integer = 0
                rs_part = New ADODB.Recordset
                ' Opens every partition row; the rows are only read through this recordset, and
                ' changes go through dbs.Execute.
                rs_part.Open("select * from particiones", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                Do While rs_part.EOF = False
                    Try
                        If IsDBNull(rs_part.Fields("inactividad").Value) = False AndAlso rs_part.Fields("inactividad").Value.ToString <> "" Then
                            inact = 0
                            ' Val reads the leading number of the text, so "3 dias" gives 3 and
                            ' non-numeric text gives 0; with 0 the row fires as soon as today is
                            ' later than fecha_inact.
                            inact = CInt(Val(rs_part.Fields("inactividad").Value.ToString))
                            If IsDBNull(rs_part.Fields("fecha_inact").Value) = False AndAlso rs_part.Fields("fecha_inact").Value.ToString <> "" Then
                                fecha_inact = Nothing
                                ' The stored value is parsed with CDate and truncated to midnight
                                ' so only whole days are compared; the dd/MM/yyyy text written by
                                ' the update below must parse back the same way under the
                                ' machine's date settings.
                                fecha_inact = CDate(FormatDateTime(CDate(rs_part.Fields("fecha_inact").Value.ToString), DateFormat.ShortDate))
                                fecha_actual = Nothing
                                fecha_actual = CDate(FormatDateTime(Now, DateFormat.ShortDate))
                                ' Moves today back by the allowed days. Example: inact = 3 and
                                ' fecha_inact on day 1; on day 5 the shifted date is day 2, later
                                ' than day 1, so the event fires; on day 4 it is day 1, not later,
                                ' so nothing happens.
                                fecha_actual = fecha_actual.AddDays(inact * -1)
                                ' The second test only changes the outcome when inact is negative,
                                ' where the shifted date lies in the future; it still requires
                                ' today itself to be after fecha_inact.
                                If fecha_actual > fecha_inact AndAlso fecha_actual_texto > fecha_inact Then
                                    ' Resets fecha_inact to today before raising the event, so
                                    ' later passes see a fresh date and the partition cannot fire
                                    ' again until another inact days have passed, even if the
                                    ' steps that follow fail.
                                    dbs.Execute("update particiones  set fecha_inact = '" & Format(Now, "dd/MM/yyyy") & "' where cuenta_mst = '" & escapa_sql(rs_part.Fields("cuenta_mst").Value.ToString) & "' and num_part = '" & escapa_sql(rs_part.Fields("num_part").Value.ToString) & "'")
                                    ' Nothing more happens for this row unless cuenta_deshabilita
                                    ' returns False for the account, the partition and code TIEX.
                                    If cuenta_deshabilita(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("num_part").Value.ToString, "TIEX", "0", "0", "0", "0") = False Then
                                        rs_cli = New ADODB.Recordset
                                        ' Resolves the client's station: it is used only if the
                                        ' cliente row has a non-empty estacion that also exists in
                                        ' estaciones; every other case falls back to "0".
                                        rs_cli.Open("select * from cliente where cuenta = '" & escapa_sql(rs_part.Fields("cuenta_mst").Value.ToString) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                        If rs_cli.EOF = False Then
                                            If IsDBNull(rs_cli.Fields("estacion").Value) = False And rs_cli.Fields("estacion").Value.ToString <> "" Then
                                                rs_est = New ADODB.Recordset
                                                rs_est.Open("select * from estaciones where numero = '" & escapa_sql(rs_cli.Fields("estacion").Value.ToString) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                                If rs_est.EOF = True Then
                                                    estacion = "0"
                                                Else
                                                    estacion = rs_cli.Fields("estacion").Value.ToString
                                                End If
                                                rs_est.Close()
                                                rs_est = Nothing
                                            Else
                                                estacion = "0"
                                            End If
                                        Else
                                            estacion = "0"
                                        End If
                                        rs_cli.Close()
                                        rs_cli = Nothing
                                        Dim rs_estacion_deshabilitada As New ADODB.Recordset
                                        ' A row in deshabilita_est for the resolved station, "0"
                                        ' included, sends the event to history instead of to the
                                        ' dialog path.
                                        rs_estacion_deshabilitada.Open("select * from deshabilita_est where numero = '" & escapa_sql(estacion) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                        If rs_estacion_deshabilitada.EOF = True Then
                                            If idioma = "English" Then
                                                ' Station not listed: the TIEX event with priority 6
                                                ' is handed to inicia_thread_busca_falto_dlg with
                                                ' English or Spanish text chosen by idioma; its
                                                ' Boolean result is not used.
                                                If inicia_thread_busca_falto_dlg(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, "OVERRUN INACTIVITY", "DOWNTIME EXCEEDED", "TIEX", "6", rs_part.Fields("num_part").Value.ToString) = True Then
                                                End If
                                            Else
                                                If inicia_thread_busca_falto_dlg(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, "INACTIVIDAD EXCEDIDA", "TIEMPO DE INACTIVIDAD EXCEDIDO", "TIEX", "6", rs_part.Fields("num_part").Value.ToString) = True Then
                                                End If
                                            End If
                                        Else
                                            If idioma = "English" Then
                                                ' Station listed: the event is written straight to
                                                ' history through hist_dat with the current time and
                                                ' date and an automatic-dispatch note, in the
                                                ' language chosen by idioma.
                                                If hist_dat(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("num_part").Value.ToString, "TIEX", "OVERRUN INACTIVITY", CInt("6"), "OVERRUN INACTIVITY", rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, CDate(FormatDateTime(Now, DateFormat.LongTime)), CDate(FormatDateTime(Now, DateFormat.ShortDate)), "Automatic Dispatch System - No Procedure Selected Event", "0", "0") = True Then
                                                End If
                                            Else
                                                If hist_dat(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("num_part").Value.ToString, "TIEX", "INACTIVIDAD EXCEDIDA", CInt("6"), "TIEMPO DE INACTIVIDAD EXCEDIDO", rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, CDate(FormatDateTime(Now, DateFormat.LongTime)), CDate(FormatDateTime(Now, DateFormat.ShortDate)), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", "0", "0") = True Then
                                                End If
                                            End If
                                        End If
                                        If rs_estacion_deshabilitada.State > 0 Then
                                            rs_estacion_deshabilitada.Close()
                                            rs_estacion_deshabilitada = Nothing
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch er As Exception
                        ' Discards the error for this row so the scan moves on to the next
                        ' partition.
                        Err.Clear()
                    End Try
                    rs_part.MoveNext()
                Loop
                If rs_part.State > 0 Then
                    rs_part.Close()
                    rs_part = Nothing
                End If
                ' Half-second pause between full scans of particiones.
                Thread.Sleep(500)
            Loop
        Catch er As Exception
            ' Recovery path: closes the partition recordset if it is still open, logs the error,
            ' waits half a second and starts a fresh inactividad thread; the call returns, this
            ' Sub exits and the current thread ends.
            Try
                If rs_part Is Nothing = False Then
                    If rs_part.State > 0 Then
                        rs_part.Close()
                    End If
                    rs_part = Nothing
                End If
            Catch espe As Exception
                Err.Clear()
            End Try
            Try
                ' errors_log receives the Err description with a label naming this routine; a
                ' failure while logging is cleared so the restart below still runs.
                errors_log(Err.Description.ToString, "Control de Eventos - control - inactividad")
            Catch espe As Exception
                Err.Clear()
            End Try
            Err.Clear()
            Thread.Sleep(500)
            inicia_inactividad()
        End Try
    End Sub
    Friend Function inicia_inactividad() As Boolean
        ' Starts inactividad on a new thread stored in thread_inactividad, retrying once if the
        ' first start throws; inactividad also calls this to replace its own thread after a
        ' failure.
        Try
            thread_inactividad = New Thread(AddressOf inactividad)
            thread_inactividad.Start()
        Catch es As Exception
            Err.Clear()
            thread_inactividad = New Thread(AddressOf inactividad)
            thread_inactividad.Start()
        End Try
    End Function
    '###################################################################################################################################################################
    '############################################################AUTOTEST###############################################################################################
    Friend Sub autotest()
        ' Same shape as inactividad, but over the autotest table with a one-second pause; a row is
        ' checked only when hor_ini, intervalo and fecha are all non-null.
        Dim rs_part As ADODB.Recordset
        Dim rs_cli As ADODB.Recordset
        Dim rs_est As ADODB.Recordset
        ' Starts at "0" and is reassigned on every path before the station check, so no value
        ' carries over from the previous row.
        Dim estacion As String = "0"
        Dim hora_dif As String
        Dim tiemp_est As String
        Dim resta_hora_inicio_procesado As String
        Try
            Do While True
                rs_part = New ADODB.Recordset
                rs_part.Open("select * from autotest", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                Do While rs_part.EOF = False
                    Try
                        If IsDBNull(rs_part.Fields("hor_ini").Value) = False AndAlso IsDBNull(rs_part.Fields("intervalo").Value) = False AndAlso IsDBNull(rs_part.Fields("fecha").Value) = False Then
                            ' hora_dif is what RestarHoras_tst returns for the current clock time
                            ' and hor_ini, both passed as HH:mm:ss text; when it returns Nothing
                            ' the row is skipped on this pass.
                            hora_dif = RestarHoras_tst(Format(Now, "HH:mm:ss"), Format(DateTime.Parse(rs_part.Fields("hor_ini").Value.ToString), "HH:mm:ss"))
                            tiemp_est = Format(DateTime.Parse(rs_part.Fields("intervalo").Value.ToString), "HH:mm:ss")
                            If hora_dif IsNot Nothing Then
                                ' valida_hora gets the elapsed value, the interval, the date part
                                ' of fecha and hor_ini; a False result is what triggers the ATNR
                                ' event.
                                If valida_hora(Format(DateTime.Parse(hora_dif), "HH:mm:ss"), Format(DateTime.Parse(tiemp_est), "HH:mm:ss"), CDate(FormatDateTime(DateTime.Parse(rs_part.Fields("fecha").Value.ToString), DateFormat.ShortDate)), Format(DateTime.Parse(rs_part.Fields("hor_ini").Value.ToString), "HH:mm:ss")) = False Then
                                    resta_hora_inicio_procesado = RestarHoras_tst(Format(Now, "HH:mm:ss"), Format(DateTime.Parse("00:04:00"), "HH:mm:ss"))
                                    ' Moves hor_ini and fecha to now before raising the event, so
                                    ' the interval is measured afresh and the same partition does
                                    ' not fire again on each one-second pass.
                                    dbs.Execute("update autotest set hor_ini = '" & FormatDateTime(Now, DateFormat.LongTime) & "', fecha = '" & Format(Now, "dd/MM/yyyy") & "' where cuenta_mst = '" & escapa_sql(rs_part.Fields("cuenta_mst").Value.ToString) & "' and num_part = '" & escapa_sql(rs_part.Fields("num_part").Value.ToString) & "'")
                                    ' The rest runs only when cuenta_deshabilita returns False for
                                    ' this account, partition and code ATNR.
                                    If cuenta_deshabilita(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("num_part").Value.ToString, "ATNR", "0", "0", "0", "0") = False Then
                                        rs_cli = New ADODB.Recordset
                                        ' Same station resolution as in inactividad: a station
                                        ' missing from cliente or estaciones becomes "0".
                                        rs_cli.Open("select * from cliente where cuenta = '" & escapa_sql(rs_part.Fields("cuenta_mst").Value.ToString) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                        If rs_cli.EOF = False Then
                                            If IsDBNull(rs_cli.Fields("estacion").Value) = False And rs_cli.Fields("estacion").Value.ToString <> "" Then
                                                rs_est = New ADODB.Recordset
                                                rs_est.Open("select * from estaciones where numero = '" & escapa_sql(rs_cli.Fields("estacion").Value.ToString) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                                If rs_est.EOF = True Then
                                                    estacion = "0"
                                                Else
                                                    estacion = rs_cli.Fields("estacion").Value.ToString
                                                End If
                                                rs_est.Close()
                                                rs_est = Nothing
                                            Else
                                                estacion = "0"
                                            End If
                                        Else
                                            estacion = "0"
                                        End If
                                        rs_cli.Close()
                                        rs_cli = Nothing
                                        Dim rs_estacion_deshabilitada As New ADODB.Recordset
                                        rs_estacion_deshabilitada.Open("select * from deshabilita_est where numero = '" & escapa_sql(estacion) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                        If rs_estacion_deshabilitada.EOF = True Then
                                            If idioma = "English" Then
                                                ' Unlike the inactivity path, the event is inserted
                                                ' into temporales with priority 3, code ATNR, the
                                                ' resolved station in the color column and receptor
                                                ' and linea set to "0"; date and time are stored as
                                                ' dd/MM/yyyy and HH:mm:ss text.
                                                dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & escapa_sql(rs_part.Fields("cuenta_mst").Value.ToString) & "','" & escapa_sql(rs_part.Fields("nom_cuenta").Value.ToString) & "','" & escapa_sql(rs_part.Fields("particion").Value.ToString) & "','AUTOTEST NOT RECEIVED','3','ATNR','AUTOTEST NOT RECEIVED','" & escapa_sql(rs_part.Fields("num_part").Value.ToString) & "','" & escapa_sql(estacion) & "','0','0')")
                                            Else
                                                dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & escapa_sql(rs_part.Fields("cuenta_mst").Value.ToString) & "','" & escapa_sql(rs_part.Fields("nom_cuenta").Value.ToString) & "','" & escapa_sql(rs_part.Fields("particion").Value.ToString) & "','AUTOTEST NO RECIBIDO','3','ATNR','AUTOTEST NO RECIBIDO','" & escapa_sql(rs_part.Fields("num_part").Value.ToString) & "','" & escapa_sql(estacion) & "','0','0')")
                                            End If
                                            If idioma = "English" Then
                                                ' After the insert, verifica_group_sms_mail_notify
                                                ' is called with the same event data and an empty
                                                ' last argument; its result is not used.
                                                If verifica_group_sms_mail_notify(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, "AUTOTEST NOT RECEIVED", "3", "ATNR", "AUTOTEST NOT RECEIVED", rs_part.Fields("num_part").Value.ToString, "") = True Then
                                                End If
                                            Else
                                                If verifica_group_sms_mail_notify(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, "AUTOTEST NO RECIBIDO", "3", "ATNR", "AUTOTEST NO RECIBIDO", rs_part.Fields("num_part").Value.ToString, "") = True Then
                                                End If
                                            End If
                                        Else
                                            If idioma = "English" Then
                                                ' Station listed in deshabilita_est: no temporales
                                                ' row is written, and the event goes to history
                                                ' through hist_dat with priority 3 and an
                                                ' automatic-dispatch note.
                                                If hist_dat(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("num_part").Value.ToString, "ATNR", "AUTOTEST NOT RECEIVED", CInt("3"), "AUTOTEST NOT RECEIVED", rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, CDate(FormatDateTime(Now, DateFormat.LongTime)), CDate(FormatDateTime(Now, DateFormat.ShortDate)), "Automatic Dispatch System - No Procedure Selected Event", "0", "0") = True Then
                                                End If
                                            Else
                                                If hist_dat(rs_part.Fields("cuenta_mst").Value.ToString, rs_part.Fields("num_part").Value.ToString, "ATNR", "AUTOTEST NO RECIBIDO", CInt("3"), "AUTOTEST NO RECIBIDO", rs_part.Fields("nom_cuenta").Value.ToString, rs_part.Fields("particion").Value.ToString, CDate(FormatDateTime(Now, DateFormat.LongTime)), CDate(FormatDateTime(Now, DateFormat.ShortDate)), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", "0", "0") = True Then
                                                End If
                                            End If
                                        End If
                                        If rs_estacion_deshabilitada.State > 0 Then
                                            rs_estacion_deshabilitada.Close()
                                            rs_estacion_deshabilitada = Nothing
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Catch er As Exception
                        Err.Clear()
                    End Try
                    rs_part.MoveNext()
                Loop
                If rs_part.State > 0 Then
                    rs_part.Close()
                    rs_part = Nothing
                End If
                ' One-second pause between full scans of the autotest table.
                Thread.Sleep(1000)
            Loop
        Catch er As Exception
            ' Recovery closes whichever of the three recordsets are still open, logs the error,
            ' waits a second and starts a new autotest thread through inicia_autotest, ending this
            ' one.
            Try
                If rs_part Is Nothing = False Then
                    If rs_part.State > 0 Then
                        rs_part.Close()
                    End If
                    rs_part = Nothing
                End If
                If rs_cli Is Nothing = False Then
                    If rs_cli.State > 0 Then
                        rs_cli.Close()
                    End If
                    rs_cli = Nothing
                End If
                If rs_est Is Nothing = False Then
                    If rs_est.State > 0 Then
                        rs_est.Close()
                    End If
                    rs_est = Nothing
                End If
            Catch espe As Exception
            End Try
            Try
                errors_log(Err.Description.ToString, "Control de Eventos - control - autotest")
            Catch espe As Exception
            End Try
            Err.Clear()
            Thread.Sleep(1000)
            inicia_autotest()
        End Try
    End Sub
End Module
