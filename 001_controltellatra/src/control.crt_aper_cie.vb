' Runs an endless polling loop that, on each pass, first checks whether today appears in the
' feriado table and then walks every row of the horario table. For each row it reads the apertura
' and cierre numbers. It then handles up to two shifts whose activo1 or activo2 column reads True.
' For each such shift it takes today's opening and closing columns and widens them by the row's
' entry and exit tolerances through RestarHoras_sap and SumarHoras. It hands the result, with the
' holiday flag, to sin_apertura. Once the second shift's opening has passed, the first shift of
' that row is no longer handed on. Failures in one day block or one row are caught locally so the
' loop keeps going, while anything else ends the loop, logs, pauses 500 ms and calls
' inicia_crt_apt_cie.
Imports System.Threading
Imports ADODB

Partial Module control

    ''' <summary>
    ''' control de apertura y cierre con y sin alerta.
    ''' </summary>
    Friend Sub crt_aper_cie()

        ' Set once per pass from the feriado table. It is passed unchanged to every sin_apertura
        ' call of that pass, so all rows and both shifts see the same holiday verdict.
        Dim dia_feriado As Boolean
        ' Declared outside both loops, but every row overwrites it before any shift is handled, so
        ' no row ever sees the previous row's value.
        Dim aper As Integer = 0         ' variable que almacena la hora de apertura en minutos
        ' Read once per row and passed to sin_apertura for shift 1 and shift 2 alike, since the
        ' row has a single apertura and a single cierre column.
        Dim cierre As Integer = 0       ' variable que almacena la hora de cierre en minutos
        ' Taken once per pass and cut to hours and minutes. Its only use is the comparison with
        ' the second shift's opening that decides whether shift 1 is still handed on.
        Dim hora_actual As Date = Nothing ' variable que almacena la hora actual
        ' Not reset per row. In the day block that acts, it is always assigned, either from the
        ' opening column or as midnight, before sin_apertura can read it.
        Dim ini_hor As Date = Nothing   'hora inicio del horario e intervalo
        ' Assigned like ini_hor, from the closing column or as midnight. A null closing and a
        ' closing of 00:00 both end up as midnight, so sin_apertura cannot tell them apart.
        Dim fin_hor As Date = Nothing   'hora fin del horario e intervalo
        ' Exit-side time: the closing combined with the exit tolerance through SumarHoras, or the
        ' closing itself when no tolerance applies. It stays Nothing for the call when the closing
        ' column is null or reads 00:00.
        Dim ini_inteval As Date = Nothing   ' hora inicio del intervalo
        ' Entry-side time: the opening combined with the entry tolerance through RestarHoras_sap,
        ' or the opening itself when no tolerance applies. It stays Nothing for the call when the
        ' opening column is null or reads 00:00.
        Dim fin_inteval As Date = Nothing   'hora fin del intervalo
        ' Filled from Weekday(Now, FirstDayOfWeek.Monday): Monday is the first day, so values run from Monday
        ' = 1 to Sunday = 7, and that numbering selects the day blocks below.
        Dim dia_hora As Integer = 0     'almacena el dia de la semana, Lunes = 1, Martes = 2,etc,etc
        ' Declared outside the Try so the outer Catch can still close it. A new record set
        ' replaces it on every pass, and it is set to Nothing after each close.
        Dim recordhorario2 As Recordset = Nothing

        ' Only failures that escape the per-row and per-day handlers reach this block's Catch.
        ' Examples are the horario query failing to open, MoveNext failing, or Close failing at
        ' the end of a pass.
        Try ' bloque principal try
            ' Holiday record set. Both the normal path and its own Catch below close it and set it
            ' to Nothing, so it never outlives a pass.
            Dim recordfer2 As RecordsetClass

            ' This loop never ends on its own. The only way out is an exception caught by the
            ' outer Catch, so the calling thread stays inside this method for as long as checking
            ' goes on.
            While (True)

                ' busca si el dia es feriado o no
                Try
                    ' A fresh record set on every pass means edits to the feriado table are picked
                    ' up within one pass.
                    recordfer2 = New RecordsetClass
                    ' Reads every holiday row and filters in code rather than in the SQL, so the
                    ' table is scanned from the top each pass until a match is found.
                    recordfer2.Open("select * from feriado", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                    ' An empty feriado table skips this loop entirely and leaves dia_feriado False
                    ' for the pass.
                    While Not recordfer2.EOF
                        ' Both sides are reduced to short-date text, so the time part of fecha_fer
                        ' plays no role: a holiday stored with any time of day still matches all
                        ' of today. A null fecha_fer cannot be converted and throws into the Catch
                        ' below.
                        If FormatDateTime(recordfer2.Fields("fecha_fer").Value, DateFormat.ShortDate) = FormatDateTime(Now, DateFormat.ShortDate) Then
                            ' The first matching row decides. A duplicate entry for the same day
                            ' changes nothing because the scan stops here.
                            dia_feriado = True
                            ' Closed before the jump because GoTo cont1 bypasses the close and
                            ' release that follow the loop.
                            recordfer2.Close()
                            recordfer2 = Nothing
                            ' Leaves both the While and the Try and goes straight to the schedule
                            ' scan, skipping the line that would reset the flag to False.
                            GoTo cont1
                        End If

                        ' Without this the loop could never reach EOF and the pass would hang on
                        ' the first row.
                        recordfer2.MoveNext()
                    End While
                    ' Reached only when no holiday row matched today.
                    recordfer2.Close()
                    recordfer2 = Nothing
                    ' Set after the Close. If Close throws, control goes to the Catch and the flag
                    ' keeps the previous pass's value instead of becoming False.
                    dia_feriado = False
                Catch ex As Exception
                    ' The nested Try keeps a failing Close or log call from escaping into the
                    ' outer handler, which would end the polling loop.
                    Try
                        ' If the holiday read fails, dia_feriado keeps whatever the previous pass
                        ' set. On the very first pass that is False, because a local Boolean
                        ' starts that way. A record set still open is closed first.
                        If Not recordfer2 Is Nothing AndAlso recordfer2.State > 0 Then recordfer2.Close()
                        recordfer2 = Nothing
                        ' Inside a Catch the Err object describes the caught exception, so its
                        ' description is what gets logged. The schedule scan still runs after
                        ' this.
                        errors_log(Err.Description.ToString, "Control de Eventos - control - ctr_aper_cie - medio")
                    Catch ex4 As Exception
                        ' A failure of the cleanup or of the logging itself is dropped without
                        ' trace.
                        Err.Clear()
                    End Try
                    ' Leaves Err empty before the label, so the schedule scan starts without
                    ' leftover error state.
                    Err.Clear()
                End Try
' Both a holiday match and the normal end of the holiday scan arrive here. The weekday and current
' time are read fresh on each pass, so a pass that starts after midnight uses the next day's
' columns.
cont1:
                ' ----------------------------------------------------------
                dia_hora = Weekday(Now, FirstDayOfWeek.Monday)
                ' FormatDateTime with ShortTime yields 24-hour text without seconds, which is
                ' converted back into a Date. At 14:00:45, for example, hora_actual holds 14:00.
                hora_actual = FormatDateTime(Now, DateFormat.ShortTime)

                ' Midnight as a time value, used as the marker for an unset opening or closing.
                ' Any column whose time reads 00:00 is treated as empty, so a shift that really
                ' opens at midnight is handled as if it had no opening.
                Dim fechacero As Date = FormatDateTime(Date.Parse("00:00:00"), DateFormat.ShortTime)
                ' A new record set for each pass. The previous one was closed and set to Nothing
                ' at the end of the last pass.
                recordhorario2 = New RecordsetClass    ' instancia el recordset
                ' Every schedule row is read on every pass. Active flags and day columns are
                ' tested in code, not in the SQL.
                recordhorario2.Open("select * from horario", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)   ' abre el reordset "recordhorario2"


                ' Each row is handled on its own. All of its work sits inside a Try, so one bad
                ' row only skips itself.
                While Not recordhorario2.EOF
                    ' The matching Catch clears the error without logging, and MoveNext still runs
                    ' afterwards. A row that fails outside the per-day handlers is therefore
                    ' skipped for this pass and tried again on the next.
                    Try
                        ' Each row starts with no entry or exit time, so none is carried over from
                        ' the previous row.
                        fin_inteval = Nothing
                        ini_inteval = Nothing
                        ' controla la variable aper
                        If Not IsDBNull(recordhorario2.Fields("apertura").Value) Then
                            If (recordhorario2.Fields("apertura").Value).ToString <> "" Then
                                ' Val reads the leading number from the text, and CInt rounds it
                                ' to the nearest whole number, with halves going to the even one.
                                ' For example, "15" gives 15, "15min" gives 15, "7.5" gives 8,
                                ' "8.5" gives 8 and "abc" gives 0.
                                aper = CInt(Val((recordhorario2.Fields("apertura").Value).ToString))
                            Else : aper = 0
                            End If
                        Else : aper = 0
                        End If


                        ' controla la variable cierre
                        If Not IsDBNull(recordhorario2.Fields("cierre").Value) Then ' si el campo
                            ' cierre no es nulo entonces : 
                            If (recordhorario2.Fields("cierre").Value).ToString <> "" Then
                                ' Parsed the same way as aper: a null, empty or non-numeric cierre
                                ' becomes 0. Both values are read once per row and reused for both
                                ' shifts.
                                cierre = CInt(Val((recordhorario2.Fields("cierre").Value).ToString))
                            Else : cierre = 0
                            End If
                        Else : cierre = 0
                        End If


                        ' si la casilla "activo1" es tilada ejecuta
                        If (recordhorario2.Fields("activo1").Value).ToString = "True" Then

                            'empiezo a ejecutar cada v esperar cada cierto tiempo al dia
                            Try
                                ' para el dia lunes
                                If dia_hora = 1 Then
                                    ' Shift 1 opening for Monday. A null column falls to the Else
                                    ' branches below, which set ini_hor to midnight, and
                                    ' fin_inteval then stays Nothing from the reset at the top of
                                    ' the row.
                                    If Not IsDBNull(recordhorario2.Fields("lun_ap1").Value) Then
                                        ' An opening that reads 00:00 counts as unset. It also
                                        ' ends with ini_hor at midnight and never reaches the
                                        ' tolerance step.
                                        If FormatDateTime((recordhorario2.Fields("lun_ap1").Value).ToString, DateFormat.ShortTime) <> fechacero Then
                                            ' Keeps only hours and minutes of the stored value, so
                                            ' any seconds in lun_ap1 are dropped from ini_hor.
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ap1").Value).ToString), DateFormat.ShortTime)
                                            ' Without an entry tolerance the entry-side time is the opening itself.
                                            fin_inteval = ini_hor
                                            ' The entry tolerance is applied only when it is
                                            ' non-null, non-empty and not 00:00:00. Any of those
                                            ' three cases leaves fin_inteval equal to the opening.
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_lun").Value) Then
                                                ' This handles a stored empty string, which would
                                                ' otherwise reach Date.Parse below and throw.
                                                If (recordhorario2.Fields("ret_ing_lun").Value).ToString <> "" Then

                                                    ' Both sides are formatted as long-time text using
                                                    ' the computer's long time format, and the two
                                                    ' strings are compared.
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_lun").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ' RestarHoras_sap receives the raw opening and
                                                        ' tolerance text, not the trimmed ini_hor, so any
                                                        ' seconds stored in lun_ap1 take part. Its result
                                                        ' must be text Date.Parse can read, and it is stored
                                                        ' after formatting as long time.
                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("lun_ap1").Value).ToString, (recordhorario2.Fields("ret_ing_lun").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If

                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' controla si el campo lun_ci1 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("lun_ci1").Value) Then
                                        ' The closing side mirrors the opening side. A null
                                        ' closing, or one that reads 00:00, leaves fin_hor at
                                        ' midnight and ini_inteval at Nothing.
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ci1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ' As with the opening, only hours and minutes of the
                                            ' stored closing are kept.
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ci1").Value).ToString), DateFormat.ShortTime)
                                            ' Without an exit tolerance the exit-side time is the closing itself.
                                            ini_inteval = fin_hor
                                            ' The exit tolerance goes through the same three tests
                                            ' as the entry tolerance before it is used.
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_lun").Value) Then
                                                ' A null ret_sal_lun is caught by the test above;
                                                ' this check catches a stored empty string.
                                                If (recordhorario2.Fields("ret_sal_lun").Value).ToString <> "" Then

                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_lun").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ' SumarHoras receives the raw closing and tolerance
                                                        ' text. Its result, parsed and formatted as long
                                                        ' time, replaces the closing as the exit-side time.
                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("lun_ci1").Value).ToString, (recordhorario2.Fields("ret_sal_lun").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' si la casilla de verificacion "activo2" esta tilada y la hora actual mayor que la apertura :
                                    If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                                        ' The second opening only matters here when activo2 reads
                                        ' True. With activo2 off, shift 1 is handed on for the
                                        ' whole day.
                                        If Not IsDBNull(recordhorario2.Fields("lun_ap2").Value) Then
                                            ' A null second opening, or one that reads 00:00,
                                            ' never triggers the switch, so shift 1 stays in
                                            ' force.
                                            If FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                                ' The comparison is strict, and both sides carry
                                                ' minutes only. With lun_ap2 at 14:00, at 14:00:45
                                                ' hora_actual is 14:00 and shift 1 is still passed
                                                ' on; from 14:01 it is not.
                                                If FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ap2").Value).ToString), DateFormat.ShortTime) < hora_actual Then
                                                    ' Jumps past the remaining day blocks to cont, so
                                                    ' sin_apertura is not called for shift 1 of this
                                                    ' row. Before the second opening both shifts are
                                                    ' handed on; after it, only shift 2.
                                                    GoTo cont
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Argument order matters to sin_apertura. It receives the
                                    ' row's account and partition fields, then the opening and
                                    ' closing, the two whole numbers, the entry-side then
                                    ' exit-side times, and the holiday flag. Text fields go
                                    ' through ToString, so a null column arrives as an empty
                                    ' string.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                ' Empties the Err object filled by this Catch. The log below uses
                                ' ex.Message, which is not affected.
                                Err.Clear()
                                ' The second text names the shift and weekday, the only way to
                                ' tell these seven near-identical blocks apart in the log.
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 1 - dia 1")
                            End Try

                            ' para el dia martes
                            Try
                                ' Every day block is evaluated for every row, but only the one
                                ' whose number equals dia_hora does anything; the other blocks
                                ' fall straight through.
                                If dia_hora = 2 Then
                                    If Not IsDBNull(recordhorario2.Fields("mar_ap1").Value) Then
                                        ' The raw column text is converted and formatted here.
                                        ' Text that cannot be read as a time throws into this
                                        ' day's Catch, skipping Tuesday's shift 1 for the row.
                                        If FormatDateTime((recordhorario2.Fields("mar_ap1").Value).ToString, DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ap1").Value).ToString), DateFormat.ShortTime)
                                            ' fin_inteval starts equal to the opening and keeps
                                            ' that value when no entry tolerance is set.
                                            fin_inteval = ini_hor
                                            ' ret_ing_mar is shared by both Tuesday shifts; the
                                            ' shift 2 block reads the same column again.
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_mar").Value) Then
                                                ' The empty-text test runs before any parsing, so an
                                                ' empty tolerance never reaches Date.Parse.
                                                If (recordhorario2.Fields("ret_ing_mar").Value).ToString <> "" Then

                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_mar").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00: 00:00"), DateFormat.LongTime) Then

                                                        ' Example: with mar_ap1 at 09:00 and ret_ing_mar at
                                                        ' 00:10, both strings go to RestarHoras_sap, and its
                                                        ' parsed result becomes fin_inteval. With
                                                        ' ret_ing_mar at 00:00:00 this line is skipped and
                                                        ' fin_inteval stays 09:00.
                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("mar_ap1").Value).ToString, (recordhorario2.Fields("ret_ing_mar").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If

                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' controla si el campo mar_ci1 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("mar_ci1").Value) Then
                                        ' A closing that cannot be parsed throws and aborts the
                                        ' rest of this day block. ini_hor may already be set by
                                        ' then, but sin_apertura is not reached.
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ci1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ci1").Value).ToString), DateFormat.ShortTime)
                                            ' ini_inteval starts as the closing and keeps that
                                            ' value when no exit tolerance applies.
                                            ini_inteval = fin_hor
                                            ' ret_sal_mar is also shared with Tuesday's shift 2.
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_mar").Value) Then
                                                If (recordhorario2.Fields("ret_sal_mar").Value).ToString <> "" Then

                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_mar").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ' Example: with mar_ci1 at 18:00 and ret_sal_mar at
                                                        ' 00:00:00, this line is skipped and ini_inteval
                                                        ' stays 18:00.
                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("mar_ci1").Value).ToString, (recordhorario2.Fields("ret_sal_mar").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' si la casilla de verificacion "activo2" esta tilada y la hora actual mayor que la apertura :
                                    If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                                        If Not IsDBNull(recordhorario2.Fields("mar_ap2").Value) Then
                                            If FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                                ' The parsed second opening is cut to minutes before
                                                ' the comparison, matching the precision of
                                                ' hora_actual.
                                                If FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ap2").Value).ToString), DateFormat.ShortTime) < hora_actual Then
                                                    GoTo cont
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Called on every pass while today is Tuesday and shift 1 is
                                    ' in force. Nothing in this method records that the row was
                                    ' already handed on.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 1 - dia 2")
                            End Try
                            'para el dia miercoles
                            Try
                                If dia_hora = 3 Then
                                    If Not IsDBNull(recordhorario2.Fields("mie_ap1").Value) Then
                                        ' Date.Parse throws on text it cannot read. That ends this
                                        ' day block for the row, but the error is logged and later
                                        ' rows are still processed.
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ap1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ap1").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            ' A stored empty tolerance counts as no tolerance.
                                            ' Only the long-time test below chooses between the
                                            ' opening and the computed value.
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_mie").Value) Then
                                                If (recordhorario2.Fields("ret_ing_mie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_mie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ' RestarHoras_sap's result must be text Date.Parse
                                                        ' can read. Otherwise the exception skips
                                                        ' Wednesday's shift 1 for this row.
                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("mie_ap1").Value).ToString, (recordhorario2.Fields("ret_ing_mie").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If
                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' controla si el campo mie_ci1 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("mie_ci1").Value) Then
                                        ' The closing is read before the switch test below. Even a
                                        ' shift about to be skipped still fills fin_hor and
                                        ' ini_inteval first.
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ci1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ci1").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_mie").Value) Then
                                                If (recordhorario2.Fields("ret_sal_mie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_mie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ' SumarHoras's result must also be readable by
                                                        ' Date.Parse, or Wednesday's shift 1 is skipped for
                                                        ' this row.
                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("mie_ci1").Value).ToString, (recordhorario2.Fields("ret_sal_mie").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' si la casilla de verificacion "activo2" esta tilada y la hora actual mayor que la apertura :
                                    If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                                        If Not IsDBNull(recordhorario2.Fields("mie_ap2").Value) Then
                                            If FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                                ' Example: on Wednesday with mie_ap2 at 13:30 and
                                                ' the pass at 12:45, the test fails and both shifts
                                                ' are handed on. From 13:31 only shift 2 is.
                                                If FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ap2").Value).ToString), DateFormat.ShortTime) < hora_actual Then
                                                    GoTo cont
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Reached only when the switch above did not fire for this
                                    ' row.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 1 - dia 3")
                            End Try

                            'para el dia jueves
                            Try
                                ' On any given day, six of these seven blocks cost only this
                                ' comparison per row.
                                If dia_hora = 4 Then
                                    If Not IsDBNull(recordhorario2.Fields("jue_ap1").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ap1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ap1").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_jue").Value) Then
                                                If (recordhorario2.Fields("ret_ing_jue").Value).ToString <> "" Then
                                                    ' The tolerance column is parsed as a time of day.
                                                    ' Text Date.Parse cannot read throws and skips
                                                    ' Thursday's shift 1 for this row.
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_jue").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("jue_ap1").Value).ToString, (recordhorario2.Fields("ret_ing_jue").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If

                                                End If
                                            End If
                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' controla si el campo jue_ci1 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("jue_ci1").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ci1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ci1").Value).ToString), DateFormat.ShortTime)
                                            ' Default exit-side time for Thursday shift 1, kept
                                            ' when ret_sal_jue is null, empty or 00:00:00.
                                            ini_inteval = fin_hor

                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_jue").Value) Then
                                                If (recordhorario2.Fields("ret_sal_jue").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_jue").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("jue_ci1").Value).ToString, (recordhorario2.Fields("ret_sal_jue").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If
                                                End If
                                            End If
                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' si la casilla de verificacion "activo2" esta tilada y la hora actual mayor que la apertura :
                                    If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                                        If Not IsDBNull(recordhorario2.Fields("jue_ap2").Value) Then
                                            If FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then

                                                ' Only the second opening is compared. The first
                                                ' shift's closing plays no part in deciding the
                                                ' switch.
                                                If FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ap2").Value).ToString), DateFormat.ShortTime) < hora_actual Then
                                                    GoTo cont
                                                End If
                                            End If
                                        End If
                                    End If
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 1 - dia 4")
                            End Try

                            ' para el dia viernes
                            Try
                                If dia_hora = 5 Then
                                    If Not IsDBNull(recordhorario2.Fields("vie_ap1").Value) Then
                                        ' The midnight test works on short time, so a vie_ap1 of
                                        ' 00:00:30 also reads 00:00 and counts as unset.
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ap1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ap1").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_vie").Value) Then
                                                If (recordhorario2.Fields("ret_ing_vie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_vie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("vie_ap1").Value).ToString, (recordhorario2.Fields("ret_ing_vie").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If

                                                End If
                                            End If
                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' controla si el campo vie_ci1 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("vie_ci1").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ci1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ci1").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_vie").Value) Then
                                                If (recordhorario2.Fields("ret_sal_vie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_vie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("vie_ci1").Value).ToString, (recordhorario2.Fields("ret_sal_vie").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If
                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' si la casilla de verificacion "activo2" esta tilada y la hora actual mayor que la apertura :
                                    If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                                        If Not IsDBNull(recordhorario2.Fields("vie_ap2").Value) Then
                                            If FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                                If FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ap2").Value).ToString), DateFormat.ShortTime) < hora_actual Then
                                                    GoTo cont
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' The call is made on holidays too. dia_feriado is only passed
                                    ' along, and nothing in this method acts on it.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 1 - dia 5")
                            End Try

                            ' para el dia sabado
                            Try
                                If dia_hora = 6 Then
                                    If Not IsDBNull(recordhorario2.Fields("sab_ap1").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ap1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ap1").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_sab").Value) Then
                                                If (recordhorario2.Fields("ret_ing_sab").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_sab").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("sab_ap1").Value).ToString, (recordhorario2.Fields("ret_ing_sab").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If
                                                End If
                                            End If
                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' controla si el campo sab_ci1 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("sab_ci1").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ci1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ci1").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_sab").Value) Then
                                                If (recordhorario2.Fields("ret_sal_sab").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_sab").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ' Exit-side time for Saturday shift 1, computed from
                                                        ' the raw sab_ci1 text rather than from the trimmed
                                                        ' fin_hor.
                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("sab_ci1").Value).ToString, (recordhorario2.Fields("ret_sal_sab").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If
                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' si la casilla de verificacion "activo2" esta tilada y la hora actual mayor que la apertura :
                                    If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                                        If Not IsDBNull(recordhorario2.Fields("sab_ap2").Value) Then
                                            If FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                                If FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ap2").Value).ToString), DateFormat.ShortTime) < hora_actual Then
                                                    ' The jump targets a label outside this Try, which
                                                    ' Visual Basic allows, and the Catch does not run.
                                                    GoTo cont
                                                End If
                                            End If
                                        End If
                                    End If
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 1- dia 6")
                            End Try

                            ' para el dia domingo
                            Try
                                If dia_hora = 7 Then
                                    If Not IsDBNull(recordhorario2.Fields("dom_ap1").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ap1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ap1").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_dom").Value) Then
                                                If (recordhorario2.Fields("ret_ing_dom").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_dom").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ' Entry-side time for Sunday shift 1, computed from
                                                        ' the raw dom_ap1 text and the Sunday entry
                                                        ' tolerance.
                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("dom_ap1").Value).ToString, (recordhorario2.Fields("ret_ing_dom").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If
                                                End If
                                            End If
                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' controla si el campo dom_ci1 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("dom_ci1").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ci1").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ci1").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_dom").Value) Then
                                                If (recordhorario2.Fields("ret_sal_dom").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_dom").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("dom_ci1").Value).ToString, (recordhorario2.Fields("ret_sal_dom").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If
                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' si la casilla de verificacion "activo2" esta tilada y la hora actual mayor que la apertura :
                                    If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                                        If Not IsDBNull(recordhorario2.Fields("dom_ap2").Value) Then
                                            If FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                                If FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ap2").Value).ToString), DateFormat.ShortTime) < hora_actual Then
                                                    GoTo cont
                                                End If
                                            End If
                                        End If
                                    End If
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 1- dia 7")
                            End Try
                        End If
' Reached either after the seven shift 1 blocks or by a jump from one of them. In both cases shift
' 2 then gets its own run through the day blocks.
cont:

                        '---- empieza ACTIVO 2
                        ' Shift 2 starts with no entry or exit time of its own either.
                        fin_inteval = Nothing
                        ini_inteval = Nothing

                        ' si la casilla "activo2" es tilada ejecuta
                        If (recordhorario2.Fields("activo2").Value).ToString = "True" Then
                            'empiezo a ejecutar cada v esperar cada cierto tiempo al dia
                            Try
                                ' para el dia lunes
                                If dia_hora = 1 Then
                                    ' Shift 2 uses lun_ap2 and lun_ci2 for its times but the same
                                    ' ret_ing_lun and ret_sal_lun tolerances as shift 1.
                                    If Not IsDBNull(recordhorario2.Fields("lun_ap2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ' Overwrites ini_hor, so shift 1's opening is gone
                                            ' once this block runs; shift 1's call has already
                                            ' been made or skipped by then.
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ap2").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_lun").Value) Then
                                                If (recordhorario2.Fields("ret_ing_lun").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_lun").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("lun_ap2").Value).ToString, (recordhorario2.Fields("ret_ing_lun").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If

                                                End If
                                            End If
                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' controla si el campo lun_ci2 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("lun_ci2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ci2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("lun_ci2").Value).ToString), DateFormat.ShortTime)
                                            ' ini_inteval was cleared at cont. Without a usable
                                            ' closing it reaches sin_apertura as Nothing, not with
                                            ' shift 1's value.
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_lun").Value) Then
                                                If (recordhorario2.Fields("ret_sal_lun").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_lun").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("lun_ci2").Value).ToString, (recordhorario2.Fields("ret_sal_lun").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If
                                                End If
                                            End If
                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' Shift 2 has no later shift to hand over to. On its day it is
                                    ' passed to sin_apertura on every pass, with no comparison
                                    ' against the current time.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)

                                End If
                            Catch ex As Exception
                                Err.Clear()
                                ' The label says activo 2, which separates shift 2 failures from
                                ' shift 1 failures in the log.
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 2- dia 1")
                            End Try
                            ' para el dia martes
                            Try
                                If dia_hora = 2 Then
                                    ' A null mar_ap2 leaves ini_hor at midnight from the Else
                                    ' branch and fin_inteval at Nothing from the reset at cont,
                                    ' not at any value left over from shift 1.
                                    If Not IsDBNull(recordhorario2.Fields("mar_ap2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ap2").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_mar").Value) Then
                                                If (recordhorario2.Fields("ret_ing_mar").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_mar").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("mar_ap2").Value).ToString, (recordhorario2.Fields("ret_ing_mar").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If

                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' controla si el campo mar_ci2 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("mar_ci2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ci2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mar_ci2").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_mar").Value) Then
                                                If (recordhorario2.Fields("ret_sal_mar").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_mar").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("mar_ci2").Value).ToString, (recordhorario2.Fields("ret_sal_mar").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 2- dia 2")
                            End Try
                            'para el dia miercoles
                            Try
                                If dia_hora = 3 Then
                                    If Not IsDBNull(recordhorario2.Fields("mie_ap2").Value) Then
                                        ' A stored mie_ap2 is read twice per row on Wednesday:
                                        ' once in shift 1's switch test and again here as shift
                                        ' 2's opening.
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ap2").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_mie").Value) Then
                                                If (recordhorario2.Fields("ret_ing_mie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_mie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("mie_ap2").Value).ToString, (recordhorario2.Fields("ret_ing_mie").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If
                                                End If
                                            End If
                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' controla si el campo mie_ci2 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("mie_ci2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ci2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("mie_ci2").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_mie").Value) Then
                                                If (recordhorario2.Fields("ret_sal_mie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_mie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("mie_ci2").Value).ToString, (recordhorario2.Fields("ret_sal_mie").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' aper and cierre are the same values shift 1 used, read once
                                    ' from the row.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 2- dia 3")
                            End Try

                            'para el dia jueves
                            Try
                                If dia_hora = 4 Then
                                    If Not IsDBNull(recordhorario2.Fields("jue_ap2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ap2").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_jue").Value) Then
                                                If (recordhorario2.Fields("ret_ing_jue").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_jue").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("jue_ap2").Value).ToString, (recordhorario2.Fields("ret_ing_jue").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If
                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' controla si el campo jue_ci2 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("jue_ci2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ci2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("jue_ci2").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_jue").Value) Then
                                                If (recordhorario2.Fields("ret_sal_jue").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_jue").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("jue_ci2").Value).ToString, (recordhorario2.Fields("ret_sal_jue").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 2- dia 4")
                            End Try

                            ' para el dia viernes
                            Try
                                If dia_hora = 5 Then
                                    If Not IsDBNull(recordhorario2.Fields("vie_ap2").Value) Then
                                        ' As with shift 1, an unreadable value aborts only this
                                        ' shift's block. Shift 1 for the same row may already have
                                        ' been handed on.
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ap2").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_vie").Value) Then
                                                If (recordhorario2.Fields("ret_ing_vie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_vie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("vie_ap2").Value).ToString, (recordhorario2.Fields("ret_ing_vie").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If
                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' controla si el campo vie_ci2 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("vie_ci2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ci2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("vie_ci2").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_vie").Value) Then
                                                If (recordhorario2.Fields("ret_sal_vie").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_vie").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("vie_ci2").Value).ToString, (recordhorario2.Fields("ret_sal_vie").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If
                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' Example: on Friday with vie_ap2 at 14:00, vie_ci2 at 20:00
                                    ' and no tolerances, both interval values equal their own
                                    ' opening and closing in this call.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 2- dia 5")
                            End Try

                            ' para el dia sabado
                            Try
                                If dia_hora = 6 Then
                                    If Not IsDBNull(recordhorario2.Fields("sab_ap2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ap2").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_sab").Value) Then
                                                If (recordhorario2.Fields("ret_ing_sab").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_sab").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = RestarHoras_sap((recordhorario2.Fields("sab_ap2").Value).ToString, (recordhorario2.Fields("ret_ing_sab").Value).ToString)

                                                    Else : fin_inteval = ini_hor
                                                    End If

                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' controla si el campo sab_ci2 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("sab_ci2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ci2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("sab_ci2").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_sab").Value) Then
                                                If (recordhorario2.Fields("ret_sal_sab").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_sab").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("sab_ci2").Value).ToString, (recordhorario2.Fields("ret_sal_sab").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If
                                                End If
                                            End If

                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If

                                    ' Saturday shift 2 call. Like every shift 2 call, it is
                                    ' repeated on every pass while today is Saturday.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 2- dia 6")
                            End Try

                            ' para el dia domingo
                            Try
                                If dia_hora = 7 Then
                                    If Not IsDBNull(recordhorario2.Fields("dom_ap2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ap2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            ini_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ap2").Value).ToString), DateFormat.ShortTime)
                                            fin_inteval = ini_hor
                                            If Not IsDBNull(recordhorario2.Fields("ret_ing_dom").Value) Then
                                                If (recordhorario2.Fields("ret_ing_dom").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_ing_dom").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        fin_inteval = FormatDateTime(Date.Parse(RestarHoras_sap((recordhorario2.Fields("dom_ap2").Value).ToString, (recordhorario2.Fields("ret_ing_dom").Value).ToString)), DateFormat.LongTime)

                                                    Else : fin_inteval = ini_hor
                                                    End If
                                                End If
                                            End If

                                        Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If

                                    Else : ini_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' controla si el campo dom_ci2 es nulo 
                                    If Not IsDBNull(recordhorario2.Fields("dom_ci2").Value) Then
                                        If FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ci2").Value).ToString), DateFormat.ShortTime) <> fechacero Then
                                            fin_hor = FormatDateTime(Date.Parse((recordhorario2.Fields("dom_ci2").Value).ToString), DateFormat.ShortTime)
                                            ini_inteval = fin_hor

                                            If Not IsDBNull(recordhorario2.Fields("ret_sal_dom").Value) Then
                                                If (recordhorario2.Fields("ret_sal_dom").Value).ToString <> "" Then
                                                    If FormatDateTime(Date.Parse((recordhorario2.Fields("ret_sal_dom").Value).ToString), DateFormat.LongTime) <> FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime) Then

                                                        ini_inteval = FormatDateTime(Date.Parse(SumarHoras((recordhorario2.Fields("dom_ci2").Value).ToString, (recordhorario2.Fields("ret_sal_dom").Value).ToString)), DateFormat.LongTime)

                                                    Else : ini_inteval = fin_hor
                                                    End If

                                                End If
                                            End If
                                        Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                        End If
                                    Else : fin_hor = FormatDateTime(Date.Parse("00:00:00"), DateFormat.LongTime)
                                    End If
                                    ' Last call of the row. After this only MoveNext remains
                                    ' before the next row.
                                    sin_apertura((recordhorario2.Fields("cuenta_mst").Value).ToString, (recordhorario2.Fields("particion").Value).ToString, (recordhorario2.Fields("nom_cuenta").Value).ToString, (recordhorario2.Fields("num_part").Value).ToString, ini_hor, fin_hor, aper, cierre, fin_inteval, ini_inteval, dia_feriado)
                                End If
                            Catch ex As Exception
                                Err.Clear()
                                Call errors_log(ex.Message, "Servicio Control - control - Crt_apr_cie activo 2- dia 7")
                            End Try

                        End If
                    Catch ex2 As Exception
                        ' Errors here are not logged. The rest of the row's work is abandoned and
                        ' the scan moves on.
                        Err.Clear()
                    End Try
                    ' Sits after the Try, so it also runs for a row that failed. Inside the Try, a
                    ' failing row would stay current and fail on every turn of the While.
                    recordhorario2.MoveNext()
                End While
                ' Closed only after every row is handled. The next pass reopens it and so sees the
                ' table as it stands then.
                recordhorario2.Close()
                recordhorario2 = Nothing
                ' The only pause between passes. Shortening it raises how often both tables are
                ' queried and how often sin_apertura is called.
                Thread.Sleep(500)
            End While
            '''''''''''''''''''''''''''''''''
            ' fin del bloque principal try
            '''''''''''''''''''''''''''''''''
        Catch ex As Exception
            ' Cleanup is wrapped so that a failing Close cannot stop the logging and the call
            ' below.
            Try
                If Not recordhorario2 Is Nothing Then
                    ' A State above 0 means the record set is still open. ADO raises an error when
                    ' Close is called on one that is already closed.
                    If recordhorario2.State > 0 Then
                        recordhorario2.Close()
                    End If
                    recordhorario2 = Nothing
                End If
            Catch ex5 As Exception
                Err.Clear()
            End Try

            ' Logging is guarded too, so a log failure still leads to the pause and the call
            ' below.
            Try
                Dim day As String = Format(Now, "dd/MM/yyyy")
                Dim hora As String = Format(Now(), "HH:mm:ss")
                ' The fin label separates this exit from holiday-read failures, which are logged
                ' with the medio label.
                errors_log(Err.Description.ToString, "Control de Eventos - control - ctr_aper_cie - fin") ' escribe en el log
            Catch ex3 As Exception
                Err.Clear()
            End Try

            Err.Clear()
            ' The half-second wait keeps a failure that recurs at once from repeating with no
            ' pause at all.
            Thread.Sleep(500)
            ' The loop above has already ended, so further checking depends on this call. It runs
            ' inside this Catch, so this call frame stays active until it returns.
            inicia_crt_apt_cie()
        End Try

    End Sub

End Module
