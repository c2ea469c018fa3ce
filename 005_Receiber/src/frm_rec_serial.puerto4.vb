' Receives alarm frames on serial port four, picks a frame format from the flags in the current
' rst_serial record, and reads characters until that format's terminator arrives. Frames accepted
' by valida_code are stored in receiber_serial with channel S4 and a numeric type, then shown by
' escribe_lb_SERIAL on a new thread. The panel is answered with an ACK byte or, for SIA, with the
' reply built by trama_sia1. SIA and Silent heartbeats are answered but not stored one by one; the
' shared contador writes one '@' row once it passes 10. Errors reconfigure the port through
' conf_puerto4, and contador_serial4 is reset after each handled frame.
Imports System.IO.Ports
Imports System
Imports System.Threading
Partial Public Class frm_rec_serial
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The Handles clause on SerialPort4_DataReceived binds to this WithEvents field, so assigning
    ''' a new SerialPort instance keeps the handler attached.
    ''' </summary>
    Friend WithEvents SerialPort4 As System.IO.Ports.SerialPort

    ''' <summary>
    ''' SerialPort raises this event on a secondary thread, not the form's UI thread; each call
    ''' reads at most one frame.
    ''' </summary>
    Private Sub SerialPort4_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort4.DataReceived
        Dim dataserial As String
        Dim i As Integer
        Try

            ' The 300 ms pause lets more of the frame arrive before reading starts, though
            ' ReadChar would block for missing characters anyway.
            System.Threading.Thread.Sleep(300)
            ' Requery reloads the record on every event, so flag changes saved in the database
            ' apply to the next frame without a restart.
            rst_serial.Requery()
            ' With an empty recordset no format applies, and the received bytes stay unread in the
            ' port buffer.
            If Not rst_serial.EOF Then
                ' Flags are tested in a fixed order: surgard4, fbi4, d65004, sia4, ademco4,
                ' Silent4. The first one that is not null, not empty and not False decides, so
                ' when two are set only the earlier branch runs.
                If Not IsDBNull(rst_serial.Fields("surgard4").Value) AndAlso rst_serial.Fields("surgard4").Value.ToString <> "" AndAlso Not rst_serial.Fields("surgard4").Value = False Then

                    Try
                        ' With nothing buffered, nothing is read, stored or acknowledged.
                        If SerialPort4.BytesToRead > 0 Then


                            dataserial = ""
                            Do
                                ' The cap of 21 only restarts the inner loop. For example, a frame
                                ' of 25 characters ending in Chr(20) fills one pass of 21 reads,
                                ' the Do repeats, and the terminator found on read 4 of the second
                                ' pass ends both loops.
                                For i = 1 To 21
                                    dataserial = dataserial & Chr(SerialPort4.ReadChar())
                                    If InStr(dataserial, Chr(20)) > 0 Then Exit For
                                    ' Once more than 500 characters have gathered, the jump skips
                                    ' the terminator test, but the text is still validated, stored
                                    ' and acknowledged.
                                    If Len(dataserial) > 500 Then GoTo siguiente1
                                Next
                            Loop Until InStr(dataserial, Chr(20)) > 0


siguiente1:
                            ' Only frames valida_code accepts are stored and shown; the ACK below
                            ' is sent either way.
                            If valida_code(dataserial) Then
                                ' Single quotes are doubled before the frame is spliced into the
                                ' SQL text; tipo 1 marks this format.
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(dataserial, "'", "''") & "','" & 1 & "','S4')")
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                ' The frame is the thread's start parameter, and
                                ' thread_escribe_lb_SERIAL is overwritten on every frame.
                                thread_escribe_lb_SERIAL.Start(dataserial)
                            End If
                            ' Chr(6) is the ASCII ACK control character.
                            SerialPort4.Write(Chr(6))
                            contador_serial4 = 0
                        End If
                    Catch ex As Exception
                        ' A frame not stored is not acknowledged, so the panel sends it again.
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port4_Datareceibed")
                        Err.Clear()
                        ' Any partly read frame is dropped when the port is reconfigured.
                        conf_puerto4()
                    End Try

                ElseIf Not IsDBNull(rst_serial.Fields("fbi4").Value) AndAlso rst_serial.Fields("fbi4").Value.ToString <> "" AndAlso Not rst_serial.Fields("fbi4").Value = False Then
                    Try
                        If SerialPort4.BytesToRead > 0 Then


                            dataserial = ""
                            Do
                                For i = 1 To 21
                                    dataserial = dataserial & Chr(SerialPort4.ReadChar())
                                    ' Frames in this format end at a carriage return, Chr(13).
                                    If InStr(dataserial, Chr(13)) > 0 Then Exit For
                                    If Len(dataserial) > 500 Then GoTo siguiente2
                                Next
                            Loop Until InStr(dataserial, Chr(13)) > 0


