' Turns caller-ID detections into alarm records and archives events per account. event_call stamps
' the shared fecha_mon and hora_mon and resolves the account's station and partition. It then
' sends the event to one of three places: cuenta_desh when the account is listed as disabled, the
' temporales queue through temp_dat_id, or history through hist_dat_id when the station is in
' deshabilita_est. hist_dat_id and hist_dat_gps write into a per-account table inside a schema
' named after the current month, making both when absent. Values mostly go in as positional
' parameters built by sql_param, while table and schema names are joined into the SQL text. Each
' public routine catches its own errors and logs them through errors_log.
Option Strict Off
Option Explicit On

Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Module Module2

    ''' <summary>
    ''' Builds a text command whose "?" markers are filled in order by the given values, each as an
    ''' input adVarChar. A Nothing value is sent as an empty string, and the size is the text length
    ''' but never below 1, so "abc" gets size 3 and "" gets size 1. The command is only prepared
    ''' here; callers either Open a recordset on it or call Execute.
    ''' </summary>
    Private Function sql_param(ByVal con As ADODB.Connection, ByVal sql As String, ByVal ParamArray valores() As String) As ADODB.Command
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = con
        cmd.CommandText = sql
        cmd.CommandType = CommandTypeEnum.adCmdText
        For Each valor As String In valores
            Dim texto As String = If(valor, "")
            cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, texto.Length), texto))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Logs a priority 9 disabled-account event straight to history instead of the operator queue.
    ''' The account and partition names come from particiones when that pair exists. It passes
    ''' hora_mon and fecha_mon as the event time, so they must already be set, as event_call does
    ''' before calling it. us_zn and canal are not read here.
    ''' </summary>
    Public Function cuenta_desh(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Dim rele2 As New ADODB.Recordset
        Dim rec_part As ADODB.Recordset
        Try
            rele2.Open(sql_param(dbs, "select * from particiones where cuenta_mst = ? and num_part = ?", cuenta, num_part), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If Not rele2.EOF Then
                If idioma = "English" Then
                    If hist_dat_id(cuenta, num_part, codigo, "ACCOUNT DISABLED", CInt("9"), "ACCOUNT DISABLED", rele2.Fields("nom_cuenta").Value.ToString, rele2.Fields("particion").Value.ToString, hora_mon, fecha_mon, " Automatic Dispatch System", receptor, linea) = True Then
                    End If
                Else
                    If hist_dat_id(cuenta, num_part, codigo, "CUENTA DESHABILITADA", CInt("9"), "CUENTA DESHABILITADA", rele2.Fields("nom_cuenta").Value.ToString, rele2.Fields("particion").Value.ToString, hora_mon, fecha_mon, "Despacho Automático del Sistema", receptor, linea) Then
                    End If
                End If
            Else
                If idioma = "English" Then
                    If hist_dat_id(cuenta, num_part, codigo, "ACCOUNT DISABLED", CInt("9"), "ACCOUNT DISABLED", "NO FOUND", "NO FOUND", hora_mon, fecha_mon, "Despacho Automático del Sistema", receptor, linea) = True Then
                    End If
                Else
                    If hist_dat_id(cuenta, num_part, codigo, "CUENTA DESHABILITADA", CInt("9"), "CUENTA DESHABILITADA", "NO ENCONTRADO", "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema", receptor, linea) Then
                    End If
                End If
            End If
            rele2.Close()
            rele2 = Nothing

            ' After the history entry, the partition's autotest row is checked so a disabled
            ' account's test timer can be restarted.
            rec_part = New ADODB.Recordset
            rec_part.Open(sql_param(dbs, "select * from autotest where cuenta_mst = ? and num_part = ?", cuenta, num_part), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If Not rec_part.EOF Then
                ' A null sincronico leaves the row untouched; only an explicit False leads to the
                ' reset below.
                If Not IsDBNull(rec_part.Fields("sincronico").Value) Then
                    If rec_part.Fields("sincronico").Value = False Then
                        ' temp1 goes back to '0'. hor_ini takes the current time in the culture's
                        ' long time format, while fecha is fixed to dd/MM/yyyy.
                        sql_param(dbs, "update autotest set temp1 = '0', hor_ini = ?, fecha = ? where cuenta_mst = ? and num_part = ?", FormatDateTime(Now, DateFormat.LongTime), Format(Now, "dd/MM/yyyy"), cuenta, num_part).Execute()
                    End If
                End If
            End If
            rec_part.Close()
            rec_part = Nothing

        Catch ex As Exception
            ' Only recordsets still open (State > 0) are closed, since the failure may come before
            ' or after either Open.
            If rele2 IsNot Nothing AndAlso rele2.State > 0 Then
                rele2.Close()
                rele2 = Nothing
            End If
            If rec_part IsNot Nothing AndAlso rec_part.State > 0 Then rec_part.Close()
            errors_log(Err.Description.ToString, "Servidor - Module2 - cuenta_desh")
            Err.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Entry point for one caller-ID detection on a receiver line. It decides between the
    ''' disabled-account path, the operator queue and direct history, based on the deshabilitada,
    ''' particiones and deshabilita_est tables.
    ''' </summary>
    Public Function event_call(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Dim estacion As String
        Dim rele2 As New ADODB.Recordset
        Dim rele_est As ADODB.Recordset
        Dim rele_des As New ADODB.Recordset
        Dim rele_part As New ADODB.Recordset
        Dim test_bool As Integer

        Try
            ' These shared values become the event's timestamp for everything below, including
            ' cuenta_desh and temp_dat_id, which read them rather than taking a time. They must be
            ' set before any of those calls.
            fecha_mon = Format(Now, "dd/MM/yyyy")
            hora_mon = Format(Now, "HH:mm:ss")
            'CUENTAS DE ESTACIONES
            rele2.Open(sql_param(dbs, "select cuenta,estacion from cliente where cuenta = ?", cuenta), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If Not rele2.EOF Then
                ' The station is kept only if it is non-empty and also listed in estaciones; an
                ' unknown station becomes "0". With no cliente row at all the station is also "0".
                If Not IsDBNull(rele2.Fields("estacion").Value) And Not rele2.Fields("estacion").Value.ToString = "" Then
                    rele_est = New ADODB.Recordset
                    rele_est.Open(sql_param(dbs, "select * from estaciones where numero = ?", rele2.Fields("estacion").Value.ToString), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                    If rele_est.EOF Then
                        estacion = "0"
                    Else
                        estacion = rele2.Fields("estacion").Value.ToString
                    End If
                    rele_est.Close()
                    rele_est = Nothing
                End If
            Else
                estacion = "0"
            End If

            rele2.Close()
            rele2 = Nothing

            ' Normalises the partition number to the particiones form. "3" gives 3 and then "003",
            ' and "0" is treated as partition 1, giving "001". The prefix is always two zeros, so
            ' "12" becomes "0012". A non-numeric num_part makes CInt throw, and the handler logs
            ' it before anything is recorded.
            test_bool = CInt(num_part)
            If test_bool = 0 Then
                test_bool = 1
            End If
            num_part = "00" & test_bool

            rele_des = New ADODB.Recordset
            rele_des.Open(sql_param(dbs, "select cuenta_mst from deshabilitada where cuenta_mst = ?", cuenta), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            ' An account in deshabilitada is handed to cuenta_desh and nothing else is recorded;
            ' Exit Function skips the partition lookup.
            If Not rele_des.EOF Then
                cuenta_desh(cuenta, num_part, codigo, us_zn, canal, receptor, linea)
                rele_des.Close()
                rele_des = Nothing
                Exit Function
            Else
                rele_des.Close()
                rele_des = Nothing
            End If

            rele_part = New ADODB.Recordset
            rele_part.Open(sql_param(dbs, "select cuenta_mst,nom_cuenta,num_part,particion from particiones where cuenta_mst = ? and num_part = ?", cuenta, num_part), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)

            ' With no matching partition, the event gets priority 3 and placeholder names. If the
            ' station is in deshabilita_est, the event bypasses the queue and goes to history with
            ' an automatic-dispatch comment; otherwise it is queued in temporales.
            If rele_part.EOF Then
                rele_est = New ADODB.Recordset
                rele_est.Open(sql_param(dbs, "select * from deshabilita_est where numero = ?", estacion), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                If rele_est.EOF Then
                    If idioma = "English" Then
                        ' For the queue, codigo carries the code with the channel in brackets, so
                        ' code 1130 on channel 2 becomes "1130 - (2)". The description is "CALL ID
                        ' - " plus the code.
                        If temp_dat_id(cuenta, "NO FOUND", "NO FOUND", "DETECTION PHONE", CInt("3"), codigo & " - (" & canal & ")", "CALL ID - " & codigo, num_part, estacion, "", "", receptor, linea) = True Then
                        End If
                    Else
                        temp_dat_id(cuenta, "NO ENCONTRADO", "NO ENCONTRADO", "DETECCION TELEFONICA", CInt("3"), codigo & " - (" & canal & ")", "CALL ID - " & codigo, num_part, estacion, "", "", receptor, linea)
                    End If
                Else
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, "DETECTION PHONE", CInt("3"), "CALL ID - " & codigo, "NO FOUND", "NO FOUND", hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, "DETECCION TELEFONICA", CInt("3"), "CALL ID - " & codigo, "NO ENCONTRADO", "NO ENCONTRADO", hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If
                End If
                rele_est.Close()
            Else
                ' A known partition gets priority 8 and its real account and partition names. The
                ' same station check chooses between queue and history.
                rele_est = New ADODB.Recordset
                rele_est.Open(sql_param(dbs, "select * from deshabilita_est where numero = ?", estacion), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                If rele_est.EOF Then
                    If idioma = "English" Then
                        If temp_dat_id(cuenta, rele_part.Fields("nom_cuenta").Value.ToString, rele_part.Fields("particion").Value.ToString, "DETECTION PHONE", CInt("8"), codigo & " - (" & canal & ")", "CALL ID - " & codigo, num_part, estacion, "", "", receptor, linea) = True Then
                        End If
                    Else
                        temp_dat_id(cuenta, rele_part.Fields("nom_cuenta").Value.ToString, rele_part.Fields("particion").Value.ToString, "DETECCION TELEFONICA", CInt("8"), codigo & " - (" & canal & ")", "CALL ID - " & codigo, num_part, estacion, "", "", receptor, linea)
                    End If
                Else
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, "DETECTION PHONE", CInt("8"), "CALL ID - " & codigo, rele_part.Fields("nom_cuenta").Value.ToString, rele_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, "DETECCION TELEFONICA", CInt("8"), "CALL ID - " & codigo, rele_part.Fields("nom_cuenta").Value.ToString, rele_part.Fields("particion").Value.ToString, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If
                End If
                rele_est.Close()
            End If

            rele_part.Close()
            rele_part = Nothing

        Catch ex As Exception
            If rele_des IsNot Nothing AndAlso rele_des.State > 0 Then
                rele_des.Close()
                rele_des = Nothing
            End If
            If rele_part IsNot Nothing AndAlso rele_part.State > 0 Then
                rele_part.Close()
                rele_part = Nothing
            End If
            If rele2 IsNot Nothing AndAlso rele2.State > 0 Then
                rele2.Close()
                rele2 = Nothing
            End If

            errors_log(Err.Description.ToString, "Servidor - Module2 - event_call")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Queues an event for operators in temporales and mirrors it to hist_cuenta. The time and date
    ''' come from the shared fecha_mon and hora_mon rather than a parameter, so callers set them
    ''' first. num_est is stored in the color column, and prioridad is sent as text.
    ''' </summary>
    Public Function temp_dat_id(ByVal cuenta As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal codigo As String, ByVal descripcion As String, ByVal num_part As String, ByVal num_est As String, ByVal estado As String, ByVal procedimiento As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Dim fecha_d As Date
        Dim hora_d As Date
        Try
            ' Convert.ToDateTime reads fecha_mon with the current culture's date order. If it
            ' fails to parse, the handler logs it and neither hist_cuenta nor the insert runs.
            fecha_d = Convert.ToDateTime(fecha_mon)
            ' FormatDateTime yields a string, which the implicit conversion allowed by Option
            ' Strict Off turns back into a Date.
            hora_d = FormatDateTime(hora_mon, DateFormat.LongTime)

            ' Both values are re-emitted as dd/MM/yyyy and HH:mm:ss, so the queue row and
            ' hist_cuenta share one text form.
            hist_cuenta(Format(fecha_d, "dd/MM/yyyy"), Format(hora_d, "HH:mm:ss"), cuenta, nom_cuenta, particion, num_part, codigo, tipo, descripcion)
            sql_param(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES(?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", Format(fecha_d, "dd/MM/yyyy"), Format(hora_d, "HH:mm:ss"), cuenta, nom_cuenta, particion, tipo, CStr(prioridad), codigo, descripcion, num_part, num_est, estado, procedimiento, receptor, linea).Execute()

        Catch ex As Exception
            errors_log(Err.Description.ToString, "Servidor - Module2 - temp_dat_id")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Records the event in the account history and in the account's table in this month's archive
    ''' schema, creating the schema and table if they are missing. On failure it hands the same data
    ''' to re_hist_dat_id once (reintento marks that retry). Returns True when the row was written.
    ''' </summary>
    Public Function hist_dat_id(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora_d As Date, ByVal fecha_d As Date, ByVal comentario As String, ByVal receptor As String, ByVal linea As String, Optional ByVal reintento As Boolean = False) As Boolean
        Dim cone As ADODB.Connection
        Dim schemaq As String
        Dim recs As ADODB.Recordset = Nothing
        Dim listing As String
        Dim reconecta As Boolean = False
        ' The event's own date and time are turned into text once, before cuenta is rewritten.
        ' That text feeds both hist_cuenta and the fecha and hora columns.
        Dim fecha_back As String = Format(fecha_d, "dd/MM/yyyy")
        Dim hora_back As String = Format(hora_d, "HH:mm:ss")

        cone = New ADODB.Connection
        Try
            hist_cuenta(fecha_back, hora_back, cuenta, nom_cuenta, particion, num_part, codigo, tipo, descripcion)

            ' From here on cuenta holds the val_cuenta_id result, which is also joined into the
            ' table name t_<cuenta>historia.
            cuenta = val_cuenta_id(cuenta)

            ' The schema follows the current clock, not fecha_d, so an event processed after a
            ' month change lands in the new month's schema. The month has no leading zero: month 3
            ' gives hst_3 plus the four-digit year, and month 11 gives hst_11 plus the year.
            schemaq = "hst_" & Format(Now, "Myyyy")

            ' The loop ends through Exit Do, after a pass that gets through the schema check. A
            ' failure resets base_ver and calls base_datver before one more pass; a second failure
            ' goes to the outer handler, so an unreachable server does not hold the caller here.
            Do
                Try
                    recs = New ADODB.Recordset
                    ' The existence check runs on base_ver, where schemata is queried. The rows
                    ' themselves go through cone, which carga_db sets up on the monthly schema.
                    recs.Open("select schema_name from schemata WHERE schema_name = '" & schemaq & "'", base_ver, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified)

                    If recs.EOF Then
                        ' If crear_basdat reports failure, carga_db is skipped and cone stays
                        ' unopened. The CREATE TABLE below then throws, which sends the call to
                        ' the outer handler and its single retry.
                        If crear_basdat(base_ver, schemaq) = True Then
                            carga_db(cone, schemaq)
                        Else
                        End If
                    Else
                        carga_db(cone, schemaq)
                    End If
                    recs.Close()

                    recs = Nothing
                    Exit Do

                Catch ex As Exception
                    If recs IsNot Nothing Then
                        If recs.State > 0 Then
                            recs.Close()
                        Else
                            recs = Nothing
                        End If
                    End If
                    If reconecta Then Throw
                    reconecta = True
                    Err.Clear()

                    ' base_ver is closed, or dropped if already closed, before base_datver is
                    ' called and the pass is repeated.
                    If base_ver IsNot Nothing Then
                        If base_ver.State > 0 Then
                            base_ver.Close()
                        Else
                            base_ver = Nothing
                        End If
                    End If

                    base_datver()

                End Try
            Loop

            ' listing goes into the opr column and names the automatic system with the processing
            ' date and time from fecha_mon and hora_mon.
            listing = ""
            If idioma = "English" Then
                listing = fecha_mon & " - " & hora_mon & " - Automatic Control System"
            Else
                listing = fecha_mon & " - " & hora_mon & " - " & "Control Automático del Sistema"
            End If

            ' Creates the account's history table on first use in this month's schema. id is
            ' serial, so rows get increasing ids without the insert naming it.
            cone.Execute("CREATE TABLE if not exists t_" & cuenta & "historia (fecha  VARCHAR(255)  NULL,hora  TIME  NULL,fecha_d  VARCHAR(255)   NULL,hora_d  TIME   NULL,hora_ap1  TIME   NULL,hora_ap2  TIME   NULL,hora_ci1  TIME   NULL,hora_ci2  TIME   NULL,nombre  VARCHAR(255)  NULL,particion  VARCHAR(255)  NULL,tipo  VARCHAR(255)  NULL,id serial,codigo  VARCHAR(255)  NULL,descripcion  VARCHAR(1000)  NULL,comentario  text  NULL,num_part  VARCHAR(255)  NULL,cuenta_mst  VARCHAR(255)  NULL,prioridad  VARCHAR(255)  NULL,consola  VARCHAR(255)  NULL,receptor  VARCHAR(5)  NULL,linea  VARCHAR(5)  NULL,opr  VARCHAR(255)  NULL)")
            Try
                ' Each ALTER sits in its own empty Try. On a table that already has the column,
                ' the statement fails and is ignored; a table made before the column existed gains
                ' it. An added hora_ap or hora_ci column is VARCHAR(5), unlike the TIME type used
                ' in CREATE TABLE.
                cone.Execute("alter table t_" & cuenta & "historia  add receptor VARCHAR(5) NULL")
            Catch ex As Exception

            End Try
            Try
                cone.Execute("alter table t_" & cuenta & "historia  add linea VARCHAR(5) NULL")
            Catch ex As Exception

            End Try
            Try
                cone.Execute("alter table t_" & cuenta & "historia  add hora_ap1 VARCHAR(5) NULL")
            Catch ex As Exception

            End Try
            Try
                cone.Execute("alter table t_" & cuenta & "historia  add hora_ap2 VARCHAR(5) NULL")
            Catch ex As Exception

            End Try
            Try
                cone.Execute("alter table t_" & cuenta & "historia  add hora_ci1 VARCHAR(5) NULL")
            Catch ex As Exception

            End Try
            Try
                cone.Execute("alter table t_" & cuenta & "historia  add hora_ci2 VARCHAR(5) NULL")
            Catch ex As Exception

            End Try
            ' fecha and hora hold the event's own date and time. fecha_d and hora_d receive the
            ' shared processing date and time, and prioridad goes in as text.
            sql_param(cone, "insert into t_" & cuenta & "historia (cuenta_mst,fecha,prioridad,hora,nombre,particion,tipo,codigo,descripcion,num_part,hora_d,fecha_d,comentario,opr,receptor,linea) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", cuenta, fecha_back, CStr(prioridad), hora_back, nom_cuenta, particion, tipo, codigo, descripcion, num_part, hora_mon, fecha_mon, comentario, listing, receptor, linea).Execute()

            cone.Close()
            cone = Nothing
            hist_dat_id = True

        Catch ex As Exception
            ' cone may never have been opened if the failure came before carga_db, so it is closed
            ' only when its State shows it open.
            If cone.State > 0 Then
                cone.Close()
                cone = Nothing
            End If
            ' By this point cuenta may already hold the val_cuenta_id result, so that value is
            ' passed on rather than the one received. The retry itself is not retried, so a
            ' lasting failure (e.g. a value too long for its column) ends here instead of
            ' recursing without end.
            If Not reintento Then hist_dat_id = re_hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_d, fecha_d, comentario, receptor, linea)
            ' The failure is logged whether or not the retry succeeds. A failed retry call leaves
            ' the return value False.
            errors_log(Err.Description.ToString, "Servidor - Module2 - hist_dat_id")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Retries hist_dat_id once with the same data, as re_hist_dat does for hist_dat, and gives
    ''' back whether the retry wrote the row.
    ''' </summary>
    Private Function re_hist_dat_id(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora_d As Date, ByVal fecha_d As Date, ByVal comentario As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Return hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_d, fecha_d, comentario, receptor, linea, True)
    End Function

    ''' <summary>
    ''' Keeps the track of a GPS device as hist_dat_id keeps the history: one row per position in
    ''' t_<account>gps of this month's schema hst_<M><yyyy>, both made on first use. Errors are logged.
    ''' </summary>
    Public Function hist_dat_gps(ByVal cuenta As String, ByVal num_part As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora As String, ByVal fecha As String, ByVal latitud As String, ByVal longitud As String, ByVal codigo As String, ByVal tipo As String, ByVal descripcion As String, ByVal prioridad As String, ByVal receptor As String, ByVal linea As String, ByVal id_disp As String) As Boolean
        Dim cone As New ADODB.Connection
        Dim recs As New ADODB.Recordset
        Try
            cuenta = val_cuenta_id(cuenta)
            ' Dates and times are kept as hist_dat_id keeps them when they read as such; any other
            ' text (a device's own layout) is kept as given.
            If IsDate(fecha) Then fecha = Format(CDate(fecha), "dd/MM/yyyy")
            If IsDate(hora) Then hora = Format(CDate(hora), "HH:mm:ss")
            Dim schemaq As String = "hst_" & Format(Now, "Myyyy")
            ' Unlike hist_dat_id, the schema name is sent as a parameter and there is no reconnect
            ' pass. A failure on base_ver is logged, and the position is not stored.
            recs.Open(sql_param(base_ver, "select schema_name from schemata WHERE schema_name = ?", schemaq), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If recs.EOF Then
                ' The result of crear_basdat is not checked; carga_db below runs whether the
                ' schema existed or was just made.
                crear_basdat(base_ver, schemaq)
            End If
            recs.Close()
            carga_db(cone, schemaq)
            ' Every column is VARCHAR(255), so coordinates, date and time are kept as text,
            ' exactly as they stand after the normalisation above.
            cone.Execute("CREATE TABLE if not exists t_" & cuenta & "gps (fecha VARCHAR(255) NULL,hora VARCHAR(255) NULL,cuenta_mst VARCHAR(255) NULL,nom_cuenta VARCHAR(255) NULL,num_part VARCHAR(255) NULL,particion VARCHAR(255) NULL,latitud VARCHAR(255) NULL,longitud VARCHAR(255) NULL,codigo VARCHAR(255) NULL,tipo VARCHAR(255) NULL,descripcion VARCHAR(255) NULL,prioridad VARCHAR(255) NULL,receptor VARCHAR(255) NULL,linea VARCHAR(255) NULL,id_disp VARCHAR(255) NULL)")
            sql_param(cone, "insert into t_" & cuenta & "gps (fecha,hora,cuenta_mst,nom_cuenta,num_part,particion,latitud,longitud,codigo,tipo,descripcion,prioridad,receptor,linea,id_disp) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", fecha, hora, cuenta, nom_cuenta, num_part, particion, latitud, longitud, codigo, tipo, descripcion, prioridad, receptor, linea, id_disp).Execute()
            cone.Close()
            hist_dat_gps = True
        Catch ex As Exception
            ' Each object is closed only if open, because the failure may come before either was
            ' opened. The function then returns False.
            If recs.State > 0 Then recs.Close()
            If cone.State > 0 Then cone.Close()
            errors_log(Err.Description.ToString, "Servidor - Module2 - hist_dat_gps")
            Err.Clear()
        End Try
    End Function

End Module
