' Decides whether the current time falls outside the opening windows stored in the horario table
' for one account and partition, returning True when it does. It returns False when now is inside
' a window, when no schedule row exists, when neither window is enabled, or when anything fails.
' fuera_apert reads one horario row through the module-level dbs connection and picks today's
' columns by weekday. It tests the first window (activo1) before the second (activo2), using GoTo
' to jump to the sigue and dentro labels. Openings can be adjusted per day by a ret_ing value
' passed through RestarHoras, and failures are handed to errors_log.
Partial Module Module2


    ''' <summary>
    ''' Returns True only from one of the Exit Function points. Each of these is reached when the
    ''' current minute lies before an opening or after a closing of the window being tested. Every
    ''' other path ends with False: an empty recordset, both flags off, a time inside a window, or
    ''' an exception.
    ''' </summary>
    Public Function fuera_apert(ByVal cuenta As String, ByVal num_part As String) As Boolean
        ' Created before the Try so that Catch and Finally can both inspect its State; if Open
        ' throws, it is still closed there.
        Dim rHorario As New ADODB.Recordset
        ' Holds the opening of whichever window is being tested. The second-window code writes its
        ' opening into this same variable.
        Dim ap1 As Date
        ' Holds the closing of the window being tested. When the closing column is null or
        ' "00:00:00", it keeps its default Date, midnight of the minimum date. Then ci1 < hora_act
        ' is true at any time after midnight, so the window counts as already closed.
        Dim ci1 As Date
        ' Current time of day. It is compared with ap1 and ci1 in every window test below.
        Dim hora_act As Date
        Try
            ' Weekday counted from Monday, so 1 is Monday and 7 is Sunday. This matches the lun,
            ' mar, mie, jue, vie, sab and dom column prefixes tested below, so exactly one day
            ' block runs in each pass.
            Dim dia As Integer = Weekday(Now, FirstDayOfWeek.Monday)
            ' FormatDateTime with ShortTime gives a 24-hour hours:minutes string with no date, and
            ' CDate turns it back into a Date on the minimum date. Comparisons therefore work by
            ' time of day at minute granularity. At 18:00:45 with a closing of 18:00, hora_act is
            ' 18:00 and ci1 < hora_act is false, so that moment still counts as inside.
            hora_act = CDate(FormatDateTime(Now, DateFormat.ShortTime))
            ' Single quotes in both arguments are doubled before being spliced into the SQL text,
            ' so an account ab'c appears as 'ab''c' in the query. Only the current, first record
            ' of the result is read; any further matching rows are ignored.
            rHorario.Open("select * from horario where cuenta_mst = '" & Replace(cuenta, "'", "''") & _
                            "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, _
                            ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
            ' With no matching row every test is skipped and execution reaches dentro, so an
            ' account without a schedule is reported as inside.
            If Not rHorario.EOF Then
                ' The flag is compared through its string form, so only a value printing exactly
                ' as "True" enables the first window. A null prints as an empty string and counts
                ' as off.
                If rHorario.Fields("activo1").Value.ToString = "True" Then
                    ' Monday's first window. The six blocks that follow repeat this shape with
                    ' their own column prefix and their own ret_ing column.
                    If dia = 1 Then
                        ' The non-short-circuit And calls ToString even on a null.
                        ' DBNull.Value.ToString returns an empty string, so no exception is raised
                        ' and the null half alone decides. A value printing as "00:00:00" is
                        ' treated the same as no opening.
                        If Not IsDBNull(rHorario.Fields("lun_ap1").Value) And _
                        rHorario.Fields("lun_ap1").Value.ToString <> "00:00:00" Then
                            ' Normalises the stored opening to hours and minutes, dropping
                            ' seconds; a stored 08:00:30 becomes 08:00.
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("lun_ap1").Value.ToString), DateFormat.ShortTime))
                            ' The Monday adjustment is applied only when it is present, not empty
                            ' and not midnight.
                            If Not IsDBNull(rHorario.Fields("ret_ing_lun").Value) And _
                                        rHorario.Fields("ret_ing_lun").Value.ToString <> "" Then
                                ' Compares the adjustment with midnight via their long-time
                                ' strings, so a zero adjustment leaves the short-time opening
                                ' unchanged. A string CDate cannot parse throws here, and the
                                ' Catch then returns False.
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_lun").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ' Replaces the opening with the result of RestarHoras on the
                                    ' raw opening and adjustment strings. That result goes through
                                    ' CDate only, without the short-time formatting used for an
                                    ' unadjusted opening.
                                    ap1 = CDate(RestarHoras(rHorario.Fields("lun_ap1").Value.ToString, rHorario.Fields("ret_ing_lun").Value.ToString))
                                End If
                            End If
                        End If
                        ' Monday's first closing. If it is null or "00:00:00", ci1 keeps its
                        ' default and the test below treats the window as closed.
                        If Not IsDBNull(rHorario.Fields("lun_ci1").Value) And _
                        rHorario.Fields("lun_ci1").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("lun_ci1").Value.ToString), DateFormat.ShortTime))
                        End If

                        ' Outside the first window when there is no opening, when the opening is
                        ' later than now, or when the closing is earlier than now. Both boundaries
                        ' count as inside: with 08:00 to 12:00, the times 08:00 and 12:00 are
                        ' inside, while 07:59 and 12:01 are outside.
                        If IsDBNull(rHorario.Fields("lun_ap1").Value) Or _
                           rHorario.Fields("lun_ap1").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            ' The second window is consulted only when it is enabled and now is
                            ' past the first closing. Before the first opening the result is True
                            ' at once, even if the second window would cover that time. With 08:00
                            ' to 12:00 and now 07:30, ci1 < hora_act is false, so the function
                            ' returns True.
                            If rHorario.Fields("activo2").Value.ToString = "True" Then
                                ' With a first window of 08:00 to 12:00 and now 15:00, 12:00 is
                                ' earlier than 15:00, so Monday's second-window columns decide the
                                ' result at sigue.
                                If ci1 < hora_act Then
                                    GoTo sigue
                                End If
                            End If
                            ' This early return skips the Close at the end of the Try block; the
                            ' Finally closes the recordset instead.
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Tuesday's first window, using the mar columns and ret_ing_mar.
                    If dia = 2 Then
                        If Not IsDBNull(rHorario.Fields("mar_ap1").Value) And _
                        rHorario.Fields("mar_ap1").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("mar_ap1").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_mar").Value) And _
                                        rHorario.Fields("ret_ing_mar").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_mar").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("mar_ap1").Value.ToString, rHorario.Fields("ret_ing_mar").Value.ToString))
                                End If
                            End If

                        End If
                        If Not IsDBNull(rHorario.Fields("mar_ci1").Value) And _
                        rHorario.Fields("mar_ci1").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("mar_ci1").Value.ToString), DateFormat.ShortTime))
                        End If

                        ' A null mar_ap1 alone makes the time outside. With activo2 on, ci1 still
                        ' decides whether the second window is tried: a null opening, a closing of
                        ' 12:00 and now 15:00 still jumps to sigue.
                        If IsDBNull(rHorario.Fields("mar_ap1").Value) Or _
                           rHorario.Fields("mar_ap1").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            If rHorario.Fields("activo2").Value.ToString = "True" Then
                                If ci1 < hora_act Then
                                    GoTo sigue
                                End If
                            End If
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Wednesday's first window, using the mie columns and ret_ing_mie.
                    If dia = 3 Then
                        If Not IsDBNull(rHorario.Fields("mie_ap1").Value) And _
                        rHorario.Fields("mie_ap1").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("mie_ap1").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_mie").Value) And _
                            rHorario.Fields("ret_ing_mie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_mie").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("mie_ap1").Value.ToString, rHorario.Fields("ret_ing_mie").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("mie_ci1").Value) And _
                        rHorario.Fields("mie_ci1").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("mie_ci1").Value.ToString), DateFormat.ShortTime))
                        End If

                        ' Example: mie_ap1 09:00 with no adjustment, mie_ci1 17:00 and now 16:59.
                        ' Neither comparison holds, so the block is skipped and control reaches
                        ' the jump to dentro, giving False.
                        If IsDBNull(rHorario.Fields("mie_ap1").Value) Or _
                           rHorario.Fields("mie_ap1").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            If rHorario.Fields("activo2").Value.ToString = "True" Then
                                If ci1 < hora_act Then
                                    GoTo sigue
                                End If
                            End If
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Thursday's first window, using the jue columns and ret_ing_jue.
                    If dia = 4 Then
                        If Not IsDBNull(rHorario.Fields("jue_ap1").Value) And _
                        rHorario.Fields("jue_ap1").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("jue_ap1").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_jue").Value) And _
                            rHorario.Fields("ret_ing_jue").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_jue").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("jue_ap1").Value.ToString, rHorario.Fields("ret_ing_jue").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("jue_ci1").Value) And _
                        rHorario.Fields("jue_ci1").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("jue_ci1").Value.ToString), DateFormat.ShortTime))
                        End If

                        ' If jue_ci1 is null, ci1 is still its default, so this test is true at
                        ' any time after midnight. With activo2 on, the default closing is also
                        ' earlier than now, so control moves on to sigue.
                        If IsDBNull(rHorario.Fields("jue_ap1").Value) Or _
                           rHorario.Fields("jue_ap1").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            If rHorario.Fields("activo2").Value.ToString = "True" Then
                                If ci1 < hora_act Then
                                    GoTo sigue
                                End If
                            End If
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Friday's first window, using the vie columns and ret_ing_vie.
                    If dia = 5 Then
                        If Not IsDBNull(rHorario.Fields("vie_ap1").Value) And _
                        rHorario.Fields("vie_ap1").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("vie_ap1").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_vie").Value) And _
                                        rHorario.Fields("ret_ing_vie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_vie").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("vie_ap1").Value.ToString, rHorario.Fields("ret_ing_vie").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("vie_ci1").Value) And _
                        rHorario.Fields("vie_ci1").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("vie_ci1").Value.ToString), DateFormat.ShortTime))
                        End If

                        ' Example: vie window 08:00 to 14:00, activo2 off, now 14:30. Since ci1 <
                        ' hora_act, the function returns True without ever reading the
                        ' second-window columns.
                        If IsDBNull(rHorario.Fields("vie_ap1").Value) Or _
                           rHorario.Fields("vie_ap1").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            If rHorario.Fields("activo2").Value.ToString = "True" Then
                                If ci1 < hora_act Then
                                    GoTo sigue
                                End If
                            End If
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Saturday's first window, using the sab columns and ret_ing_sab.
                    If dia = 6 Then
                        If Not IsDBNull(rHorario.Fields("sab_ap1").Value) And _
                        rHorario.Fields("sab_ap1").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("sab_ap1").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_sab").Value) And _
                                        rHorario.Fields("ret_ing_sab").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_sab").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("sab_ap1").Value.ToString, rHorario.Fields("ret_ing_sab").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("sab_ci1").Value) And _
                        rHorario.Fields("sab_ci1").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("sab_ci1").Value.ToString), DateFormat.ShortTime))
                        End If

                        If IsDBNull(rHorario.Fields("sab_ap1").Value) Or _
                           rHorario.Fields("sab_ap1").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            If rHorario.Fields("activo2").Value.ToString = "True" Then
                                If ci1 < hora_act Then
                                    GoTo sigue
                                End If
                            End If
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Sunday's first window, using the dom columns and ret_ing_dom. This is the
                    ' last value Weekday can return with Monday as the first day.
                    If dia = 7 Then
                        If Not IsDBNull(rHorario.Fields("dom_ap1").Value) And _
                        rHorario.Fields("dom_ap1").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("dom_ap1").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_dom").Value) And _
                                        rHorario.Fields("ret_ing_dom").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_dom").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("dom_ap1").Value.ToString, rHorario.Fields("ret_ing_dom").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("dom_ci1").Value) And _
                        rHorario.Fields("dom_ci1").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("dom_ci1").Value.ToString), DateFormat.ShortTime))
                        End If

                        If IsDBNull(rHorario.Fields("dom_ap1").Value) Or _
                           rHorario.Fields("dom_ap1").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            If rHorario.Fields("activo2").Value.ToString = "True" Then
                                If ci1 < hora_act Then
                                    GoTo sigue
                                End If
                            End If
                            fuera_apert = True
                            Exit Function
                        End If
                    End If
                    ' Falling through here means now is inside the first window, so it is within
                    ' schedule whatever the second window says.
                    GoTo dentro
                End If