siguiente2:
                            If valida_code(dataserial) Then
                                ' tipo 3 marks this format.
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(dataserial, "'", "''") & "','" & 3 & "','S4')")
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(dataserial)
                            End If
                            ' This branch writes no acknowledgement to the port.
                            contador_serial4 = 0
                        End If
                    Catch ex As Exception
                        ' Errors here are cleared and the port is reconfigured without a call to
                        ' errors_log.
                        Err.Clear()
                        conf_puerto4()
                    End Try



                ElseIf Not IsDBNull(rst_serial.Fields("d65004").Value) AndAlso rst_serial.Fields("d65004").Value.ToString <> "" AndAlso Not rst_serial.Fields("d65004").Value = False Then

                    Try
                        If SerialPort4.BytesToRead > 0 Then

                            dataserial = ""

                            Do
                                For i = 1 To 21
                                    dataserial = dataserial & Chr(SerialPort4.ReadChar())
                                    ' The terminator is Chr(20), as in the first branch.
                                    If InStr(dataserial, Chr(20)) > 0 Then Exit For
                                    If Len(dataserial) > 500 Then GoTo siguiente3
                                Next
                            Loop Until InStr(dataserial, Chr(20)) > 0


siguiente3:
                            If valida_code(dataserial) Then
                                ' tipo 5 marks this format.
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(dataserial, "'", "''") & "','" & 5 & "','S4')")
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(dataserial)
                            End If
                            SerialPort4.Write(Chr(6))
                            contador_serial4 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port4_Datareceibed")
                        Err.Clear()
                        conf_puerto4()
                    End Try




                ElseIf Not IsDBNull(rst_serial.Fields("sia4").Value) AndAlso rst_serial.Fields("sia4").Value.ToString <> "" AndAlso Not rst_serial.Fields("sia4").Value = False Then

                    Try
                        If SerialPort4.BytesToRead > 0 Then

                            dataserial = ""

                            'si ya tiene el trozo de data buscado lo envia a la funcion valida the Buscar Cuenta
                            Do
                                For i = 1 To 21
                                    dataserial = dataserial & Chr(SerialPort4.ReadChar())
                                    ' SIA frames end at Chr(19).
                                    If InStr(dataserial, Chr(19)) > 0 Then Exit For 'fin de proceso
                                    ' This jump lands past the trama_sia check, so an overlong
                                    ' read goes straight to validation.
                                    If Len(dataserial) > 500 Then GoTo siguiente4

                                Next
                            Loop Until InStr(dataserial, Chr(19)) > 0
                            ' Frames that trama_sia accepts are answered and counted but never
                            ' stored or shown.
                            If trama_sia(dataserial) = True Then
                                ' The reply is the string trama_sia1 builds from the frame, not a
                                ' single ACK byte.
                                SerialPort4.Write(trama_sia1(dataserial))
                                contador_serial4 = 0
                                ' The Silent branch updates the same contador, so heartbeats of
                                ' both formats add to one count.
                                contador = contador + 1
                                ' Starting from 0, the eleventh heartbeat brings contador to 11,
                                ' writes one '@' row with tipo 7 and resets it to 0.
                                If contador > 10 Then
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('@','" & 7 & "','S4')")
                                    contador = 0
                                End If

                                ' Leaving here skips the storage and display steps below.
                                Exit Sub

                            End If

