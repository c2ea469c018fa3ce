' Polls two queue tables of alert records and turns each row into a multi-line SMS sent through a
' GSM modem on a serial port. puerto_2 and puerto_3 each loop endlessly. On each pass they re-read
' the configuration recordset, take the first row of their own table, delete it, hand the built
' text to a sender for that modem, and then log it to history and the on-screen list. enviar_msg_3
' and enviar_msg_4 cut long text into pieces and write each with the AT+CMGS text-mode command,
' waiting about six seconds after every piece while a picture box shows a lit indicator. The loops
' share the form's connection dbs and the rst_sms_conf recordset.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports ADODB

Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Held at form level rather than inside puerto_2 so the inner Catch can still reach and close
    ''' a recordset left open when a pass throws; reopened on every pass.
    ''' </summary>
    Dim rst_sms_msj2 As ADODB.Recordset
    ''' <summary>
    ''' Same role for sms_msj_3 in puerto_3.
    ''' </summary>
    Dim rst_sms_msj3 As ADODB.Recordset

    ''' <summary>
    ''' Sends txtSMS to numero through SerialPort3 as one, two or three separate SMS and returns
    ''' True once every write has been issued. The modem's replies are discarded, so True says
    ''' nothing about delivery. Any exception is logged and becomes False, and parts already written
    ''' stay sent. Each part blocks for roughly eight seconds: two one-second sleeps plus the
    ''' six-second wait.
    ''' </summary>
    Private Function enviar_msg_3(ByVal numero As String, ByVal txtSMS As String) As Boolean
        Try
            ' Texts of up to 150 characters go out whole in the Else branch; longer ones are cut.
            ' Example, 400 characters: msg_1 = characters 1–150, msg_2 = 151–400 (250 characters),
            ' and because msg_2 is over 150 the three-part path runs.
            If Len(txtSMS) > 150 Then
                Dim msg_1 As String
                Dim msg_2 As String
                msg_1 = Strings.Left(txtSMS, 150)
                ' A length of Len - 150 takes everything after the first 150 characters, so msg_2
                ' is never empty here.
                msg_2 = Mid(txtSMS, 151, (Len(txtSMS) - 150))


                ' msg_2 over 150 means txtSMS is over 300 characters.
                If Len(msg_2) > 150 Then
                    ' Takes the rest of msg_2 after its own first 150 characters, with no upper
                    ' cap. For 400 characters msg_3 = original characters 301–400, while a
                    ' 700-character text gives a 400-character third part.
                    Dim msg_3 As String = Mid(msg_2, 151, (Len(msg_2) - 150))

                    ' AT+CMGS with the number in double quotes (Chr 34) and a carriage return (Chr
                    ' 13) opens a text-mode send; the modem then expects the message body.
                    SerialPort3.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    ' The pause gives the modem time to answer with its prompt before the body
                    ' arrives; the prompt itself is never read.
                    Thread.Sleep(1000)
                    ' Chr(26) is Ctrl-Z, which ends the body and makes the modem transmit.
                    SerialPort3.Write(msg_1 & Chr(26))
                    Thread.Sleep(1000)
                    ' Drops whatever the modem echoed or replied, so the next AT+CMGS starts with
                    ' an empty input buffer and no response is ever checked.
                    SerialPort3.DiscardInBuffer()
                    ' Adding this small fraction of a second and then 6 seconds puts the deadline
                    ' a little over six seconds from now; the same pair is reused for every wait
                    ' in this branch.
                    Dim intervalOfTimeSeg As Double = 1.1574074074074073E-05
                    Dim intervalOfTimeNum As Double = 6
                    Dim tiempofinal As Date = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox7.Image = My.Resources.verde_on

                    ' Busy-wait instead of Sleep: Application.DoEvents keeps processing window
                    ' messages while the clock runs, and the CPU stays busy until the deadline
                    ' passes.
                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox7.Image = My.Resources.verde_off

                    SerialPort3.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    ' The second part is the middle 150 characters, original positions 151–300.
                    SerialPort3.Write(Strings.Left(msg_2, 150) & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort3.DiscardInBuffer()
                    tiempofinal = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox7.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox7.Image = My.Resources.verde_off

                    SerialPort3.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    SerialPort3.Write(msg_3 & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort3.DiscardInBuffer()
                    tiempofinal = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox7.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                Else
                    ' Two-part path for 151 to 300 characters. Example, 200 characters: msg_1 =
                    ' 1–150 and msg_2 = 151–200 (50 characters). The indicator is switched off
                    ' before the first send.
                    PictureBox7.Image = My.Resources.verde_off

                    SerialPort3.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    SerialPort3.Write(msg_1 & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort3.DiscardInBuffer()
                    Dim intervalOfTimeSeg As Double = 1.1574074074074073E-05
                    Dim intervalOfTimeNum As Double = 6
                    Dim tiempofinal As Date = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox7.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox7.Image = My.Resources.verde_off

                    SerialPort3.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    ' msg_2 is at most 150 characters here, so it is sent whole.
                    SerialPort3.Write(msg_2 & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort3.DiscardInBuffer()
                    tiempofinal = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox7.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox7.Image = My.Resources.verde_off

                End If

            Else
                ' Single-part path for 150 characters or fewer. An empty text still sends the
                ' command followed by a bare Ctrl-Z.
                SerialPort3.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                Thread.Sleep(1000)
                SerialPort3.Write(txtSMS & Chr(26))
                Thread.Sleep(1000)
                SerialPort3.DiscardInBuffer()

                Dim intervalOfTimeSeg As Double = 1.1574074074074073E-05
                Dim intervalOfTimeNum As Double = 6
                Dim tiempofinal As Date = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                PictureBox7.Image = My.Resources.verde_on

                While Now <= tiempofinal
                    Application.DoEvents()
                End While
                PictureBox7.Image = My.Resources.verde_off

            End If

            ' Reached only when no write threw.
            Return True

        Catch ex As Exception
            ' In a Catch block the Err object carries the caught exception's description. It is
            ' logged with this function's tag and then cleared.
            errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - enviar_msg_3")
            Err.Clear()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same splitting, timing and return rules as enviar_msg_3, but it writes to SerialPort4 and
    ''' drives PictureBox10. Unlike enviar_msg_3, its two-part path does not switch the indicator
    ''' off before the first send.
    ''' </summary>
    Private Function enviar_msg_4(ByVal numero As String, ByVal txtSMS As String) As Boolean
        Try
            If Len(txtSMS) > 150 Then
                Dim msg_1 As String
                Dim msg_2 As String
                msg_1 = Strings.Left(txtSMS, 150)
                msg_2 = Mid(txtSMS, 151, (Len(txtSMS) - 150))


                ' Over 300 characters: three sends. The third carries every character after
                ' position 300 of the original.
                If Len(msg_2) > 150 Then
                    Dim msg_3 As String = Mid(msg_2, 151, (Len(msg_2) - 150))

                    SerialPort4.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    SerialPort4.Write(msg_1 & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort4.DiscardInBuffer()
                    Dim intervalOfTimeSeg As Double = 1.1574074074074073E-05
                    Dim intervalOfTimeNum As Double = 6
                    Dim tiempofinal As Date = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox10.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox10.Image = My.Resources.verde_off

                    SerialPort4.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    SerialPort4.Write(Strings.Left(msg_2, 150) & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort4.DiscardInBuffer()
                    tiempofinal = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox10.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox10.Image = My.Resources.verde_off

                    SerialPort4.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    SerialPort4.Write(msg_3 & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort4.DiscardInBuffer()
                    tiempofinal = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox10.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox10.Image = My.Resources.verde_off
                Else
                    ' 151–300 characters: two sends, the first 150 characters and then the
                    ' remainder.
                    SerialPort4.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    SerialPort4.Write(msg_1 & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort4.DiscardInBuffer()
                    Dim intervalOfTimeSeg As Double = 1.1574074074074073E-05
                    Dim intervalOfTimeNum As Double = 6
                    Dim tiempofinal As Date = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox10.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox10.Image = My.Resources.verde_off

                    SerialPort4.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                    Thread.Sleep(1000)
                    SerialPort4.Write(msg_2 & Chr(26))
                    Thread.Sleep(1000)
                    SerialPort4.DiscardInBuffer()
                    tiempofinal = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox10.Image = My.Resources.verde_on

                    While Now <= tiempofinal
                        Application.DoEvents()
                    End While
                    PictureBox10.Image = My.Resources.verde_off
                End If
            Else
                ' 150 characters or fewer: one send.
                SerialPort4.Write("AT+CMGS=" & Chr(34) & numero & Chr(34) & Chr(13))
                Thread.Sleep(1000)
                SerialPort4.Write(txtSMS & Chr(26))
                Thread.Sleep(1000)
                SerialPort4.DiscardInBuffer()

                Dim intervalOfTimeSeg As Double = 1.1574074074074073E-05
                Dim intervalOfTimeNum As Double = 6
                Dim tiempofinal As Date = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                PictureBox10.Image = My.Resources.verde_on

                While Now <= tiempofinal
                    Application.DoEvents()
                End While
                PictureBox10.Image = My.Resources.verde_off

            End If

            Return True

        Catch ex As Exception
            ' Failure path mirrors enviar_msg_3: log, clear Err, return False.
            errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - enviar_msg_4")
            Err.Clear()
            Return False
        End Try
    End Function

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' Worker for modem 2 that never returns normally. Each pass handles at most one row of
    ''' sms_msj_2, with no pause between passes except the waits inside the sender.
    ''' </summary>
    Private Sub puerto_2()
        Try
            ' The inner Catch takes every exception from a pass, so the loop is left only if that
            ' handler itself throws.
            While 1
                ' Reset each pass so the history line shows an empty number when the row had none.
                Dim num_sms As String = ""
                Try
                    ' Re-reading the configuration every pass lets changes made elsewhere take
                    ' effect without a restart. If it is empty, the pass does nothing and the loop
                    ' spins again at once.
                    rst_sms_conf.Requery()
                    If Not rst_sms_conf.EOF Then
                        ' When conf_puerto2 returns False, the only action is a notice in the
                        ' list, repeated on every pass.
                        If conf_puerto2(rst_sms_conf) Then
                            Dim id As Double
                            Dim cuenta As String
                            Dim nombre_cuenta As String
                            Dim num_part As String
                            Dim descr_cuenta As String
                            Dim fec_cuenta As String
                            Dim hr_cuenta As String
                            Dim particion As String
                            Dim tipo As String
                            Dim url As String
                            Dim datos As String
                            Dim contador As Integer

                            rst_sms_msj2 = New Recordset
                            ' Only the first row is used; the rest wait for later passes.
                            rst_sms_msj2.Open("select * from sms_msj_2", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)

                            If Not rst_sms_msj2.EOF Then
                                rst_sms_msj2.MoveFirst()
                                ' The id text is converted implicitly to Double under Option
                                ' Strict Off, matching the adDouble parameter used by both
                                ' deletes.
                                id = rst_sms_msj2.Fields("id").Value.ToString

                                ' Rows whose cuenta is "@" are marker rows (see the Else below).
                                ' They are deleted by id and skipped without sending or logging.
                                ' Continue While jumps back after this Close, so the Close at the
                                ' end of the block is not run on a closed recordset.
                                If rst_sms_msj2.Fields("cuenta").Value.ToString = "@" Then
                                    Dim cmd_borrar_vacio As New ADODB.Command
                                    cmd_borrar_vacio.ActiveConnection = dbs
                                    cmd_borrar_vacio.CommandText = "delete from sms_msj_2 where id = ?"
                                    cmd_borrar_vacio.Parameters.Append(cmd_borrar_vacio.CreateParameter("id", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, id))
                                    cmd_borrar_vacio.Execute()
                                    rst_sms_msj2.Close()
                                    Continue While
                                End If
                                cuenta = valida_textbox(rst_sms_msj2.Fields("cuenta").Value.ToString)
                                nombre_cuenta = valida_textbox(rst_sms_msj2.Fields("nom_cuenta").Value.ToString)
                                num_part = valida_textbox(rst_sms_msj2.Fields("num_part").Value.ToString)
                                particion = valida_textbox(rst_sms_msj2.Fields("particion").Value.ToString)
                                tipo = valida_textbox(rst_sms_msj2.Fields("tipo").Value.ToString)
                                descr_cuenta = valida_textbox(rst_sms_msj2.Fields("descripcion").Value.ToString)
                                fec_cuenta = valida_textbox(rst_sms_msj2.Fields("fecha").Value.ToString)
                                hr_cuenta = valida_textbox(rst_sms_msj2.Fields("hora").Value.ToString)
                                url = valida_textbox(rst_sms_msj2.Fields("url").Value.ToString)

                                ' Builds seven CR LF separated lines: a header with the
                                ' configuration's empresa, date - time, account - name, num_part -
                                ' particion, tipo, description and url. Each row field passed
                                ' through valida_textbox first; empresa did not.
                                datos = "ALERTA DE - " & rst_sms_conf.Fields("empresa").Value.ToString & " " & Chr(13) & Chr(10) & fec_cuenta & " - " & hr_cuenta & " " & Chr(13) & Chr(10) & cuenta & " - " & nombre_cuenta & " " & Chr(13) & Chr(10) & num_part & " - " & particion & " " & Chr(13) & Chr(10) & tipo & " " & Chr(13) & Chr(10) & descr_cuenta & " " & Chr(13) & Chr(10) & url

                                Dim cmd_borrar As New ADODB.Command
                                cmd_borrar.ActiveConnection = dbs
                                cmd_borrar.CommandText = "delete from sms_msj_2 where id = ?"
                                cmd_borrar.Parameters.Append(cmd_borrar.CreateParameter("id", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, id))
                                ' The row is deleted before sending, so a send that fails or
                                ' throws leaves nothing to retry, and the alert is gone from the
                                ' queue either way.
                                cmd_borrar.Execute()

                                contador = 0
                                ' Only num_sms1 is used. A null or empty number skips the send,
                                ' but the row is still logged below with an empty number.
                                ' enviar_msg_2's Boolean result is ignored, so a failed send is
                                ' logged like a successful one.
                                If Not IsDBNull(rst_sms_msj2.Fields("num_sms1").Value) Then
                                    If rst_sms_msj2.Fields("num_sms1").Value.ToString <> "" Then
                                        num_sms = rst_sms_msj2.Fields("num_sms1").Value.ToString
                                        enviar_msg_2(rst_sms_msj2.Fields("num_sms1").Value.ToString, valida_textbox(datos))
                                    End If
                                End If

                                ' History and list entries use datos without the second
                                ' valida_textbox pass, stamped with the current date as yyyy-MM-dd
                                ' and the short time.
                                carga_hst_db("Módem 2", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), num_sms & " - " & datos)
                                agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & " " & num_sms & " - " & datos, "Módem 2")
                            Else
                                ' With an empty queue a "@" row is inserted. The next pass reads
                                ' it, deletes it and continues, so an idle loop alternates between
                                ' inserting and deleting that row.
                                dbs.Execute("insert into sms_msj_2(cuenta)values('@')")
                            End If
                            ' Closed every pass because the next pass assigns a new Recordset.
                            rst_sms_msj2.Close()
                        Else
                            agrega_lb("No Está configurado el Puerto 2", "Módem 2")
                        End If
                    End If
                Catch ex As Exception
                    ' State > 0 means the recordset is still open. Closing it here keeps a failed
                    ' pass from leaving it open, and the loop then goes on with the next pass.
                    If rst_sms_msj2 IsNot Nothing AndAlso rst_sms_msj2.State > 0 Then rst_sms_msj2.Close()
                    agrega_lb(ex.Message, "Módem 2")
                    errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - puerto_2")
                    Err.Clear()
                End Try
            End While
        Catch ex As Exception
            agrega_lb(ex.Message, "Módem 2")
            errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - puerto_2")
            Err.Clear()
            ' Waits one second and then calls inicialize_2; this method does not re-enter its own
            ' loop.
            System.Threading.Thread.Sleep(1000)
            inicialize_2()
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as puerto_2 for modem 3: it reads sms_msj_3, checks conf_puerto3, sends through
    ''' enviar_msg_3 and logs under "Módem 3". Its inner Catch does not call Err.Clear.
    ''' </summary>
    Private Sub puerto_3()
        Try
            While 1
                Dim num_sms As String = ""
                Try
                    rst_sms_conf.Requery()
                    If Not rst_sms_conf.EOF Then
                        If conf_puerto3(rst_sms_conf) Then
                            Dim id As Double
                            Dim cuenta As String
                            Dim nombre_cuenta As String
                            Dim num_part As String
                            Dim descr_cuenta As String
                            Dim fec_cuenta As String
                            Dim hr_cuenta As String
                            Dim tipo As String
                            Dim particion As String
                            Dim url As String
                            Dim datos As String
                            Dim contador As Integer

                            rst_sms_msj3 = New Recordset
                            rst_sms_msj3.Open("select * from sms_msj_3", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)

                            If Not rst_sms_msj3.EOF Then
                                rst_sms_msj3.MoveFirst()
                                ' Implicit conversion to Double, as in puerto_2, to match the
                                ' adDouble delete parameter.
                                id = rst_sms_msj3.Fields("id").Value.ToString

                                If rst_sms_msj3.Fields("cuenta").Value.ToString = "@" Then
                                    Dim cmd_borrar_vacio As New ADODB.Command
                                    cmd_borrar_vacio.ActiveConnection = dbs
                                    cmd_borrar_vacio.CommandText = "delete from sms_msj_3 where id = ?"
                                    cmd_borrar_vacio.Parameters.Append(cmd_borrar_vacio.CreateParameter("id", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, id))
                                    cmd_borrar_vacio.Execute()
                                    rst_sms_msj3.Close()
                                    Continue While
                                End If
                                cuenta = valida_textbox(rst_sms_msj3.Fields("cuenta").Value.ToString)
                                nombre_cuenta = valida_textbox(rst_sms_msj3.Fields("nom_cuenta").Value.ToString)
                                num_part = valida_textbox(rst_sms_msj3.Fields("num_part").Value.ToString)
                                particion = valida_textbox(rst_sms_msj3.Fields("particion").Value.ToString)
                                tipo = valida_textbox(rst_sms_msj3.Fields("tipo").Value.ToString)
                                descr_cuenta = valida_textbox(rst_sms_msj3.Fields("descripcion").Value.ToString)
                                fec_cuenta = valida_textbox(rst_sms_msj3.Fields("fecha").Value.ToString)
                                hr_cuenta = valida_textbox(rst_sms_msj3.Fields("hora").Value.ToString)
                                url = valida_textbox(rst_sms_msj3.Fields("url").Value.ToString)

                                datos = "ALERTA DE - " & rst_sms_conf.Fields("empresa").Value.ToString & " " & Chr(13) & Chr(10) & fec_cuenta & " - " & hr_cuenta & " " & Chr(13) & Chr(10) & cuenta & " - " & nombre_cuenta & " " & Chr(13) & Chr(10) & num_part & " - " & particion & " " & Chr(13) & Chr(10) & tipo & " " & Chr(13) & Chr(10) & descr_cuenta & " " & Chr(13) & Chr(10) & url

                                Dim cmd_borrar As New ADODB.Command
                                cmd_borrar.ActiveConnection = dbs
                                cmd_borrar.CommandText = "delete from sms_msj_3 where id = ?"
                                cmd_borrar.Parameters.Append(cmd_borrar.CreateParameter("id", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, id))
                                ' Deleted before sending, so a failed send is not retried.
                                cmd_borrar.Execute()

                                contador = 0
                                If Not IsDBNull(rst_sms_msj3.Fields("num_sms1").Value) Then
                                    If rst_sms_msj3.Fields("num_sms1").Value.ToString <> "" Then
                                        num_sms = rst_sms_msj3.Fields("num_sms1").Value.ToString
                                        ' enviar_msg_3 splits the text and blocks this loop for
                                        ' its waits; its result is ignored, as in puerto_2.
                                        enviar_msg_3(rst_sms_msj3.Fields("num_sms1").Value.ToString, valida_textbox(datos))
                                    End If
                                End If

                                carga_hst_db("Módem 3", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), num_sms & " - " & datos)
                                agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & " " & num_sms & " - " & datos, "Módem 3")
                            Else
                                ' Same marker-row cycle as puerto_2: the inserted "@" row is
                                ' deleted on the next pass.
                                dbs.Execute("insert into sms_msj_3(cuenta)values('@')")
                            End If
                            rst_sms_msj3.Close()
                        Else
                            agrega_lb("No Está configurado el Puerto 3", "Módem 3")
                        End If
                    End If
                Catch ex As Exception
                    ' Closes a recordset left open by the failed pass before the loop continues.
                    If rst_sms_msj3 IsNot Nothing AndAlso rst_sms_msj3.State > 0 Then rst_sms_msj3.Close()
                    agrega_lb(ex.Message, "Módem 3")
                    errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - puerto_3")
                End Try
            End While
        Catch ex As Exception
            agrega_lb(ex.Message, "Módem 3")
            errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - puerto_3")
            Err.Clear()
            System.Threading.Thread.Sleep(1000)
            ' Called after a one-second pause, once the loop has been left by an exception
            ' escaping the inner handler.
            inicialize_3()
        End Try
    End Sub

End Class
