' Decides, from the horario row stored for an account and part number, whether the current time of
' day is past that day's schedule, and returns True when the day has no opening set or its opening
' or closing time is earlier than now. False is returned otherwise and on any error. pasada_apert
' reads the row through the module's ADODB connection and picks the day columns by weekday. It
' checks schedule 1 when activo1 is set, then schedule 2 when activo2 is set. The Option settings
' let formatted time strings be assigned to Date variables by implicit conversion, which the time
' comparisons rely on.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ADODB
Partial Module Module2

    ''' <summary>
    ''' The first schedule test that holds returns True and stops the function, so later day and
    ''' schedule blocks run only when earlier ones did not return. The two arguments are matched as
    ''' text against the cuenta_mst and num_part columns.
    ''' </summary>
    Function pasada_apert(ByVal cuenta As String, ByVal num_part As String) As Boolean
        ' hora_perm1 starts at the default Date, midnight, and hora_perm2 at 23:59, so a day with
        ' no closing set is never past its closing. Neither is reset between the schedule 1 and
        ' schedule 2 blocks.
        Dim hora_perm1 As Date
        Dim hora_perm2 As Date = #11:59:00 PM#
        ' Holds the weekday number, 1 to 7, that selects which day block runs.
        Dim var As Integer
        Dim reg As New ADODB.Recordset
        ' The current time of day, cut to minutes, that every opening and closing time is compared
        ' with.
        Dim nhora As Date
        ' res is set to True only just before an early return, so the Catch path and the normal
        ' end both return False.
        Dim res As Boolean
        res = False
        Try
            ' With Monday as the first day, Weekday gives 1 for Monday up to 7 for Sunday. That
            ' selects the lun, mar, mie, jue, vie, sab and dom columns in that order.
            var = Weekday(Now, FirstDayOfWeek.Monday)
            ' FormatDateTime returns short-time text, and the assignment turns it back into a Date
            ' with no seconds and the default date part. The schedule times built below get the
            ' same date part, so only hours and minutes are compared. For example, at 09:00:45
            ' nhora is 09:00, so an opening of 09:00 is not yet earlier than now; it becomes so at
            ' 09:01.
            nhora = FormatDateTime(Now, DateFormat.ShortTime)
            ' A fresh recordset replaces the one made at declaration, so the Catch and Finally
            ' blocks find an object to test until it is released.
            reg = New ADODB.Recordset
            ' Single quotes in both arguments are doubled so they stay inside the SQL string
            ' literals. Only the current, first row of the result is read below, and any further
            ' matching rows are ignored.
            reg.Open("select * from horario where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            ' With no matching row, neither schedule is checked and the function ends with False.
            If reg.EOF = False Then
                ' The flag is compared as text, so only a value whose ToString is exactly "True"
                ' enables schedule 1. Anything else, including a null, skips straight to the
                ' schedule 2 check.
                If reg.Fields("activo1").Value.ToString = "True" Then
                    ' Monday. Each weekday block below takes the same three steps with that day's
                    ' columns: build the opening time, build the closing time, then decide.
                    If var = 1 Then
                        ' A DBNull value gives empty text under ToString, so the text test joined
                        ' by And still runs on a null. A midnight value counts as no opening, and
                        ' hora_perm1 then keeps its current value.
                        If IsDBNull(reg.Fields("lun_ap1").Value) = False And reg.Fields("lun_ap1").Value.ToString <> "00:00:00" Then
                            ' The stored opening is reduced to short time, dropping seconds and
                            ' date, so it lines up with nhora.
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("lun_ap1").Value.ToString), DateFormat.ShortTime)
                            ' ret_ape_lun is the one offset column for Monday; the schedule 2
                            ' Monday block reads it as well.
                            If IsDBNull(reg.Fields("ret_ape_lun").Value) = False And reg.Fields("ret_ape_lun").Value.ToString <> "" Then
                                ' Both sides go through the same LongTime formatting, so a zero
                                ' offset is recognised however the culture prints it. SumarHoras
                                ' is called only for a non-zero offset.
                                If FormatDateTime(CDate(reg.Fields("ret_ape_lun").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    ' hora_perm1 then takes what SumarHoras returns for the
                                    ' opening text and the offset text, in place of the plain
                                    ' opening.
                                    hora_perm1 = SumarHoras(reg.Fields("lun_ap1").Value.ToString, reg.Fields("ret_ape_lun").Value.ToString)
                                End If
                            End If
                        End If
                        ' A null or midnight closing leaves hora_perm2 at its current value.
                        If IsDBNull(reg.Fields("lun_ci1").Value) = False And reg.Fields("lun_ci1").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("lun_ci1").Value.ToString), DateFormat.ShortTime)
                        End If
                        ' The test holds when the day has no opening, or the opening or closing
                        ' time is earlier than now. For example, with opening 09:00 and closing
                        ' 18:00, nothing holds at 08:30 and no return happens, while at 09:30 the
                        ' opening is earlier and the test holds.
                        If IsDBNull(reg.Fields("lun_ap1").Value) = True Or reg.Fields("lun_ap1").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            ' When schedule 2 is enabled and schedule 1 has already closed, this
                            ' empty branch leaves the decision to the schedule 2 block. For
                            ' example, with closing 18:00 and now 19:00, a set activo2 means no
                            ' return here; without it, True is returned.
                            If reg.Fields("activo2").Value.ToString = "True" AndAlso hora_perm2 < nhora Then
                            Else
                                res = True
                                Return res
                            End If
                        End If
                    End If
                    ' Tuesday, with the mar columns and ret_ape_mar.
                    If var = 2 Then
                        If IsDBNull(reg.Fields("mar_ap1").Value) = False And reg.Fields("mar_ap1").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("mar_ap1").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_mar").Value) = False And reg.Fields("ret_ape_mar").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_mar").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("mar_ap1").Value.ToString, reg.Fields("ret_ape_mar").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("mar_ci1").Value) = False And reg.Fields("mar_ci1").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("mar_ci1").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("mar_ap1").Value) = True Or reg.Fields("mar_ap1").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            If reg.Fields("activo2").Value.ToString = "True" AndAlso hora_perm2 < nhora Then
                            Else
                                res = True
                                Return res
                            End If
                        End If
                    End If
                    ' Wednesday, with the mie columns and ret_ape_mie.
                    If var = 3 Then
                        If IsDBNull(reg.Fields("mie_ap1").Value) = False And reg.Fields("mie_ap1").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("mie_ap1").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_mie").Value) = False And reg.Fields("ret_ape_mie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_mie").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("mie_ap1").Value.ToString, reg.Fields("ret_ape_mie").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("mie_ci1").Value) = False And reg.Fields("mie_ci1").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("mie_ci1").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("mie_ap1").Value) = True Or reg.Fields("mie_ap1").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            If reg.Fields("activo2").Value.ToString = "True" AndAlso hora_perm2 < nhora Then
                            Else
                                res = True
                                Return res
                            End If
                        End If
                    End If
                    ' Thursday, with the jue columns and ret_ape_jue.
                    If var = 4 Then
                        If IsDBNull(reg.Fields("jue_ap1").Value) = False And reg.Fields("jue_ap1").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("jue_ap1").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_jue").Value) = False And reg.Fields("ret_ape_jue").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_jue").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("jue_ap1").Value.ToString, reg.Fields("ret_ape_jue").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("jue_ci1").Value) = False And reg.Fields("jue_ci1").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("jue_ci1").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("jue_ap1").Value) = True Or reg.Fields("jue_ap1").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            If reg.Fields("activo2").Value.ToString = "True" AndAlso hora_perm2 < nhora Then
                            Else
                                res = True
                                Return res
                            End If
                        End If
                    End If
                    ' Friday, with the vie columns and ret_ape_vie.
                    If var = 5 Then
                        If IsDBNull(reg.Fields("vie_ap1").Value) = False And reg.Fields("vie_ap1").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("vie_ap1").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_vie").Value) = False And reg.Fields("ret_ape_vie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_vie").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("vie_ap1").Value.ToString, reg.Fields("ret_ape_vie").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("vie_ci1").Value) = False And reg.Fields("vie_ci1").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("vie_ci1").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("vie_ap1").Value) = True Or reg.Fields("vie_ap1").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            If reg.Fields("activo2").Value.ToString = "True" AndAlso hora_perm2 < nhora Then
                            Else
                                res = True
                                Return res
                            End If
                        End If
                    End If
                    ' Saturday, with the sab columns and ret_ape_sab.
                    If var = 6 Then
                        If IsDBNull(reg.Fields("sab_ap1").Value) = False And reg.Fields("sab_ap1").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("sab_ap1").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_sab").Value) = False And reg.Fields("ret_ape_sab").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_sab").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("sab_ap1").Value.ToString, reg.Fields("ret_ape_sab").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("sab_ci1").Value) = False And reg.Fields("sab_ci1").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("sab_ci1").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("sab_ap1").Value) = True Or reg.Fields("sab_ap1").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            If reg.Fields("activo2").Value.ToString = "True" AndAlso hora_perm2 < nhora Then
                            Else
                                res = True
                                Return res
                            End If
                        End If
                    End If
                    ' Sunday, with the dom columns and ret_ape_dom.
                    If var = 7 Then
                        If IsDBNull(reg.Fields("dom_ap1").Value) = False And reg.Fields("dom_ap1").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("dom_ap1").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_dom").Value) = False And reg.Fields("ret_ape_dom").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_dom").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("dom_ap1").Value.ToString, reg.Fields("ret_ape_dom").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("dom_ci1").Value) = False And reg.Fields("dom_ci1").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("dom_ci1").Value.ToString), DateFormat.ShortTime)
                        End If
                        ' As in the other days, a null or midnight dom_ap1 makes the test hold
                        ' regardless of the times.
                        If IsDBNull(reg.Fields("dom_ap1").Value) = True Or reg.Fields("dom_ap1").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            If reg.Fields("activo2").Value.ToString = "True" AndAlso hora_perm2 < nhora Then
                            Else
                                res = True
                                Return res
                            End If
                        End If
                    End If
                End If
                ' Reached when schedule 1 is off, when no schedule 1 test held, or when schedule 1
                ' deferred after its closing. The times built above carry over. For example, if
                ' lun_ci2 is null and lun_ci1 was 18:00, hora_perm2 stays 18:00 for the schedule 2
                ' test.
                If reg.Fields("activo2").Value.ToString = "True" Then
                    ' Monday, schedule 2. It uses the ap2 and ci2 columns but the same ret_ape
                    ' column as schedule 1.
                    If var = 1 Then
                        ' When lun_ap2 is null or midnight, hora_perm1 is not rebuilt, but the
                        ' decision below holds anyway because it tests that same column.
                        If IsDBNull(reg.Fields("lun_ap2").Value) = False And reg.Fields("lun_ap2").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("lun_ap2").Value.ToString), DateFormat.ShortTime)
                            ' The offset is applied to the schedule 2 opening in the same way as
                            ' for schedule 1.
                            If IsDBNull(reg.Fields("ret_ape_lun").Value) = False And reg.Fields("ret_ape_lun").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_lun").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("lun_ap2").Value.ToString, reg.Fields("ret_ape_lun").Value.ToString)
                                End If
                            End If
                        End If
                        ' A null or midnight lun_ci2 keeps whatever closing schedule 1 left in
                        ' hora_perm2, or 23:59 if none was set.
                        If IsDBNull(reg.Fields("lun_ci2").Value) = False And reg.Fields("lun_ci2").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("lun_ci2").Value.ToString), DateFormat.ShortTime)
                        End If
                        ' Schedule 2 has no deferral, so any of the four conditions returns True
                        ' at once. For example, with opening 20:00 and closing 23:00 at 19:00,
                        ' neither time is earlier and the function goes on to end with False.
                        If IsDBNull(reg.Fields("lun_ap2").Value) = True Or reg.Fields("lun_ap2").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            res = True
                            Return res
                        End If
                    End If
                    ' Tuesday, schedule 2, with mar_ap2, mar_ci2 and ret_ape_mar.
                    If var = 2 Then
                        If IsDBNull(reg.Fields("mar_ap2").Value) = False And reg.Fields("mar_ap2").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("mar_ap2").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_mar").Value) = False And reg.Fields("ret_ape_mar").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_mar").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("mar_ap2").Value.ToString, reg.Fields("ret_ape_mar").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("mar_ci2").Value) = False And reg.Fields("mar_ci2").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("mar_ci2").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("mar_ap2").Value) = True Or reg.Fields("mar_ap2").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            res = True
                            Return res
                        End If
                    End If
                    ' Wednesday, schedule 2, with mie_ap2, mie_ci2 and ret_ape_mie.
                    If var = 3 Then
                        If IsDBNull(reg.Fields("mie_ap2").Value) = False And reg.Fields("mie_ap2").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("mie_ap2").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_mie").Value) = False And reg.Fields("ret_ape_mie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_mie").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("mie_ap2").Value.ToString, reg.Fields("ret_ape_mie").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("mie_ci2").Value) = False And reg.Fields("mie_ci2").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("mie_ci2").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("mie_ap2").Value) = True Or reg.Fields("mie_ap2").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            res = True
                            Return res
                        End If
                    End If
                    ' Thursday, schedule 2, with jue_ap2, jue_ci2 and ret_ape_jue.
                    If var = 4 Then
                        If IsDBNull(reg.Fields("jue_ap2").Value) = False And reg.Fields("jue_ap2").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("jue_ap2").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_jue").Value) = False And reg.Fields("ret_ape_jue").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_jue").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("jue_ap2").Value.ToString, reg.Fields("ret_ape_jue").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("jue_ci2").Value) = False And reg.Fields("jue_ci2").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("jue_ci2").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("jue_ap2").Value) = True Or reg.Fields("jue_ap2").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            res = True
                            Return res
                        End If
                    End If
                    ' Friday, schedule 2, with vie_ap2, vie_ci2 and ret_ape_vie.
                    If var = 5 Then
                        If IsDBNull(reg.Fields("vie_ap2").Value) = False And reg.Fields("vie_ap2").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("vie_ap2").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_vie").Value) = False And reg.Fields("ret_ape_vie").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_vie").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("vie_ap2").Value.ToString, reg.Fields("ret_ape_vie").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("vie_ci2").Value) = False And reg.Fields("vie_ci2").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("vie_ci2").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("vie_ap2").Value) = True Or reg.Fields("vie_ap2").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            res = True
                            Return res
                        End If
                    End If
                    ' Saturday, schedule 2, with sab_ap2, sab_ci2 and ret_ape_sab.
                    If var = 6 Then
                        If IsDBNull(reg.Fields("sab_ap2").Value) = False And reg.Fields("sab_ap2").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("sab_ap2").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_sab").Value) = False And reg.Fields("ret_ape_sab").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_sab").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("sab_ap2").Value.ToString, reg.Fields("ret_ape_sab").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("sab_ci2").Value) = False And reg.Fields("sab_ci2").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("sab_ci2").Value.ToString), DateFormat.ShortTime)
                        End If
                        If IsDBNull(reg.Fields("sab_ap2").Value) = True Or reg.Fields("sab_ap2").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            res = True
                            Return res
                        End If
                    End If
                    ' Sunday, schedule 2, with dom_ap2, dom_ci2 and ret_ape_dom.
                    If var = 7 Then
                        If IsDBNull(reg.Fields("dom_ap2").Value) = False And reg.Fields("dom_ap2").Value.ToString <> "00:00:00" Then
                            hora_perm1 = FormatDateTime(CDate(reg.Fields("dom_ap2").Value.ToString), DateFormat.ShortTime)
                            If IsDBNull(reg.Fields("ret_ape_dom").Value) = False And reg.Fields("ret_ape_dom").Value.ToString <> "" Then
                                If FormatDateTime(CDate(reg.Fields("ret_ape_dom").Value.ToString), DateFormat.LongTime) <> FormatDateTime(CDate("00:00:00"), DateFormat.LongTime) Then
                                    hora_perm1 = SumarHoras(reg.Fields("dom_ap2").Value.ToString, reg.Fields("ret_ape_dom").Value.ToString)
                                End If
                            End If
                        End If
                        If IsDBNull(reg.Fields("dom_ci2").Value) = False And reg.Fields("dom_ci2").Value.ToString <> "00:00:00" Then
                            hora_perm2 = FormatDateTime(CDate(reg.Fields("dom_ci2").Value.ToString), DateFormat.ShortTime)
                        End If
                        ' The last check. If it does not hold, control leaves the If blocks and
                        ' the function returns False.
                        If IsDBNull(reg.Fields("dom_ap2").Value) = True Or reg.Fields("dom_ap2").Value.ToString = "00:00:00" Or hora_perm1 < nhora Or hora_perm2 < nhora Then
                            res = True
                            Return res
                        End If
                    End If
                End If
            End If
            ' Only the path that gets here without an early return closes and releases the
            ' recordset in the Try block itself.
            reg.Close()
            reg = Nothing
            ' Reaching this line means no schedule test held for today.
            res = False
        Catch ex As Exception
            ' A State above zero means the recordset is open. Only an open recordset is filtered,
            ' closed and released here.
            If reg.State > 0 Then
                reg.Filter = ""
                reg.Close()
                reg = Nothing
            End If
            ' Err.Description carries the caught exception's text, and errors_log receives it with
            ' a tag naming this module and function. res is still False, so any failure, such as a
            ' time text CDate cannot convert, reads as not passed.
            errors_log(Err.Description.ToString, "Servidor - Module2 - pasada_apert")
            ' Resets the VB Err object so this error is not seen by later code that reads Err.
            Err.Clear()
        Finally
            ' The early True returns above leave the recordset open; it is closed here.
            If reg IsNot Nothing AndAlso reg.State > 0 Then reg.Close()
        End Try
        ' A normal pass with no test holding and a caught error both arrive here with False; the
        ' early returns leave with True before this line.
        Return res
    End Function


End Module
