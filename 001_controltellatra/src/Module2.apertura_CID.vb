' Processes an incoming opening event for an account partition. apertura_CID first tries to
' attribute the event to a row in usuarios matched through us_zn1_id, and otherwise uses the
' caller's descripcion. In both cases it classifies the opening as after hours, past hours or
' ordinary, takes English or Spanish labels from idioma, and writes the event through temp_dat_id
' or hist_dat_id. Every recorded path then calls varios_apertura to mark the partition open, then
' sends single and group notifications. Both functions share the connection dbs and the globals
' fecha_mon and hora_mon.
Option Strict Off
Option Explicit On
Partial Module Module2
	
	''' <summary>
	''' codigo and canal are joined into "codigo - (canal)", and the name is joined into "name -
	''' (us_zn)". Any error is logged through errors_log and swallowed, so the caller never sees an
	''' exception.
	''' </summary>
	Public Function apertura_CID(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal tipo As String, ByVal prioridad As Integer, ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal num_est As String, ByVal canal As String, ByVal procedimiento As String, ByVal receptor As String, ByVal linea As String, ByVal codigo_SIA As String, ByVal id_bosh As Integer) As Boolean
		Dim rs1 As New ADODB.Recordset
		Dim rs_desh As ADODB.Recordset
		Try
			' A zero or non-numeric us_zn falls back to id_bosh. For example, us_zn "0" or "" (Val
			' gives 0) with id_bosh 17 becomes "17", and that value appears in every description
			' and notification below. If id_bosh is 0 or negative, us_zn stays as given.
			If Val(us_zn) = 0 And id_bosh > 0 Then
				us_zn = CStr(id_bosh)
			End If
			' Loads every user for this account and partition, with sql_texto applied to both
			' inputs. The recordset stays open until the post-loop cleanup or the salir label.
			rs1.Open("select * from usuarios where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
			' The user lookup only runs when codigo_SIA is shorter than three characters (empty
			' included) and verifica_evento accepts codigo and tipo. Otherwise control goes
			' straight to the description-based handling at fuera_pos.
			If Len(codigo_SIA) < 3 Then
				If verifica_evento(codigo, tipo) = True Then
					Do While rs1.EOF = False
						' us_zn1_id decides whether this user row corresponds to us_zn. CInt
						' throws on a non-numeric usr value; the Catch then logs it, and the
						' description-based fallback never runs for this event.
						If us_zn1_id(CInt(rs1.Fields("usr").Value.ToString), us_zn) = True Then
							' The after-hours check comes first, so an opening that would also
							' pass pasada_apert is recorded only as after hours. In this branch
							' the priority is fixed at 2, whatever prioridad the caller passed.
							Dim fuera As Boolean = fuera_apert(cuenta, num_part)
							If fuera = True Then
								Dim name_open_out As String = "OPENING AFTER HOURS"
								Dim name_d_open_out As String = "APERTURA FUERA DE HORARIO"
								rs_desh = New ADODB.Recordset
								' An empty result means num_est has no row in deshabilita_est,
								' which selects temp_dat_id with flag "O". An existing row instead
								' writes directly to hist_dat_id with the automatic-dispatch note
								' and the current hora_mon and fecha_mon.
								rs_desh.Open("select * from deshabilita_est where numero = '" & sql_texto(num_est) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
								If rs_desh.EOF = True Then
									If idioma = "English" Then
										If temp_dat_id(cuenta, nom_cuenta, particion, name_open_out, 2, codigo & " - (" & canal & ")", rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea) = True Then
										End If
									Else
										temp_dat_id(cuenta, nom_cuenta, particion, name_d_open_out, 2, codigo & " - (" & canal & ")", rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea)
									End If
									' varios_apertura runs after the event is written in both
									' deshabilita_est cases. The partition's open state is
									' therefore updated whichever routine took the event.
									Dim ap As Boolean = varios_apertura(cuenta, num_part, nom_cuenta, particion)
									If ap = True Then
									End If
								Else
									If idioma = "English" Then
										' CDate throws if hora_mon or fecha_mon cannot be parsed
										' as a date. That sends control to the Catch before
										' varios_apertura and the notifications run.
										If hist_dat_id(cuenta, num_part, codigo, name_open_out, 2, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
										End If
									Else
										hist_dat_id(cuenta, num_part, codigo, name_d_open_out, 2, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
									End If
									varios_apertura(cuenta, num_part, nom_cuenta, particion)
								End If
								' rs_desh is closed before the notifications go out. If anything
								' above threw, the Catch closes it instead.
								rs_desh.Close()
								If idioma = "English" Then
									' Notifications are sent whether or not num_est is in
									' deshabilita_est. Priority is passed as "2" to match the
									' fixed priority used for the event record.
									verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_open_out, "2", codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
									If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_open_out, "2", codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "") = True Then
									End If
								Else
									verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_open_out, "2", codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
									verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_open_out, "2", codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
								End If
							Else
								' The past-hours case is only checked when the opening is not
								' after hours. It follows the same structure but keeps the
								' caller's prioridad.
								Dim pasada As Boolean = pasada_apert(cuenta, num_part)
								If pasada = True Then
									Dim name_p_open_out As String = "OPENING HOURS LAST"
									Dim name_d_p_open_out As String = "APERTURA PASADA DE HORARIO"
									rs_desh = New ADODB.Recordset
									rs_desh.Open("select * from deshabilita_est where numero = '" & sql_texto(num_est) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
									If rs_desh.EOF = True Then
										If idioma = "English" Then
											If temp_dat_id(cuenta, nom_cuenta, particion, name_p_open_out, prioridad, codigo & " - (" & canal & ")", rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea) = True Then
											End If
										Else
											temp_dat_id(cuenta, nom_cuenta, particion, name_d_p_open_out, prioridad, codigo & " - (" & canal & ")", rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea)
										End If
										Dim ap As Boolean = varios_apertura(cuenta, num_part, nom_cuenta, particion)
										If ap = True Then
										End If
									Else
										If idioma = "English" Then
											If hist_dat_id(cuenta, num_part, codigo, name_p_open_out, prioridad, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
											End If
										Else
											hist_dat_id(cuenta, num_part, codigo, name_d_p_open_out, prioridad, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
										End If
										varios_apertura(cuenta, num_part, nom_cuenta, particion)
									End If
									rs_desh.Close()
									If idioma = "English" Then
										verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_p_open_out, prioridad, codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
										If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_p_open_out, prioridad, codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "") = True Then
										End If
									Else
										verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_p_open_out, prioridad, codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
										verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_p_open_out, prioridad, codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
									End If
								Else
									' For an ordinary opening, the caller's tipo is the event name
									' and is not translated, so each routine is called once rather
									' than once per language.
									rs_desh = New ADODB.Recordset
									rs_desh.Open("select * from deshabilita_est where numero = '" & sql_texto(num_est) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
									If rs_desh.EOF = True Then
										temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea)
										Dim ap As Boolean = varios_apertura(cuenta, num_part, nom_cuenta, particion)
										If ap = True Then
										End If
									Else
										If idioma = "English" Then
											If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
											End If
										Else
											hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
										End If
										varios_apertura(cuenta, num_part, nom_cuenta, particion)
									End If
									rs_desh.Close()
									verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
									verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, rs1.Fields("nombre").Value.ToString & " - (" & us_zn & ")", num_part, us_zn, "", "")
								End If
							End If
							' Only the first matching user is processed. The jump skips the
							' remaining rows and the description-based handling, and rs1 is closed
							' at salir.
							GoTo salir
						Else
							' Non-matching rows advance the cursor; if no row matches, the loop
							' ends at EOF.
							rs1.MoveNext()
						End If
					Loop
					' No user matched, so rs1 is released and set to Nothing here and the salir
					' cleanup skips it. Execution then continues into the description-based
					' handling.
					If Not rs1 Is Nothing Then
						If rs1.State > 0 Then
							rs1.Close()
						End If
						rs1 = Nothing
					End If
				End If
			End If
			' This fallback is reached when no user matched, when codigo_SIA has three or more
			' characters, or when verifica_evento rejects the event. It repeats the three-way
			' classification using descripcion instead of the user's nombre.
			Dim fuera_pos As Boolean = fuera_apert(cuenta, num_part)
			If fuera_pos = True Then
				Dim name_open_out As String = "OPENING AFTER HOURS"
				Dim name_d_open_out As String = "APERTURA FUERA DE HORARIO"
				rs_desh = New ADODB.Recordset
				rs_desh.Open("select * from deshabilita_est where numero = '" & sql_texto(num_est) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
				If rs_desh.EOF = True Then
					If idioma = "English" Then
						' The event text here is descripcion plus us_zn. For example, "Front door"
						' with us_zn "17" gives "Front door - (17)".
						If temp_dat_id(cuenta, nom_cuenta, particion, name_open_out, 2, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea) = True Then
						End If
					Else
						temp_dat_id(cuenta, nom_cuenta, particion, name_d_open_out, 2, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea)
					End If
					Dim ap As Boolean = varios_apertura(cuenta, num_part, nom_cuenta, particion)
					If ap = True Then
					End If
				Else
					If idioma = "English" Then
						If hist_dat_id(cuenta, num_part, codigo, name_open_out, 2, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
						End If
					Else
						hist_dat_id(cuenta, num_part, codigo, name_d_open_out, 2, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
					End If
					varios_apertura(cuenta, num_part, nom_cuenta, particion)
				End If
				rs_desh.Close()
				If idioma = "English" Then
					verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_open_out, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
					If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_open_out, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "") = True Then
					End If
				Else
					verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_open_out, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
					verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_open_out, "2", codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
				End If
			Else
				Dim pasada As Boolean = pasada_apert(cuenta, num_part)
				If pasada = True Then
					Dim name_p_open_out As String = "OPENING HOURS LAST"
					Dim name_d_p_open_out As String = "APERTURA PASADA DE HORARIO"
					rs_desh = New ADODB.Recordset
					rs_desh.Open("select * from deshabilita_est where numero = '" & sql_texto(num_est) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
					If rs_desh.EOF = True Then
						If idioma = "English" Then
							If temp_dat_id(cuenta, nom_cuenta, particion, name_p_open_out, prioridad, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea) = True Then
							End If
						Else
							temp_dat_id(cuenta, nom_cuenta, particion, name_d_p_open_out, prioridad, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea)
						End If
						Dim ap As Boolean = varios_apertura(cuenta, num_part, nom_cuenta, particion)
						If ap = True Then
						End If
					Else
						If idioma = "English" Then
							If hist_dat_id(cuenta, num_part, codigo, name_p_open_out, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
							End If
						Else
							hist_dat_id(cuenta, num_part, codigo, name_d_p_open_out, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
						End If
						varios_apertura(cuenta, num_part, nom_cuenta, particion)
					End If
					rs_desh.Close()
					If idioma = "English" Then
						verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_p_open_out, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
						If verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_p_open_out, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "") = True Then
						End If
					Else
						verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_p_open_out, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
						verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, name_d_p_open_out, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
					End If
				Else
					rs_desh = New ADODB.Recordset
					rs_desh.Open("select * from deshabilita_est where numero = '" & sql_texto(num_est) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
					If rs_desh.EOF = True Then
						temp_dat_id(cuenta, nom_cuenta, particion, tipo, prioridad, codigo & " - (" & canal & ")", descripcion & " - (" & us_zn & ")", num_part, num_est, "O", procedimiento, receptor, linea)
						Dim ap As Boolean = varios_apertura(cuenta, num_part, nom_cuenta, particion)
						If ap = True Then
						End If
					Else
						If idioma = "English" Then
							If hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), " Automatic Dispatch System - No Procedure Selected Event", receptor, linea) = True Then
							End If
						Else
							hist_dat_id(cuenta, num_part, codigo, tipo, prioridad, descripcion & " - (" & us_zn & ")", nom_cuenta, particion, CDate(hora_mon), CDate(fecha_mon), "Despacho Automático del Sistema - Sin Trámite de Evento Seleccionado", receptor, linea)
						End If
						varios_apertura(cuenta, num_part, nom_cuenta, particion)
					End If
					rs_desh.Close()
					verifica_single_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
					verifica_group_sms_mail_notify(cuenta, nom_cuenta, particion, tipo, prioridad, codigo, descripcion & " - (" & us_zn & ")", num_part, us_zn, "", "")
				End If
			End If
' Both the matched-user jump and the end of the fallback path arrive here. rs1 is closed only if
' it still exists and is open, because the no-match path has already set it to Nothing.
salir:
			If Not rs1 Is Nothing Then
				If rs1.State > 0 Then
					rs1.Close()
				End If
				rs1 = Nothing
			End If
		Catch ex As Exception
			' Depending on where the failure happened, either recordset may be Nothing, closed or
			' open, so each is checked before Close.
			If Not rs1 Is Nothing Then
				If rs1.State > 0 Then
					rs1.Close()
				End If
				rs1 = Nothing
			End If
			If rs_desh IsNot Nothing AndAlso rs_desh.State > 0 Then rs_desh.Close()
			' The error is logged under this function's name and not rethrown, so the result
			' returns with whatever records were written before the failure.
			errors_log(Err.Description.ToString, "Servidor - Module2 - apertura_CID")
			Err.Clear()
		End Try
	End Function
	''' <summary>
	''' Marks the account partition as opened. It updates or inserts apertura, clears the close flag
	''' in cierre and horario where rows exist, calls elim_tmp with three fixed codes, and restarts
	''' the auto-test for non-synchronous autotest rows. Each statement runs on its own, so a
	''' failure partway leaves the earlier updates in place.
	''' </summary>
	Private Function varios_apertura(ByVal cuenta As String, ByVal num_part As String, ByVal nom_cuenta As String, ByVal particion As String) As Boolean
		Dim rs As New ADODB.Recordset
		Dim rs_2 As New ADODB.Recordset
		Dim rs_3 As New ADODB.Recordset
		Dim rs_4 As New ADODB.Recordset
		Try
			rs = New ADODB.Recordset
			' This lookup only decides between update and insert. A repeated opening for the same
			' account and partition updates the existing rows rather than adding another.
			rs.Open("select cuenta_mst,num_part from apertura where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
			If rs.EOF = False Then
				' The date and time come from the globals fecha_mon and hora_mon, the same values
				' apertura_CID uses for its event records.
				dbs.Execute("update apertura set apertura = '1', fecha = '" & fecha_mon & "', hora = '" & hora_mon & "' where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'")
			Else
				' The insert also stores nom_cuenta and particion, which the update branch leaves
				' unchanged.
				dbs.Execute("insert into apertura (cuenta_mst,num_part,apertura,nom_cuenta,particion,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(num_part) & "','1','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & fecha_mon & "','" & hora_mon & "')")
			End If
			rs.Close()
			rs = Nothing
			rs_2 = New ADODB.Recordset
			rs_2.Open("select cuenta_mst,num_part from cierre where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
			' cierre rows are only updated, never created, so a partition without one is left as
			' it is. The same holds for horario below.
			If rs_2.EOF = False Then
				dbs.Execute("update cierre set cierre = '0' where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'")
			End If
			rs_2.Close()
			rs_2 = Nothing
			rs_3 = New ADODB.Recordset
			rs_3.Open("select cuenta_mst,num_part from horario where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
			If rs_3.EOF = False Then
				dbs.Execute("update horario set apertura = '1', cierre = '0' where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'")
			End If
			rs_3.Close()
			rs_3 = Nothing
			' elim_tmp runs after the state tables are updated and before the autotest reset, with
			' the account, partition and three fixed codes.
			elim_tmp(cuenta, num_part, nom_cuenta, particion, "APNR", "RPAP", "CINB")
			rs_4 = New ADODB.Recordset
			rs_4.Open("select * from autotest where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
			If rs_4.EOF = False Then
				' A NULL sincronico skips the reset, and so does True. Only an explicit False
				' restarts the test.
				If Not IsDBNull(rs_4.Fields("sincronico").Value) Then
					If rs_4.Fields("sincronico").Value = False Then
						' This update uses the machine clock rather than fecha_mon and hora_mon.
						' The time is written in the system's long-time format and the date as
						' dd/MM/yyyy.
						dbs.Execute("update autotest set temp1 = '0', hor_ini = '" & FormatDateTime(Now(), DateFormat.LongTime) & "', fecha = '" & Format(Now, "dd/MM/yyyy") & "' where cuenta_mst = '" & sql_texto(cuenta) & "' and num_part = '" & sql_texto(num_part) & "'")
					End If
				End If
			End If
			rs_4.Close()
			rs_4 = Nothing
		Catch ex As Exception
			' Each recordset is set to Nothing once it is done with, so that is checked first.
			If rs IsNot Nothing AndAlso rs.State > 0 Then
				rs.Close()
			End If
			If rs_2 IsNot Nothing AndAlso rs_2.State > 0 Then
				rs_2.Close()
			End If
			If rs_3 IsNot Nothing AndAlso rs_3.State > 0 Then
				rs_3.Close()
			End If
			If rs_4 IsNot Nothing AndAlso rs_4.State > 0 Then
				rs_4.Close()
			End If
			' The error is logged under this function's name and not rethrown, so apertura_CID
			' carries on to its notifications.
			errors_log(Err.Description.ToString, "Servidor - Module2 - varios_apertura")
			Err.Clear()
		End Try
	End Function
End Module
