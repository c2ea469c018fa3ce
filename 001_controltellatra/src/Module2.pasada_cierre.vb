Partial Module Module2

    ''' <summary>
    ''' Decides whether today's closing time has passed for the given account and partition. Only
    ''' the first row of horario that matches both values is read. The first shift is checked before
    ''' the second, and True is returned as soon as a checked shift is past closing. The result is
    ''' False when no row matches, no shift is active, the current time is before closing, or an
    ''' error is raised.
    ''' </summary>
    Public Function pasada_cierre(ByVal cuenta As String, ByVal num_part As String) As Boolean
        ' Both start at the Date default, which is midnight on the minimum date. The first-shift
        ' and second-shift blocks share them, so any value the first shift stores is still there
        ' when the second shift reads fields that are null or 00:00:00.
        Dim hora_cierre, hora_apertura As Date
        ' Holds 1 to 7 for the current weekday. It picks both the Select Case branch of the first
        ' shift and the ElseIf branch of the second shift.
        Dim dia As Integer
        ' HoraActual is computed once, so every test in both shifts compares against the same
        ' minute, even if the query is slow. fin_dia is assigned only inside the overnight window
        ' blocks.
        Dim HoraActual, fin_dia As Date
        ' The declaration already creates an instance, so RecBusq is not Nothing when the Catch
        ' block reads its State, even if the failure happens before the query runs.
        Dim RecBusq As New ADODB.Recordset

        ' The return variable is only ever set to False. True comes only from an explicit Return,
        ' so leaving through the Catch block yields False.
        pasada_cierre = False

        ' Every step runs inside this Try, from reading the clock to closing the recordset. A bad
        ' field name, a time text CDate cannot parse, or a failed query all end in the Catch block
        ' with a False result.
        Try
            ' Monday is 1 and Sunday is 7; the case numbers and the lun to dom field prefixes
            ' depend on this mapping.
            dia = Weekday( _
                Now, _
                FirstDayOfWeek.Monday)

            ' Converting the short-time text back to a Date keeps only hours and minutes on the
            ' default date. Every comparison below is therefore time of day with minute precision;
            ' for example, 14:37:52 becomes 14:37. hora_cierre and hora_apertura are reduced the
            ' same way, except where the SumarHoras result is assigned, which takes whatever form
            ' that function returns.
            HoraActual = FormatDateTime( _
                 Now, _
                 DateFormat.ShortTime)

            ' The query runs on the module-level connection dbs. If Open fails, control goes to
            ' the Catch block with State still 0, so no Close is attempted there.
            RecBusq = New ADODB.Recordset
            ' Single quotes are doubled so that a quote in either value stays inside its string
            ' literal. Further rows for the same account and partition are never read.
            RecBusq.Open("select * from horario where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", _
                        dbs, _
                        ADODB.CursorTypeEnum.adOpenDynamic, _
                        ADODB.LockTypeEnum.adLockReadOnly)

            ' With no matching row nothing is checked and the result is False.
            If Not RecBusq.EOF Then

                ' Only the exact text True enables the shift. A null value's text is empty, so the
                ' shift is skipped.
                If RecBusq.Fields("activo1").Value.ToString = "True" Then
                    ' Weekday with Monday as the first day yields only 1 to 7, so exactly one of
                    ' the seven cases runs on any date.
                    Select Case dia
                        ' Monday, lun_ fields. The order is: read the closing time and apply the
                        ' delay, read the opening time, test the overnight window, then make the
                        ' final closing test.
                        Case 1
                            ' And does not short-circuit, so ToString also runs on a null field;
                            ' DBNull's ToString returns an empty string, so this does not throw.
                            ' Only a value whose text is exactly 00:00:00 is treated as unset, so
                            ' a closing stored as midnight is handled the same as no closing.
                            If Not IsDBNull(RecBusq.Fields("lun_ci1").Value) And Not RecBusq.Fields("lun_ci1").Value.ToString = "00:00:00" Then

                                ' FormatDateTime returns text, which is turned back into a Date on
                                ' assignment. Example: a field whose text is 18:30:00 gives 18:30
                                ' on the default date. If the field text also carries a date, the
                                ' short-time format drops it.
                                hora_cierre = FormatDateTime( _
                                  CDate( _
                                  RecBusq.Fields("lun_ci1").Value.ToString), _
                                  DateFormat.ShortTime)

                                ' Empty text is excluded because CDate raises on it, which would
                                ' end in the Catch block with a False result.
                                If Not IsDBNull(RecBusq.Fields("ret_sal_lun").Value) And Not RecBusq.Fields("ret_sal_lun").Value.ToString = "" Then
                                    ' Both sides are formatted the same way, so any delay text
                                    ' that CDate reads as midnight counts as no delay, and the
                                    ' closing time is kept as read.
                                    If FormatDateTime(CDate(RecBusq.Fields("ret_sal_lun").Value.ToString), DateFormat.LongTime) <> _
                                       FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                        ' SumarHoras receives the raw field texts, not the
                                        ' short-time values, and its result replaces hora_cierre.
                                        hora_cierre = SumarHoras(RecBusq.Fields("lun_ci1").Value.ToString, RecBusq.Fields("ret_sal_lun").Value.ToString)
                                    End If
                                End If

                            End If
                            ' The opening time is read whether or not a closing time was found. A
                            ' row with only an opening time therefore still reaches the window
                            ' test, with hora_cierre at midnight.
                            If Not IsDBNull(RecBusq.Fields("lun_ap1").Value) And Not RecBusq.Fields("lun_ap1").Value.ToString = "00:00:00" Then

                                ' When the field is null or 00:00:00, hora_apertura keeps its
                                ' earlier value, which is midnight on first use. In that case it
                                ' cannot be later than hora_cierre, and the window block below is
                                ' skipped.
                                hora_apertura = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("lun_ap1").Value.ToString), _
                                 DateFormat.ShortTime)

                            End If


                            ' When hora_apertura is later than hora_cierre, the span from
                            ' hora_apertura to the end of the day also counts as not past closing,
                            ' as well as the span before hora_cierre. Example with ci 02:00, ap
                            ' 22:00 and no delay: at 23:00 the first test matches and the result
                            ' is False. At 01:00 the second test matches and the result is False.
                            ' At 03:00 neither matches, and the check below returns True.
                            If CDate(hora_apertura) > CDate(hora_cierre) Then
                                ' The short-time format cuts 23:59:59 to 23:59, and HoraActual has
                                ' no seconds. During the 23:59 minute neither window test matches
                                ' and the final check decides; with hora_cierre at 02:00, that
                                ' minute returns True.
                                fin_dia = FormatDateTime( _
                                "23:59:59", _
                                DateFormat.ShortTime)

                                ' Exit Select is used instead of Return so that the second shift
                                ' is still checked. If the second shift is not active,
                                ' pasada_cierre stays False.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                    ' The value is already False here; the assignment only states
                                    ' the outcome before leaving the Select.
                                    pasada_cierre = False
                                    ' Control resumes after End Select, at the activo2 test.
                                    Exit Select
                                End If

                                ' Covers the early hours of an overnight schedule. Example with ci
                                ' 02:00 and ap 22:00: at 01:30 the closing time is later than the
                                ' current time, so the result is False.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                    ' Same exit as the test above, so the second shift still gets
                                    ' checked.
                                    pasada_cierre = False
                                    Exit Select
                                End If

                            End If


                            ' Reached for every schedule, including when no window above matched.
                            ' Example with lun_ci1 18:00, lun_ap1 08:00 and no delay: at 17:30 the
                            ' result stays False and the second shift is checked. From 18:00 until
                            ' 23:59 this returns True without looking at the second shift. At
                            ' 07:00 it is False again. With no closing time set, hora_cierre
                            ' stays at midnight and this returns True at any time of day.
                            If CDate(hora_cierre) > CDate(HoraActual) Then
                                ' Control falls out of the Select to the second-shift check. If
                                ' activo2 is not True, the function ends with False at the bottom.
                                pasada_cierre = False
                            Else
                                ' Returning here skips the second shift entirely. The Finally
                                ' block closes the recordset, which is still open.
                                Return True
                            End If

                        ' Cases 2 to 7 repeat the Monday steps with that day's field prefix. A
                        ' change to one day has to be made in all seven cases and in the matching
                        ' second-shift branch.
                        Case 2
                            ' Tuesday uses the mar_ fields, with the same null and 00:00:00 rules
                            ' as Monday.
                            If Not IsDBNull(RecBusq.Fields("mar_ci1").Value) And Not RecBusq.Fields("mar_ci1").Value.ToString = "00:00:00" Then

                                ' Example: a mar_ci1 text of 20:15:00 becomes 20:15 on the default
                                ' date, with the seconds dropped.
                                hora_cierre = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("mar_ci1").Value.ToString), _
                                 DateFormat.ShortTime)


                                ' The Tuesday delay ret_sal_mar is also applied to the Tuesday
                                ' second shift further down.
                                If Not IsDBNull(RecBusq.Fields("ret_sal_mar").Value) And Not RecBusq.Fields("ret_sal_mar").Value.ToString = "" Then
                                    If FormatDateTime(CDate(RecBusq.Fields("ret_sal_mar").Value.ToString), DateFormat.LongTime) <> _
                                      FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                        ' As on Monday, SumarHoras gets the raw field texts. An
                                        ' exception raised inside it ends in the Catch block with
                                        ' False.
                                        hora_cierre = SumarHoras(RecBusq.Fields("mar_ci1").Value.ToString, RecBusq.Fields("ret_sal_mar").Value.ToString)
                                    End If
                                End If


                            End If

                            ' If mar_ap1 is null or 00:00:00, hora_apertura stays at midnight,
                            ' because nothing earlier in this call has set it.
                            If Not IsDBNull(RecBusq.Fields("mar_ap1").Value) And Not RecBusq.Fields("mar_ap1").Value.ToString = "00:00:00" Then

                                hora_apertura = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("mar_ap1").Value.ToString), _
                                 DateFormat.ShortTime)

                            End If

                            ' Worked example for a row with an opening time but no closing time:
                            ' hora_cierre is midnight and an ap of 08:00 is later, so this block
                            ' runs. At 10:00 the first test gives False. At 07:00 neither test
                            ' matches, and the final check returns True.
                            If CDate(hora_apertura) > CDate(hora_cierre) Then
                                ' Rebuilt on every pass; it is always the same 23:59 value on the
                                ' default date.
                                fin_dia = FormatDateTime( _
                                "23:59:59", _
                                DateFormat.ShortTime)

                                ' The comparison is strict. At exactly the opening minute, for
                                ' example 22:00 with ap 22:00 and ci 02:00, this test fails and so
                                ' does the next one, so the final check returns True.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If

                                ' Example with mar_ci1 05:00 and mar_ap1 23:00: at 04:45 this test
                                ' matches, and the Select is left with False.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If
                            End If

                            ' At the exact closing minute the two times are equal, so the test
                            ' fails and True is returned. Example: with mar_ci1 19:00 and no
                            ' delay, 18:59 gives False and 19:00 gives True.
                            If CDate(hora_cierre) > CDate(HoraActual) Then
                                pasada_cierre = False
                            Else
                                ' Returns before the second shift, even when Tuesday's second
                                ' shift closes later in the day.
                                Return True
                            End If


                        ' Wednesday, mie_ fields; the steps are the same as Monday's.
                        Case 3
                            ' When mie_ci1 is 00:00:00, hora_cierre stays at midnight. Once no
                            ' window test matches, the final check below then returns True at any
                            ' time.
                            If Not IsDBNull(RecBusq.Fields("mie_ci1").Value) And Not RecBusq.Fields("mie_ci1").Value.ToString = "00:00:00" Then

                                hora_cierre = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("mie_ci1").Value.ToString), _
                                 DateFormat.ShortTime)


                                ' The delay is looked at only when mie_ci1 gave a closing time,
                                ' because this test sits inside that block.
                                If Not IsDBNull(RecBusq.Fields("ret_sal_mie").Value) And Not RecBusq.Fields("ret_sal_mie").Value.ToString = "" Then
                                    ' LongTime includes seconds, so a delay of 00:00:30 differs
                                    ' from midnight and is passed to SumarHoras, even though the
                                    ' short-time closing ignores seconds.
                                    If FormatDateTime(CDate(RecBusq.Fields("ret_sal_mie").Value.ToString), DateFormat.LongTime) <> _
                                      FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                        hora_cierre = SumarHoras(RecBusq.Fields("mie_ci1").Value.ToString, RecBusq.Fields("ret_sal_mie").Value.ToString)
                                    End If
                                End If

                            End If
                            ' Read after the closing time so that the window test below compares
                            ' two values taken from the same row.
                            If Not IsDBNull(RecBusq.Fields("mie_ap1").Value) And Not RecBusq.Fields("mie_ap1").Value.ToString = "00:00:00" Then

                                hora_apertura = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("mie_ap1").Value.ToString), _
                                 DateFormat.ShortTime)

                            End If

                            ' The window block runs only when the opening is strictly later than
                            ' the closing. Equal times, such as both at 09:00, go straight to the
                            ' final check.
                            If CDate(hora_apertura) > CDate(hora_cierre) Then
                                fin_dia = FormatDateTime( _
                                "23:59:59", _
                                DateFormat.ShortTime)

                                ' With mie_ci1 01:00 and mie_ap1 20:00, any minute from 20:01 to
                                ' 23:58 matches here.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If

                                ' Shares the 23:59 bound with the test above. At 23:59 both window
                                ' tests fail even if the closing is later.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If
                            End If

                            ' Example: with mie_ci1 13:00 and mie_ap1 07:00, 12:59 gives False and
                            ' the second shift is checked, while 13:00 returns True.
                            If CDate(hora_cierre) > CDate(HoraActual) Then
                                pasada_cierre = False
                            Else
                                ' The recordset stays open here; the Finally block closes it.
                                Return True
                            End If


                        ' Thursday, jue_ fields.
                        Case 4
                            ' The field is read up to three times in this condition and the
                            ' assignment. Each read sees the same current row, because the
                            ' recordset is never moved.
                            If Not IsDBNull(RecBusq.Fields("jue_ci1").Value) And Not RecBusq.Fields("jue_ci1").Value.ToString = "00:00:00" Then

                                ' Example: a jue_ci1 text of 17:45:00 gives 17:45. A text that
                                ' CDate cannot read raises an error, and the result is False.
                                hora_cierre = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("jue_ci1").Value.ToString), _
                                 DateFormat.ShortTime)


                                ' Uses ret_sal_jue, the Thursday delay, which the Thursday second
                                ' shift uses too.
                                If Not IsDBNull(RecBusq.Fields("ret_sal_jue").Value) And Not RecBusq.Fields("ret_sal_jue").Value.ToString = "" Then
                                    If FormatDateTime(CDate(RecBusq.Fields("ret_sal_jue").Value.ToString), DateFormat.LongTime) <> _
                                       FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                        ' Whatever Date SumarHoras returns is compared as it is.
                                        ' If its date part differs from the default date, the
                                        ' comparisons with HoraActual include that difference.
                                        hora_cierre = SumarHoras(RecBusq.Fields("jue_ci1").Value.ToString, RecBusq.Fields("ret_sal_jue").Value.ToString)
                                    End If
                                End If

                            End If
                            ' jue_ap1 only sets the window. If it is not later than the closing
                            ' time, it has no effect on the result.
                            If Not IsDBNull(RecBusq.Fields("jue_ap1").Value) And Not RecBusq.Fields("jue_ap1").Value.ToString = "00:00:00" Then

                                hora_apertura = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("jue_ap1").Value.ToString), _
                                 DateFormat.ShortTime)

                            End If

                            ' Example: with jue_ci1 18:00 and jue_ap1 08:00 the opening is
                            ' earlier, so this block is skipped and only the final test applies.
                            If CDate(hora_apertura) > CDate(hora_cierre) Then
                                fin_dia = FormatDateTime( _
                                "23:59:59", _
                                DateFormat.ShortTime)

                                ' Strictly after the opening and strictly before 23:59 are both
                                ' needed here.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If

                                ' Example with jue_ci1 03:00 and jue_ap1 22:00: at 02:59 this test
                                ' matches, while at 03:00 it does not.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If
                            End If

                            ' The final test also runs after a skipped window block. With jue_ci1
                            ' 03:00, a current time of 12:00 returns True.
                            If CDate(hora_cierre) > CDate(HoraActual) Then
                                pasada_cierre = False
                            Else
                                ' Ends the call without reading activo2.
                                Return True

                            End If

                        ' Friday, vie_ fields.
                        Case 5
                            ' A closing stored as 00:00:00 is treated as unset, so a Friday that
                            ' really closes at midnight cannot be expressed here.
                            If Not IsDBNull(RecBusq.Fields("vie_ci1").Value) And Not RecBusq.Fields("vie_ci1").Value.ToString = "00:00:00" Then

                                ' Example: a vie_ci1 text of 21:00:00 gives 21:00. At 20:59 the
                                ' final test below gives False.
                                hora_cierre = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("vie_ci1").Value.ToString), _
                                 DateFormat.ShortTime)


                                ' An empty delay text skips the delay, and hora_cierre keeps the
                                ' short-time value just assigned.
                                If Not IsDBNull(RecBusq.Fields("ret_sal_vie").Value) And Not RecBusq.Fields("ret_sal_vie").Value.ToString = "" Then
                                    If FormatDateTime(CDate(RecBusq.Fields("ret_sal_vie").Value.ToString), DateFormat.LongTime) <> _
                                       FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                        ' Replaces the short-time closing assigned above. The raw
                                        ' vie_ci1 text keeps its seconds when passed.
                                        hora_cierre = SumarHoras(RecBusq.Fields("vie_ci1").Value.ToString, RecBusq.Fields("ret_sal_vie").Value.ToString)
                                    End If
                                End If

                            End If

                            ' If vie_ap1 is unset, the window depends only on whether midnight is
                            ' later than the closing, which it never is.
                            If Not IsDBNull(RecBusq.Fields("vie_ap1").Value) And Not RecBusq.Fields("vie_ap1").Value.ToString = "00:00:00" Then

                                hora_apertura = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("vie_ap1").Value.ToString), _
                                 DateFormat.ShortTime)

                            End If

                            ' Example with vie_ci1 04:00 and vie_ap1 19:00: the opening is later,
                            ' so the overnight window applies.
                            If CDate(hora_apertura) > CDate(hora_cierre) Then
                                fin_dia = FormatDateTime( _
                                "23:59:59", _
                                DateFormat.ShortTime)

                                ' In the example above, a current time of 20:00 matches here and
                                ' gives False.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If

                                ' In the same example, 03:00 matches here and gives False, while
                                ' 10:00 matches neither test.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If
                            End If

                            ' Continuing the example, 10:00 reaches this test, 04:00 is not later
                            ' than 10:00, and True is returned.
                            If CDate(hora_cierre) > CDate(HoraActual) Then
                                pasada_cierre = False
                            Else
                                ' Saturday and Sunday follow the same pattern below.
                                Return True
                            End If

                        ' Saturday, sab_ fields.
                        Case 6
                            ' Both the null test and the text test must pass for a closing time to
                            ' be used.
                            If Not IsDBNull(RecBusq.Fields("sab_ci1").Value) And Not RecBusq.Fields("sab_ci1").Value.ToString = "00:00:00" Then

                                ' Example: a sab_ci1 text of 14:00:00 gives 14:00.
                                hora_cierre = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("sab_ci1").Value.ToString), _
                                 DateFormat.ShortTime)


                                ' ret_sal_sab is shared with the Saturday second shift.
                                If Not IsDBNull(RecBusq.Fields("ret_sal_sab").Value) And Not RecBusq.Fields("ret_sal_sab").Value.ToString = "" Then
                                    If FormatDateTime(CDate(RecBusq.Fields("ret_sal_sab").Value.ToString), DateFormat.LongTime) <> _
                                       FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                        ' Passes sab_ci1 and ret_sal_sab as text, the same way as
                                        ' the other days.
                                        hora_cierre = SumarHoras(RecBusq.Fields("sab_ci1").Value.ToString, RecBusq.Fields("ret_sal_sab").Value.ToString)
                                    End If
                                End If

                            End If

                            ' sab_ap1 matters only if it is later than the Saturday closing.
                            If Not IsDBNull(RecBusq.Fields("sab_ap1").Value) And Not RecBusq.Fields("sab_ap1").Value.ToString = "00:00:00" Then

                                hora_apertura = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("sab_ap1").Value.ToString), _
                                 DateFormat.ShortTime)

                            End If

                            ' Example with sab_ci1 14:00 and sab_ap1 09:00: the block is skipped.
                            ' At 13:00 the result is False, and at 14:30 it is True.
                            If CDate(hora_apertura) > CDate(hora_cierre) Then
                                fin_dia = FormatDateTime( _
                                "23:59:59", _
                                DateFormat.ShortTime)

                                ' Only reached when the Saturday opening is later than the
                                ' Saturday closing.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If

                                ' Matches only before the closing time, and only when the opening
                                ' is later.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If
                            End If

                            ' With sab_ci1 unset and no window, hora_cierre is midnight and this
                            ' returns True.
                            If CDate(hora_cierre) > CDate(HoraActual) Then
                                pasada_cierre = False
                            Else
                                ' Skips the Saturday second shift.
                                Return True


                            End If

                        ' Sunday, dom_ fields; this is the last case that Weekday can produce.
                        Case 7
                            ' Same null and 00:00:00 rules as every other day.
                            If Not IsDBNull(RecBusq.Fields("dom_ci1").Value) And Not RecBusq.Fields("dom_ci1").Value.ToString = "00:00:00" Then

                                ' Example: a dom_ci1 text of 13:30:00 gives 13:30.
                                hora_cierre = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("dom_ci1").Value.ToString), _
                                 DateFormat.ShortTime)


                                ' ret_sal_dom is the Sunday delay for both shifts.
                                If Not IsDBNull(RecBusq.Fields("ret_sal_dom").Value) And Not RecBusq.Fields("ret_sal_dom").Value.ToString = "" Then
                                    If FormatDateTime(CDate(RecBusq.Fields("ret_sal_dom").Value.ToString), DateFormat.LongTime) <> _
                                       FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                        ' As on the other days, SumarHoras replaces the short-time
                                        ' value.
                                        hora_cierre = SumarHoras(RecBusq.Fields("dom_ci1").Value.ToString, RecBusq.Fields("ret_sal_dom").Value.ToString)
                                    End If
                                End If

                            End If

                            ' An unset dom_ap1 leaves hora_apertura at midnight.
                            If Not IsDBNull(RecBusq.Fields("dom_ap1").Value) And Not RecBusq.Fields("dom_ap1").Value.ToString = "00:00:00" Then

                                hora_apertura = FormatDateTime( _
                                 CDate( _
                                 RecBusq.Fields("dom_ap1").Value.ToString), _
                                 DateFormat.ShortTime)

                            End If

                            ' Example with dom_ci1 02:00 and dom_ap1 18:00: from 18:01 to 23:58
                            ' and before 02:00 the result is False.
                            If CDate(hora_apertura) > CDate(hora_cierre) Then
                                fin_dia = FormatDateTime( _
                                "23:59:59", _
                                DateFormat.ShortTime)

                                ' In that example, 19:00 matches here.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If

                                ' In that example, 01:00 matches here.
                                If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                    pasada_cierre = False
                                    Exit Select
                                End If
                            End If

                            ' In that example, 12:00 reaches this test and returns True.
                            If CDate(hora_cierre) > CDate(HoraActual) Then
                                pasada_cierre = False
                            Else
                                ' Ends the call before the Sunday second shift.
                                Return True
                            End If


                    End Select

                End If

                '=================================================================================


                If RecBusq.Fields("activo2").Value.ToString = "True" Then

                    ' hora_cierre and hora_apertura are not reset before the second shift. If a
                    ' second-shift field is null or stored as 00:00:00, the value the first shift
                    ' set for today is used instead, or midnight if the first shift was inactive.
                    If dia = 1 Then
                        ' Every branch of this If chain ends in a Return on all its paths, so once
                        ' activo2 is True the function never reaches the code after it. Monday
                        ' uses lun_ci2 and lun_ap2 with the first-shift rules.
                        If Not IsDBNull(RecBusq.Fields("lun_ci2").Value) And Not RecBusq.Fields("lun_ci2").Value.ToString = "00:00:00" Then

                            ' Overwrites any first-shift closing, so from here on only the second
                            ' shift's closing counts when lun_ci2 is set.
                            hora_cierre = FormatDateTime( _
                              CDate( _
                              RecBusq.Fields("lun_ci2").Value.ToString), _
                              DateFormat.ShortTime)

                            ' Both shifts use the same per-day delay field; the second shift has
                            ' no separate delay.
                            If Not IsDBNull(RecBusq.Fields("ret_sal_lun").Value) And Not RecBusq.Fields("ret_sal_lun").Value.ToString = "" Then
                                ' Example: with lun_ci1 14:00 and lun_ci2 22:00, the same
                                ' ret_sal_lun value is passed along with each of them.
                                If FormatDateTime(CDate(RecBusq.Fields("ret_sal_lun").Value.ToString), DateFormat.LongTime) <> _
                                  FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' The result of SumarHoras becomes the second-shift closing
                                    ' used by the tests below.
                                    hora_cierre = SumarHoras(RecBusq.Fields("lun_ci2").Value.ToString, RecBusq.Fields("ret_sal_lun").Value.ToString)
                                End If
                            End If

                        End If
                        ' With lun_ap2 null, a first-shift opening of 22:00 is kept. If lun_ci2 is
                        ' 14:00, the window below then counts the minutes after 22:00 as not past
                        ' closing.
                        If Not IsDBNull(RecBusq.Fields("lun_ap2").Value) And Not RecBusq.Fields("lun_ap2").Value.ToString = "00:00:00" Then

                            ' Example: a lun_ap2 text of 16:00:00 gives 16:00.
                            hora_apertura = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("lun_ap2").Value.ToString), _
                             DateFormat.ShortTime)

                        End If

                        ' Example with lun_ci2 03:00 and lun_ap2 21:00: at 22:00 the first test
                        ' returns False, at 02:00 the second returns False, and at 04:00 the final
                        ' test returns True.
                        If CDate(hora_apertura) > CDate(hora_cierre) Then
                            ' The same 23:59 bound as the first shift.
                            fin_dia = FormatDateTime( _
                            "23:59:59", _
                            DateFormat.ShortTime)

                            ' Unlike the first shift, the second shift returns directly, since
                            ' nothing is checked after it.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                ' Ends the call; nothing later could change the answer.
                                Return False
                            End If

                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                ' Before the overnight closing, the result is False.
                                Return False
                            End If
                        End If

                        ' Same rule as the first shift: True from the adjusted closing time until
                        ' 23:59, False before it.
                        If CDate(hora_cierre) > CDate(HoraActual) Then
                            ' Reaching the second shift means the first shift was inactive, before
                            ' its closing, or inside its overnight window. From here only the
                            ' second-shift times decide.
                            Return False
                        Else
                            ' Also reached when neither lun_ci1 nor lun_ci2 set a closing time:
                            ' hora_cierre is then midnight, and True is returned.
                            Return True
                        End If

                    ElseIf dia = 2 Then

                        ' Tuesday second shift, mar_ci2 and mar_ap2.
                        If Not IsDBNull(RecBusq.Fields("mar_ci2").Value) And Not RecBusq.Fields("mar_ci2").Value.ToString = "00:00:00" Then

                            ' Example: a mar_ci2 text of 23:00:00 gives 23:00. At 22:30 the final
                            ' test returns False.
                            hora_cierre = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("mar_ci2").Value.ToString), _
                             DateFormat.ShortTime)


                            ' Uses the same Tuesday delay as the first shift.
                            If Not IsDBNull(RecBusq.Fields("ret_sal_mar").Value) And Not RecBusq.Fields("ret_sal_mar").Value.ToString = "" Then
                                If FormatDateTime(CDate(RecBusq.Fields("ret_sal_mar").Value.ToString), DateFormat.LongTime) <> _
                                 FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' Replaces the short-time mar_ci2 value.
                                    hora_cierre = SumarHoras(RecBusq.Fields("mar_ci2").Value.ToString, RecBusq.Fields("ret_sal_mar").Value.ToString)
                                End If
                            End If

                        End If

                        ' If mar_ap2 is unset, the Tuesday first-shift opening, or midnight, is
                        ' kept.
                        If Not IsDBNull(RecBusq.Fields("mar_ap2").Value) And Not RecBusq.Fields("mar_ap2").Value.ToString = "00:00:00" Then

                            hora_apertura = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("mar_ap2").Value.ToString), _
                             DateFormat.ShortTime)

                        End If

                        ' Example with mar_ci2 01:00 and mar_ap2 17:00: 18:00 returns False
                        ' through the first test.
                        If CDate(hora_apertura) > CDate(hora_cierre) Then
                            fin_dia = FormatDateTime( _
                            "23:59:59", _
                            DateFormat.ShortTime)

                            ' Strictly after the opening, so the opening minute itself does not
                            ' match.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                Return False
                            End If

                            ' Before the overnight closing, for example 00:30 with mar_ci2 01:00.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                Return False
                            End If
                        End If

                        ' At or after the closing, the result is True.
                        If CDate(hora_cierre) > CDate(HoraActual) Then
                            Return False
                        Else
                            ' Also reached when the window block is skipped and the closing has
                            ' passed.
                            Return True
                        End If

                    ElseIf dia = 3 Then
                        ' Wednesday second shift, mie_ci2 and mie_ap2.
                        If Not IsDBNull(RecBusq.Fields("mie_ci2").Value) And Not RecBusq.Fields("mie_ci2").Value.ToString = "00:00:00" Then

                            ' Example: a mie_ci2 text of 20:00:00 gives 20:00.
                            hora_cierre = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("mie_ci2").Value.ToString), _
                             DateFormat.ShortTime)


                            ' Shares ret_sal_mie with the first shift.
                            If Not IsDBNull(RecBusq.Fields("ret_sal_mie").Value) And Not RecBusq.Fields("ret_sal_mie").Value.ToString = "" Then
                                If FormatDateTime(CDate(RecBusq.Fields("ret_sal_mie").Value.ToString), DateFormat.LongTime) <> _
                                  FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' Uses the raw mie_ci2 text.
                                    hora_cierre = SumarHoras(RecBusq.Fields("mie_ci2").Value.ToString, RecBusq.Fields("ret_sal_mie").Value.ToString)
                                End If
                            End If

                        End If

                        ' An unset mie_ap2 keeps the earlier opening.
                        If Not IsDBNull(RecBusq.Fields("mie_ap2").Value) And Not RecBusq.Fields("mie_ap2").Value.ToString = "00:00:00" Then

                            hora_apertura = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("mie_ap2").Value.ToString), _
                             DateFormat.ShortTime)

                        End If

                        ' Example: with mie_ci2 20:00 and an inherited opening of 22:00, the
                        ' window applies, so 23:00 returns False.
                        If CDate(hora_apertura) > CDate(hora_cierre) Then
                            fin_dia = FormatDateTime( _
                            "23:59:59", _
                            DateFormat.ShortTime)

                            ' In that example, 22:30 matches here.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                Return False
                            End If

                            ' In that example, 19:00 matches here, because the closing is later.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                Return False
                            End If
                        End If

                        ' In that example, 21:00 matches neither window test and returns True
                        ' here.
                        If CDate(hora_cierre) > CDate(HoraActual) Then
                            Return False
                        Else
                            ' Ends the call with True.
                            Return True
                        End If

                    ElseIf dia = 4 Then
                        ' Thursday second shift, jue_ci2 and jue_ap2.
                        If Not IsDBNull(RecBusq.Fields("jue_ci2").Value) And Not RecBusq.Fields("jue_ci2").Value.ToString = "00:00:00" Then

                            ' Example: a jue_ci2 text of 16:30:00 gives 16:30.
                            hora_cierre = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("jue_ci2").Value.ToString), _
                             DateFormat.ShortTime)


                            ' Uses ret_sal_jue, as the Thursday first shift does.
                            If Not IsDBNull(RecBusq.Fields("ret_sal_jue").Value) And Not RecBusq.Fields("ret_sal_jue").Value.ToString = "" Then
                                If FormatDateTime(CDate(RecBusq.Fields("ret_sal_jue").Value.ToString), DateFormat.LongTime) <> _
                                   FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' Replaces the short-time jue_ci2 value.
                                    hora_cierre = SumarHoras(RecBusq.Fields("jue_ci2").Value.ToString, RecBusq.Fields("ret_sal_jue").Value.ToString)
                                End If
                            End If

                        End If

                        ' An unset jue_ap2 keeps the earlier opening.
                        If Not IsDBNull(RecBusq.Fields("jue_ap2").Value) And Not RecBusq.Fields("jue_ap2").Value.ToString = "00:00:00" Then

                            hora_apertura = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("jue_ap2").Value.ToString), _
                             DateFormat.ShortTime)

                        End If

                        ' Runs only if the opening is strictly later than the closing.
                        If CDate(hora_apertura) > CDate(hora_cierre) Then
                            fin_dia = FormatDateTime( _
                            "23:59:59", _
                            DateFormat.ShortTime)

                            ' Matches in the late evening after the opening.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                Return False
                            End If

                            ' Matches in the early morning before the closing.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                Return False
                            End If
                        End If

                        ' Example: with jue_ci2 16:30 and no window, 16:00 returns False and 17:00
                        ' returns True.
                        If CDate(hora_cierre) > CDate(HoraActual) Then
                            Return False
                        Else
                            ' Ends the call with True.
                            Return True


                        End If

                    ElseIf dia = 5 Then
                        ' Friday second shift, vie_ci2 and vie_ap2.
                        If Not IsDBNull(RecBusq.Fields("vie_ci2").Value) And Not RecBusq.Fields("vie_ci2").Value.ToString = "00:00:00" Then

                            ' Example: a vie_ci2 text of 02:00:00 gives 02:00.
                            hora_cierre = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("vie_ci2").Value.ToString), _
                             DateFormat.ShortTime)


                            ' Shares ret_sal_vie with the first shift.
                            If Not IsDBNull(RecBusq.Fields("ret_sal_vie").Value) And Not RecBusq.Fields("ret_sal_vie").Value.ToString = "" Then
                                If FormatDateTime(CDate(RecBusq.Fields("ret_sal_vie").Value.ToString), DateFormat.LongTime) <> _
                                   FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' Replaces the short-time vie_ci2 value.
                                    hora_cierre = SumarHoras(RecBusq.Fields("vie_ci2").Value.ToString, RecBusq.Fields("ret_sal_vie").Value.ToString)
                                End If
                            End If

                        End If

                        ' Example: a vie_ap2 text of 20:00:00 with vie_ci2 02:00 makes the
                        ' overnight window apply below.
                        If Not IsDBNull(RecBusq.Fields("vie_ap2").Value) And Not RecBusq.Fields("vie_ap2").Value.ToString = "00:00:00" Then

                            hora_apertura = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("vie_ap2").Value.ToString), _
                             DateFormat.ShortTime)

                        End If

                        ' In that example, 21:00 and 01:00 both return False, and 03:00 returns
                        ' True.
                        If CDate(hora_apertura) > CDate(hora_cierre) Then
                            fin_dia = FormatDateTime( _
                            "23:59:59", _
                            DateFormat.ShortTime)

                            ' Evening part of the window.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                Return False
                            End If

                            ' Early-morning part of the window.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                Return False
                            End If
                        End If

                        ' Final test on the Friday second-shift closing.
                        If CDate(hora_cierre) > CDate(HoraActual) Then
                            Return False
                        Else
                            ' Ends the call with True.
                            Return True
                        End If

                    ElseIf dia = 6 Then
                        ' Saturday second shift, sab_ci2 and sab_ap2.
                        If Not IsDBNull(RecBusq.Fields("sab_ci2").Value) And Not RecBusq.Fields("sab_ci2").Value.ToString = "00:00:00" Then

                            ' Example: a sab_ci2 text of 20:00:00 gives 20:00.
                            hora_cierre = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("sab_ci2").Value.ToString), _
                             DateFormat.ShortTime)


                            ' Shares ret_sal_sab with the first shift.
                            If Not IsDBNull(RecBusq.Fields("ret_sal_sab").Value) And Not RecBusq.Fields("ret_sal_sab").Value.ToString = "" Then
                                If FormatDateTime(CDate(RecBusq.Fields("ret_sal_sab").Value.ToString), DateFormat.LongTime) <> _
                                  FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' Replaces the short-time sab_ci2 value.
                                    hora_cierre = SumarHoras(RecBusq.Fields("sab_ci2").Value.ToString, RecBusq.Fields("ret_sal_sab").Value.ToString)
                                End If
                            End If

                        End If

                        ' An unset sab_ap2 keeps the earlier opening.
                        If Not IsDBNull(RecBusq.Fields("sab_ap2").Value) And Not RecBusq.Fields("sab_ap2").Value.ToString = "00:00:00" Then

                            hora_apertura = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("sab_ap2").Value.ToString), _
                             DateFormat.ShortTime)

                        End If

                        ' Example with sab_ci2 20:00 and sab_ap2 16:00: the block is skipped,
                        ' 19:00 returns False and 20:00 returns True.
                        If CDate(hora_apertura) > CDate(hora_cierre) Then
                            fin_dia = FormatDateTime( _
                            "23:59:59", _
                            DateFormat.ShortTime)

                            ' Evening part of the window.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                Return False
                            End If

                            ' Early-morning part of the window.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                Return False
                            End If
                        End If

                        ' Final test on the Saturday second-shift closing.
                        If CDate(hora_cierre) > CDate(HoraActual) Then
                            Return False
                        Else
                            ' Ends the call with True.
                            Return True
                        End If


                    ElseIf dia = 7 Then
                        ' Sunday second shift, dom_ci2 and dom_ap2.
                        If Not IsDBNull(RecBusq.Fields("dom_ci2").Value) And Not RecBusq.Fields("dom_ci2").Value.ToString = "00:00:00" Then

                            ' Example: a dom_ci2 text of 22:00:00 gives 22:00.
                            hora_cierre = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("dom_ci2").Value.ToString), _
                             DateFormat.ShortTime)


                            ' Shares ret_sal_dom with the first shift.
                            If Not IsDBNull(RecBusq.Fields("ret_sal_dom").Value) And Not RecBusq.Fields("ret_sal_dom").Value.ToString = "" Then
                                If FormatDateTime(CDate(RecBusq.Fields("ret_sal_dom").Value.ToString), DateFormat.LongTime) <> _
                                   FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' Replaces the short-time dom_ci2 value.
                                    hora_cierre = SumarHoras(RecBusq.Fields("dom_ci2").Value.ToString, RecBusq.Fields("ret_sal_dom").Value.ToString)
                                End If
                            End If

                        End If

                        ' An unset dom_ap2 keeps the earlier opening.
                        If Not IsDBNull(RecBusq.Fields("dom_ap2").Value) And Not RecBusq.Fields("dom_ap2").Value.ToString = "00:00:00" Then

                            hora_apertura = FormatDateTime( _
                             CDate( _
                             RecBusq.Fields("dom_ap2").Value.ToString), _
                             DateFormat.ShortTime)

                        End If

                        ' Example with dom_ci2 22:00 and dom_ap2 10:00: the block is skipped,
                        ' 21:59 returns False and 22:00 returns True.
                        If CDate(hora_apertura) > CDate(hora_cierre) Then
                            fin_dia = FormatDateTime( _
                            "23:59:59", _
                            DateFormat.ShortTime)

                            ' Evening part of the window.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_apertura) < CDate(HoraActual) Then
                                Return False
                            End If

                            ' Early-morning part of the window.
                            If CDate(HoraActual) < CDate(fin_dia) And CDate(hora_cierre) > CDate(HoraActual) Then
                                Return False
                            End If
                        End If

                        ' Final test on the Sunday second-shift closing.
                        If CDate(hora_cierre) > CDate(HoraActual) Then
                            Return False
                        Else
                            ' Ends the call with True.
                            Return True
                        End If

                    End If

                End If

            End If

            ' Reached when no row matches, when both shifts are inactive, or when today's first
            ' shift is not past closing and the second shift is inactive.
            RecBusq.Close()
            ' Setting the variable to Nothing makes the Finally block's IsNot Nothing test skip a
            ' second Close.
            RecBusq = Nothing

            ' Reached only when activo2 is not True or no row matched.
            Return False
        Catch ex As Exception
            ' The recordset is closed only if it is open, so a failure before or during Open does
            ' not raise a second error here; a closed recordset takes no Filter either.
            If RecBusq.State > 0 Then
                ' Any filter is cleared before closing.
                RecBusq.Filter = ""
                ' After this Close, State is 0, so the Finally block does nothing.
                RecBusq.Close()
                ' Once the variable is Nothing, the Finally test skips it.
                RecBusq = Nothing
            End If
            ' The error is logged and not rethrown. Callers receive False and cannot tell a
            ' failure from a closing that has not passed.
            errors_log(Err.Description.ToString(), "Servidor - Module2 - pasada_cierre")
            ' Resets the Err object after logging, so a later check of Err does not see this
            ' failure.
            Err.Clear()
        Finally
            ' The early returns above leave the recordset open; it is closed here.
            If RecBusq IsNot Nothing AndAlso RecBusq.State > 0 Then RecBusq.Close()
        End Try
    End Function


End Module
