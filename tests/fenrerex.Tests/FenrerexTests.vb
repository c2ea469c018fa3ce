' Tests of 002_fenrerex. The mail worker loops forever on a foreground thread and the form's
' FormClosed ends the process, so the jobs of the worker run the program itself (mono fenrerex.exe)
' against a small SMTP listener of the test's own; the others show the forms in process.
Public Class FenrerexTests
    ''' <summary>
    ''' My.Forms holds one default instance of each form, shared by the tests that use it.
    ''' </summary>
    Private ReadOnly Formas As fenrerex.My.MyProject.MyForms = fenrerex.My.MyProject.Forms

    ''' <summary>A small SMTP listener on 127.0.0.1: answers every command and keeps each message (RCPT lines and data).</summary>
    Private Class ServidorSmtp
        ''' <summary>
        ''' Port 0 lets the system pick a free port; Puerto reads it back after Start.
        ''' </summary>
        Public ReadOnly Escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Public ReadOnly Correos As New Concurrent.ConcurrentQueue(Of String)
        Public Sub New()
            Escucha.Start()
            ' A background thread doesn't keep the test process alive after the tests end.
            Dim t As New Threading.Thread(AddressOf Atiende) With {.IsBackground = True}
            t.Start()
        End Sub
        Public ReadOnly Property Puerto As Integer
            Get
                Return CType(Escucha.LocalEndpoint, Net.IPEndPoint).Port
            End Get
        End Property
        Private Sub Atiende()
            ' When the listener is stopped, AcceptTcpClient throws and the empty Catch ends the
            ' thread quietly.
            Try
                Do
                    ' One client is served at a time, and the greeting 220 goes out first.
                    Using c = Escucha.AcceptTcpClient(), s = c.GetStream(), r As New IO.StreamReader(s), w As New IO.StreamWriter(s)
                        w.AutoFlush = True
                        w.Write("220 listo" & vbCrLf)
                        Dim msj As String = "", linea As String = r.ReadLine()
                        Do Until linea Is Nothing OrElse linea = "QUIT"
                            ' RCPT lines are kept so that each message shows which address it went
                            ' to.
                            If linea.StartsWith("RCPT") Then msj &= linea & vbLf
                            If linea = "DATA" Then
                                w.Write("354 datos" & vbCrLf)
                                linea = r.ReadLine()
                                ' Every line up to the lone "." belongs to the message; each DATA
                                ' command queues one message.
                                Do Until linea = "."
                                    msj &= linea & vbLf
                                    linea = r.ReadLine()
                                Loop
                                Correos.Enqueue(msj)
                                msj = ""
                            End If
                            ' Every command gets 250, including the end of the data.
                            w.Write("250 ok" & vbCrLf)
                            linea = r.ReadLine()
                        Loop
                    End Using
                Loop
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>The body of a kept message (base64, as the Spanish field titles are not ASCII).</summary>
    Private Function Cuerpo(ByVal msj As String) As String
        ' The headers end at the first blank line (two LFs, since the lines were joined with
        ' vbLf). The base64 body has its line breaks removed before it is decoded.
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(msj.Split({vbLf & vbLf}, 2, StringSplitOptions.None)(1).Replace(vbLf, "")))
    End Function

    ''' <summary>Starts the program as the README does and waits for the first line in correos_hst.</summary>
    Private Function Corre() As List(Of String)
        Using p As Process = Process.Start("mono", """" & IO.Path.Combine(Raiz, "002_fenrerex", "src", "bin", "Debug", "net48", "fenrerex.exe") & """")
            Try
                ' The wait is bounded at 30; whether anything was logged or not, the rows are read
                ' after the program ends.
                Espera(Function() Filas("select text from correos_hst").Count > 0, 30)
            Finally
                p.Kill()
                ' Waiting for the exit keeps the killed program from touching the database during
                ' the next test.
                p.WaitForExit()
            End Try
        End Using
        Return Filas("select text from correos_hst")
    End Function

    Private Sub ConfiguraSmtp(ByVal puerto As Integer)
        ' No SSL, and an empty user and password.
        Ejecuta("insert into smtp (server, Puerto, correo, empresa, mensaje, ssl_1, Usuario, clave) values ('127.0.0.1', @p0, 'alarmas@tellatra.local', 'Tellatra', 'Aviso de alarma', 'False', '', '')", puerto)
    End Sub

    Private Sub Encola(ByVal cuenta As String, ByVal mail As String)
        ' Fixed fields, which the body test looks for one by one.
        Ejecuta("insert into correos (cuenta, nom_cuenta, particion, tipo, descripcion, num_part, url, mail, fecha, hora) values (@p0, 'Casa Perez', 'Principal', 'ROBO', 'Zona 3 Cocina', '1', 'http://127.0.0.1/m', @p1, '15/12/2026', '21:50:00')", cuenta, mail)
    End Sub

    ''' <summary>The program keeps its connections and language in Module1; each in-process test starts from none.</summary>
    Private Sub Limpia(Optional ByVal lenguaje As String = "Español")
        ' A State above 0 means the connection is open, so it is closed for the form's load to
        ' reopen.
        If server_rst.State > 0 Then server_rst.Close()
        If dbs.State > 0 Then dbs.Close()
        ' The language is cleared so that it is read again from the database Prepara(lenguaje)
        ' makes.
        idioma = ""
        Prepara(lenguaje)
    End Sub

    <Fact>
    Public Sub Envia_cada_correo_de_la_cola_a_cada_direccion_y_lo_registra()
        Prepara()
        Dim smtp As New ServidorSmtp
        ConfiguraSmtp(smtp.Puerto)
        ' Three addresses joined with ';' give three messages, one per address, but a single
        ' history line.
        Encola("1234", "a@x.com;b@y.com;c@z.com")
        Assert.Equal({"Correo Enviado Dirección(s): a@x.com;b@y.com;c@z.com"}, Corre())
        Assert.Empty(Filas("select id from correos where cuenta = '1234'"))
        Dim correos() As String = smtp.Correos.ToArray()
        Assert.Equal(3, correos.Length)
        For i = 0 To 2
            ' The messages arrive in the same order as the addresses.
            Assert.Contains("RCPT TO:<" & {"a@x.com", "b@y.com", "c@z.com"}(i) & ">", correos(i))
            Assert.Contains("From: ""Tellatra"" <alarmas@tellatra.local>", correos(i))
            Assert.Contains("Subject: ROBO", correos(i))
            Assert.StartsWith("Aviso de alarma", Cuerpo(correos(i)))
            For Each campo In {"1234", "Casa Perez", "Principal", "Zona 3 Cocina", "15/12/2026", "21:50:00", "http://127.0.0.1/m"}
                Assert.Contains(campo, Cuerpo(correos(i)))
            Next
        Next
    End Sub

    ' A marker row ('@') and a row without an account are both deleted unsent, and the queue goes on.
    <Theory>
    <InlineData("@")>
    <InlineData("")>
    Public Sub Una_fila_arroba_o_sin_cuenta_se_borra_sin_enviar(ByVal cuenta As String)
        Prepara()
        Dim smtp As New ServidorSmtp
        ConfiguraSmtp(smtp.Puerto)
        Encola(cuenta, "nadie@x.com")
        Encola("1234", "b@y.com")
        Assert.Equal({"Correo Enviado Dirección(s): b@y.com"}, Corre())
        ' Both rows leave the queue: the first unsent, the second sent.
        Assert.Empty(Filas("select id from correos where mail is not null"))
        Assert.Equal(1, smtp.Correos.Count)
        Assert.DoesNotContain("nadie@x.com", smtp.Correos.Single())
    End Sub

    <Fact>
    Public Sub Sin_servidor_smtp_registra_que_no_pudo_enviar()
        Prepara()
        Dim smtp As New ServidorSmtp
        ' With the listener stopped, the port refuses connections while its number stays valid for
        ' the configuration.
        smtp.Escucha.Stop()
        ConfiguraSmtp(smtp.Puerto)
        Encola("1234", "a@x.com")
        ' After the " - ", the line carries the error text.
        Assert.StartsWith("No fue Posible Enviar al Buzón de: a@x.com - ", Corre().Single())
        Assert.Empty(Filas("select id from correos where cuenta = '1234'"))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("server")>
    <InlineData("Puerto")>
    <InlineData("correo")>
    Public Sub Sin_configuracion_completa_muestra_el_error_y_modem_off(ByVal vacio As String)
        Limpia()
        ' An empty InlineData leaves no smtp row at all; the others null one required field.
        If vacio <> "" Then
            ConfiguraSmtp(25)
            Ejecuta("update smtp set " & vacio & " = null")
        End If
        Dim f As New fenrerex.Frm_pri
        f.Show()
        Assert.Equal({"Error de Configuración de Servidor de Correo"}, f.ListBox1.Items.Cast(Of String)())
        ' The form shows the modem_off image along with the error.
        Assert.EndsWith("modem_off.png", f.PictureBox1.ImageLocation)
        f.Hide()
    End Sub

    <Fact>
    Public Sub Historia_muestra_las_lineas_de_correos_hst_mas_nuevas_primero()
        Limpia()
        Ejecuta("insert into correos_hst (fecha, hora, text) values ('2026-12-01', '10:00', 'uno'), ('2026-12-02', '11:00', 'dos')")
        Dim f As New fenrerex.Frm_pri
        f.Show()
        Dim lineas() As String = Nothing
        ' The timer runs on the UI thread half a second later, copies the history list and closes
        ' the form; the asserts rely on lineas being filled by the time PerformClick returns.
        Dim t As New Timer With {.Interval = 500}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               lineas = Formas.frm_correo.ListBox1.Items.Cast(Of String)().ToArray()
                               Formas.frm_correo.Close()
                           End Sub
        t.Start()
        f.HistoriaToolStripMenuItem.PerformClick()
        ' The newer row, from 02/12, comes first.
        Assert.Equal(2, lineas.Length)
        Assert.EndsWith("11:00 dos", lineas(0))
        Assert.EndsWith("10:00 uno", lineas(1))
        f.Hide()
    End Sub

    <Fact>
    Public Sub En_ingles_los_textos_son_ingleses()
        Limpia("English")
        Formas.Frm_pri.Show()
        Assert.Equal({"Send Mail Tellatra", "Mail Server", "History"}, {Formas.Frm_pri.Text, Formas.Frm_pri.Label4.Text, Formas.Frm_pri.HistoriaToolStripMenuItem.Text})
        ' The missing configuration is reported in English too.
        Assert.Equal({"Error Mail Server Configuration"}, Formas.Frm_pri.ListBox1.Items.Cast(Of String)())
        Formas.frm_correo.Show()
        Assert.Equal("Mail History", Formas.frm_correo.Text)
        Formas.frm_correo.Close()
        Formas.Frm_pri.Hide()
    End Sub
End Class
