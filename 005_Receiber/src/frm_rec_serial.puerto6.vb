' Reads alarm frames arriving on serial port 6 and stores them in the receiber_serial table with
' canal 'S6'. On each DataReceived event the handler waits, rereads the rst_serial settings row
' and uses the first protocol flag that is set, in the order surgard6, fbi6, d65006, sia6,
' ademco6, Silent6. That flag fixes the frame terminator, the tipo code passed to inserta_trama_s6
' and the reply written back. Frames that pass valida_code are inserted and handed to
' escribe_lb_SERIAL on a new thread. SIA and Silent heartbeats are answered without being stored,
' and contador_serial6 is reset after each handled frame and incremented when the event fails
' outside a branch.
Imports System.Threading
Imports System.Security.Cryptography

Partial Public Class frm_rec_serial
    Inherits Form

    ''' <summary>
    ''' Declared WithEvents so the Handles clause on SerialPort6_DataReceived binds to its
    ''' DataReceived event, which SerialPort raises on a secondary thread rather than the form's
    ''' thread.
    ''' </summary>
    Friend WithEvents SerialPort6 As System.IO.Ports.SerialPort


    Private Sub SerialPort6_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort6.DataReceived
        Try
            Dim trama6, caracter As String
            Dim i As Integer

            ' The pause lets more of the frame arrive before reading starts; ReadChar below still
            ' blocks for bytes that come later.
            Threading.Thread.Sleep(300)
            ' Requery reloads the settings, so a protocol change in the table applies from the
            ' next event; only the current row's flags are read.
            rst_serial.Requery()
            ' With no settings row nothing is read and the bytes stay in the port buffer.
            If rst_serial.EOF = False Then

                ' A flag counts as set when it is not null, not empty and not False; because the
                ' branches are tested in order, only the first set flag is used.
                If rst_serial.Fields.Item("surgard6").Value IsNot DBNull.Value AndAlso rst_serial.Fields.Item("surgard6").Value.ToString <> "" AndAlso Not rst_serial.Fields.Item("surgard6").Value = False Then
                    Try
                        With SerialPort6
                            ' An event that finds the buffer already drained reads nothing and
                            ' writes no reply.
                            If .BytesToRead > 0 Then
                                trama6 = ""
                                Do
                                    ' The limit of 21 only restarts the inner count; the Do loop
                                    ' keeps reading one character at a time until Chr(20) appears,
                                    ' so longer frames are still read whole.
                                    For i = 1 To 21
                                        trama6 = trama6 & Chr(SerialPort6.ReadChar)
                                        If InStr(trama6, Chr(20)) > 0 Then Exit For
                                        ' Caps a frame that never shows its terminator: after 501
                                        ' characters reading stops and the partial text goes on to
                                        ' validation.
                                        If Len(trama6) > 500 Then
                                            GoTo porfa4
                                        End If
                                    Next
                                Loop While InStr(trama6, Chr(20)) <= 0
porfa4:
                                ' Only frames accepted by valida_code are stored, with tipo 1, and
                                ' displayed; the Chr(6) reply below is written either way.
                                If valida_code(trama6) = True Then
                                    inserta_trama_s6(trama6, 1)
                                    ' The frame text is the thread's start argument, and
                                    ' thread_escribe_lb_SERIAL is replaced by a new thread on
                                    ' every frame.
                                    thread_escribe_lb_SERIAL = New Thread(AddressOf escribe_lb_SERIAL)
                                    thread_escribe_lb_SERIAL.Start(trama6)

                                End If
                                ' Chr(6) is the ASCII ACK byte.
                                SerialPort6.Write(Chr(6))
                                contador_serial6 = 0
                            End If

                        End With
                    Catch ex As Exception
                        ' Errors inside a branch are logged and the port is reconfigured by
                        ' conf_puerto6; contador_serial6 is left unchanged here, unlike in the
                        ' outer handler.
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port6_Datareceibed")
                        Err.Clear()
                        ' After a read failure the panel gets no ACK, so it sends the frame again.
                        conf_puerto6()
                    End Try

                ElseIf rst_serial.Fields.Item("fbi6").Value IsNot DBNull.Value AndAlso rst_serial.Fields.Item("fbi6").Value.ToString <> "" AndAlso Not rst_serial.Fields.Item("fbi6").Value = False Then

                    Try
                        With SerialPort6
                            If .BytesToRead > 0 Then
                                trama6 = ""
                                Do
                                    For i = 1 To 21
                                        trama6 = trama6 & Chr(SerialPort6.ReadChar)
                                        ' FBI frames end at a carriage return, Chr(13).
                                        If InStr(trama6, Chr(13)) > 0 Then Exit For
                                        If Len(trama6) > 500 Then
                                            GoTo porfa3
                                        End If
                                    Next
                                Loop While InStr(trama6, Chr(13)) <= 0
porfa3:
                                If valida_code(trama6) = True Then
                                    ' tipo 3 marks FBI frames.
                                    inserta_trama_s6(trama6, 3)
                                    thread_escribe_lb_SERIAL = New Thread(AddressOf escribe_lb_SERIAL)
                                    thread_escribe_lb_SERIAL.Start(trama6)

                                End If
                                contador_serial6 = 0
                            End If
                        End With
                    Catch ex As Exception
                        ' This branch clears the error and reconfigures the port without writing
                        ' to errors_log.
                        Err.Clear()
                        conf_puerto6()
                    End Try
                ElseIf rst_serial.Fields.Item("d65006").Value IsNot DBNull.Value AndAlso rst_serial.Fields.Item("d65006").Value.ToString <> "" AndAlso Not rst_serial.Fields.Item("d65006").Value = False Then
                    Try
                        With SerialPort6
                            If .BytesToRead > 0 Then
                                trama6 = ""
                                Do
                                    For i = 1 To 21
                                        trama6 = trama6 & Chr(SerialPort6.ReadChar)
                                        ' Uses the same Chr(20) terminator as the surgard6 branch.
                                        If InStr(trama6, Chr(20)) > 0 Then Exit For
                                        If Len(trama6) > 500 Then
                                            GoTo porfa1
                                        End If
                                    Next
                                Loop While InStr(trama6, Chr(20)) <= 0
porfa1:

                                If valida_code(trama6) = True Then
                                    ' tipo 5 marks d65006 frames.
                                    inserta_trama_s6(trama6, 5)
                                    thread_escribe_lb_SERIAL = New Thread(AddressOf escribe_lb_SERIAL)
                                    thread_escribe_lb_SERIAL.Start(trama6)

                                End If
                                SerialPort6.Write(Chr(6))
                                contador_serial6 = 0
                            End If
                        End With
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port6_Datareceibed")
                        Err.Clear()
                        conf_puerto6()
                    End Try
                ElseIf rst_serial.Fields.Item("sia6").Value IsNot DBNull.Value AndAlso rst_serial.Fields.Item("sia6").Value.ToString <> "" AndAlso Not rst_serial.Fields.Item("sia6").Value = False Then
                    Try
                        With SerialPort6
                            If .BytesToRead > 0 Then
                                trama6 = ""
                                Do
                                    For i = 1 To 21
                                        trama6 = trama6 & Chr(SerialPort6.ReadChar)
                                        ' SIA frames end at Chr(19).
                                        If InStr(trama6, Chr(19)) > 0 Then Exit For
                                        If Len(trama6) > 500 Then
                                            GoTo porfa2
                                        End If
                                    Next
                                Loop While InStr(trama6, Chr(19)) <= 0

                                ' When trama_sia accepts the frame, the reply built by trama_sia1
                                ' is written and the handler exits without calling valida_code or
                                ' storing the frame.
                                If trama_sia(trama6) = True Then
                                    SerialPort6.Write(trama_sia1(trama6))
                                    contador_serial6 = 0
                                    ' contador is shared with the Silent branch; when it passes 10
                                    ' an '@' row with tipo 7 is inserted and the count restarts at
                                    ' 0, so with no other changes one row is written per eleven
                                    ' such frames.
                                    contador = contador + 1
                                    If contador > 10 Then
                                        dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "@" & "','" & 7 & "','S6')")
                                        contador = 0
                                    End If
                                    Exit Sub
                                End If
' The overflow jump lands here, past the trama_sia check, so a 501-character frame goes straight
' to validation.
porfa2:

                                If valida_code(trama6) = True Then
                                    inserta_trama_s6(trama6, 7)
                                    thread_escribe_lb_SERIAL = New Thread(AddressOf escribe_lb_SERIAL)

                                    thread_escribe_lb_SERIAL.Start(trama6)

                                End If
                                ' Stored SIA frames are also answered with trama_sia1's reply
                                ' instead of Chr(6).
                                SerialPort6.Write(trama_sia1(trama6))
                                contador_serial6 = 0
                            End If
                        End With
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port6_Datareceibed")
                        Err.Clear()
                        conf_puerto6()
                    End Try

                ElseIf rst_serial.Fields.Item("ademco6").Value IsNot DBNull.Value AndAlso rst_serial.Fields.Item("ademco6").Value.ToString <> "" AndAlso Not rst_serial.Fields.Item("ademco6").Value = False Then

                    Try
                        With SerialPort6
                            If .BytesToRead > 0 Then
                                trama6 = ""
                                Do
                                    For i = 1 To 21
                                        trama6 = trama6 & Chr(SerialPort6.ReadChar)
                                        ' Ademco frames end at Chr(13), the same as FBI.
                                        If InStr(trama6, Chr(13)) > 0 Then Exit For

                                        If Len(trama6) > 500 Then
                                            GoTo porfa
                                        End If
                                    Next
                                Loop While InStr(trama6, Chr(13)) <= 0
porfa:

                                If valida_code(trama6) = True Then
                                    ' tipo 2 marks Ademco frames.
                                    inserta_trama_s6(trama6, 2)
                                    thread_escribe_lb_SERIAL = New Thread(AddressOf escribe_lb_SERIAL)
                                    thread_escribe_lb_SERIAL.Start(trama6)

                                End If
                                SerialPort6.Write(Chr(6))
                                contador_serial6 = 0
                            End If
                        End With
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port6_Datareceibed")
                        Err.Clear()
                        conf_puerto6()
                    End Try
                ElseIf rst_serial.Fields.Item("Silent6").Value IsNot DBNull.Value AndAlso rst_serial.Fields.Item("Silent6").Value.ToString <> "" AndAlso Not rst_serial.Fields.Item("Silent6").Value = False Then
                    Try
                        With SerialPort6
                            If .BytesToRead > 0 Then
                                trama6 = ""
                                Do
                                    For i = 1 To 21
                                        ' Double quotes become '*', while apostrophes and '{' are
                                        ' dropped before the character is appended; those '*'
                                        ' markers are what heart_b searches for.
                                        caracter = Chr(SerialPort6.ReadChar)
                                        If caracter = Chr(34) Then
                                            caracter = "*"
                                        ElseIf caracter = Chr(39) Then
                                            caracter = ""
                                        ElseIf caracter = Chr(123) Then
                                            caracter = ""
                                        End If
                                        trama6 = trama6 & caracter
                                        If InStr(trama6, Chr(13)) > 0 Then Exit For
                                        If Len(trama6) > 500 Then
                                            GoTo porfa5
                                        End If
                                    Next

                                Loop While InStr(trama6, Chr(13)) <= 0

                                ' A heartbeat is answered with Chr(6) and not stored; as in the
                                ' SIA branch, the shared contador writes an '@' row, here with
                                ' tipo 4, once it passes 10.
                                If heart_b(trama6) = True Then
                                    SerialPort6.Write(Chr(6))
                                    contador_serial6 = 0
                                    contador = contador + 1
                                    If contador > 10 Then
                                        dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "@" & "','" & 4 & "','S6')")
                                        contador = 0
                                    End If
                                    Exit Sub
                                End If

' The overflow jump lands here and so skips the heart_b check.
porfa5:
                                If valida_code(trama6) = True Then
                                    ' tipo 4 marks Silent frames.
                                    inserta_trama_s6(trama6, 4)
                                    thread_escribe_lb_SERIAL = New Thread(AddressOf escribe_lb_SERIAL)

                                    thread_escribe_lb_SERIAL.Start(trama6)

                                End If

                                SerialPort6.Write(Chr(6))
                                contador_serial6 = 0

                            End If
                        End With
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port6_Datareceibed")
                        Err.Clear()
                        conf_puerto6()
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Failures outside the branch handlers, such as a Requery or field read error,
            ' reconfigure the port, add one to contador_serial6, show a timestamped message
            ' through escribe_lb_SERIAL and log it.
            Err.Clear()
            conf_puerto6()
            contador_serial6 = contador_serial6 + 1
            thread_escribe_lb_SERIAL = New Thread(AddressOf escribe_lb_SERIAL)
            thread_escribe_lb_SERIAL.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
            errors_log(ex.Message, "Receiber - frm_rec_serial - Serial_port6_Datareceibed")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' The frame text goes in as a parameter of up to 1000 wide characters, above the 501-character
    ''' read cap, while tipo is an Integer, so concatenating it into the SQL adds only digits.
    ''' </summary>
    Private Sub inserta_trama_s6(ByVal trama As String, ByVal tipo As Integer)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = dbs
        cmd.CommandText = "insert into receiber_serial (trama,tipo,canal) values (?,'" & tipo & "','S6')"
        cmd.Parameters.Append(cmd.CreateParameter("trama", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, 1000, trama))
        cmd.Execute()
    End Sub


    ''' <summary>
    ''' Returns True only when a '*' sits exactly ten positions after the first '*' and is followed
    ''' by '0000'. Example: in 'AB*123456789*0000' the first '*' is at 3, so Numero2 is 13; the next
    ''' '*' found is at 13 and Mid(trama, 14, 4) is '0000', giving True. Without any '*' the
    ''' function returns its default False.
    ''' </summary>
    Private Function heart_b(ByVal code1) As Boolean

        Dim trama As String
        Dim Numero2 As Integer
        Dim Numero1 As Integer = 0
        trama = code1

        If InStr(trama, "*") <> 0 Then
            Numero1 = InStr(trama, "*")
            Numero2 = Numero1 + 10
            Do
                ' On the first pass Numero1 is still the first '*', so this test can only succeed
                ' on a later marker.
                If Mid(trama, Numero1 + 1, 4) = "0000" And Numero1 = Numero2 Then
                    heart_b = True
                    Exit Function
                End If
                Numero1 = Numero1 + 1
                ' The search starts at Numero1, already advanced past the current '*', so the same
                ' marker is not found twice; when no further '*' exists the loop ends and the
                ' function returns False.
                If InStr(Numero1, trama, "*") = 0 Then Exit Do
                Numero1 = InStr(Numero1, trama, "*")
            Loop
            heart_b = False
        End If

    End Function
End Class
