Partial Public Class frm_rec_serial
    Inherits System.Windows.Forms.Form

    Friend WithEvents SerialPort5 As System.IO.Ports.SerialPort

    ''' <summary>
    ''' Handles a message on port 5. DataReceived is raised on a thread other than the form's, so
    ''' the text for the list is passed to escribe_lb_SERIAL on a separate thread. Each stored row gets
    ''' canal 'S5' and a tipo that names the profile: 1 surgard, 3 fbi, 5 d6500, 7 sia, 2 ademco, 4
    ''' silent.
    ''' </summary>
    Private Sub SerialPort5_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort5.DataReceived

        'Se la operazione richiede l'accesso a un thread con interfaccia utente (un thread diverso dal thread che ha creato il controllo), si sposta la chiamata su di un thread con interfaccia utente utilizzando il metodo Invoke.

        'Comportamento:
        '1. Nel leggere un carattere, non riesce a trovare il carattere di terminazione  fa una insert nella tabelle receiber_serial di tutto ci che ha letto nel buffer

        Try
            ' The 300 ms pause lets more of the message reach the buffer before reading starts.
            Threading.Thread.Sleep(300)
            Dim data5 As String
            ' The settings row is read again on every event, so a change of profile takes effect
            ' without reopening the form.
            rst_serial.Requery()
            If rst_serial.EOF = False Then
                ' A profile is active only when its flag is non-null, non-empty and not False. The
                ' first active flag in the order surgard5, fbi5, d65005, sia5, ademco5, Silent5
                ' decides how the port is read.
                If Not IsDBNull(rst_serial.Fields.Item("surgard5").Value()) AndAlso rst_serial.Fields("surgard5").Value().ToString <> "" AndAlso Not rst_serial.Fields("surgard5").Value = False Then
                    'PORTA SERIALE DEFINITA 
                    Try
                        'Carattere CHR(6) (ACK)
                        'Rileva eventuali pacchetti ricevuti sulla seriale
                        'Visualizza cosa arriva (VB)

                        If SerialPort5.BytesToRead() > 0 Then
                            data5 = ""
                            'Chiede n caratteri in attesa di ricevere il carattere 20

                            Do Until False
                                ' The For only reads in chunks of 21; the outer loop checks for
                                ' the terminator again, so reading goes on until the terminator or
                                ' the cap. ReadChar blocks, and if the port read fails the
                                ' exception reaches the Catch below.
                                For int_inc = 1 To 21
                                    data5 = data5 & Chr(SerialPort5.ReadChar())
                                    'Si  fermato sul carattere 20
                                    If InStr(data5, Chr(20)) > 0 Then Exit For
                                    ' A message is capped at 501 characters: the jump leaves the
                                    ' loop with what was read so far, and that text is still
                                    ' validated and acknowledged.
                                    If Len(data5) > 500 Then GoTo edwin5
                                Next
                                'Si  fermato perch ci sono 21 carattere e NON ha trovato il carattere 20
                                If InStr(data5, Chr(20)) > 0 Then Exit Do
                            Loop
edwin5:
                            'Se finito di leggere sulla porta e ha rilevato un pacchetto inserisce una insert sulla tabella receiber_serial 
                            If valida_code(data5) Then
                                ' Single quotes are doubled so the frame stays inside the SQL
                                ' string literal.
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + Replace(data5, "'", "''") + "','" + CStr(1) + "','S5')")
                                ' Inicia el thread de consulta.
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(data5)
                            End If
                            ' The ACK is sent whether or not valida_code accepted the frame.
                            SerialPort5.Write(Chr(6))
                            ' contador_serial5 returns to 0 after every completed read on this
                            ' port, even when the frame was rejected.
                            contador_serial5 = 0
                        End If
                    Catch ex As Exception
                        ' A frame not stored is not acknowledged, so the panel sends it again.
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port5_Datareceibed")
                        Err.Clear()
                        conf_puerto5()
                    End Try

                ElseIf Not IsDBNull(rst_serial.Fields.Item("fbi5").Value()) AndAlso rst_serial.Fields("fbi5").Value().ToString <> "" AndAlso Not rst_serial.Fields("fbi5").Value = False Then
                    Try
                        'Carattere CHR(6)
                        'Rileva eventuali pacchetti ricevuti sulla seriale
                        'Visualizza cosa arriva (VB)

                        If SerialPort5.BytesToRead() > 0 Then
                            ' This profile reads up to CR and never sends an ACK, not even on
                            ' error.
                            data5 = ""
                            'Chiede n caratteri in attesa di ricevere il carattere 13
                            'Non deve mandare il carattere ACK
                            Do Until False
                                For int_inc = 1 To 21
                                    data5 = data5 & Chr(SerialPort5.ReadChar())
                                    'Si  fermato sul CR
                                    If InStr(data5, Chr(13)) > 0 Then Exit For
                                    If Len(data5) > 500 Then GoTo fbi_5
                                Next
                                'Si  fermato perch ci sono 21 carattere e NON ha trovato il carattere 13
                                If InStr(data5, Chr(13)) > 0 Then Exit Do
                            Loop
