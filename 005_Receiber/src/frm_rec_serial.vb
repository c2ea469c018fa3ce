Partial Public Class frm_rec_serial
    Inherits System.Windows.Forms.Form

    Private thread_escribe_lb_SERIAL As System.Threading.Thread
    Friend WithEvents SerialPort3 As System.IO.Ports.SerialPort

    Private Sub SerialPort3_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
        Dim cadena As String
        Dim i As Integer

        Try

            System.Threading.Thread.Sleep(300)
            rst_serial.Requery()
            If Not rst_serial.EOF Then


                If Not IsDBNull(rst_serial.Fields("surgard3").Value) And Not rst_serial.Fields("surgard3").Value.ToString = "" And Not rst_serial.Fields("surgard3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(20)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(20)) <= 0

                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 1 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SURGARD3)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(Chr(6))
                            contador_serial3 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        SerialPort3.Write(Chr(6))

                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If


                If Not IsDBNull(rst_serial.Fields("fbi3").Value) And Not rst_serial.Fields("fbi3").Value.ToString = "" And Not rst_serial.Fields("fbi3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(13)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(13)) <= 0

                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 3 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_FBI3)

                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If

                            contador_serial3 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If



                If Not IsDBNull(rst_serial.Fields("d65003").Value) And Not rst_serial.Fields("d65003").Value.ToString = "" And Not rst_serial.Fields("d65003").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(20)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(20)) <= 0

                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 5 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_DCS3)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(Chr(6))

                            contador_serial3 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        SerialPort3.Write(Chr(6))
                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If


                If Not IsDBNull(rst_serial.Fields("sia3").Value) And Not rst_serial.Fields("sia3").Value.ToString = "" And Not rst_serial.Fields("sia3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then

                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(19)) > 0 Then Exit For

                                    If Len(cadena) > 500 Then GoTo valida_sia3
                                Next
                            Loop While InStr(cadena, Chr(19)) <= 0


                            If trama_sia(cadena) Then
                                SerialPort3.Write(trama_sia1(cadena))
                                contador_serial3 = 0
                                contador += 1
                                If contador > 10 Then
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "" & "@" & "','" & 7 & "','S3')")
                                    contador = 0
                                End If
                                Exit Sub
                            End If

valida_sia3:
                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 7 & "','S3')")

                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SIAS3)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(trama_sia1(cadena))
                            contador_serial3 = 0

                        End If
                        Exit Sub

                    Catch ex As Exception
                        SerialPort3.Write(trama_sia1(cadena))
                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If


                If Not IsDBNull(rst_serial.Fields("ademco3").Value) And Not rst_serial.Fields("ademco3").Value.ToString = "" And Not rst_serial.Fields("ademco3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)

                                    If InStr(cadena, Chr(13)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(13)) <= 0

                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 2 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_ADS3)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(Chr(6))
                            contador_serial3 = 0
                        End If

                        Exit Sub
                    Catch ex As Exception
                        SerialPort3.Write(Chr(6))

                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try
                End If

                If Not IsDBNull(rst_serial.Fields("Silent3").Value) And Not rst_serial.Fields("Silent3").Value.ToString = "" And Not rst_serial.Fields("Silent3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    Dim caracter As String
                                    caracter = Chr(SerialPort3.ReadChar)
                                    If caracter = Chr(34) Then
                                        caracter = "*"
                                    ElseIf caracter = Chr(39) Then
                                        caracter = ""
                                    ElseIf caracter = Chr(123) Then
                                        caracter = ""
                                    End If
                                    cadena = cadena & caracter
                                    If InStr(cadena, Chr(13)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then GoTo valida_silent3

                                Next
                            Loop While InStr(cadena, Chr(13)) <= 0

                            If heart_b3(cadena) = True Then
                                SerialPort3.Write(Chr(6))
                                contador_serial3 = 0
                                contador += 1
                                If contador > 10 Then
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "" & "@" & "','" & 4 & "','S3')")
                                    contador = 0
                                End If
                                Exit Sub
                            End If

valida_silent3:
                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & cadena & "','" & 4 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SILENT3)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(Chr(6))
                            contador_serial3 = 0

                        End If

                        Exit Sub

                    Catch ex As Exception


                        SerialPort3.Write(Chr(6))


                        Err.Clear()

                        conf_puerto3()


                        Exit Sub
                    End Try

                End If



            End If

        Catch ex As Exception
            Err.Clear()
            conf_puerto3()
            contador_serial3 += 1
            thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_ERROR)
            thread_escribe_lb_SERIAL.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
            errors_log(ex.Message.ToString, "Receiber - frm_rec_serial - Serial_port3_Datareceibed")

            Err.Clear()
        End Try


    End Sub

End Class