siguiente4:
                            If valida_code(dataserial) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(dataserial, "'", "''") & "','" & 7 & "','S4')")
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(dataserial)
                            End If
                            ' A frame that is not a heartbeat still gets the trama_sia1 reply,
                            ' whether or not valida_code accepted it.
                            SerialPort4.Write(trama_sia1(dataserial))
                            contador_serial4 = 0
                        End If
                    Catch ex As Exception

                        ' A frame not stored is not acknowledged, so the panel sends it again.
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port4_Datareceibed")
                        Err.Clear()

                        conf_puerto4()
                    End Try


                ElseIf Not IsDBNull(rst_serial.Fields("ademco4").Value) AndAlso rst_serial.Fields("ademco4").Value.ToString <> "" AndAlso Not rst_serial.Fields("ademco4").Value = False Then

                    Try
                        If SerialPort4.BytesToRead > 0 Then

                            dataserial = ""

                            Do
                                For i = 1 To 21
                                    dataserial = dataserial & Chr(SerialPort4.ReadChar())
                                    ' Frames in this format end at a carriage return, Chr(13).
                                    If InStr(dataserial, Chr(13)) > 0 Then Exit For
                                    If Len(dataserial) > 500 Then GoTo siguiente5
                                Next
                            Loop Until InStr(dataserial, Chr(13)) > 0

siguiente5:
                            If valida_code(dataserial) Then
                                ' tipo 2 marks this format.
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(dataserial, "'", "''") & "','" & 2 & "','S4')")
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(dataserial)
                            End If
                            SerialPort4.Write(Chr(6))
                            contador_serial4 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port4_Datareceibed")
                        Err.Clear()

                        conf_puerto4()
                    End Try


                ElseIf Not IsDBNull(rst_serial.Fields("Silent4").Value) AndAlso rst_serial.Fields("Silent4").Value.ToString <> "" AndAlso Not rst_serial.Fields("Silent4").Value = False Then

                    Try
                        If SerialPort4.BytesToRead > 0 Then

                            dataserial = ""

                            Do
                                For i = 1 To 21
                                    ' Each character is mapped before it is appended, so the
                                    ' terminator tests see the mapped text.
                                    Dim aux_string As String = Chr(SerialPort4.ReadChar())

                                    ' A double quote becomes "*", while an apostrophe or "{" is
                                    ' dropped, so the quote doubling below finds nothing to
                                    ' change.
                                    If aux_string = Chr(34) Then
                                        aux_string = "*"
                                    ElseIf aux_string = Chr(39) Then
                                        aux_string = ""
                                    ElseIf aux_string = Chr(123) Then
                                        aux_string = ""
                                    End If
                                    dataserial = dataserial & aux_string

                                    If InStr(dataserial, Chr(13)) > 0 Then Exit For
                                    If Len(dataserial) > 500 Then GoTo siguiente6
                                Next
                            Loop Until InStr(dataserial, Chr(13)) > 0

                            ' Frames that heart_b accepts get an ACK and are counted instead of
                            ' stored.
                            If heart_b(dataserial) = True Then
                                SerialPort4.Write(Chr(6))
                                contador_serial4 = 0
                                contador = contador + 1
                                If contador > 10 Then
                                    ' The summary row uses tipo 4, the same type as stored Silent
                                    ' frames.
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('@','" & 4 & "','S4')")
                                    contador = 0
                                End If
                                Exit Sub
                            End If

siguiente6:
                            If valida_code(dataserial) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(dataserial, "'", "''") & "','" & 4 & "','S4')")
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(dataserial)
                            End If
                            SerialPort4.Write(Chr(6))
                            contador_serial4 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port4_Datareceibed")
                        Err.Clear()

                        conf_puerto4()
                    End Try


                End If


            End If

        Catch ex As Exception
            ' Only errors before the format branches reach here, such as Requery or field access,
            ' because each branch catches its own.
            Err.Clear()

            ' An error outside the format branches reconfigures the port and adds one to
            ' contador_serial4.
            conf_puerto4()
            contador_serial4 = contador_serial4 + 1


            thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
            ' The text shown is the short date, the long time and the exception message, sent
            ' through the same display routine as frames.
            thread_escribe_lb_SERIAL.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
            ' The same message also goes to errors_log, under this handler's name.
            errors_log(ex.Message, "Receiber - frm_rec_serial - Serial_port4_Datareceibed")

            Err.Clear()
        End Try
    End Sub

End Class