fbi_5:
                            'Se finito di leggere sulla porta e ha rilevato un pacchetto inserisce una insert sulla tabella receiber_serial 
                            If valida_code(data5) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + Replace(data5, "'", "''") + "','" + CStr(3) + "','S5')")
                                ' Inicia el thread de consulta.
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(data5)
                            End If
                            contador_serial5 = 0
                        End If
                    Catch ex As Exception
                        Err.Clear()
                        conf_puerto5()
                    End Try

                ElseIf Not IsDBNull(rst_serial.Fields.Item("d65005").Value()) AndAlso rst_serial.Fields("d65005").Value().ToString <> "" AndAlso Not rst_serial.Fields("d65005").Value = False Then
                    Try
                        If SerialPort5.BytesToRead() > 0 Then
                            data5 = ""
                            'Chiede n caratteri in attesa di ricevere il carattere 20

                            Do Until False
                                For int_inc = 1 To 21
                                    data5 = data5 & Chr(SerialPort5.ReadChar())
                                    'Si  fermato sul carattere 20
                                    If InStr(data5, Chr(20)) > 0 Then Exit For
                                    If Len(data5) > 500 Then GoTo edwin5_d65005
                                Next
                                'Si  fermato perch ci sono 21 carattere e NON ha trovato il carattere 20
                                If InStr(data5, Chr(20)) > 0 Then Exit Do
                            Loop
edwin5_d65005:
                            'Se finito di leggere sulla porta e ha rilevato un pacchetto inserisce una insert sulla tabella receiber_serial 
                            If valida_code(data5) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + Replace(data5, "'", "''") + "','" + CStr(5) + "','S5')")
                                ' Inicia el thread de consulta.
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(data5)
                            End If
                            SerialPort5.Write(Chr(6))
                            contador_serial5 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port5_Datareceibed")
                        Err.Clear()
                        conf_puerto5()
                    End Try

                ElseIf Not IsDBNull(rst_serial.Fields.Item("sia5").Value()) AndAlso rst_serial.Fields("sia5").Value().ToString <> "" AndAlso Not rst_serial.Fields("sia5").Value = False Then
                    Try
                        If SerialPort5.BytesToRead() > 0 Then
                            data5 = ""
                            'NON chiede caratteri in attesa di ricevere il carattere 13
                            'Inserisce in trema tutto ci che ha ricevuto sulla porta
                            Do Until False
                                For int_inc = 1 To 21
                                    data5 = data5 & Chr(SerialPort5.ReadChar())
                                    'Si  fermato sul carattere 19
                                    If InStr(data5, Chr(19)) > 0 Then Exit For
                                    If Len(data5) > 500 Then GoTo sia_5
                                Next
                                'Si  fermato perch ci sono 21 carattere e NON ha trovato il carattere 19
                                If InStr(data5, Chr(19)) > 0 Then Exit Do
                            Loop
                            'Verifica se il pacchetto SIA se tipo "SIA":
                            'se trama  vuota legge sulla porta e si cicla fino a rilevare una trama
                            'se ricevi una trama di tipo "SIA" e la invia ad una routine che lavora sulla trama e ne sviluppa la risposta.
                            'Se in 10 secoddi non ha ricevuto una connessione SIA inserisce una annotazione sulla tabella receiber_serial
                            'trama='@',tipo,canal per evidenziare che non  arrivato il polling quindi la lettura dell'orologio del sistema
                            If trama_sia(data5) Then
                                ' A frame recognised by trama_sia is answered with the reply built
                                ' by trama_sia1 and the handler returns, so it is never stored or
                                ' shown.
                                SerialPort5.Write(trama_sia1(data5))
                                contador_serial5 = 0
                                contador += 1
                                ' contador is shared with the Silent branch, so SIA polls and
                                ' Silent heartbeats advance the same count; on the 11th poll one
                                ' '@' row of tipo 7 is stored and the count restarts.
                                If contador > 10 Then
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + "@" + "','" + CStr(7) + "','S5')")
                                    contador = 0
                                End If
                                Exit Sub
                            End If
