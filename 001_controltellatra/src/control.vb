' A background poller reconciles pending opening (APNR) and closing (CINR) alerts in the
' temporales table against the apertura and cierre tables, using the shared ADODB connection dbs
' and the shared setting idioma. elimina_ape_cie loops forever on its own thread, which
' inicia_elimina_aper_cie starts and stores in thread_elim_ap_cie. Each pass reads every pending
' row, resolves the rows that have a matching record dated today, then sleeps 500 ms. When an
' error escapes the loop, the worker logs it, waits, starts a fresh thread and returns.
' resta_db_fecha purges rows older than 90 days from correos_hst, sms_msj_hst and whats_msj_hst,
' and volume_drive tells whether a path's drive letter matches a drive reported by
' DriveInfo.GetDrives.
Imports System.IO
Imports System.Threading
Imports ADODB
Partial Module control
    Friend thread_autotest As Thread
    Friend thread_aper_cie As Thread
    Friend thread_busca_falla As Thread
    Friend thread_inactividad As Thread
    Friend thread_elim_ap_cie As Thread
    Private thread_busca_falto_dlg As Thread
    ''' <summary>
    ''' Nine slots, indices 0 through 8, because a Visual Basic array bound is the upper index, not
    ''' the length.
    ''' </summary>
    Private busca_falto_dlg_array(8) As String

    ''' <summary>
    ''' Each pending row is matched on cuenta_mst and num_part against the record flagged '1'. Rows
    ''' with no match, or whose match is not dated today, are left untouched and rechecked on the
    ''' next pass. A resolved row is deleted by its indice, with or without a hist_dat call first.
    ''' Errors for one row are caught and logged inside the row loop, so the pass goes on with the
    ''' next row.
    ''' </summary>
    Friend Sub elimina_ape_cie()
        Dim rs_elimina_aper_cier As Recordset
        Dim rs_aper_cie_t As Recordset

        Try
            While True
                rs_aper_cie_t = New Recordset
                ' The table is queried again on every pass, so rows inserted between passes are
                ' picked up. The cursor is read-only because removals go through dbs.Execute
                ' rather than through the recordset.
                rs_aper_cie_t.Open("select * from temporales where codigo = 'APNR' or codigo = 'CINR'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                While rs_aper_cie_t.EOF = False

                    If rs_aper_cie_t.Fields("codigo").Value.ToString = "APNR" Then
                        Try
                            rs_elimina_aper_cier = New Recordset
                            Dim cmd_aper As New Command
                            cmd_aper.ActiveConnection = dbs
                            cmd_aper.CommandText = "select * from apertura where cuenta_mst = ? and num_part = ? and apertura = '1'"
                            ' Account and partition are bound as 255-character varchar parameters
                            ' instead of being concatenated into the SQL text. The cierre query
                            ' below uses the same pattern.
                            cmd_aper.Parameters.Append(cmd_aper.CreateParameter("cuenta_mst", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, rs_aper_cie_t.Fields("cuenta_mst").Value.ToString))
                            cmd_aper.Parameters.Append(cmd_aper.CreateParameter("num_part", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, rs_aper_cie_t.Fields("num_part").Value.ToString))
                            rs_elimina_aper_cier.Open(cmd_aper, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                            If rs_elimina_aper_cier.EOF = False Then
                                ' Both dates are compared as short-date strings in the current
                                ' culture, so only a record dated today qualifies. The time of day
                                ' is compared separately below.
                                If FormatDateTime(CDate(rs_elimina_aper_cier.Fields("fecha").Value.ToString), DateFormat.ShortDate) = FormatDateTime(Now, DateFormat.ShortDate) Then

                                    ' Both are compared as times of day. If the opening came
                                    ' before the alert, the alert is dropped with no history
                                    ' entry. Otherwise it is logged first.
                                    If CDate(FormatDateTime(CDate(rs_elimina_aper_cier.Fields("hora").Value.ToString), DateFormat.LongTime)) < CDate(FormatDateTime(CDate(rs_aper_cie_t.Fields("hora").Value.ToString), DateFormat.LongTime)) Then
                                        ' Example: an opening hora of 08:15:00 against an alert
                                        ' hora of 08:20:00 gives 08:15 < 08:20, so the alert is
                                        ' deleted here. An alert at 08:10:00 would take the Else
                                        ' branch instead.
                                        dbs.Execute("delete from temporales where indice = " & rs_aper_cie_t.Fields("indice").Value & "")
                                    Else


                                        ' Any idioma other than exactly "English" gets the Spanish
                                        ' operator label. The Boolean result of hist_dat is
                                        ' ignored in both branches.
                                        If idioma = "English" Then

                                            If hist_dat(rs_aper_cie_t.Fields("cuenta_mst").Value.ToString, rs_aper_cie_t.Fields("num_part").Value.ToString, rs_aper_cie_t.Fields("codigo").Value.ToString, rs_aper_cie_t.Fields("tipo").Value.ToString, CInt(rs_aper_cie_t.Fields("prioridad").Value.ToString), rs_aper_cie_t.Fields("descripcion").Value.ToString, rs_aper_cie_t.Fields("nom_cuenta").Value.ToString, rs_aper_cie_t.Fields("particion").Value.ToString, CDate(rs_aper_cie_t.Fields("hora").Value.ToString), CDate(rs_aper_cie_t.Fields("fecha").Value.ToString), "Automatic Registration System", rs_aper_cie_t.Fields("receptor").Value.ToString, rs_aper_cie_t.Fields("linea").Value.ToString) = True Then
                                            End If
                                        Else
                                            hist_dat(rs_aper_cie_t.Fields("cuenta_mst").Value.ToString, rs_aper_cie_t.Fields("num_part").Value.ToString, rs_aper_cie_t.Fields("codigo").Value.ToString, rs_aper_cie_t.Fields("tipo").Value.ToString, CInt(rs_aper_cie_t.Fields("prioridad").Value.ToString), rs_aper_cie_t.Fields("descripcion").Value.ToString, rs_aper_cie_t.Fields("nom_cuenta").Value.ToString, rs_aper_cie_t.Fields("particion").Value.ToString, CDate(rs_aper_cie_t.Fields("hora").Value.ToString), CDate(rs_aper_cie_t.Fields("fecha").Value.ToString), "Registro Automático del Sistema", rs_aper_cie_t.Fields("receptor").Value.ToString, rs_aper_cie_t.Fields("linea").Value.ToString)

                                        End If

                                        ' The delete runs after the hist_dat call. If hist_dat
                                        ' throws, the Catch skips the delete and the row is
                                        ' retried on the next pass.
                                        dbs.Execute("delete from temporales where indice = " & rs_aper_cie_t.Fields("indice").Value & "")

                                    End If
                                End If


                            End If

                            rs_elimina_aper_cier.Close()
                            rs_elimina_aper_cier = Nothing
                        Catch ex As Exception
                            Try
                                rs_elimina_aper_cier = Nothing
                                ' The "medio" tag separates errors from the opening branch from
                                ' the "fin" tag used by the closing branch.
                                errors_log(Err.Description.ToString, "Control de Eventos - control - elimina_ape_cie - medio")

                            Catch ex1 As Exception
                                Err.Clear()
                            End Try

                            Err.Clear()

                        End Try
                    End If
                    ' This is a separate If rather than an ElseIf. Because a row's codigo cannot
                    ' equal both values, at most one branch runs per row.
                    If rs_aper_cie_t.Fields("codigo").Value.ToString = "CINR" Then
                        Try
                            rs_elimina_aper_cier = New Recordset
                            Dim cmd_cier As New Command
                            cmd_cier.ActiveConnection = dbs
                            cmd_cier.CommandText = "select * from cierre where cuenta_mst = ? and num_part = ? and cierre = '1'"
                            cmd_cier.Parameters.Append(cmd_cier.CreateParameter("cuenta_mst", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, rs_aper_cie_t.Fields("cuenta_mst").Value.ToString))
                            cmd_cier.Parameters.Append(cmd_cier.CreateParameter("num_part", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, rs_aper_cie_t.Fields("num_part").Value.ToString))
                            rs_elimina_aper_cier.Open(cmd_cier, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                            If rs_elimina_aper_cier.EOF = False Then
                                ' The same rules as the APNR branch apply. Only a cierre record
                                ' dated today is considered, and a closing earlier than the alert
                                ' time removes the alert without a history entry.
                                If FormatDateTime(CDate(rs_elimina_aper_cier.Fields("fecha").Value.ToString), DateFormat.ShortDate) = FormatDateTime(Now, DateFormat.ShortDate) Then

                                    If CDate(FormatDateTime(CDate(rs_elimina_aper_cier.Fields("hora").Value.ToString), DateFormat.LongTime)) < CDate(FormatDateTime(CDate(rs_aper_cie_t.Fields("hora").Value.ToString), DateFormat.LongTime)) Then
                                        dbs.Execute("delete from temporales where indice = " & rs_aper_cie_t.Fields("indice").Value & "")
                                    Else

                                        If idioma = "English" Then

                                            If hist_dat(rs_aper_cie_t.Fields("cuenta_mst").Value.ToString, rs_aper_cie_t.Fields("num_part").Value.ToString, rs_aper_cie_t.Fields("codigo").Value.ToString, rs_aper_cie_t.Fields("tipo").Value.ToString, CInt(rs_aper_cie_t.Fields("prioridad").Value.ToString), rs_aper_cie_t.Fields("descripcion").Value.ToString, rs_aper_cie_t.Fields("nom_cuenta").Value.ToString, rs_aper_cie_t.Fields("particion").Value.ToString, CDate(rs_aper_cie_t.Fields("hora").Value.ToString), CDate(rs_aper_cie_t.Fields("fecha").Value.ToString), "Automatic Registration System", rs_aper_cie_t.Fields("receptor").Value.ToString, rs_aper_cie_t.Fields("linea").Value.ToString) = True Then

                                            End If
                                        Else
                                            hist_dat(rs_aper_cie_t.Fields("cuenta_mst").Value.ToString, rs_aper_cie_t.Fields("num_part").Value.ToString, rs_aper_cie_t.Fields("codigo").Value.ToString, rs_aper_cie_t.Fields("tipo").Value.ToString, CInt(rs_aper_cie_t.Fields("prioridad").Value.ToString), rs_aper_cie_t.Fields("descripcion").Value.ToString, rs_aper_cie_t.Fields("nom_cuenta").Value.ToString, rs_aper_cie_t.Fields("particion").Value.ToString, CDate(rs_aper_cie_t.Fields("hora").Value.ToString), CDate(rs_aper_cie_t.Fields("fecha").Value.ToString), "Registro Automático del Sistema", rs_aper_cie_t.Fields("receptor").Value.ToString, rs_aper_cie_t.Fields("linea").Value.ToString)

                                        End If

                                        dbs.Execute("delete from temporales where indice = " & rs_aper_cie_t.Fields("indice").Value & "")

                                    End If
                                End If


                            End If

                            rs_elimina_aper_cier.Close()
                            rs_elimina_aper_cier = Nothing
                        Catch ex As Exception
                            Try
                                rs_elimina_aper_cier = Nothing
                                errors_log(Err.Description.ToString, "Control de Eventos - control -  elimina_ape_cie - fin")
                            Catch ex1 As Exception
                                Err.Clear()
                            End Try

                            Err.Clear()
                        End Try
                    End If

                    ' The move to the next row sits outside both inner Try blocks, so a failed row
                    ' never stalls the loop.
                    rs_aper_cie_t.MoveNext()
                End While

                rs_aper_cie_t.Close()
                rs_aper_cie_t = Nothing
                ' This is the pause between full passes over temporales.
                Thread.Sleep(500)

            End While
        Catch ex As Exception
            Try
                If rs_aper_cie_t IsNot Nothing Then
                    rs_aper_cie_t = Nothing
                End If
                If rs_elimina_aper_cier IsNot Nothing Then
                    rs_elimina_aper_cier = Nothing
                End If

                Try
                    errors_log(Err.Description.ToString, "Control de Eventos - control - elimina_ape_cie 1")
                Catch ex2 As Exception
                    Err.Clear()
                End Try

                Err.Clear()
            Catch ex1 As Exception
                Try
                    errors_log(Err.Description.ToString, "Control de Eventos - control - elimina_ape_cie2")
                Catch ex2 As Exception
                    Err.Clear()
                End Try

                Err.Clear()
            End Try

            Thread.Sleep(500)
            ' This starts a replacement worker thread and lets the current one return. Polling
            ' resumes after the 500 ms pause on a new thread instead of nesting deeper in this
            ' call stack.
            inicia_elimina_aper_cie()

        End Try
    End Sub
    ''' <summary>
    ''' Creates and starts the polling thread and stores it in thread_elim_ap_cie. If the first
    ''' attempt throws, one more attempt is made, and a second failure propagates to the caller.
    ''' </summary>
    Friend Function inicia_elimina_aper_cie() As Boolean


        Try
            thread_elim_ap_cie = New Thread(AddressOf elimina_ape_cie)
            thread_elim_ap_cie.Start()
        Catch ex As Exception

            Err.Clear()
            thread_elim_ap_cie = New Thread(AddressOf elimina_ape_cie)
            thread_elim_ap_cie.Start()
        End Try


    End Function
    ''' <summary>
    ''' Each table first gets a delete with a quoted yyyy-MM-dd literal. If that statement throws,
    ''' it is retried with the Date concatenated in its culture-dependent string form. A failing
    ''' retry reaches the outer Catch, which logs it and skips the remaining tables.
    ''' </summary>
    Private Sub resta_db_fecha()
        Dim date_hoy As Date
        Dim fecha_resta As Date
        Dim fecha_select As String

        Try

            ' Round-tripping through a short-date string drops the time part. The cutoff is
            ' therefore midnight, 90 days back, and does not depend on the hour the purge runs.
            date_hoy = FormatDateTime(Now, DateFormat.ShortDate)
            fecha_resta = date_hoy.AddDays(-90)
            fecha_select = Format(fecha_resta, "yyyy-MM-dd")

            Try
                dbs.Execute("delete from correos_hst where fecha < '" & fecha_select & "'")
            Catch ex As Exception
                Err.Clear()
                dbs.Execute("delete from correos_hst where fecha < " & fecha_resta)
            End Try
            Try
                dbs.Execute("delete from sms_msj_hst where fecha < '" & fecha_select & "'")
            Catch ex As Exception
                Err.Clear()
                dbs.Execute("delete from sms_msj_hst where fecha < " & fecha_resta)
            End Try
            Try
                dbs.Execute("delete from whats_msj_hst where fecha < '" & fecha_select & "'")
            Catch ex As Exception
                Err.Clear()
                dbs.Execute("delete from whats_msj_hst where fecha < " & fecha_resta)
            End Try
        Catch ex As Exception

            Try
                errors_log(Err.Description.ToString, "Control de Eventos - control - resta_db_fecha")
            Catch ex1 As Exception
                Err.Clear()
            End Try

            Err.Clear()
        End Try

    End Sub
    ''' <summary>
    ''' Returns True when the text up to the first colon names a drive reported by
    ''' DriveInfo.GetDrives. A path without a colon returns False. Example: "D:\datos" has its colon
    ''' at position 2, so direct_tem is "D:\", and only the first two characters "D:" are compared
    ''' against each root such as "D:\".
    ''' </summary>
    Private Function volume_drive(directorio As String) As Boolean
        Dim direct_tem As String, busca_pos As Integer
        Dim allDrives() As DriveInfo
        If InStr(directorio, ":") > 0 Then
            busca_pos = InStr(directorio, ":")
            ' Mid takes at most busca_pos + 1 characters, so a bare "D:" still yields "D:" even
            ' without a following backslash.
            direct_tem = Mid(directorio, 1, busca_pos + 1)

            allDrives = DriveInfo.GetDrives()
            Dim unidad As DriveInfo

            For Each unidad In allDrives
                If Mid(unidad.RootDirectory.Name, 1, 2) = Mid(direct_tem, 1, 2) Then
                    Return True
                End If
            Next
        End If

        Return False

    End Function
End Module
