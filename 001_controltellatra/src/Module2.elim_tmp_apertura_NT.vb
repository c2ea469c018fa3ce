' Moves pending events out of temporales into history and records opening events for monitored
' accounts, with all history written through hist_dat_id. elim_tmp first has reg_lv1_tmp_id copy
' the temporales rows for an account, num_part and up to three event codes. It deletes those rows
' only when every copy reported success. apertura_NT records one opening event: it tries to match
' the reporting user or zone against usuarios so that history shows that user's name, and
' otherwise uses the caller's description. It then chooses an after-hours, past-hours or plain
' event type before calling varios_apertura and the single and group notifiers. The methods share
' the module connection dbs and the idioma setting, which chooses English or Spanish labels, and
' they log failures through errors_log instead of rethrowing them.
Imports ADODB

Partial Module Module2

    ''' <summary>
    ''' Copies every pending row in temporales for the account, partition and up to three event
    ''' codes into the history through hist_dat_id. It does not delete them; elim_tmp does that
    ''' afterwards, and only when this returns True: every row was read and written to history.
    ''' </summary>
    Public Function reg_lv1_tmp_id(ByVal cuenta_mst As String, ByVal num_part As String, ByVal particion As String, ByVal nom_cuenta As String, ByVal codigo1 As String, ByVal codigo2 As String, ByVal codigo3 As String) As Boolean

        ' The Catch block checks tmp.State, so tmp always refers to whichever recordset was opened
        ' last.
        Dim tmp As New Recordset
        ' copiadas starts True and is only ever set to False, so one failed hist_dat_id call among
        ' any number of rows makes the result False. When no row matches any code, the result
        ' stays True and elim_tmp's delete then removes nothing.
        Dim copiadas As Boolean = True

        Try
            tmp = New Recordset
            With tmp
                ' Only cuenta_mst, num_part and codigo filter the rows; the particion and
                ' nom_cuenta arguments are used in no query, and each history row takes those
                ' values from the stored row. Every value is passed through sql_texto before it is
                ' quoted into the SQL text.
                .Open("select * from temporales where cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "' and codigo = '" & sql_texto(codigo1) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                ' Every row is copied even after an earlier row failed, so the loop keeps writing
                ' history instead of stopping at the first failure.
                Do While Not .EOF = True
                    ' Only the label in the eleventh argument depends on idioma: "English" gives
                    ' the English label and any other value gives the Spanish one. Every other
                    ' field is passed through as text from the row, and a DBNull field becomes an
                    ' empty string through ToString.
                    If idioma = "English" Then
                        If Not hist_dat_id(.Fields("cuenta_mst").Value.ToString, .Fields("num_part").Value.ToString, .Fields("codigo").Value.ToString, .Fields("tipo").Value.ToString, .Fields("prioridad").Value.ToString, .Fields("descripcion").Value.ToString, .Fields("nom_cuenta").Value.ToString, .Fields("particion").Value.ToString, .Fields("hora").Value.ToString, .Fields("fecha").Value.ToString, "Automatic Registration System", .Fields("receptor").Value.ToString, .Fields("linea").Value.ToString) Then
                            copiadas = False
                        End If
                    Else
                        If Not hist_dat_id(.Fields("cuenta_mst").Value.ToString, .Fields("num_part").Value.ToString, .Fields("codigo").Value.ToString, .Fields("tipo").Value.ToString, .Fields("prioridad").Value.ToString, .Fields("descripcion").Value.ToString, .Fields("nom_cuenta").Value.ToString, .Fields("particion").Value.ToString, .Fields("hora").Value.ToString, .Fields("fecha").Value.ToString, " Registro Automático del Sistema", .Fields("receptor").Value.ToString, .Fields("linea").Value.ToString) Then copiadas = False
                    End If

                    .MoveNext()
                Loop
                ' Each recordset is closed before the next code's query replaces tmp, so at most
                ' one cursor is open at a time.
                .Close()
            End With

            ' A code is skipped only when it is exactly empty, so a value made of spaces is still
            ' queried. elim_tmp uses the same test, so the codes that are copied and the codes
            ' that are deleted are the same.
            If codigo2 <> "" Then

                tmp = New Recordset
                With tmp
                    .Open("select * from temporales where cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "' and codigo = '" & sql_texto(codigo2) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                    Do While Not .EOF = True
                        If idioma = "English" Then
                            If Not hist_dat_id(.Fields("cuenta_mst").Value.ToString, .Fields("num_part").Value.ToString, .Fields("codigo").Value.ToString, .Fields("tipo").Value.ToString, .Fields("prioridad").Value.ToString, .Fields("descripcion").Value.ToString, .Fields("nom_cuenta").Value.ToString, .Fields("particion").Value.ToString, .Fields("hora").Value.ToString, .Fields("fecha").Value.ToString, "Automatic Registration System", .Fields("receptor").Value.ToString, .Fields("linea").Value.ToString) Then
                                copiadas = False
                            End If
                        Else
                            If Not hist_dat_id(.Fields("cuenta_mst").Value.ToString, .Fields("num_part").Value.ToString, .Fields("codigo").Value.ToString, .Fields("tipo").Value.ToString, .Fields("prioridad").Value.ToString, .Fields("descripcion").Value.ToString, .Fields("nom_cuenta").Value.ToString, .Fields("particion").Value.ToString, .Fields("hora").Value.ToString, .Fields("fecha").Value.ToString, " Registro Automático del Sistema", .Fields("receptor").Value.ToString, .Fields("linea").Value.ToString) Then copiadas = False
                        End If
                        .MoveNext()
                    Loop
                    .Close()
                End With
            End If

            ' codigo3 is tested on its own and not nested under codigo2, so a third code is copied
            ' even when the second is empty.
            If codigo3 <> "" Then
                tmp = New Recordset
                With tmp
                    .Open("select * from temporales where cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "' and codigo = '" & sql_texto(codigo3) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                    Do While Not .EOF = True
                        If idioma = "English" Then
                            If Not hist_dat_id(.Fields("cuenta_mst").Value.ToString, .Fields("num_part").Value.ToString, .Fields("codigo").Value.ToString, .Fields("tipo").Value.ToString, .Fields("prioridad").Value.ToString, .Fields("descripcion").Value.ToString, .Fields("nom_cuenta").Value.ToString, .Fields("particion").Value.ToString, .Fields("hora").Value.ToString, .Fields("fecha").Value.ToString, "Automatic Registration System", .Fields("receptor").Value.ToString, .Fields("linea").Value.ToString) Then
                                copiadas = False
                            End If
                        Else
                            If Not hist_dat_id(.Fields("cuenta_mst").Value.ToString, .Fields("num_part").Value.ToString, .Fields("codigo").Value.ToString, .Fields("tipo").Value.ToString, .Fields("prioridad").Value.ToString, .Fields("descripcion").Value.ToString, .Fields("nom_cuenta").Value.ToString, .Fields("particion").Value.ToString, .Fields("hora").Value.ToString, .Fields("fecha").Value.ToString, " Registro Automático del Sistema", .Fields("receptor").Value.ToString, .Fields("linea").Value.ToString) Then copiadas = False
                        End If
                        .MoveNext()
                    Loop
                    .Close()
                End With
            End If
            ' Reached only when all queries ran without an exception, and the result is then
            ' whatever copiadas holds.
            tmp = Nothing
            reg_lv1_tmp_id = copiadas
        Catch ex As Exception
            ' State above zero means the recordset is open; if Open itself failed, the recordset
            ' is closed and Close is skipped.
            If tmp.State > 0 Then
                tmp.Close()
            End If
            ' Err is filled from the caught exception. The error is logged and the result stays
            ' False, so elim_tmp keeps the rows.
            errors_log(Err.Description.ToString, "Servidor - Module2 - reg_lv1_tmp_id")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' The optional codes default to "", which is exactly the value that both this method and
    ''' reg_lv1_tmp_id treat as a code to leave out.
    ''' </summary>
    Public Function elim_tmp(ByVal cuenta_mst As String, ByVal num_part As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal codigo1 As String, Optional ByVal codigo2 As String = "", Optional ByVal codigo3 As String = "") As Boolean

        Try
            ' The two signatures order nom_cuenta and particion differently, so they are swapped
            ' here on purpose to match reg_lv1_tmp_id; keep them swapped if either signature
            ' changes.
            ' The rows are copied into history first and deleted only when every copy went
            ' through, so a failed copy loses no pending event. AND binds
            ' tighter than OR, so the filter is separate account, partition and code groups, one
            ' for each code that reg_lv1_tmp_id copied (an empty second or third code is skipped
            ' there, so it is left out here too).
            If reg_lv1_tmp_id(cuenta_mst, num_part, particion, nom_cuenta, codigo1, codigo2, codigo3) Then
                ' Example: with codes "A", "B" and "", the filter reads cuenta_mst = c and
                ' num_part = p and codigo = 'A' or cuenta_mst = c and num_part = p and codigo =
                ' 'B', and has no third group. Each group repeats the account and num_part test,
                ' so the OR never widens the filter to another account.
                dbs.Execute("delete from temporales where cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "' and codigo = '" & sql_texto(codigo1) & "'" & If(codigo2 <> "", " or cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "' and codigo = '" & sql_texto(codigo2) & "'", "") & If(codigo3 <> "", " or cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "' and codigo = '" & sql_texto(codigo3) & "'", ""))
            End If
        Catch ex As Exception
            ' reg_lv1_tmp_id catches its own errors, so a failure here comes from building or
            ' running the delete. The rows then stay in temporales even though they were already
            ' copied to history.
            errors_log(Err.Description.ToString, "Servidor - Module2 - elim_tmp")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' us_zn is the reporting user or zone as text, and id_bosh is used in its place when that text
    ''' has no numeric value. codigo_SIA only gates the user lookup by its length. Each call that
    ''' completes writes the event to history once, either under a matched user's name or under the
    ''' caller's descripcion.
    ''' </summary>
    Public Function apertura_NT(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal num_est As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String, ByVal codigo_SIA As String, ByVal id_bosh As Integer) As Boolean
        Dim us As New Recordset
        Dim tipo1 As String
        Dim tipo2 As String
        Dim tipo3 As String
        Dim tipo4 As String

        Try
            ' Val returns 0 for empty, non-numeric or zero text. For example, us_zn "" with
            ' id_bosh 7 becomes "7", and with id_bosh 0 or negative us_zn is left as given.
            If Val(us_zn) = 0 And id_bosh > 0 Then
                us_zn = id_bosh
            End If

            With us
                ' The usuarios recordset is opened even when the lookup below is skipped; it is
                ' closed at label 1 or in the Catch block.
                .Open("select * from usuarios where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                ' The user lookup runs only when codigo_SIA is shorter than three characters, so
                ' an empty code qualifies, and verifica_evento accepts codigo and tipo. Otherwise
                ' control goes straight to the generic recording below, which uses the caller's
                ' descripcion.
                If Len(codigo_SIA) < 3 Then
                    If verifica_evento(codigo, tipo) Then
                        Do While Not .EOF = True
                            ' Only the first usuarios row whose usr us_zn1_id accepts for us_zn is
                            ' used. Its nombre replaces descripcion in both history and
                            ' notifications.
                            If us_zn1_id(.Fields("usr").Value.ToString, us_zn) Then
                                ' fuera_apert is tested before pasada_apert, so the after-hours
                                ' type wins when both hold. Every branch records history, then
                                ' calls varios_apertura, then sends the single and group
                                ' notifications, in that order.
                                If fuera_apert(cuenta, num_part) Then
                                    ' After hours, the priority is fixed at "2" whatever prioridad
                                    ' holds. For example, idioma "English", nombre N and us_zn "5"
                                    ' record type "OPENING AFTER HOURS", priority "2" and
                                    ' description "N - (5)".
                                    tipo1 = "OPENING AFTER HOURS"
                                    tipo2 = "APERTURA FUERA DE HORARIO"
                                    If idioma = "English" Then
                                        ' The recorded time and date come from the shared hora_mon
                                        ' and fecha_mon values, not from the arguments.
                                        If hist_dat_id(cuenta, num_part, codigo, tipo1, "2", .Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                                        End If
                                    Else
                                        hist_dat_id(cuenta, num_part, codigo, tipo2, "2", .Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                    End If

                                    varios_apertura(cuenta, num_part, nom_cuenta, particion)
                                    If idioma = "English" Then
                                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo1, "2", codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                                        If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo1, "2", codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
                                        End If
                                    Else
                                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo2, "2", codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                                        verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo2, "2", codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                                    End If

                                ElseIf pasada_apert(cuenta, num_part) Then
                                    ' The past-hours case replaces only the type and keeps the
                                    ' caller's prioridad.
                                    tipo3 = "OPENING HOURS LAST"
                                    tipo4 = "APERTURA PASADA DE HORARIO"
                                    If idioma = "English" Then
                                        If hist_dat_id(cuenta, num_part, codigo, tipo3, prioridad, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                                        End If
                                    Else
                                        hist_dat_id(cuenta, num_part, codigo, tipo4, prioridad, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                    End If

                                    varios_apertura(cuenta, num_part, nom_cuenta, particion)
                                    If idioma = "English" Then
                                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo3, prioridad, codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                                        If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo3, prioridad, codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
                                        End If
                                    Else
                                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo4, prioridad, codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                                        verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo4, prioridad, codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                                    End If

                                Else
                                    ' When neither hours check holds, the caller's tipo and
                                    ' prioridad are kept unchanged. Only the dispatch label
                                    ' depends on idioma, which is why the notify calls below are
                                    ' not split by language.
                                    If idioma = "English" Then
                                        If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                                        End If
                                    Else
                                        hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                                    End If

                                    varios_apertura(cuenta, num_part, nom_cuenta, particion)
                                    verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
                                    verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, .Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")

                                End If

                                ' Jumping to label 1 skips the generic block below, so an event
                                ' with a matched user is recorded and notified once, not twice.
                                GoTo 1
                            End If
                            .MoveNext()
                        Loop

                        ' Reached when no usuarios row matched. The recordset is closed and
                        ' cleared here, and the generic block below records the event with the
                        ' caller's descripcion. The With block still refers to the original
                        ' object, and no field of it is read after this point.
                        If Not us Is Nothing Then
                            If us.State > 0 Then
                                us.Close()
                            End If
                            us = Nothing
                        End If
                    End If
                End If

                ' Generic path, reached when the lookup was skipped or no user matched. It makes
                ' the same three-way choice and calls in the same order as the per-user branches,
                ' but the description is the caller's descripcion with us_zn appended, for example
                ' "text - (5)".
                If fuera_apert(cuenta, num_part) Then
                    tipo1 = "OPENING AFTER HOURS"
                    tipo2 = "APERTURA FUERA DE HORARIO"
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, tipo1, "2", descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, tipo2, "2", descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If

                    varios_apertura(cuenta, num_part, nom_cuenta, particion)
                    If idioma = "English" Then
                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo1, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
                        If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo1, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
                        End If
                    Else
                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo2, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
                        verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo2, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
                    End If

                ElseIf pasada_apert(cuenta, num_part) Then
                    ' As in the per-user branch, only the type changes here and the caller's
                    ' prioridad is passed through.
                    tipo3 = "OPENING HOURS LAST"
                    tipo4 = "APERTURA PASADA DE HORARIO"
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, tipo3, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, tipo4, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If

                    varios_apertura(cuenta, num_part, nom_cuenta, particion)
                    If idioma = "English" Then
                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo3, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
                        If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo3, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "") Then
                        End If
                    Else
                        verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo4, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
                        verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo4, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
                    End If

                Else
                    ' As in the per-user branch, the caller's tipo is kept, so the notifications
                    ' need no language split.
                    If idioma = "English" Then
                        If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) Then
                        End If
                    Else
                        hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, hora_mon, fecha_mon, "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
                    End If

                    varios_apertura(cuenta, num_part, nom_cuenta, particion)
                    verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
                    verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")

                End If
1:
                ' Reached either by the jump from a matched user, with us still open, or by
                ' falling through after an unmatched loop, when us is already Nothing. The Nothing
                ' check covers both cases.
                If Not us Is Nothing Then
                    If us.State > 0 Then
                        us.Close()
                    End If
                    us = Nothing
                End If
            End With
        Catch ex As Exception
            ' On any failure the usuarios recordset is closed if it is open, and then the error is
            ' logged and cleared. No exception reaches the caller.
            If Not us Is Nothing Then
                If us.State > 0 Then
                    us.Close()
                End If
                us = Nothing
            End If
            errors_log(Err.Description.ToString, "Servidor - Module2 - apertura_NT")
            Err.Clear()
        End Try
    End Function


End Module
