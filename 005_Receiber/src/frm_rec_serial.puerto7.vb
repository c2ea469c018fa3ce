' Reads alarm frames from serial port 7 and stores them in the receiber_serial table under channel
' S7. On each DataReceived event the handler waits, refreshes rst_serial, and the first protocol
' flag set in that row decides which character ends a frame, how the panel is answered and which
' type code is stored. Frames accepted by valida_code are inserted through inserta_trama_serial7
' and shown by starting escribe_lb_SERIAL on a new thread. Any exception ends the event by calling
' conf_puerto7.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Threading

Partial Public Class frm_rec_serial
	Inherits System.Windows.Forms.Form
	
	
    ''' <summary>
    ''' Declared WithEvents so that SerialPort7_DataReceived below can handle its DataReceived
    ''' event; conf_puerto7 is called on it after every caught error.
    ''' </summary>
    Friend WithEvents SerialPort7 As System.IO.Ports.SerialPort
#Region "Puerto7"
    ''' <summary>
    ''' Inserts one frame row into receiber_serial on the shared connection dbs, with the channel
    ''' fixed to S7 and tipo naming the protocol branch that read it.
    ''' </summary>
    Private Sub inserta_trama_serial7(ByVal trama As String, ByVal tipo As Integer)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = dbs
        ' Only the frame goes through the ? placeholder; tipo and the channel are written into the
        ' SQL text, so tipo 5 gives values (?,'5','S7').
        cmd.CommandText = "insert into receiber_serial (trama,tipo,canal) values (?,'" & tipo & "','" & "S7" & "')"
        ' The parameter size is one more than the frame length, so a 20-character frame is
        ' declared as 21.
        cmd.Parameters.Append(cmd.CreateParameter("trama", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Len(trama) + 1, trama))
        cmd.Execute()
    End Sub

    Private Sub SerialPort7_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort7.DataReceived

        Dim trama As String
        Dim i As Integer
        Try
            ' Waits 300 ms so that more of the frame is in the buffer before reading starts.
            System.Threading.Thread.Sleep(300)

            ' Requery runs on every event, so a changed protocol flag takes effect on the next
            ' data received; if the recordset is empty nothing is read.
            rst_serial.Requery()
            If Not rst_serial.EOF Then

                ' A flag counts as set only when it is not null, not empty and not False; this
                ' check and the ones below test the flags in a fixed order, and the Exit Sub after
                ' each branch means only the first set flag is used.
                If Not IsDBNull(rst_serial.Fields("surgard7").Value) AndAlso Not rst_serial.Fields("surgard7").Value.ToString = "" AndAlso Not rst_serial.Fields("surgard7").Value = False Then
                    Try
                        ' When the buffer is empty the handler exits without reading or answering.
                        If SerialPort7.BytesToRead > 0 Then
                            trama = ""
                            Do
                                ' Each pass reads at most 21 characters and stops early at the
                                ' character with code 20; the outer loop keeps reading until that
                                ' character is in the frame. ReadChar waits for input, so a read
                                ' that fails is handled by the Catch below.
                                For i = 1 To 21
                                    trama = trama & Chr(SerialPort7.ReadChar)
                                    If InStr(trama, Chr(20)) > 0 Then Exit For
                                    ' Past 500 characters the loops are left and the frame is
                                    ' checked without a terminator.
                                    If Len(trama) > 500 Then GoTo surgard_7
                                Next i
                            Loop Until InStr(trama, Chr(20)) > 0