' This label is reached two ways: by the jumps above, when now is past the first closing, and when
' activo1 is not "True".
sigue:
                ' If activo2 is not "True" either, nothing below runs and control reaches dentro,
                ' giving False. That is the outcome when both flags are off.
                If rHorario.Fields("activo2").Value.ToString = "True" Then
                    ' Monday's second window. The lun_ap2 and lun_ci2 values are loaded into the
                    ' same ap1 and ci1 variables, and ret_ing_lun adjusts this opening too.
                    If dia = 1 Then
                        If Not IsDBNull(rHorario.Fields("lun_ap2").Value) And _
                        rHorario.Fields("lun_ap2").Value.ToString <> "00:00:00" Then
                            ' Overwrites the first-window opening. If lun_ap2 is empty, ap1 keeps
                            ' its earlier value, but the null or zero test below then returns True
                            ' regardless.
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("lun_ap2").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_lun").Value) And _
                                        rHorario.Fields("ret_ing_lun").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_lun").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ' The adjusted second opening also skips short-time
                                    ' formatting, in the same way as the first-window adjustment.
                                    ap1 = CDate(RestarHoras(rHorario.Fields("lun_ap2").Value.ToString, rHorario.Fields("ret_ing_lun").Value.ToString))
                                End If
                            End If
                        End If
                        ' If lun_ci2 is null or "00:00:00", ci1 is not replaced. It keeps the
                        ' first-window closing when that window was tested, or its default when
                        ' activo1 was off; with the default, any time after midnight counts as
                        ' outside.
                        If Not IsDBNull(rHorario.Fields("lun_ci2").Value) And _
                               rHorario.Fields("lun_ci2").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("lun_ci2").Value.ToString), DateFormat.ShortTime))
                        End If

                        ' There is no further fallback here: being outside this window means being
                        ' outside the schedule. With a second window of 14:00 to 18:00, now 13:00
                        ' gives ap1 > hora_act and returns True. Now 15:00 satisfies neither
                        ' comparison, so the block is skipped and dentro returns False.
                        If IsDBNull(rHorario.Fields("lun_ap2").Value) Or _
                           rHorario.Fields("lun_ap2").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Tuesday's second window, using mar_ap2, mar_ci2 and ret_ing_mar.
                    If dia = 2 Then
                        If Not IsDBNull(rHorario.Fields("mar_ap2").Value) And _
                        rHorario.Fields("mar_ap2").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("mar_ap2").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_mar").Value) And _
                                        rHorario.Fields("ret_ing_mar").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_mar").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("mar_ap2").Value.ToString, rHorario.Fields("ret_ing_mar").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("mar_ci2").Value) And _
                               rHorario.Fields("mar_ci2").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("mar_ci2").Value.ToString), DateFormat.ShortTime))
                        End If

                        If IsDBNull(rHorario.Fields("mar_ap2").Value) Or _
                           rHorario.Fields("mar_ap2").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Wednesday's second window, using mie_ap2, mie_ci2 and ret_ing_mie.
                    If dia = 3 Then
                        If Not IsDBNull(rHorario.Fields("mie_ap2").Value) And _
                        rHorario.Fields("mie_ap2").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("mie_ap2").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_mie").Value) And _
                            rHorario.Fields("ret_ing_mie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_mie").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("mie_ap2").Value.ToString, rHorario.Fields("ret_ing_mie").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("mie_ci2").Value) And _
                               rHorario.Fields("mie_ci2").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("mie_ci2").Value.ToString), DateFormat.ShortTime))
                        End If

                        If IsDBNull(rHorario.Fields("mie_ap2").Value) Or _
                           rHorario.Fields("mie_ap2").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Thursday's second window, using jue_ap2, jue_ci2 and ret_ing_jue.
                    If dia = 4 Then
                        If Not IsDBNull(rHorario.Fields("jue_ap2").Value) And _
                        rHorario.Fields("jue_ap2").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("jue_ap2").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_jue").Value) And _
                            rHorario.Fields("ret_ing_jue").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_jue").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("jue_ap2").Value.ToString, rHorario.Fields("ret_ing_jue").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("jue_ci2").Value) And _
                               rHorario.Fields("jue_ci2").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("jue_ci2").Value.ToString), DateFormat.ShortTime))
                        End If

                        If IsDBNull(rHorario.Fields("jue_ap2").Value) Or _
                           rHorario.Fields("jue_ap2").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Friday's second window, using vie_ap2, vie_ci2 and ret_ing_vie.
                    If dia = 5 Then
                        If Not IsDBNull(rHorario.Fields("vie_ap2").Value) And _
                        rHorario.Fields("vie_ap2").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("vie_ap2").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_vie").Value) And _
                                        rHorario.Fields("ret_ing_vie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_vie").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("vie_ap2").Value.ToString, rHorario.Fields("ret_ing_vie").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("vie_ci2").Value) And _
                               rHorario.Fields("vie_ci2").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("vie_ci2").Value.ToString), DateFormat.ShortTime))
                        End If

                        If IsDBNull(rHorario.Fields("vie_ap2").Value) Or _
                           rHorario.Fields("vie_ap2").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Saturday's second window, using sab_ap2, sab_ci2 and ret_ing_sab.
                    If dia = 6 Then
                        If Not IsDBNull(rHorario.Fields("sab_ap2").Value) And _
                        rHorario.Fields("sab_ap2").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("sab_ap2").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_sab").Value) And _
                                        rHorario.Fields("ret_ing_sab").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_sab").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("sab_ap2").Value.ToString, rHorario.Fields("ret_ing_sab").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("sab_ci2").Value) And _
                               rHorario.Fields("sab_ci2").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("sab_ci2").Value.ToString), DateFormat.ShortTime))
                        End If

                        If IsDBNull(rHorario.Fields("sab_ap2").Value) Or _
                           rHorario.Fields("sab_ap2").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            fuera_apert = True
                            Exit Function
                        End If
                    End If

                    ' Sunday's second window, using dom_ap2, dom_ci2 and ret_ing_dom.
                    If dia = 7 Then
                        If Not IsDBNull(rHorario.Fields("dom_ap2").Value) And _
                        rHorario.Fields("dom_ap2").Value.ToString <> "00:00:00" Then
                            ap1 = CDate(FormatDateTime(CDate(rHorario.Fields("dom_ap2").Value.ToString), DateFormat.ShortTime))
                            If Not IsDBNull(rHorario.Fields("ret_ing_dom").Value) And _
                                        rHorario.Fields("ret_ing_dom").Value.ToString <> "" Then
                                If FormatDateTime(CDate(rHorario.Fields("ret_ing_dom").Value.ToString), _
                                            DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), _
                                            DateFormat.LongTime) Then
                                    ap1 = CDate(RestarHoras(rHorario.Fields("dom_ap2").Value.ToString, rHorario.Fields("ret_ing_dom").Value.ToString))
                                End If
                            End If
                        End If
                        If Not IsDBNull(rHorario.Fields("dom_ci2").Value) And _
                               rHorario.Fields("dom_ci2").Value.ToString <> "00:00:00" Then
                            ci1 = CDate(FormatDateTime(CDate(rHorario.Fields("dom_ci2").Value.ToString), DateFormat.ShortTime))
                        End If

                        ' Example: activo1 off and dom window 2 from 10:00 to 20:00. Since ap1 and
                        ' ci1 come only from these columns, now 21:00 gives ci1 < hora_act and the
                        ' function returns True.
                        If IsDBNull(rHorario.Fields("dom_ap2").Value) Or _
                           rHorario.Fields("dom_ap2").Value.ToString = "00:00:00" Or _
                           (ap1 > hora_act Or ci1 < hora_act) Then
                            fuera_apert = True
                            Exit Function
                        End If
                    End If
                End If
            End If
