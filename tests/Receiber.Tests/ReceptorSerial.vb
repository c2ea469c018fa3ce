' 005_Receiber: frames on serial port 3 (a socat pty pair, the alarm_receiver stand-in on the
' other end) stored, shown and answered; the menu windows; the FPRI failure code; the error log
' and the history when the server refuses new connections; a disabled account's event.
' The test host needs LD_PRELOAD=<repo>/stubs/ptylines/ptylines.so (see tests/run).

Public Class Puerto3
    Implements IDisposable
    ''' <summary>
    ''' The process id in the folder name keeps the pty links of separate test runs apart.
    ''' </summary>
    Public ReadOnly Carpeta As String = IO.Path.Combine(IO.Path.GetTempPath(), "rec005_" & Process.GetCurrentProcess().Id)
    Private ReadOnly socat As Process

    Public Sub New()
        Prepara("English")
        IO.Directory.CreateDirectory(Carpeta)
        ' With raw and echo=0, socat passes bytes through unchanged and sends nothing back by
        ' itself. The program uses end A and the device program uses end B.
        socat = Process.Start("socat", "pty,link=" & Carpeta & "/A,raw,echo=0 pty,link=" & Carpeta & "/B,raw,echo=0")
        ' The port setting is written only after socat has made link B.
        Espera(Function() IO.File.Exists(Carpeta & "/B"))
        Sqlite("update puerto set puerto3 = '" & Carpeta & "/A'")
        Receiber.My.MyProject.Forms.frm_load.Show()
        Receiber.My.MyProject.Forms.frm_load.ReceiberSerialToolStripMenuItem1.PerformClick()
    End Sub

    Public Sub Sqlite(ByVal sql As String)
        ' The statement is passed inside double quotes, so the SQL uses single quotes only.
        ' WaitForExit puts the change in place before the next frame is sent.
        Process.Start("sqlite3", AppData & "/tellatra/receiber.dll """ & sql & """").WaitForExit()
    End Sub

    ''' <summary>The stand-in writes the frame on the port and gives back what it received.</summary>
    Public Function Dispositivo(ByVal trama As String) As String
        Dim psi As New ProcessStartInfo("mono", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "alarm_receiver.exe") & " " & Carpeta & "/B '" & trama & "'")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        Using p As Process = Process.Start(psi)
            Dim salida As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' The device program prints "sent: …" and then "received: …". Everything after the 10
            ' characters of "received: " is kept and the trailing LF is dropped, so "received:
            ' <06>\n" gives "<06>" and an empty reply gives "".
            Return salida.Substring(salida.IndexOf("received: ") + 10).TrimEnd(ChrW(10))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The serial window is closed through its menu before socat is killed, so the program does
        ' not keep an open port whose other end is gone.
        Receiber.My.MyProject.Forms.frm_rec_serial.SalirToolStripMenuItem.PerformClick()
        socat.Kill()
        socat.WaitForExit()
    End Sub
End Class

