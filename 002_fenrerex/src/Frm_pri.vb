' Runs the main server form. On load it reads the interface language from the serv_com table and
' loads the SMTP settings row from the smtp table into rst_correo. Only when the server, port and
' sender address are all filled in does it start a worker thread that polls the correos queue
' table. Each pass, the worker takes the first queued row, deletes it, and sends one message per
' semicolon-separated address, using the settings still held open in rst_correo and reporting
' results in ListBox1. idioma chooses English or Spanish for the list messages and mail labels.
' Closing the form closes the shared recordsets and connections and ends the process.
Imports System.Threading
Imports System.Net.Mail
Imports ADODB
Imports fenrerex.Delegates_ad.Listboxes_ad

Public Class Frm_pri
    Dim lengua As New lenguaje
    ''' <summary>
    ''' SMTP settings row, opened once in Frm_pri_Load and kept open. The worker thread reads
    ''' server, port, sender, credentials and SSL flag from it on every send.
    ''' </summary>
    Dim rst_correo As New ADODB.Recordset
    Dim thread_correo As Thread
    ''' <summary>
    ''' Queue recordset, reopened on each polling pass. It is a field so the catch block in correo
    ''' can close it after a failure.
    ''' </summary>
    Dim rst_correos As Recordset
    ''' <summary>
    ''' Opens the shared serv_cn connection and server_rst recordset, then copies the stored
    ''' language into idioma. If the field is null or empty, idioma keeps whatever value it already
    ''' had.
    ''' </summary>
    Private Sub base_dat()
        Try
            Dim aux As String
            ' The settings database sits under the user's application data folder, in the tellatra
            ' subfolder.
            aux = Environ("appdata") & "\tellatra\server.dll"
            serv_cn = New ADODB.Connection()
            serv_cn.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & aux & ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD")
            server_rst.Open("select * from serv_com", serv_cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            'cargar idioma
            If Not IsDBNull(server_rst.Fields("lenguaje").Value) Then
                If server_rst.Fields("lenguaje").Value.ToString <> "" Then
                    idioma = server_rst.Fields("lenguaje").Value.ToString
                End If
            End If
            'cargar idioma
        Catch ex As Exception
            ' Any failure here only shows a message box, so idioma stays unchanged and loading
            ' carries on.
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Shuts down the app on form close. ExitThread runs first, then every recordset and connection
    ''' that is still open (State &gt; 0) is closed and released.
    ''' </summary>
    Private Sub Frm_pri_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Application.ExitThread()
        rst_correos = Nothing
        If rst_correo.State > 0 Then
            rst_correo.Close()
            rst_correo = Nothing
        End If
        If server_rst.State > 0 Then
            server_rst.Close()
            server_rst = Nothing
        End If
        If serv_cn.State > 0 Then
            serv_cn.Close()
            serv_cn = Nothing
        End If
        ' dbs is checked for Nothing before use, unlike server_rst and serv_cn.
        If IsNothing(dbs) = False Then
            If dbs.State > 0 Then dbs.Close()
            dbs = Nothing
        End If
        ' The End statement stops the whole process. The mail thread is a default foreground
        ' thread looping forever, so without End it could keep the process alive.
        Application.Exit()
        End
    End Sub

    ''' <summary>
    ''' Loads settings and language, then decides whether the mail worker can run. Only the first
    ''' smtp row is checked. The icon shows modem_on when the worker starts and modem_off otherwise.
    ''' </summary>
    Private Sub Frm_pri_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' base_dat runs only when server_rst is still closed, so a second load does not reopen
            ' it.
            If server_rst.State = 0 Then base_dat()
            lengua.lgj_frm_pri()
            ' If carga_db fails, the smtp table is never read and the "no mail server" message is
            ' shown.
            If carga_db(dbs, "tellatra") Then
                base_datver()
                rst_correo.Open("select * from smtp;", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                ' The nested checks require the first smtp row to have non-null, non-empty server,
                ' Puerto and correo values, in that order. Each failing level adds the same
                ' configuration error and modem_off icon.
                If rst_correo.EOF = False Then
                    rst_correo.MoveFirst()
                    If IsDBNull(rst_correo.Fields("server").Value) = False Then
                        If rst_correo.Fields("server").Value.ToString <> "" Then
                            If IsDBNull(rst_correo.Fields("Puerto").Value) = False Then
                                If rst_correo.Fields("Puerto").Value.ToString <> "" Then
                                    If IsDBNull(rst_correo.Fields("correo").Value) = False Then
                                        If rst_correo.Fields("correo").Value.ToString <> "" Then
                                            ' The worker loops until the process ends, so this is
                                            ' the only start from the UI. Later restarts come from
                                            ' inicializa_correo.
                                            thread_correo = New Thread(AddressOf correo)
                                            thread_correo.Start()
                                            PictureBox1.Load(Environ("appdata") & "/tellatra/modem_on.png")
                                        Else
                                            If idioma = "English" Then
                                                ListBox1.Items.Add("Error Mail Server Configuration")
                                            Else
                                                ListBox1.Items.Add("Error de Configuración de Servidor de Correo")
                                            End If
                                            PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
                                        End If
                                    Else
                                        If idioma = "English" Then
                                            ListBox1.Items.Add("Error Mail Server Configuration")
                                        Else
                                            ListBox1.Items.Add("Error de Configuración de Servidor de Correo")
                                        End If
                                        PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
                                    End If
                                Else
                                    If idioma = "English" Then
                                        ListBox1.Items.Add("Error Mail Server Configuration")
                                    Else
                                        ListBox1.Items.Add("Error de Configuración de Servidor de Correo")
                                    End If
                                    PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
                                End If
                            Else
                                If idioma = "English" Then
                                    ListBox1.Items.Add("Error Mail Server Configuration")
                                Else
                                    ListBox1.Items.Add("Error de Configuración de Servidor de Correo")
                                End If
                                PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
                            End If
                        Else
                            If idioma = "English" Then
                                ListBox1.Items.Add("Error Mail Server Configuration")
                            Else
                                ListBox1.Items.Add("Error de Configuración de Servidor de Correo")
                            End If
                            PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
                        End If
                    Else
                        If idioma = "English" Then
                            ListBox1.Items.Add("Error Mail Server Configuration")
                        Else
                            ListBox1.Items.Add("Error de Configuración de Servidor de Correo")
                        End If
                        PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
                    End If
                Else
                    If idioma = "English" Then
                        ListBox1.Items.Add("Error Mail Server Configuration")
                    Else
                        ListBox1.Items.Add("Error de Configuración de Servidor de Correo")
                    End If
                    PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
                End If
            Else
                ' Reached when carga_db returns False.
                If idioma = "English" Then
                    ListBox1.Items.Add("There is no Mail Server")
                Else
                    ListBox1.Items.Add("No Existe Servidor de Correo")
                End If
                PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
            End If

        Catch ex As Exception
            ' An exception anywhere in loading leaves the icon off and writes the error to the log
            ' instead of showing it.
            PictureBox1.Load(Environ("appdata") & "/tellatra/modem_off.png")
            errors_log(Err.Description.ToString, "Servidor - Correo - Frm_pri_Load")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Endless polling loop on the worker thread. Errors in one pass are caught inside the loop, so
    ''' polling continues. Only an error escaping that inner handler reaches the outer catch, which
    ''' ends this thread after starting a new one.
    ''' </summary>
    Private Sub correo()
        ' Declared outside the loop so error messages can show the address list of the last row
        ' read. Before any row is read it is Nothing and prints as empty.
        Dim correo_final As String
        Try
            Dim correo_msj, buzon As String
            Dim nPos As Integer
            While True
                Try
                    If My.Computer.Network.IsAvailable Then
                        rst_correos = New ADODB.Recordset
                        ' A fresh read-only recordset each pass lets rows inserted since the last
                        ' pass be seen.
                        rst_correos.Open("select * from correos;", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)


                        If rst_correos.EOF = False Then
                            ' Only the first row is handled per pass. A first row with an empty
                            ' cuenta is deleted without sending.
                            If IsDBNull(rst_correos.Fields("cuenta").Value) = False And rst_correos.Fields("cuenta").Value.ToString <> "" Then

                                ' The port text goes through CInt, so a non-numeric Puerto throws
                                ' and is handled by the catch below.
                                Dim f_correo As New SmtpClient(rst_correo.Fields("server").Value.ToString, CInt(rst_correo.Fields("Puerto").Value.ToString))


                                correo_msj = rst_correos.Fields("mail").Value.ToString
                                ' Keeps the whole semicolon-separated list for the status and
                                ' error lines, while buzon is narrowed to single addresses.
                                correo_final = correo_msj
                                buzon = correo_msj
                                ' The id text is converted to Double by implicit conversion, which
                                ' throws on non-numeric text.
                                Dim ident As Double = rst_correos.Fields("id").Value.ToString
                                ' A row whose cuenta is "@" is the placeholder inserted when the
                                ' queue is empty. It is deleted without sending, and the recordset
                                ' is closed here because Continue While skips the close further
                                ' down.
                                If rst_correos.Fields("cuenta").Value.ToString = "@" Then
                                    dbs.Execute("delete from correos where id = " & ident)
                                    rst_correos.Close()
                                    Continue While
                                End If
                                ' The event type serves as both the mail subject and a labelled
                                ' line in the body.
                                Dim tipo_ev As String = rst_correos.Fields("tipo").Value.ToString
                                'cuenta-fecha-hora-juego-nomcta-part-numpart-desc
                                'Variables
                                Dim cuenta, fecha, hora, nom_cta, num_part, part, descripcion, url, title_cta, title_fecha, title_hora, title_nom_cta, title_part, title_numpart, title_tipo, title_desc, title_url As String
                                cuenta = rst_correos.Fields("cuenta").Value.ToString
                                nom_cta = rst_correos.Fields("nom_cuenta").Value.ToString
                                num_part = rst_correos.Fields("num_part").Value.ToString
                                part = rst_correos.Fields("particion").Value.ToString
                                descripcion = rst_correos.Fields("descripcion").Value.ToString
                                fecha = rst_correos.Fields("fecha").Value.ToString
                                hora = rst_correos.Fields("hora").Value.ToString
                                url = rst_correos.Fields("url").Value.ToString
                                'Variables

                                'cargar mail
                                borra_correo(ident)
                                ' The row is already deleted above before any send, so a failing
                                ' send does not leave it queued for a later pass. nPos is the
                                ' position of the first ";", and buzon becomes the text before it,
                                ' e.g. "a@x;b@y;c@z" gives nPos 4 and buzon "a@x".
                                nPos = InStr(correo_msj, ";")
                                If (nPos > 0) Then
                                    buzon = Mid(correo_msj, 1, nPos - 1)
                                End If
                                'cargar mail

                                If idioma = "English" Then
                                    ' Labels for the body lines. The body starts with the stored
                                    ' mensaje text, followed by these labels and the row's values.
                                    title_cta = " Account: "
                                    title_fecha = " Date: "
                                    title_hora = " Time: "
                                    title_nom_cta = " Account Name: "
                                    title_part = " Partition: "
                                    title_numpart = "Partition Number: "
                                    title_tipo = " Event TyPe: "
                                    title_desc = "Zone Description and / or User: "
                                    title_url = "URL: "
                                Else
                                    title_cta = " Cuenta: "
                                    title_fecha = " Fecha: "
                                    title_hora = " Hora: "
                                    title_nom_cta = " Nombre de Cuenta: "
                                    title_part = " Partición: "
                                    title_numpart = " Número de Partición :"
                                    title_tipo = " Tipo de Evento: "
                                    title_desc = "Descripción de Zona y/o Usuario: "
                                    title_url = "URL: "
                                End If

                                ' Multi-address path. It sends to the first address here, to each
                                ' middle address in the loop, and leaves the last segment for the
                                ' common send after this block.
                                If (InStr(correo_msj, ";") > 0) Then

                                    Dim mail_ms As New MailMessage(rst_correo.Fields("empresa").Value.ToString & "<" & rst_correo.Fields("correo").Value.ToString & ">", buzon, tipo_ev, rst_correo.Fields("mensaje").Value.ToString & vbNewLine & title_fecha & fecha & title_hora & hora & vbNewLine & title_cta & cuenta & title_nom_cta & nom_cta & vbNewLine & vbNewLine & title_numpart & num_part & title_part & part & vbNewLine & vbNewLine & title_tipo & tipo_ev & vbNewLine & vbNewLine & title_desc & descripcion & vbNewLine & vbNewLine & title_url & url)

                                    ' Only the exact text "True" or "False" changes EnableSsl. Any
                                    ' other value leaves the SmtpClient's own setting.
                                    If rst_correo.Fields("ssl_1").Value.ToString = "True" Then
                                        f_correo.EnableSsl = True
                                        ' The callback is set process-wide on ServicePointManager,
                                        ' so it applies to every later SSL connection in the
                                        ' program, not just this client.
                                        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidarCertificado
                                    ElseIf rst_correo.Fields("ssl_1").Value.ToString = "False" Then
                                        f_correo.EnableSsl = False
                                    End If
                                    f_correo.Credentials = New System.Net.NetworkCredential(rst_correo.Fields("Usuario").Value.ToString, rst_correo.Fields("clave").Value.ToString)
                                    f_correo.Send(mail_ms)
                                    ' Walks the remaining separators. For "a@x;b@y;c@z", the
                                    ' search from 5 finds 8, so buzon = Mid(s, 5, 3) = "b@y" is
                                    ' sent and nPos becomes 8. The search from 9 finds none, so
                                    ' the loop exits.
                                    While True
                                        If InStr(nPos + 1, correo_msj, ";") > 0 Then
                                            Dim nPos_rev As Integer = InStr(nPos + 1, correo_msj, ";")
                                            buzon = Mid(correo_msj, nPos + 1, nPos_rev - (nPos + 1))
                                            Dim mail_msg As New MailMessage(rst_correo.Fields("empresa").Value.ToString & "<" & rst_correo.Fields("correo").Value.ToString & ">", buzon, tipo_ev, rst_correo.Fields("mensaje").Value.ToString & vbNewLine & title_fecha & fecha & title_hora & hora & vbNewLine & title_cta & cuenta & title_nom_cta & nom_cta & vbNewLine & vbNewLine & title_numpart & num_part & title_part & part & vbNewLine & vbNewLine & title_tipo & tipo_ev & vbNewLine & vbNewLine & title_desc & descripcion & vbNewLine & vbNewLine & title_url & url)
                                            If rst_correo.Fields("ssl_1").Value.ToString = "True" Then
                                                f_correo.EnableSsl = True
                                                System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidarCertificado
                                            ElseIf rst_correo.Fields("ssl_1").Value.ToString = "False" Then
                                                f_correo.EnableSsl = False
                                            End If
                                            f_correo.Credentials = New System.Net.NetworkCredential(rst_correo.Fields("Usuario").Value.ToString, rst_correo.Fields("clave").Value.ToString)
                                            f_correo.Send(mail_msg)

                                            nPos = nPos_rev
                                        Else
                                            Exit While
                                        End If
                                    End While
                                    ' Takes everything after the last ";". In the example, Mid(s,
                                    ' 9, 11 - 8) gives "c@z". A trailing ";" leaves an empty
                                    ' string here.
                                    buzon = Mid(correo_msj, nPos + 1, Len(correo_msj) - nPos)
                                End If


                                ' Common final send: it goes to the whole mail text when there is
                                ' no ";", or to the last segment after the multi-address path.
                                Dim mail As New MailMessage(rst_correo.Fields("empresa").Value.ToString & "<" & rst_correo.Fields("correo").Value.ToString & ">", buzon, tipo_ev, rst_correo.Fields("mensaje").Value.ToString & vbNewLine & title_fecha & fecha & title_hora & hora & vbNewLine & title_cta & cuenta & title_nom_cta & nom_cta & vbNewLine & vbNewLine & title_numpart & num_part & title_part & part & vbNewLine & vbNewLine & title_tipo & tipo_ev & vbNewLine & vbNewLine & title_desc & descripcion & vbNewLine & vbNewLine & title_url & url)
                                If rst_correo.Fields("ssl_1").Value.ToString = "True" Then
                                    f_correo.EnableSsl = True
                                    System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidarCertificado
                                ElseIf rst_correo.Fields("ssl_1").Value.ToString = "False" Then
                                    f_correo.EnableSsl = False
                                End If
                                f_correo.Credentials = New System.Net.NetworkCredential(rst_correo.Fields("Usuario").Value.ToString, rst_correo.Fields("clave").Value.ToString)
                                f_correo.Send(mail)
                            Else
                                ' The first row has a null or empty cuenta. Its id object is
                                ' converted to Double for borra_correo.
                                borra_correo(rst_correos.Fields("id").Value)
                                rst_correos.Close()
                                Continue While
                            End If

                            If idioma = "English" Then
                                ' Reached only after every send for the row has succeeded, and
                                ' lists all of its addresses.
                                appendText(Me, ListBox1, "Sent Mail Address (s): " & correo_final)
                            Else
                                appendText(Me, ListBox1, "Correo Enviado Dirección(s): " & correo_final)
                            End If
                        Else
                            ' With the queue empty, a placeholder row is inserted and the thread
                            ' waits half a second. The next pass finds that row and deletes it at
                            ' the "@" check, then polls again without waiting.
                            dbs.Execute("insert into correos(cuenta)values('@')")
                            Thread.Sleep(500)
                        End If
                        ' Skipped by both Continue While paths, which close the recordset
                        ' themselves.
                        rst_correos.Close()
                    Else
                        ' No database access happens while the network is unavailable. The loop
                        ' goes straight on to the next pass.
                        If idioma = "English" Then
                            appendText(Me, ListBox1, "Not Connected Network Service, Verify Connections")
                        Else
                            appendText(Me, ListBox1, "No Esta Conectado el Servicio de Red, verifique las conexiones")
                        End If
                    End If
                Catch ex As Exception
                    ' One failed pass is logged and reported, then the loop continues with the
                    ' next row. Any rows already deleted are not re-queued.
                    errors_log(Err.Description.ToString, "Servidor - Correo - correo")
                    If idioma = "English" Then
                        appendText(Me, ListBox1, "Could not Send the Mail: " & correo_final & " - " & ex.Message)
                    Else
                        appendText(Me, ListBox1, "No fue Posible Enviar al Buzón de: " & correo_final & " - " & ex.Message)
                    End If
                    ' Closing here makes sure the next pass opens a new recordset. Setting it to
                    ' Nothing means a later failure before reassignment throws at this State
                    ' check, which passes the error to the outer catch.
                    If rst_correos.State > 0 Then
                        rst_correos.Close()
                        rst_correos = Nothing
                    End If
                End Try
            End While
        Catch ex As Exception
            ' Ends this thread's loop. After logging and a half-second wait, a new worker thread
            ' is started in its place.
            If idioma = "English" Then
                appendText(Me, ListBox1, "Could not Send the Mail: " & correo_final & " - " & ex.Message)
            Else
                appendText(Me, ListBox1, "No fue Posible Enviar al Buzón de: " & correo_final & " - " & ex.Message)
            End If
            errors_log(Err.Description.ToString, "Servidor - Correo - correo")
            Err.Clear()
            Thread.Sleep(500) 'esperacion de respuesta en servidor
            inicializa_correo()
        End Try
    End Sub
    ''' <summary>
    ''' Certificate check installed whenever SSL is on. It accepts a server certificate only when
    ''' the chain and name checks report no policy errors.
    ''' </summary>
    Private Shared Function ValidarCertificado(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Deletes the row of id from correos, with the id as a parameter.
    ''' </summary>
    Private Sub borra_correo(ByVal id As Double)
        ' Uses a parameter instead of building the SQL from text. The parameter is a Double with
        ' size 0, which ADO ignores for fixed-size types.
        Dim comando As New ADODB.Command
        comando.ActiveConnection = dbs
        comando.CommandText = "delete from correos where id = ?"
        comando.Parameters.Append(comando.CreateParameter("id", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, id))
        comando.Execute()
    End Sub

    ''' <summary>
    ''' Starts a new worker thread for correo without waiting for the current thread. It is called
    ''' from correo's outer catch just before that thread ends.
    ''' </summary>
    Private Sub inicializa_correo()
        thread_correo = New Thread(AddressOf correo)
        thread_correo.Start()
    End Sub

    Private Sub HistoriaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HistoriaToolStripMenuItem.Click
        ' Opens frm_correo as a modal dialog, and this form waits until it is closed.
        frm_correo.TopLevel = True
        frm_correo.ShowDialog()
    End Sub
End Class