' Reached in several ways: from inside a first window, by passing a second window's test, when the
' row is missing, or when both flags are off. Each of these reports the time as inside.
dentro:
            rHorario.Close()
            ' Setting the variable to Nothing makes the IsNot Nothing check in Finally skip a
            ' second Close.
            rHorario = Nothing
            fuera_apert = False
        Catch ex As Exception
            ' Any failure, including an unparsable time in one of the columns, reports the time as
            ' inside rather than outside.
            fuera_apert = False

            ' The recordset is closed only if it was opened; State 0 means closed. An exception
            ' thrown before Open leaves it closed, and a closed recordset takes no Filter.
            If rHorario.State > 0 Then
                ' The Filter is cleared and the recordset closed only here, inside the State
                ' check, so that a recordset that never opened is left alone.
                rHorario.Filter = ""
                rHorario.Close()
                rHorario = Nothing
            End If
            ' Passes the text of the caught error and a tag naming the server module and this
            ' function to errors_log.
            errors_log(Err.Description.ToString, "Servidor - Module2 - fuera_apert")
            ' Resets the Err object so the logged error is not seen again by later code that
            ' inspects Err.
            Err.Clear()
        Finally
            ' The early returns above leave the recordset open; it is closed here.
            If rHorario IsNot Nothing AndAlso rHorario.State > 0 Then rHorario.Close()
        End Try
    End Function

End Module