Public Class ReceptorSerial
    Implements IClassFixture(Of Puerto3)
    Private ReadOnly puerto As Puerto3
    Private ReadOnly f As Receiber.My.MyProject.MyForms = Receiber.My.MyProject.Forms

    Public Sub New(ByVal p As Puerto3)
        puerto = p
        ' Each test starts with receiber_serial empty, because the assertions expect its exact
        ' rows.
        Ejecuta("delete from receiber_serial")
    End Sub

    Private Function Formato(ByVal flag As String, ByVal trama As String) As String
        ' All six format flags are cleared and then only the given one is set. For example, "sia3"
        ' makes port 3 read SIA frames.
        puerto.Sqlite("update puerto set surgard3 = 0, fbi3 = 0, d65003 = 0, sia3 = 0, ademco3 = 0, Silent3 = 0, " & flag & " = 1")
        Return puerto.Dispositivo(trama)
    End Function

    <Theory>
    <InlineData("surgard3", "5011 18 E13001003\x14", "1", "<06>")>
    <InlineData("ademco3", "1234 18 1131 01 003\r", "2", "<06>")>
    <InlineData("fbi3", "1234 3 E131 003\r", "3", "")>
    <InlineData("d65003", "0001 1234 E13101003\x14", "5", "<06>")>
    <InlineData("sia3", """SIA-DCS""0002L0#1234[#1234|Nri1/BA01]\x13", "7", """ACK""0002L0#1234[]<13>")>
    <InlineData("Silent3", "5011 1234 E130 01 003\r", "4", "<06>")>
    Public Sub FormatoSeGuardaSeMuestraYSeResponde(ByVal flag As String, ByVal trama As String, ByVal tipo As String, ByVal respuesta As String)
        ' The reply is shown as the device program prints it: <06> is one byte 06, and an empty
        ' string means the fbi3 case sends nothing back.
        Assert.Equal(respuesta, Formato(flag, trama))
        ' Regex.Unescape turns \x14 and \r into the bytes actually sent, which is what is stored.
        Dim texto As String = Regex.Unescape(trama)
        ' Filas joins columns with "|": each stored row holds the raw frame, the format's tipo
        ' number and channel S3.
        Assert.Equal({texto & "|" & tipo & "|S3"}, Filas("select trama, tipo, canal from receiber_serial"))
        ' The list box can fill after the reply, so it is polled rather than read once.
        Assert.True(Espera(Function() f.frm_rec_serial.ListBox1.Items.Contains(texto), 5))
    End Sub

    <Theory>
    <InlineData("sia3", """NULL""0001L0#1234[]\x13", """ACK""0001L0#1234[]<13>")>
    <InlineData("Silent3", "*000000000*0000\r", "<06>")>
    <InlineData("surgard3", "5011 \x01 E13001003\x14", "<06>")>
    Public Sub SondeoOTramaInvalidaSeRespondeSinGuardar(ByVal flag As String, ByVal trama As String, ByVal respuesta As String)
        Assert.Equal(respuesta, Formato(flag, trama))
        Assert.Empty(Filas("select id from receiber_serial"))
    End Sub

    <Fact>
    Public Sub BanderaNulaNoImpideElFormatoActivo()
        ' A NULL in surgard3 must not block the ademco3 flag that is set, so the frame is still
        ' stored as tipo 2.
        puerto.Sqlite("update puerto set surgard3 = NULL, fbi3 = 0, d65003 = 0, sia3 = 0, ademco3 = 1, Silent3 = 0")
        Assert.Equal("<06>", puerto.Dispositivo("1234 18 1131 01 003\r"))
        Assert.Equal({"1234 18 1131 01 003" & vbCr & "|2|S3"}, Filas("select trama, tipo, canal from receiber_serial"))
    End Sub

    <Fact>
    Public Sub TramaQueNoSeGuardaNoSeRespondeYSeRegistra()
        Ejecuta("delete from errors_log.errors_hst")
        ' The renamed table makes the insert fail. The Finally block restores the table for the
        ' later tests.
        Ejecuta("rename table receiber_serial to receiber_serial_0")
        Try
            Assert.Equal("", Formato("surgard3", "5011 18 E13001003\x14"))
        Finally
            Ejecuta("rename table receiber_serial_0 to receiber_serial")
        End Try
        ' One error row names the program, the form and the handler that failed.
        Assert.Equal({"Receiber - frm_rec_serial - Serial_port3_Datareceibed"}, Filas("select evento from errors_hst", "errors_log"))
    End Sub

    <Fact>
    Public Sub MenuAbreCadaVentanaEnInglesYSalirLaCierra()
        Assert.Equal("Receiver Tellatra 2.0", f.frm_load.Text)
        Assert.Equal("Serial Port Receiver", f.frm_rec_serial.Text)
        AbreYCierra(f.frm_load.ReceiberIPToolStripMenuItem, Function() f.frm_rcb_IP.SalirToolStripMenuItem1, "IP Receiver")
        AbreYCierra(f.frm_load.ToolStripMenuItem1, Function() f.frm_rcb_IP2.SalirToolStripMenuItem1, "IP Receiver")
        AbreYCierra(f.frm_load.ReceiberGPRSToolStripMenuItem, Function() f.frm_rec_gprs.SalirToolStripMenuItem, "GPRS Receiver")
        AbreYCierra(f.frm_load.ReceiberGPRSToolStripMenuItem1, Function() f.Frm_rcb_intenet.SalirToolStripMenuItem1, "Internet Receiver")
    End Sub

    Private Sub AbreYCierra(ByVal item As ToolStripMenuItem, ByVal salir As Func(Of ToolStripMenuItem), ByVal titulo As String)
        item.PerformClick()
        ' A menu item's Owner is its ToolStrip, and FindForm gives the window. salir is a Func, so
        ' the default instance is read only after the click has created it.
        Dim ventana As Form = salir().Owner.FindForm()
        Assert.True(ventana.Visible)
        Assert.Equal(titulo & "|Exit", ventana.Text & "|" & salir().Text)
        salir().PerformClick()
        Assert.True(ventana.IsDisposed)
    End Sub

    <Fact>
    Public Sub FallaDePuertoSinParticionEnInglesTieneCodigoFPRI()
        Ejecuta("delete from temporales")
        Receiber.Module1.registra_falla_serial3()
        Assert.Equal({"FPRI|FAILURE SERIES 3 RECEPTION PORT"}, Filas("select codigo, descripcion from temporales"))
    End Sub

    ''' <summary>The server keeps the open connections but refuses new ones: the settings' password no longer matches.</summary>
    Private Sub ClaveDelServidor(ByVal clave As String)
        ' sqlite3 changes the password in server.dll. Requery then re-runs server_rst's stored
        ' query, so the program sees the new password without reopening.
        Process.Start("sqlite3", AppData & "/tellatra/server.dll ""update serv_com set campo_psw = '" & clave & "'""").WaitForExit()
        Receiber.Module1.server_rst.Requery()
    End Sub

    Private Function Termina(ByVal accion As Action) As Boolean
        Dim hilo As New Threading.Thread(Sub() accion())
        hilo.IsBackground = True
        hilo.Start()
        ' Join returns False if the call is still running after ten seconds. IsBackground keeps an
        ' endless call from holding the test host open.
        Return hilo.Join(10000)
    End Function

    <Fact>
    Public Sub BaseDeErroresRechazadaNoSeLlamaSinFin()
        ClaveDelServidor("otra")
        Try
            ' errors_log must return even when the server refuses it. The Finally block puts back
            ' the password that the other tests rely on.
            Assert.True(Termina(Sub() Receiber.Module1.errors_log("prueba", "prueba")))
        Finally
            ClaveDelServidor("tellatra")
        End Try
    End Sub

    <Fact>
    Public Sub HistoriaSinConexionNoSeReintentaSinFin()
        ClaveDelServidor("otra")
        Try
            Assert.True(Termina(Sub() Receiber.Module1.hist_dat("1234", "001", "E130", "ROBO", 1, "ALARMA", "FARMACIA", "LOCAL", TimeOfDay, Today, "", "01", "000")))
        Finally
            ClaveDelServidor("tellatra")
        End Try
    End Sub

    <Fact>
    Public Sub CuentaDeshabilitadaGuardaLaFechaDeHoyEnCualquierRegion()
        Dim region As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Ejecuta("insert into deshabilitada (cuenta_mst) values ('4321')")
        ' The date must be written as dd/MM/yyyy whatever the thread's culture, so the test runs
        ' under en-US and restores the caller's culture afterwards.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Assert.True(Receiber.Module1.cuenta_deshabilita("4321", "001", "E130", "003", "S3", "01", "000"))
            ' The event goes to t_4321historia in the month's hst schema, with today's date and
            ' the English tipo.
            Assert.Equal({Format(Today, "dd/MM/yyyy") & "|ACCOUNT DISABLED"}, Filas("select fecha, tipo from t_4321historia", "hst_" & Format(Now, "Myyyy")))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = region
        End Try
    End Sub

    <Fact>
    Public Sub DatosVaciosVanYVuelvenSinError()
        ' An empty byte array goes to a string and back without throwing, and it comes back as
        ' Nothing rather than as an empty array.
        Assert.Null(Receiber.HexideStrings.getBytesFromRealString(Receiber.HexideStrings.getRealStringFromBytes(New Byte() {})))
    End Sub
End Class
