' Sends SMS messages from the main form through up to four serial GSM modems, two HTTP gateways
' and a remote-phone library. The conf_puerto functions probe an open modem with AT commands, set
' its status lights and signal bar, and enter a SIM PIN taken from the recordset. A closed port is
' first handed to the matching puerto_conf and then probed again. The enviar_msg functions each
' send one text through one channel and return True or False instead of raising, logging any
' failure. Modem exchanges are paced by fixed pauses rather than by waiting for specific replies,
' and the timed waits pump Windows events so the form can repaint while a send indicator is lit.
Imports System.Threading
Imports ADODB
Imports System.Net

Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Port n and progress bar n belong to modem n, along with a fixed set of picture boxes. Modem
    ''' 1 uses PictureBox1 (AT reply), PictureBox2 (network registration) and PictureBox3 (sending).
    ''' Modem 2 uses PictureBox6, PictureBox5 and PictureBox4. Modem 3 uses PictureBox9 and
    ''' PictureBox8, and modem 4 uses PictureBox12 and PictureBox11.
    ''' </summary>
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBar2 As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBar3 As System.Windows.Forms.ProgressBar
    Friend WithEvents ProgressBar4 As System.Windows.Forms.ProgressBar
    Friend WithEvents SerialPort2 As System.IO.Ports.SerialPort
    Friend WithEvents SerialPort3 As System.IO.Ports.SerialPort
    Friend WithEvents SerialPort4 As System.IO.Ports.SerialPort

