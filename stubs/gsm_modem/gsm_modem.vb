' Stand-in for a GSM modem on a serial line (006_smsmsj, modems 1-4). It makes a pseudo-terminal
' pair with socat: the program opens <port> (the path to write in sms_conf.puertoN; Mono needs the
' LD_PRELOAD library stubs/ptylines to open it), the modem works on <port>.modem. It answers AT,
' AT+CREG? (registered, home network), AT+CSQ (the given signal, 0-31), AT+CPIN, AT+CMGF and
' AT+CMGS with its "> " prompt; the text up to Ctrl+Z is the SMS, recorded as one line
' "number<TAB>text" (CR and LF written as \r and \n) in <record file>, and answered 2 s later (the
' network's time) with "+CMGS: n" and OK. Anything else gets ERROR. With --cme N the first SMS is
' not recorded and is answered with "+CME ERROR: N" instead.
' Usage: mono gsm_modem.exe <port> <record file> [signal] [--cme N]

Module gsm_modem
    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: gsm_modem <port> <record file> [signal] [--cme N]")
            Return 2
        End If
        Dim puerto As String = args(0), registro As String = args(1)
        Dim senal As String = "20", cme As String = ""
        For i As Integer = 2 To args.Length - 1
            If args(i) = "--cme" AndAlso i + 1 < args.Length Then
                cme = args(i + 1) : i += 1
            Else
                senal = args(i)
            End If
        Next
        Dim socat As Process = Process.Start(New ProcessStartInfo("socat", "pty,link=" & puerto & ",raw,echo=0 pty,link=" & puerto & ".modem,raw,echo=0") With {.UseShellExecute = False})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not socat.HasExited Then socat.Kill()
        ' kill (SIGTERM) or Ctrl+C end the stand-in and its socat.
        Dim senales As New Threading.Thread(Sub()
                                                Mono.Unix.UnixSignal.WaitAny(New Mono.Unix.UnixSignal() {New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGTERM), New Mono.Unix.UnixSignal(Mono.Unix.Native.Signum.SIGINT)})
                                                Environment.Exit(0)
                                            End Sub)
        senales.IsBackground = True
        senales.Start()
        Dim fin As Date = Now.AddSeconds(10)
        Dim linea As FileStream = Nothing
        Do Until linea IsNot Nothing
            Try
                If Not File.Exists(puerto) Then Throw New FileNotFoundException(puerto)
                linea = New FileStream(puerto & ".modem", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Catch ex As IOException
                If Now > fin Then Console.Error.WriteLine("socat did not make the pty pair") : Return 1
                Threading.Thread.Sleep(50)
            End Try
        Loop
        Using linea
            Console.WriteLine("modem on " & puerto & " (socat " & socat.Id & ")")
            Dim enviados As Integer = 0, numero As String = Nothing
            Dim texto As New StringBuilder
            Dim b As Integer = linea.ReadByte()
            Do While b >= 0
                Dim c As Char = ChrW(b)
                If numero IsNot Nothing Then
                    ' Text mode after AT+CMGS: everything up to Ctrl+Z is the message.
                    If b = 26 Then
                        Threading.Thread.Sleep(2000)
                        If cme <> "" Then
                            Responde(linea, vbCrLf & "+CME ERROR: " & cme & vbCrLf)
                            Console.WriteLine("+CME ERROR: " & cme & " to SMS for " & numero)
                            cme = ""
                        Else
                            enviados += 1
                            File.AppendAllText(registro, numero & vbTab & texto.ToString().Replace(vbCr, "\r").Replace(vbLf, "\n") & vbLf)
                            Responde(linea, vbCrLf & "+CMGS: " & enviados & vbCrLf & vbCrLf & "OK" & vbCrLf)
                            Console.WriteLine("SMS to " & numero)
                        End If
                        numero = Nothing : texto.Clear()
                    Else
                        texto.Append(c)
                    End If
                ElseIf c = vbCr Then
                    Dim orden As String = texto.ToString().Trim() : texto.Clear()
                    Dim ordenMay As String = orden.ToUpperInvariant()
                    If ordenMay = "" Then
                    ElseIf ordenMay = "AT" OrElse ordenMay.StartsWith("AT+CPIN=") OrElse ordenMay.StartsWith("AT+CMGF=") Then
                        Responde(linea, vbCrLf & "OK" & vbCrLf)
                    ElseIf ordenMay = "AT+CPIN?" Then
                        Responde(linea, vbCrLf & "+CPIN: READY" & vbCrLf & vbCrLf & "OK" & vbCrLf)
                    ElseIf ordenMay = "AT+CREG?" Then
                        Responde(linea, vbCrLf & "+CREG: 0,1" & vbCrLf & vbCrLf & "OK" & vbCrLf)
                    ElseIf ordenMay = "AT+CSQ" Then
                        Responde(linea, vbCrLf & "+CSQ: " & senal & ",0" & vbCrLf & vbCrLf & "OK" & vbCrLf)
                    ElseIf ordenMay.StartsWith("AT+CMGS=") Then
                        numero = orden.Substring(8).Trim(""""c)
                        Responde(linea, vbCrLf & "> ")
                    Else
                        Responde(linea, vbCrLf & "ERROR" & vbCrLf)
                    End If
                ElseIf c <> vbLf Then
                    texto.Append(c)
                End If
                b = linea.ReadByte()
            Loop
        End Using
        Return 0
    End Function

    Private Sub Responde(ByVal linea As FileStream, ByVal respuesta As String)
        Dim datos() As Byte = Encoding.ASCII.GetBytes(respuesta)
        linea.Write(datos, 0, datos.Length)
        linea.Flush()
    End Sub
End Module