surgard_7:

                            ' In this branch a frame that fails valida_code is not stored, but the
                            ' acknowledgment below is still sent.
                            If valida_code(trama) = True Then
                                inserta_trama_serial7(trama, 1)
                                ' A new thread is started for each frame and the shared field
                                ' keeps only the latest one.
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(trama)
                            End If
                            SerialPort7.Write(Chr(6))
                            ' contador_serial7 goes back to zero after every frame read; the outer
                            ' Catch is the only place that increments it.
                            contador_serial7 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        ' The panel is not acknowledged, so it sends the message again; the port
                        ' is reset and the handler ends.
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port7_Datareceibed")
                        Err.Clear()
                        conf_puerto7()

                    End Try
                    Exit Sub
                End If


                ' FBI branch: the frame ends at carriage return and is stored with type 3; nothing
                ' is written back to the port in this branch.
                If Not IsDBNull(rst_serial.Fields("fbi7").Value) AndAlso Not rst_serial.Fields("fbi7").Value.ToString = "" AndAlso Not rst_serial.Fields("fbi7").Value = False Then
                    Try
                        If SerialPort7.BytesToRead > 0 Then
                            trama = ""
                            Do
                                For i = 1 To 21
                                    trama = trama & Chr(SerialPort7.ReadChar)
                                    If InStr(trama, Chr(13)) > 0 Then Exit For
                                    If Len(trama) > 500 Then GoTo fbi_7
                                Next i
                            Loop Until InStr(trama, Chr(13)) > 0
fbi_7:

                            If valida_code(trama) = True Then
                                inserta_trama_serial7(trama, 3)
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(trama)
                            End If
                            contador_serial7 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        Err.Clear()
                        conf_puerto7()
                    End Try
                    Exit Sub
                End If


                ' Same reading as the first branch, stored with type 5.
                If Not IsDBNull(rst_serial.Fields("d65007").Value) AndAlso Not rst_serial.Fields("d65007").Value.ToString = "" AndAlso Not rst_serial.Fields("d65007").Value = False Then
                    Try
                        If SerialPort7.BytesToRead > 0 Then
                            trama = ""
                            Do
                                For i = 1 To 21
                                    trama = trama & Chr(SerialPort7.ReadChar)
                                    If InStr(trama, Chr(20)) > 0 Then Exit For
                                    If Len(trama) > 500 Then GoTo d6500_7
                                Next i
                            Loop Until InStr(trama, Chr(20)) > 0
d6500_7:

                            If valida_code(trama) = True Then
                                inserta_trama_serial7(trama, 5)
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(trama)
                                ' Here the acknowledgment is written only inside the valid-frame
                                ' test, so a frame that fails valida_code gets no reply.
                                SerialPort7.Write(Chr(6))

                            End If
                            contador_serial7 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port7_Datareceibed")
                        Err.Clear()
                        conf_puerto7()
                    End Try
                    Exit Sub
                End If


                ' SIA branch: the frame ends at the character with code 19 and is stored with type
                ' 7.
                If Not IsDBNull(rst_serial.Fields("sia7").Value) AndAlso Not rst_serial.Fields("sia7").Value.ToString = "" AndAlso Not rst_serial.Fields("sia7").Value = False Then
                    Try
                        If SerialPort7.BytesToRead > 0 Then
                            trama = ""
                            Do
                                For i = 1 To 21
                                    trama = trama & Chr(SerialPort7.ReadChar)
                                    If InStr(trama, Chr(19)) > 0 Then Exit For
                                    If Len(trama) > 500 Then GoTo sia_7
                                Next i
                            Loop Until InStr(trama, Chr(19)) > 0
                            ' When trama_sia accepts the frame, the string from trama_sia1 is
                            ' written back and the frame is not stored.
                            If trama_sia(trama) = True Then
                                SerialPort7.Write(trama_sia1(trama))
                                contador_serial7 = 0
                                contador = contador + 1
                                ' contador counts these frames; when it goes from 10 to 11, an @
                                ' row with type 7 is inserted and contador returns to zero, so one
                                ' row is written per eleven such frames.
                                If contador > 10 Then dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "@" & "','" & 7 & "','" & "S7" & "')") : contador = 0
                                Exit Sub
                            End If
