' Checks one account partition against its scheduled opening and closing times and raises
' missing-event alerts through inicia_thread_busca_falto_dlg. sin_apertura is the entry point:
' when aper_1 is 1 it first asks verifica_cierre whether a close is overdue, and stops if that
' helper reports it raised an alert. Otherwise it reads the apertura and cierre tables through the
' shared connection dbs to choose between an improper-close alert (CINB), an opening-not-received
' alert (APNR) or nothing. All time comparisons use short-time values, so only the hour and minute
' matter. The English or Spanish alert texts are chosen by idioma.
Partial Module control


    Private Function sin_apertura(ByVal cuenta As String, ByVal particion As String, ByVal nom_cuenta As String, ByVal num_part As String, ByVal hora_ap As Date, ByVal hora_ci As Date, ByVal aper_1 As Integer, ByVal cier_1 As Integer, ByVal hora_ap_ext As Date, ByVal hora_ci_ext As Date, ByVal feriado As Boolean) As Boolean
        Dim Rs_1, Rs_2 As ADODB.Recordset
        Dim fecha_apertura As Date = #12:00:00 AM#
        Dim hora_act As Date
        Dim hora_ap_corta, hora_ci_corta As Date
        Dim hora_ci_ext_corta As Date
        Dim hora_ap_ext_corta As Date
        Dim hora_cero As Date = #12:00:00 AM#

        Try


            ' Each FormatDateTime(..., ShortTime) result is a string converted back to Date, which
            ' keeps only hour and minute on the default date, so later comparisons ignore both
            ' calendar date and seconds. hora_cero is the midnight value treated as "no time set".
            hora_cero = FormatDateTime("00:00:00", DateFormat.ShortTime)
            hora_act = FormatDateTime(Now, DateFormat.ShortTime)
            hora_ap_corta = FormatDateTime(hora_ap, DateFormat.ShortTime)
            hora_ci_corta = FormatDateTime(hora_ci, DateFormat.ShortTime)
            hora_ap_ext_corta = FormatDateTime(hora_ap_ext, DateFormat.ShortTime)
            hora_ci_ext_corta = FormatDateTime(hora_ci_ext, DateFormat.ShortTime)

            'Busco si la cuenta se cerro por maniobra
            If aper_1 = 1 Then
                ' This runs only when aper_1 is 1. True from verifica_cierre means a CINR alert
                ' was already raised, so the opening check is skipped. False means the close was
                ' received, is still within grace, or the window is open, and the check goes on.
                If verifica_cierre(cuenta, num_part, nom_cuenta, particion, hora_ci_corta, hora_ap_corta, hora_ci_ext_corta, hora_ap_ext_corta, aper_1) = True Then
                    Exit Function
                End If
            End If


            ' busco si esta cuenta abre 
            If hora_ap_corta <> hora_cero Or IsDBNull(hora_ap_corta) = True Then

                ' An opening time of midnight means there is no scheduled opening, and nothing is
                ' checked. Otherwise checking starts only after the opening time has passed; for
                ' example, an opening at 08:00 is checked from 08:01.
                If CDate(hora_ap_corta) < CDate(hora_act) Then
                    Rs_1 = New ADODB.Recordset
                    ' Single quotes in the account and partition are doubled so they stay inside
                    ' the SQL string literals. Only the first returned row is examined.
                    Rs_1.Open("select * from apertura where cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                    If Rs_1.EOF = False Then


                        fecha_apertura = FormatDateTime(CDate(Rs_1("fecha").Value.ToString()), DateFormat.ShortDate)

                        ' The cierre table is consulted only when the apertura flag reads 0. Any
                        ' other value skips straight to the scheduled-close checks below.
                        If Val(Rs_1("apertura").Value.ToString()) = 0 Then
                            Rs_2 = New ADODB.Recordset
                            Rs_2.Open("select * from cierre WHERE cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                            If Rs_2.EOF = False Then

                                If IsDBNull(Rs_2("hora").Value) = False Then

                                    Dim fecha_dato As Date
                                    Dim hora_dato As Date

                                    fecha_dato = FormatDateTime(CDate(Rs_2("fecha").Value.ToString()), DateFormat.ShortDate)

                                    hora_dato = FormatDateTime(CDate(Rs_2("hora").Value.ToString()), DateFormat.ShortTime)
                                    ' The improper-close path applies only to a close recorded
                                    ' today after the scheduled opening. Example: opening 08:00,
                                    ' close 18:00, now 15:00, and a cierre row dated today at
                                    ' 14:00 with cierre 1 on a non-holiday. This gives a CINB
                                    ' alert, because the close came before 18:00 and 18:00 is
                                    ' still ahead.
                                    If CDate(fecha_dato) = CDate(FormatDateTime(Now, DateFormat.ShortDate)) Then
                                        If CDate(hora_dato) > CDate(hora_ap_corta) Then
                                            If Val(Rs_2("cierre").Value.ToString()) = 1 Then
                                                If CDate(hora_ci_corta) > CDate(hora_dato) Then
                                                    If CDate(hora_ci_corta) > CDate(hora_act) Then
                                                        If feriado = False Then
                                                            If idioma = "English" Then
                                                                If inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "IMPROPER CLOSE", "IMPROPER OR ANTICIPATED CLOSE", "CINB", "6", num_part) = True Then
                                                                End If
                                                            Else

                                                                inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "CIERRE INDEBIDO", "CIERRE INDEBIDO O ANTICIPADO", "CINB", "6", num_part)

                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Any close recorded today after the opening ends the
                                            ' check here, whether or not the alert fired, so such
                                            ' an account never also gets an opening-not-received
                                            ' alert.
                                            Rs_1.Close()
                                            Rs_1 = Nothing
                                            Rs_2.Close()
                                            Rs_2 = Nothing
                                            Exit Function
                                        End If
                                    End If

                                End If
                            End If
                            Rs_2.Close()
                            Rs_2 = Nothing
                        End If
                    End If
                    Rs_1.Close()
                    Rs_1 = Nothing


                    ' Once the scheduled close has passed (not midnight and earlier than now), no
                    ' opening alert is raised.
                    If hora_ci_corta <> hora_cero Or IsDBNull(hora_ci_corta) = True Then

                        If CDate(hora_ci_corta) < CDate(hora_act) Then
                            Exit Function
                        End If

                    End If

                    ' Execution reaches here only when the opening time is already past, so with
                    ' aper_1 set to 1 this always exits. The APNR alert is therefore left to
                    ' accounts whose aper_1 is not 1.
                    If aper_1 = 1 And CDate(hora_ap_corta) < CDate(hora_act) Then
                        Exit Function
                    End If

                    ' Example: opening 08:00, close 18:00, now 09:00, aper_1 0, no close recorded
                    ' today after 08:00, and not a holiday gives the APNR alert. On holidays it is
                    ' never raised.
                    If feriado = False Then
                        If idioma = "English" Then
                            If inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "OPENING NOT RECEIVED", "OPENING NOT RECEIVED", "APNR", "6", num_part) = True Then
                            End If
                        Else

                            inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "APERTURA NO RECIBIDA", "APERTURA NO RECIBIDA", "APNR", "6", num_part)

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            Try
                ' Failures anywhere above end here. Any recordset still open is closed, the error
                ' text is passed to errors_log, and the error is cleared, so the caller sees no
                ' exception.
                If Rs_1 IsNot Nothing Then
                    If Rs_1.State > 0 Then
                        Rs_1.Close()
                    End If
                    Rs_1 = Nothing
                End If
                If Rs_2 IsNot Nothing Then
                    If Rs_2.State > 0 Then
                        Rs_2.Close()
                    End If
                    Rs_2 = Nothing
                End If
            Catch ex2 As Exception
                Err.Clear()
            End Try
            Try
                errors_log(Err.Description.ToString, "Control de Eventos - control - sin_apertura")

            Catch ex3 As Exception
                Err.Clear()
            End Try
            Err.Clear()
        End Try


    End Function

    ''' <summary>
    ''' Decides whether a close-not-received alert is due and raises it. It returns True only when
    ''' it raised a CINR alert and False otherwise. Its times arrive already reduced to short times
    ''' by sin_apertura.
    ''' </summary>
    Private Function verifica_cierre(ByVal cuenta As String, ByVal num_part As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora_ci As Date, ByVal hora_ap As Date, ByVal hora_ci_ext As Date, ByVal hora_ap_ext As Date, ByVal aper_1 As Integer) As Boolean

        Dim hora_actual As Date
        Dim Rs_1 As ADODB.Recordset


        Try
            Dim hora_cero As Date
            Dim hora_fin_dia As Date


            hora_actual = FormatDateTime(Now, DateFormat.ShortTime)
            hora_cero = FormatDateTime("00:00:00", DateFormat.ShortTime)
            'Busco si la cuenta se cerro por maniobra
            If hora_ci < hora_actual Or hora_ap > hora_actual Then

                ' The close is looked for only outside the open window, that is, when the
                ' scheduled close is already past or the opening is still ahead. A cierre row
                ' whose flag is "1" counts as a received close and ends the check with False.
                Rs_1 = New ADODB.Recordset
                Rs_1.Open("select * from cierre WHERE cuenta_mst = '" & Replace(cuenta, "'", "''") & "' and num_part = '" & Replace(num_part, "'", "''") & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                If Rs_1.EOF = False Then
                    If IsDBNull(Rs_1("cierre").Value) = False Then
                        If Rs_1("cierre").Value.ToString() = "1" Then

                            Rs_1.Close()
                            Rs_1 = Nothing
                            verifica_cierre = False

                            Exit Function

                        End If
                    End If
                End If
                Rs_1.Close()
                Rs_1 = Nothing
                ' When the opening is later than the extended close, no alert is raised if now is
                ' before 23:59 and either after the extended opening or before the extended close.
                ' The 23:59:59 limit becomes 23:59 after the short-time conversion.
                If CDate(hora_ap) > CDate(hora_ci_ext) Then

                    hora_fin_dia = FormatDateTime("23:59:59", DateFormat.ShortTime)
                    If hora_actual < hora_fin_dia And hora_ap_ext < hora_actual Then
                        verifica_cierre = False
                        Exit Function
                    End If
                    If hora_actual < hora_fin_dia And hora_ci_ext > hora_actual Then
                        verifica_cierre = False
                        Exit Function
                    End If

                End If

                ' The extended close acts as a grace period. Example: opening 08:00, close 18:00,
                ' extended close 20:00, and no close flag. At 19:00 this returns False; at 20:30
                ' the CINR alert is raised and True is returned.
                If hora_ci_ext > hora_actual Then
                    verifica_cierre = False
                    Exit Function
                End If

                If idioma = "English" Then
                    If inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "CLOSE NOT RECEIVED", "CLOSE NOT RECEIVED", "CINR", "6", num_part) = True Then

                    End If
                Else

                    inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "CIERRE NO RECIBIDO", "CIERRE NO RECIBIDO", "CINR", "6", num_part)

                End If
                verifica_cierre = True

                Exit Function

            ElseIf hora_ci_ext = hora_cero And hora_ap >= hora_cero Then
                ' This is reached inside the open window only when the extended close is midnight.
                ' In that case, with aper_1 set to 1, a CINR alert is raised at once.
                If aper_1 = 1 Then
                    If idioma = "English" Then
                        If inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "CLOSE NOT RECEIVED", "CLOSE NOT RECEIVED", "CINR", "6", num_part) = True Then

                        End If
                    Else

                        inicia_thread_busca_falto_dlg(cuenta, nom_cuenta, particion, "CIERRE NO RECIBIDO", "CIERRE NO RECIBIDO", "CINR", "6", num_part)

                    End If

                    verifica_cierre = True

                    Exit Function
                End If
            End If
            ' Any other case inside the window raises nothing.
            verifica_cierre = False

        Catch ex As Exception
            Try
                ' Errors close any open recordset, are logged through errors_log and cleared. The
                ' return value stays at its default, which sin_apertura treats as no alert.
                If Rs_1 IsNot Nothing Then
                    If Rs_1.State > 0 Then
                        Rs_1.Close()
                    End If
                    Rs_1 = Nothing
                End If
            Catch ex2 As Exception
                Err.Clear()
            End Try
            Try
                errors_log(Err.Description.ToString, "Control de Eventos - control - very_cierre")

            Catch ex3 As Exception
                Err.Clear()
            End Try
            Err.Clear()

        End Try


    End Function

End Module