' The 500-character overflow jumps here, skipping the trama_sia check, so an oversized buffer
' always goes through valida_code.
sia_5:
                            'Se finito di leggere sulla porta e ha rilevato un pacchetto inserisce una insert sulla tabella receiber_serial 
                            If valida_code(data5) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + Replace(data5, "'", "''") + "','" + CStr(7) + "','S5')")
                                'Scrive sul listbox
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(data5)
                            End If
                            ' The SIA reply is sent whether or not valida_code accepted the frame;
                            ' this profile never sends a bare Chr(6).
                            SerialPort5.Write(trama_sia1(data5))
                            contador_serial5 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port5_Datareceibed")
                        Err.Clear()
                        conf_puerto5()
                    End Try

                ElseIf Not IsDBNull(rst_serial.Fields.Item("ademco5").Value()) AndAlso rst_serial.Fields("ademco5").Value().ToString <> "" AndAlso Not rst_serial.Fields("ademco5").Value = False Then
                    Try
                        If SerialPort5.BytesToRead() > 0 Then
                            data5 = ""
                            'Chiede n caratteri in attesa di ricevere il carattere 13
                            Do Until False
                                For int_inc = 1 To 21
                                    data5 = data5 & Chr(SerialPort5.ReadChar())
                                    'Si  fermato sul CR
                                    If InStr(data5, Chr(13)) > 0 Then Exit For
                                    If Len(data5) > 500 Then GoTo ademco_5
                                Next
                                'Si  fermato perch ci sono 21 carattere e NON ha trovato il carattere 13
                                If InStr(data5, Chr(13)) > 0 Then Exit Do
                            Loop
ademco_5:
                            'Se finito di leggere sulla porta e ha rilevato un pacchetto inserisce una insert sulla tabella receiber_serial 
                            If valida_code(data5) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + Replace(data5, "'", "''") + "','" + CStr(2) + "','S5')")
                                'Scrive sul listbox
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(data5)
                            End If
                            SerialPort5.Write(Chr(6))
                            contador_serial5 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port5_Datareceibed")
                        Err.Clear()
                        conf_puerto5()
                    End Try

                ElseIf Not IsDBNull(rst_serial.Fields.Item("Silent5").Value()) AndAlso rst_serial.Fields("Silent5").Value().ToString <> "" AndAlso Not rst_serial.Fields("Silent5").Value = False Then
                    Try
                        If SerialPort5.BytesToRead() > 0 Then
                            data5 = ""
                            'Chiede n caratteri in attesa di ricevere il carattere 13
                            Dim caracter As String
                            Do Until False
                                For int_inc = 1 To 21
                                    ' Double quotes become '*' and single quotes and '{' are
                                    ' dropped as each character is read, so this profile stores no
                                    ' quote characters at all.
                                    caracter = Chr(SerialPort5.ReadChar())
                                    If caracter = Chr(34) Then
                                        caracter = "*"
                                    ElseIf caracter = Chr(39) Then
                                        caracter = ""
                                    ElseIf caracter = Chr(123) Then
                                        caracter = ""
                                    End If
                                    data5 = data5 & caracter
                                    'Si  fermato sul CR
                                    If InStr(data5, Chr(13)) > 0 Then Exit For
                                    If Len(data5) > 500 Then GoTo silent_5
                                Next
                                'Si  fermato perch ci sono 21 carattere e NON ha trovato il carattere 13
                                If InStr(data5, Chr(13)) > 0 Then Exit Do
                            Loop
                            ' A heartbeat from heart_b is acknowledged and counted but never
                            ' stored or listed; on the 11th one a single '@' row of tipo 4 is
                            ' stored.
                            If heart_b(data5) Then
                                SerialPort5.Write(Chr(6))
                                contador_serial5 = 0
                                contador += 1
                                'Una volta al minuto inserisce una segnalazione
                                'ritengo vericica la connessione
                                If contador > 10 Then
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + "@" + "','" + CStr(4) + "','S5')")
                                    contador = 0
                                End If
                                Exit Sub
                            End If
' The overflow jump also lands here and skips the heartbeat check.
silent_5:
                            'Se finito di leggere sulla porta e ha rilevato un pacchetto inserisce una insert sulla tabella receiber_serial 
                            If valida_code(data5) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" + Replace(data5, "'", "''") + "','" + CStr(4) + "','S5')")
                                'Scrive sul listbox
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(data5)
                            End If
                            SerialPort5.Write(Chr(6))
                            contador_serial5 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port5_Datareceibed")
                        Err.Clear()
                        conf_puerto5()
                    End Try
                End If
            End If

        Catch ex As Exception
            ' Any failure outside the profile blocks, including reading the settings row,
            ' reconfigures the port, puts a line with the date, time and message in the list, and
            ' writes an entry to the error log.
            Err.Clear()
            conf_puerto5()
            thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf escribe_lb_SERIAL)
            thread_escribe_lb_SERIAL.Start(FormatDateTime(Now(), DateFormat.ShortDate) + " " + FormatDateTime(Now(), DateFormat.LongTime) + " " + ex.Message)
            errors_log(ex.Message, "Receiber - frm_rec_serial - Serial_port5_Datareceibed")
            Err.Clear()
        End Try

    End Sub
End Class