' The label comes after the trama_sia check, so a frame cut off at 500 characters skips that
' check.
sia_7:

                            If valida_code(trama) = True Then
                                inserta_trama_serial7(trama, 7)
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(trama)

                            End If

                            ' The reply from trama_sia1 is written whether or not the frame passed
                            ' valida_code.
                            SerialPort7.Write(trama_sia1(trama))
                            contador_serial7 = 0
                        End If
                    Catch ex As Exception
                        ' A message not stored is not acknowledged, so the panel sends it again.
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port7_Datareceibed")
                        Err.Clear()
                        conf_puerto7()
                    End Try
                    ' The Try has no Exit Sub of its own, so both success and error reach this
                    ' exit.
                    Exit Sub
                End If


                ' Ademco branch: the frame ends at carriage return, is stored with type 2, and
                ' every frame read is acknowledged.
                If Not IsDBNull(rst_serial.Fields("ademco7").Value) AndAlso Not rst_serial.Fields("ademco7").Value.ToString = "" AndAlso Not rst_serial.Fields("ademco7").Value = False Then
                    Try
                        If SerialPort7.BytesToRead > 0 Then
                            trama = ""
                            Do
                                For i = 1 To 21
                                    trama = trama & Chr(SerialPort7.ReadChar)
                                    If InStr(trama, Chr(13)) > 0 Then Exit For
                                    If Len(trama) > 500 Then GoTo ademco_7
                                Next i
                            Loop Until InStr(trama, Chr(13)) > 0
ademco_7:
                            If valida_code(trama) = True Then
                                inserta_trama_serial7(trama, 2)
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(trama)

                            End If
                            SerialPort7.Write(Chr(6))
                            contador_serial7 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port7_Datareceibed")
                        Err.Clear()
                        conf_puerto7()
                    End Try
                    Exit Sub
                End If

                ' Silent branch: the frame ends at carriage return and is stored with type 4.
                If Not IsDBNull(rst_serial.Fields("Silent7").Value) AndAlso Not rst_serial.Fields("Silent7").Value.ToString = "" AndAlso Not rst_serial.Fields("Silent7").Value = False Then
                    Try
                        If SerialPort7.BytesToRead > 0 Then
                            trama = ""
                            Do
                                For i = 1 To 21
                                    ' Each character is filtered before it is added: a double
                                    ' quote becomes an asterisk, and apostrophes and opening
                                    ' braces are dropped.
                                    Dim letra As String = Chr(SerialPort7.ReadChar)
                                    If letra = Chr(34) Then
                                        letra = Chr(42)
                                    ElseIf letra = Chr(39) Then
                                        letra = ""
                                    ElseIf letra = "{" Then
                                        letra = ""
                                    End If
                                    trama = trama & letra
                                    If InStr(trama, Chr(13)) > 0 Then Exit For
                                    If Len(trama) > 500 Then GoTo silent_7
                                Next i
                            Loop Until InStr(trama, Chr(13)) > 0
                            ' A frame that heart_b accepts is acknowledged and counted like the
                            ' SIA frames above, with an @ row of type 4 on every eleventh one, and
                            ' it is not stored.
                            If heart_b(trama) Then
                                SerialPort7.Write(Chr(6))
                                contador_serial7 = 0
                                contador = contador + 1
                                If contador > 10 Then dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "@" & "','" & 4 & "','" & "S7" & "')") : contador = 0
                                Exit Sub
                            End If
' Frames cut off at 500 characters land here without the heart_b check.
silent_7:
                            If valida_code(trama) = True Then
                                inserta_trama_serial7(trama, 4)
                                thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(trama)
                            End If
                            SerialPort7.Write(Chr(6))
                            contador_serial7 = 0
                        End If
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port7_Datareceibed")
                        Err.Clear()
                        conf_puerto7()
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Reached when Requery, a field read or an error outside the branch Try blocks throws;
            ' the port is reset and contador_serial7 counts the failure.
            Err.Clear()
            conf_puerto7()
            contador_serial7 = contador_serial7 + 1
            thread_escribe_lb_SERIAL = New Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
            ' The error text shown on the list is prefixed with the current short date and long
            ' time.
            thread_escribe_lb_SERIAL.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
            errors_log(ex.Message, "Receiber - " & "frm_rec_serial" & " - " & "Serial_port7_Datareceibed")
            Err.Clear()
         End Try
    End Sub

#End Region
End Class