#Region "Variables"
    ''' <summary>
    ''' URL pieces for the HTTP gateways. Gateway 1 builds script1 + number + script2 + script3 +
    ''' text, and gateway 2 does the same with the _1 pieces. The number therefore always sits
    ''' between the first and second piece, and the text is appended last.
    ''' </summary>
    Dim script2 As String
    Dim script3 As String
    Dim script1_1 As String
    Dim script2_1 As String
    Dim script3_1 As String
#End Region
#Region "Metodos"
#Region "Configuración Puertos"
    ''' <summary>
    ''' Returns True once an open modem 1 has been probed, even if it answered nothing, because the
    ''' replies only set indicators. Assigning Nothing makes the default result False. That is what
    ''' comes back when the port is closed and puerto_conf1 does not report success.
    ''' </summary>
    Private Function conf_puerto1(ByVal rst_serial As Recordset) As Boolean
        conf_puerto1 = Nothing
        Try
            If SerialPort1.IsOpen Then
                ' Each command is followed by a one-second pause because ReadExisting returns only
                ' the bytes already received; a slower reply would read as empty and show the
                ' light off.
                SerialPort1.Write("AT" & vbCr)
                Thread.Sleep(1000)
                If SerialPort1.ReadExisting.IndexOf("OK") >= 0 Then
                    PictureBox1.Image = My.Resources.modem_on
                Else
                    PictureBox1.Image = My.Resources.modem_off
                End If
                ' Discarding leftovers here keeps late bytes of one reply from being counted in
                ' the next command's reply.
                SerialPort1.DiscardInBuffer()
                SerialPort1.Write("AT+CREG?" & vbCr)
                Thread.Sleep(1000)
                ' In a +CREG: n,stat reply, stat 1 means registered on the home network, so only a
                ' 0,1 pair turns the light on. Roaming (0,5), searching (0,2) or any other pair
                ' shows it off.
                If SerialPort1.ReadExisting.IndexOf("0,1") >= 0 Then
                    PictureBox2.Image = My.Resources.modem_on
                Else
                    PictureBox2.Image = My.Resources.modem_off
                End If
                SerialPort1.DiscardInBuffer()
                ' AT+CSQ answers +CSQ: rssi,ber, and the whole reply string, not just the number,
                ' is what obtenerCobertura receives.
                SerialPort1.Write("AT+CSQ" & vbCr)
                Thread.Sleep(1000)
                Dim respuesta As String
                Dim Pos As Integer
                respuesta = SerialPort1.ReadExisting()
                Pos = respuesta.IndexOf("+CSQ: ")
                ' A reply without the +CSQ: field, including an empty one, sets the bar to 1;
                ' otherwise obtenerCobertura turns the reply into the bar value.
                If Pos >= 0 Then
                    progresbar_valor(ProgressBar1, obtenerCobertura(respuesta))
                Else
                    progresbar_valor(ProgressBar1, 1)
                End If
                SerialPort1.DiscardInBuffer()
                ' The PIN is sent only when the pin_cod1 column is neither DBNull nor empty. Its
                ' reply is waited for and then discarded unread, so a rejected PIN does not change
                ' the result.
                If Not IsDBNull(rst_serial.Fields("pin_cod1").Value) Then
                    If rst_serial.Fields("pin_cod1").Value.ToString <> "" Then
                        SerialPort1.Write("AT+CPIN=" + rst_serial.Fields("pin_cod1").Value.ToString + vbCr)
                        Thread.Sleep(1000)
                        SerialPort1.DiscardInBuffer()
                    End If
                End If
                conf_puerto1 = True
            Else
                ' A closed port is passed to puerto_conf1 and, on True, probed again through this
                ' same function. The second pass reaches the probe only if the port is open by
                ' then.
                If puerto_conf1(rst_serial) = True Then
                    conf_puerto1 = conf_puerto1(rst_serial)
                End If
            End If
        Catch ex As Exception
            ' Any exception from the port or the recordset becomes False, with the message shown
            ' under Módem 1 and written to the error log.
            conf_puerto1 = False
            agrega_lb(Err.Description, "Módem 1")
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - conf_puerto1")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Every signal reading from the four conf_puerto functions reaches its progress bar through
    ''' this call rather than by setting the bar directly, passing the form along with the bar.
    ''' </summary>
    Private Sub progresbar_valor(ByVal progressbar_v As ProgressBar, ByVal valor As Integer)
        Delegates_progressbar.Listboxes_progressbar.Container.appendText(Me, progressbar_v, valor)
    End Sub
    ''' <summary>
    ''' Same probe and PIN sequence as conf_puerto1, for modem 2. It reads pin_cod2 and falls back
    ''' to puerto_conf2, and its lights are PictureBox6 for the AT reply and PictureBox5 for
    ''' registration.
    ''' </summary>
    Private Function conf_puerto2(ByVal rst_serial As Recordset) As Boolean
        conf_puerto2 = Nothing
        Try
            If SerialPort2.IsOpen Then
                SerialPort2.Write("AT" & vbCr)
                Thread.Sleep(1000)
                If SerialPort2.ReadExisting.IndexOf("OK") >= 0 Then
                    PictureBox6.Image = My.Resources.modem_on
                Else
                    PictureBox6.Image = My.Resources.modem_off
                End If
                SerialPort2.DiscardInBuffer()
                SerialPort2.Write("AT+CREG?" & vbCr)
                Thread.Sleep(1000)
                If SerialPort2.ReadExisting.IndexOf("0,1") >= 0 Then
                    PictureBox5.Image = My.Resources.modem_on
                Else
                    PictureBox5.Image = My.Resources.modem_off
                End If
                SerialPort2.DiscardInBuffer()
                SerialPort2.Write("AT+CSQ" & vbCr)
                Thread.Sleep(1000)
                Dim respuesta As String
                Dim Pos As Integer
                respuesta = SerialPort2.ReadExisting()
                Pos = respuesta.IndexOf("+CSQ: ")
                If Pos >= 0 Then
                    progresbar_valor(ProgressBar2, obtenerCobertura(respuesta))
                Else
                    progresbar_valor(ProgressBar2, 1)
                End If
                SerialPort2.DiscardInBuffer()
                If Not IsDBNull(rst_serial.Fields("pin_cod2").Value) Then
                    If rst_serial.Fields("pin_cod2").Value.ToString <> "" Then
                        SerialPort2.Write("AT+CPIN=" + rst_serial.Fields("pin_cod2").Value.ToString + vbCr)
                        Thread.Sleep(1000)
                        SerialPort2.DiscardInBuffer()
                    End If
                End If
                conf_puerto2 = True
            Else
                If puerto_conf2(rst_serial) = True Then
                    conf_puerto2 = conf_puerto2(rst_serial)
                End If
            End If
        Catch ex As Exception
            conf_puerto2 = False
            agrega_lb(Err.Description, "Módem 2")
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - conf_puerto2")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Same probe and PIN sequence as conf_puerto1, for modem 3. It reads pin_cod3, falls back to
    ''' puerto_conf3, and uses PictureBox9 and PictureBox8 as its lights.
    ''' </summary>
    Private Function conf_puerto3(ByVal rst_serial As Recordset) As Boolean
        conf_puerto3 = Nothing
        Try
            If SerialPort3.IsOpen Then
                SerialPort3.Write("AT" & vbCr)
                Thread.Sleep(1000)
                If SerialPort3.ReadExisting.IndexOf("OK") >= 0 Then
                    PictureBox9.Image = My.Resources.modem_on
                Else
                    PictureBox9.Image = My.Resources.modem_off
                End If
                SerialPort3.DiscardInBuffer()
                SerialPort3.Write("AT+CREG?" & vbCr)
                Thread.Sleep(1000)
                If SerialPort3.ReadExisting.IndexOf("0,1") >= 0 Then
                    PictureBox8.Image = My.Resources.modem_on
                Else
                    PictureBox8.Image = My.Resources.modem_off
                End If
                SerialPort3.DiscardInBuffer()
                SerialPort3.Write("AT+CSQ" & vbCr)
                Thread.Sleep(1000)
                Dim respuesta As String
                Dim Pos As Integer
                respuesta = SerialPort3.ReadExisting()
                Pos = respuesta.IndexOf("+CSQ: ")
                If Pos >= 0 Then
                    progresbar_valor(ProgressBar3, obtenerCobertura(respuesta))
                Else
                    progresbar_valor(ProgressBar3, 1)
                End If
                SerialPort3.DiscardInBuffer()
                If Not IsDBNull(rst_serial.Fields("pin_cod3").Value) Then
                    If rst_serial.Fields("pin_cod3").Value.ToString <> "" Then
                        SerialPort3.Write("AT+CPIN=" + rst_serial.Fields("pin_cod3").Value.ToString + vbCr)
                        Thread.Sleep(1000)
                        SerialPort3.DiscardInBuffer()
                    End If
                End If
                conf_puerto3 = True
            Else
                If puerto_conf3(rst_serial) = True Then
                    conf_puerto3 = conf_puerto3(rst_serial)
                End If
            End If
        Catch ex As Exception
            conf_puerto3 = False
            agrega_lb(Err.Description, "Módem 3")
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - conf_puerto3")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Same probe and PIN sequence as conf_puerto1, for modem 4. It reads pin_cod4, falls back to
    ''' puerto_conf4, and uses PictureBox12 and PictureBox11 as its lights.
    ''' </summary>
    Private Function conf_puerto4(ByVal rst_serial As Recordset) As Boolean
        conf_puerto4 = Nothing
        Try
            If SerialPort4.IsOpen Then
                SerialPort4.Write("AT" & vbCr)
                Thread.Sleep(1000)
                If SerialPort4.ReadExisting.IndexOf("OK") >= 0 Then
                    PictureBox12.Image = My.Resources.modem_on
                Else
                    PictureBox12.Image = My.Resources.modem_off
                End If
                SerialPort4.DiscardInBuffer()
                SerialPort4.Write("AT+CREG?" & vbCr)
                Thread.Sleep(1000)
                If SerialPort4.ReadExisting.IndexOf("0,1") >= 0 Then
                    PictureBox11.Image = My.Resources.modem_on
                Else
                    PictureBox11.Image = My.Resources.modem_off
                End If
                SerialPort4.DiscardInBuffer()
                SerialPort4.Write("AT+CSQ" & vbCr)
                Thread.Sleep(1000)
                Dim respuesta As String
                Dim Pos As Integer
                respuesta = SerialPort4.ReadExisting()
                Pos = respuesta.IndexOf("+CSQ: ")
                If Pos >= 0 Then
                    progresbar_valor(ProgressBar4, obtenerCobertura(respuesta))
                Else
                    progresbar_valor(ProgressBar4, 1)
                End If
                SerialPort4.DiscardInBuffer()
                If Not IsDBNull(rst_serial.Fields("pin_cod4").Value) Then
                    If rst_serial.Fields("pin_cod4").Value.ToString <> "" Then
                        SerialPort4.Write("AT+CPIN=" + rst_serial.Fields("pin_cod4").Value.ToString + vbCr)
                        Thread.Sleep(1000)
                        SerialPort4.DiscardInBuffer()
                    End If
                End If
                conf_puerto4 = True
            Else
                If puerto_conf4(rst_serial) = True Then
                    conf_puerto4 = conf_puerto4(rst_serial)
                End If
            End If
        Catch ex As Exception
            conf_puerto4 = False
            agrega_lb(Err.Description, "Módem 4")
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - conf_puerto4")
            Err.Clear()
        End Try
    End Function
#End Region
#Region "Envio WS"
    ''' <summary>
    ''' Sends through HTTP gateway 1 as a GET. The URL is the script pieces with the number and the
    ''' text URL-encoded into them (spaces as '+'), so each value arrives whole. The result is True
    ''' once the response is downloaded; the body goes to the list box but is not inspected.
    ''' </summary>
    Private Function enviar_msg_5(ByVal numero As String, ByVal txtSMS As String) As Boolean
        enviar_msg_5 = False
        Dim sURL As WebClient = New WebClient()
        Try
            Dim mensaje_ws As String = ""
            ' UrlEncode runs on the number and the text only. The script pieces are used as
            ' stored, so any query separators they need must already be in them.
            mensaje_ws = script1 + WebUtility.UrlEncode(numero) + script2 + script3 + WebUtility.UrlEncode(txtSMS)
            sURL.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
            Dim strResultado As String = ""
            ' DownloadString blocks until the whole response arrives. It throws on connection
            ' errors and on HTTP error statuses, which the Catch turns into False.
            strResultado = sURL.DownloadString(mensaje_ws)
            ' The first term adds about 0.0000116 seconds, so the indicator stays lit for roughly
            ' intervalOfTimeNum seconds, here 1.
            Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
            Dim intervalOfTimeNum As Double = 1
            Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
            PictureBox13.Image = My.Resources.verde_on
            ' The loop spins on the clock and pumps Windows messages, so the lit indicator is
            ' painted and the form keeps reacting during the pause.
            While Now <= finishDateTime
                System.Windows.Forms.Application.DoEvents()
            End While
            PictureBox13.Image = My.Resources.verde_off
            ' The gateway's reply body is shown as it arrives. A body that reports a refusal still
            ' leaves the result True.
            agrega_lb(strResultado, "Web Services 1")
            sURL = Nothing
            enviar_msg_5 = True
        Catch ex As Exception
            sURL = Nothing
            enviar_msg_5 = False
            agrega_lb(Err.Description, "Web Services 1")
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - Envia Web Services 1")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Same GET as enviar_msg_5, sent through the second gateway and built from script1_1,
    ''' script2_1 and script3_1. It uses PictureBox16 as its indicator and labels its messages Web
    ''' Services 2.
    ''' </summary>
    Private Function enviar_msg_6(ByVal numero As String, ByVal txtSMS As String) As Boolean
        enviar_msg_6 = False
        Dim sURL As WebClient = New WebClient()
        Try
            Dim mensaje_ws As String = ""
            mensaje_ws = script1_1 + WebUtility.UrlEncode(numero) + script2_1 + script3_1 + WebUtility.UrlEncode(txtSMS)
            sURL.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)")
            Dim strResultado As String = ""
            strResultado = sURL.DownloadString(mensaje_ws)
            Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
            Dim intervalOfTimeNum As Double = 1
            Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
            PictureBox16.Image = My.Resources.verde_on
            While Now <= finishDateTime
                System.Windows.Forms.Application.DoEvents()
            End While
            PictureBox16.Image = My.Resources.verde_off
            agrega_lb(strResultado, "Web Services 2")
            sURL = Nothing
            enviar_msg_6 = True
        Catch ex As Exception
            sURL = Nothing
            enviar_msg_6 = False
            agrega_lb(Err.Description, "Web Services 2")
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - Envia Web Services 2")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Sends through the remote-phone Application. It starts connecting, waits about five seconds
    ''' with events pumped, then hands over the recipients, the text and a new GUID, and starts
    ''' disconnecting. True means SendSMS returned without throwing; whether the connection
    ''' completed within the wait is not checked here.
    ''' </summary>
    Private Function enviar_msg_7(ByVal numero As String, ByVal txtSMS As String) As Boolean
        enviar_msg_7 = False
        ' SendSMS takes an array of recipients, so the single number is wrapped in a one-element
        ' array.
        Dim numeros() As String = {numero}
        Dim MiAplicacion As JustRemotePhone.RemotePhoneService.Application = New JustRemotePhone.RemotePhoneService.Application("JustPhone")
        Try
            Dim IID As System.Guid
            IID = System.Guid.NewGuid
            ' BeginConnect only starts the connection, so the fixed five-second wait below is what
            ' gives it time before Phone is used.
            MiAplicacion.BeginConnect(True)
            Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
            Dim intervalOfTimeNum As Double = 5
            Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
            PictureBox19.Image = My.Resources.verde_on
            While Now <= finishDateTime
                System.Windows.Forms.Application.DoEvents()
            End While
            MiAplicacion.Phone.SendSMS(numeros, txtSMS, IID)
            ' Disconnecting is only begun, and the reference is dropped right after, so the result
            ' does not wait for the disconnect.
            MiAplicacion.BeginDisconnect()
            enviar_msg_7 = True
            PictureBox19.Image = My.Resources.verde_off
            MiAplicacion = Nothing
        Catch ex As Exception
            MiAplicacion = Nothing
            enviar_msg_7 = False
            agrega_lb(Err.Description, "Just Remote Phone")
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - Envia Just Remote Phone")
            Err.Clear()
        End Try
    End Function
#End Region
#Region "Envio"
    ''' <summary>
    ''' Sends the text through modem 1 with AT+CMGS, cut into 150-character parts that each go as a
    ''' separate message. Up to 150 characters go as one message and 151 to 300 as two; beyond that
    ''' as three, the third holding everything past 300, so it can exceed 150: a 500-character text
    ''' goes as 150, 150 and 200. True means every write finished without an exception, since modem
    ''' replies are discarded and never checked.
    ''' </summary>
    Private Function enviar_msg_1(ByVal numero As String, ByVal txtSMS As String) As Boolean
        Try
            Dim msg1 As String
            Dim msg2 As String
            If Len(txtSMS) > 150 Then
                msg1 = Strings.Left(txtSMS, 150)
                ' Mid takes from character 151 to the end; for a 200-character text, msg2 gets the
                ' last 50.
                msg2 = Mid(txtSMS, 151, Len(txtSMS) - 150)
                If Len(msg2) > 150 Then
                    Dim msg3 As String
                    ' For a 320-character text, msg2 holds characters 151 to 320 (170 long). msg3
                    ' then gets its last 20, which are characters 301 to 320, and msg2 is cut to
                    ' 150.
                    msg3 = Mid(msg2, 151, Len(msg2) - 150)
                    msg2 = Strings.Left(msg2, 150)
                    '########################################################################################
                    SerialPort1.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort1.Write(msg1 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort1.DiscardInBuffer()
                    ' The fractional term is tiny, so each part is followed by about six seconds
                    ' with PictureBox3 lit. Together with the two one-second sleeps, consecutive
                    ' parts start roughly eight seconds apart.
                    Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
                    Dim intervalOfTimeNum As Double = 6
                    Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox3.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox3.Image = My.Resources.verde_off
                    '########################################################################################
                    SerialPort1.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort1.Write(msg2 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort1.DiscardInBuffer()
                    ' The same six-second pause is reused by recomputing the end time from the
                    ' current clock.
                    finishDateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox3.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox3.Image = My.Resources.verde_off
                    '########################################################################################
                    SerialPort1.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort1.Write(msg3 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort1.DiscardInBuffer()
                    finishDateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox3.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox3.Image = My.Resources.verde_off
                    '########################################################################################
                Else
                    SerialPort1.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort1.Write(msg1 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort1.DiscardInBuffer()
                    Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
                    Dim intervalOfTimeNum As Double = 6
                    Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox3.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox3.Image = My.Resources.verde_off
                    SerialPort1.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort1.Write(msg2 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort1.DiscardInBuffer()
                    finishDateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox3.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox3.Image = My.Resources.verde_off
                End If
            Else
                ' Texts of up to 150 characters, including an empty one, go as a single message.
                SerialPort1.Write("AT+CMGS=""" + numero + """" + vbCr)
                Thread.Sleep(1000)
                SerialPort1.Write(txtSMS + Chr(26))
                Thread.Sleep(1000)
                SerialPort1.DiscardInBuffer()
                Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
                Dim intervalOfTimeNum As Double = 6
                Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                PictureBox3.Image = My.Resources.verde_on
                While Now <= finishDateTime
                    System.Windows.Forms.Application.DoEvents()
                End While
                PictureBox3.Image = My.Resources.verde_off
            End If
            enviar_msg_1 = True
        Catch ex As Exception
            ' Unlike the probes and the other channels, failures here are only written to the
            ' error log, not to the list box.
            enviar_msg_1 = False
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - enviar_msg_1")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Same split and send sequence as enviar_msg_1, on SerialPort2 with PictureBox4 as the sending
    ''' indicator, and the same 150-character cuts and roughly eight-second spacing between parts.
    ''' </summary>
    Private Function enviar_msg_2(ByVal numero As String, ByVal txtSMS As String) As Boolean
        Try
            Dim msg1 As String
            Dim msg2 As String
            If Len(txtSMS) > 150 Then
                msg1 = Strings.Left(txtSMS, 150)
                msg2 = Mid(txtSMS, 151, Len(txtSMS) - 150)
                If Len(msg2) > 150 Then
                    Dim msg3 As String
                    msg3 = Mid(msg2, 151, Len(msg2) - 150)
                    msg2 = Strings.Left(msg2, 150)
                    '########################################################################################
                    SerialPort2.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort2.Write(msg1 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort2.DiscardInBuffer()
                    Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
                    Dim intervalOfTimeNum As Double = 6
                    Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox4.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox4.Image = My.Resources.verde_off
                    '########################################################################################
                    SerialPort2.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort2.Write(msg2 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort2.DiscardInBuffer()
                    finishDateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox4.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox4.Image = My.Resources.verde_off
                    '########################################################################################
                    SerialPort2.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort2.Write(msg3 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort2.DiscardInBuffer()
                    finishDateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox4.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox4.Image = My.Resources.verde_off
                    '########################################################################################
                Else
                    SerialPort2.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort2.Write(msg1 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort2.DiscardInBuffer()
                    Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
                    Dim intervalOfTimeNum As Double = 6
                    Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox4.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox4.Image = My.Resources.verde_off
                    SerialPort2.Write("AT+CMGS=""" + numero + """" + vbCr)
                    Thread.Sleep(1000)
                    SerialPort2.Write(msg2 + Chr(26))
                    Thread.Sleep(1000)
                    SerialPort2.DiscardInBuffer()
                    finishDateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                    PictureBox4.Image = My.Resources.verde_on
                    While Now <= finishDateTime
                        System.Windows.Forms.Application.DoEvents()
                    End While
                    PictureBox4.Image = My.Resources.verde_off
                End If
            Else
                SerialPort2.Write("AT+CMGS=""" + numero + """" + vbCr)
                Thread.Sleep(1000)
                SerialPort2.Write(txtSMS + Chr(26))
                Thread.Sleep(1000)
                SerialPort2.DiscardInBuffer()
                Dim intervalOfTimeSeg As Double = (1.1574074074074073E-05)
                Dim intervalOfTimeNum As Double = 6
                Dim finishDateTime As DateTime = Now.AddSeconds(intervalOfTimeSeg).AddSeconds(intervalOfTimeNum)
                PictureBox4.Image = My.Resources.verde_on
                While Now <= finishDateTime
                    System.Windows.Forms.Application.DoEvents()
                End While
                PictureBox4.Image = My.Resources.verde_off
            End If
            enviar_msg_2 = True
        Catch ex As Exception
            enviar_msg_2 = False
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - enviar_msg_2")
            Err.Clear()
        End Try
    End Function
#End Region
#End Region
End Class
