' 006_smsmsj: each kind of channel sends a queued row through Frm_pri's own threads (the form is
' shown, so Load starts them), and a +CME error resets its modem. The modem tests need the pty
' library preloaded in the test host: LD_PRELOAD=<repo>/stubs/ptylines/ptylines.so.

Public Class SmsTests
    Private Const Fila As String = "insert into sms_msj_{0} (cuenta, nom_cuenta, particion, tipo, descripcion, num_part, url, num_sms1, fecha, hora) values (@p0, 'Casa', 'Norte', 'ALARMA', @p1, '1', '', @p2, '2026-12-15', '10:00')"

    ''' <summary>
    ''' Builds the exact text expected for a Fila row: six lines, each ending in a space and CRLF,
    ''' with only the account and description varying. Sent SMS, history rows and HTTP queries are
    ''' all compared against it.
    ''' </summary>
    Private Shared Function Texto(ByVal cuenta As String, ByVal descripcion As String) As String
        Return "ALERTA DE - ACME " & vbCrLf & "2026-12-15 - 10:00 " & vbCrLf & cuenta & " - Casa " & vbCrLf & "1 - Norte " & vbCrLf & "ALARMA " & vbCrLf & descripcion & " " & vbCrLf
    End Function

    ''' <summary>The SMS a stand-in recorded: number, tab, text.</summary>
    Private Shared Function Enviados(ByVal archivo As String) As String()
        ' A record file that does not exist yet means nothing was sent, so the result is an empty
        ' array; Espera can poll this before the first send without an exception.
        If Not File.Exists(archivo) Then Return New String() {}
        ' In VB "\r" and "\n" are two-character literals, so this turns escaped CR and LF in each
        ' recorded line back into real control characters that can match Texto output.
        Return File.ReadAllLines(archivo).Select(Function(l) l.Replace("\r", vbCr).Replace("\n", vbLf)).ToArray()
    End Function

    Private Shared Function Hilo(ByVal f As Frm_pri, ByVal n As Integer) As Threading.Thread
        ' The thread field is private, so it is read by reflection; Nothing means Load never
        ' started that channel, which Termina and the last test rely on.
        Return CType(GetType(Frm_pri).GetField("thread_puerto_" & n, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Threading.Thread)
    End Function

    ''' <summary>Starts a GSM modem stand-in on the pty <appdata>/m<n>; gives its socat's id too.</summary>
    Private Shared Function Modem(ByVal n As Integer, ByVal opciones As String, ByRef socat As Integer) As Process
        ' Runs gsm_modem under mono with the pty path <AppData>/m<n>, the file it records sends
        ' to, and the options string passed through unchanged.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Raiz, "stubs", "gsm_modem", "bin", "Debug", "net48", "gsm_modem.exe") & """ " & Path.Combine(AppData, "m" & n) & " " & Path.Combine(AppData, "m" & n & ".txt") & " " & opciones)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Dim p As Process = Process.Start(psi)
        ' Blocks until the program prints its first line; the socat id is the last space-separated
        ' token with a trailing ")" removed, so a line ending "4321)" yields 4321. Any other
        ' format makes CInt throw.
        Dim linea As String = p.StandardOutput.ReadLine()
        socat = CInt(linea.Substring(linea.LastIndexOf(" ") + 1).TrimEnd(")"c))
        Return p
    End Function

    Private Shared Function Configura(ByVal columnas As String, ParamArray valores() As Object) As Frm_pri
        ' Each value becomes @p<i> in order, so columnas and valores must match one-to-one; two
        ' columns give "values ('ACME', @p0, @p1)". Only this one sms_conf row is inserted.
        Ejecuta("insert into sms_conf (empresa, " & columnas & ") values ('ACME'" & String.Concat(valores.Select(Function(v, i) ", @p" & i)) & ")", valores)
        Dim f As New Frm_pri
        ' Show raises Load, which reads the configuration and starts the channel threads, so the
        ' row must be inserted first.
        f.Show()
        Return f
    End Function

    ''' <summary>Stops the threads and stand-ins and closes what Load opened, for the next test.</summary>
    Private Shared Sub Termina(ByVal f As Frm_pri, ParamArray procesos() As Integer)
        For n As Integer = 1 To 7
            ' Each of threads 1 to 7 that exists is aborted and joined for up to ten seconds, so
            ' none can touch the ports or database after the test ends.
            If Hilo(f, n) IsNot Nothing Then Hilo(f, n).Abort() : Hilo(f, n).Join(10000)
        Next
        For Each puerto In New IO.Ports.SerialPort() {f.SerialPort1, f.SerialPort2, f.SerialPort3, f.SerialPort4}
            If puerto.IsOpen Then puerto.Close()
        Next
        f.Hide()
        For Each id As Integer In procesos
            Process.GetProcessById(id).Kill()
        Next
        ' Closes the shared connections and resets telefono so that state does not carry into the
        ' next test's Prepara.
        dbs.Close() : server_rst.Close() : serv_cn.Close()
        telefono = False
    End Sub

    <Fact>
    Public Sub Modem_envia_la_fila_en_partes_la_borra_y_la_registra()
        Prepara()
        Dim socat As Integer
        ' The same 17 given to the modem program is later expected as ProgressBar1's value.
        Dim m As Process = Modem(1, "17", socat)
        Ejecuta(String.Format(Fila, 1), "15", New String("x"c, 120), "5551")
        ' A second row with a null number checks that the number is not carried over from the
        ' first row.
        Ejecuta(String.Format(Fila, 1), "16", "sin numero", DBNull.Value)
        Dim f As Frm_pri = Configura("puerto1, velocidad1, num_bits1, pariedad1, bits1", Path.Combine(AppData, "m1"), "9600", "8", "None", "1")
        Dim ok As Boolean = Espera(Function() Filas("select modem from sms_msj_hst").Count = 2, 90)
        Dim sms() As String = Enviados(Path.Combine(AppData, "m1.txt"))
        Dim pendientes As Integer = Filas("select id from sms_msj_1 where cuenta <> '@'").Count
        Dim hst As List(Of String) = Filas("select modem, text from sms_msj_hst order by id")
        Dim lista As String = String.Join(vbLf, f.ListBox1.Items.Cast(Of String)())
        ' Form state is read before Termina, which hides the form and closes connections.
        Dim barra As Integer = f.ProgressBar1.Value
        Dim icono As Drawing.Color = CType(f.PictureBox1.Image, Drawing.Bitmap).GetPixel(0, 0)
        ' Teardown runs before any assert, so a failed assertion still stops threads and
        ' processes.
        Termina(f, m.Id, socat)
        Assert.True(ok)
        ' More than 150 characters go as 150 and the rest.
        Dim mensaje As String = Texto("15", New String("x"c, 120))
        ' The 120 x's plus the header lines exceed 150 characters, so Left gives characters 1 to
        ' 150 and Mid gives 151 onward, both sent to 5551.
        Assert.Equal({"5551" & vbTab & Left(mensaje, 150), "5551" & vbTab & Mid(mensaje, 151)}, sms)
        ' Afterwards no row in sms_msj_1 may have a cuenta other than '@'.
        Assert.Equal(0, pendientes)
        Assert.Equal("Módem 1|5551 - " & mensaje, hst(0))
        ' A row without a number is logged without the previous row's number.
        Assert.Equal("Módem 1| - " & Texto("16", "sin numero"), hst(1))
        Assert.Contains("Módem 1: ", lista)
        Assert.Equal(17, barra)
        ' The icon is checked by comparing the top-left pixel with the modem_on resource.
        Assert.Equal(Global.sms_msj.My.Resources.modem_on.GetPixel(0, 0), icono)
    End Sub

    <Fact>
    Public Sub Error_CME_registra_y_reinicia_su_modem()
        Prepara()
        Dim socat As Integer
        Dim m As Process = Modem(3, "20 --cme 1", socat)
        Ejecuta(String.Format(Fila, 3), "30", "humo", "5553")
        Dim f As Frm_pri = Configura("puerto3, velocidad3, num_bits3, pariedad3, bits3", Path.Combine(AppData, "m3"), "9600", "8", "None", "1")
        ' Keeps the thread Load started, so a restart shows up as a different, live thread object.
        Dim antes As Threading.Thread = Hilo(f, 3)
        Dim ok As Boolean = Espera(Function() Hilo(f, 3) IsNot antes AndAlso Hilo(f, 3).IsAlive, 90)
        Dim hst As List(Of String) = Filas("select modem, text from sms_msj_hst where text like 'Error%'")
        Termina(f, m.Id, socat)
        Assert.True(ok)
        Assert.Equal({"Módem 3|Error - Modem - No connection to phone"}, hst)
        Assert.False(antes.IsAlive)
    End Sub

    <Fact>
    Public Sub Error_CME_partido_en_dos_lecturas_se_lee_entero()
        Prepara()
        ' Only an empty puerto1 is configured; each SerialPort is then opened by the test itself
        ' on the socat pty.
        Dim f As Frm_pri = Configura("puerto1", "")
        Dim pty As String = Path.Combine(AppData, "p")
        Dim par As Process = Process.Start(New ProcessStartInfo("socat", "pty,link=" & pty & ",raw,echo=0 pty,link=" & pty & ".dev,raw,echo=0") With {.UseShellExecute = False})
        ' The linked pty must exist before the FileStream can open it.
        Espera(Function() File.Exists(pty & ".dev"), 10)
        ' A one-byte buffer plus Flush pushes each write straight to the pty.
        Using linea As New FileStream(pty & ".dev", FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            For n As Integer = 1 To 4
                Dim puerto As IO.Ports.SerialPort = {f.SerialPort1, f.SerialPort2, f.SerialPort3, f.SerialPort4}(n - 1)
                Dim recibe As MethodInfo = GetType(Frm_pri).GetMethod("SerialPort" & n & "_DataReceived", BindingFlags.NonPublic Or BindingFlags.Instance)
                puerto.PortName = pty
                puerto.Open()
                ' "+CME ERROR: 21" arrives in two reads, cut inside the code.
                For Each parte As String In {vbCrLf & "+CME ERROR: 2", "1" & vbCrLf}
                    linea.Write(Text.Encoding.ASCII.GetBytes(parte), 0, parte.Length) : linea.Flush()
                    ' Waiting until exactly the part's bytes are buffered makes each handler call
                    ' see one piece: first CRLF "+CME ERROR: 2", then "1" CRLF. The code-21 row
                    ' appears only if the handler keeps the first piece and joins it with the
                    ' second.
                    Espera(Function() puerto.BytesToRead = parte.Length, 10)
                    recibe.Invoke(f, New Object() {puerto, Nothing})
                Next
                puerto.Close()
            Next
        End Using
        Dim hst As List(Of String) = Filas("select modem, text from sms_msj_hst order by id")
        Termina(f, par.Id)
        ' Each port must log exactly one row, in port order 1 to 4.
        Assert.Equal({1, 2, 3, 4}.Select(Function(n) "Módem " & n & "|Error - Modem - Invalid index"), hst)
    End Sub

    <Fact>
    Public Sub Web_services_envian_por_GET_y_Historia_los_muestra()
        Prepara()
        Dim pedidos As New List(Of String)
        Dim escucha As New HttpListener
        escucha.Prefixes.Add("http://127.0.0.1:18096/")
        escucha.Start()
        ' Records each raw URL and answers with an empty response; once escucha.Stop runs,
        ' GetContext throws and the empty Catch ends the loop.
        Dim atiende As New Threading.Thread(Sub()
                                                 Try
                                                     Do
                                                         Dim c As HttpListenerContext = escucha.GetContext()
                                                         SyncLock pedidos
                                                             pedidos.Add(c.Request.RawUrl)
                                                         End SyncLock
                                                         c.Response.Close()
                                                     Loop
                                                 Catch
                                                 End Try
                                             End Sub)
        ' A background thread cannot keep the test host alive.
        atiende.IsBackground = True
        atiende.Start()
        ' The descriptions hold #, %, + and non-ASCII letters, which only arrive intact if
        ' URL-encoded.
        Ejecuta(String.Format(Fila, 5), "50", "zona 5 #1 100% +ñ", "5555")
        Ejecuta(String.Format(Fila, 6), "60", "zona 6 #2 50% +é", "+5556")
        ' Each channel's URL is its three configured pieces in order, followed by the number and
        ' the text, e.g. "/a?n=" & number & "&u=x&t=" & text.
        Dim f As Frm_pri = Configura("script1, script2, script3, script1_1, script2_1, script3_1", "http://127.0.0.1:18096/a?n=", "&u=x", "&t=", "http://127.0.0.1:18096/b?n=", "&u=y", "&t=")
        Dim ok As Boolean = Espera(Function() Filas("select modem from sms_msj_hst").Count = 2, 60)
        Dim historia As New frm_sms
        historia.Show()
        Dim primera As String = CStr(historia.ListBox1.Items(0))
        historia.Close()
        Termina(f)
        escucha.Stop()
        Assert.True(ok)
        ' Sorting puts /a before /b whatever order the requests arrived in.
        pedidos.Sort()
        ' The number and the text after the configured pieces, each arriving whole as the gateway decodes the query.
        Dim consulta = Function(url As String) url.Split("?"c)(0) & " " & String.Join(" ", url.Substring(url.IndexOf("?"c) + 1).Split("&"c).Select(Function(v) v.Split("="c)(0) & "=" & WebUtility.UrlDecode(v.Substring(v.IndexOf("="c) + 1)).Replace(vbCrLf, "|")))
        Assert.Equal({"/a n=5555 u=x t=" & Texto("50", "zona 5 #1 100% +ñ").Replace(vbCrLf, "|"),
                      "/b n=+5556 u=y t=" & Texto("60", "zona 6 #2 50% +é").Replace(vbCrLf, "|")}, pedidos.Select(consulta))
        ' Also checks the raw form: spaces in the text are encoded as "+".
        Assert.Contains("&t=ALERTA+DE+-+ACME+", pedidos(0))
        ' Newest first.
        Dim ultima As String = Filas("select modem, text from sms_msj_hst order by id desc")(0)
        ' In frm_sms's list the history's "|" between modem and text appears as " - ", after a
        ' leading space.
        Assert.Contains(" " & ultima.Replace("|", " - "), primera)
    End Sub

    <Fact>
    Public Sub Telefono_remoto_envia_si_justphone_y_los_canales_sin_datos_quedan_apagados()
        Environment.SetEnvironmentVariable("TELLATRA_JUSTPHONE", "True")
        Prepara()
        ' The variable is set only while Prepara runs and is cleared before the form is created.
        Environment.SetEnvironmentVariable("TELLATRA_JUSTPHONE", Nothing)
        Dim registro As String = Path.Combine(AppData, "tellatra", "justremotephone.txt")
        Ejecuta(String.Format(Fila, 7), "70", "zona 7", "5557")
        ' The table-5 row has no web script configured, so it must stay pending while the table-7
        ' row is sent.
        Ejecuta(String.Format(Fila, 5), "50", "zona 5", "5555")
        Dim f As Frm_pri = Configura("puerto1", "")
        Dim ok As Boolean = Espera(Function() Enviados(registro).Length = 1, 60)
        ' Only threads 1 to 6 are checked; with just an empty puerto1, none of them may start.
        Dim apagados As Boolean = Enumerable.Range(1, 6).All(Function(n) Hilo(f, n) Is Nothing)
        Dim hst As List(Of String) = Filas("select modem, text from sms_msj_hst")
        Termina(f)
        Assert.True(ok)
        Assert.Equal({"5557" & vbTab & Texto("70", "zona 7")}, Enviados(registro))
        Assert.Equal({"Just Remote Phone|5557 - " & Texto("70", "zona 7")}, hst)
        Assert.True(apagados)
        Assert.Equal(1, Filas("select id from sms_msj_5 where cuenta <> '@'").Count)
    End Sub
End Class
