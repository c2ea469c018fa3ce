' The background threads, run as the program runs them: 001's exe started as the README says
' (Spanish regional settings) on rows put in the tables, then stopped.
Public Class Hilos
    ''' <summary>
    ''' Weekday counted from Monday gives 1 to 7, so subtracting 1 indexes the seven abbreviations.
    ''' On a Wednesday, for example, Weekday is 3 and the index is 2, giving "mie". The tests build
    ''' the day's columns from it (mie_ap1, ret_ing_mie), and as a shared field it is fixed the
    ''' first time the class is used.
    ''' </summary>
    Private Shared ReadOnly Dia As String = Split("lun mar mie jue vie sab dom")(Weekday(Now, FirstDayOfWeek.Monday) - 1)
    ''' <summary>
    ''' Today's date as dd/MM/yyyy, the form the rows are written in and compared against. Like Dia,
    ''' it is computed once per test run.
    ''' </summary>
    Private Shared ReadOnly Hoy As String = Format(Now, "dd/MM/yyyy")

    ''' <summary>
    ''' Clock time shifted by the given minutes, with the date dropped. At 14:00:00, Hora(-5) gives
    ''' "13:55:00"; at 00:02:00 the same call gives "23:57:00".
    ''' </summary>
    Friend Shared Function Hora(ByVal minutos As Integer) As String
        Return Format(Now.AddMinutes(minutos), "HH:mm:ss")
    End Function

    ' A partition with today's schedule (opening and closing minutes from now) and its state.
    Friend Shared Sub Horario(ByVal cuenta As String, ByVal abierta As String, ByVal ap As Integer, ByVal ci As Integer)
        ' The partition row ties the account to table T1 and partition 001, which the schedule row
        ' below repeats.
        Ejecuta("insert into particiones (cuenta_mst,num_part,nom_cuenta,particion,tabla) values (@p0,'001','CUENTA','LOCAL','T1')", cuenta)
        ' Only the first window is active, with both tolerances at zero and the close delay off.
        ' The partition's state (abierta) goes into apertura. For example, Horario("1001", "0",
        ' -5, 5) describes a closed partition whose window opened five minutes ago and closes in
        ' five.
        Ejecuta("insert into horario (cuenta_mst,num_part,nom_cuenta,particion,apertura,cierre,activo1,activo2," & Dia & "_ap1," & Dia & "_ci1,ret_ing_" & Dia & ",ret_sal_" & Dia & ",ret_cie_activo) values (@p0,'001','CUENTA','LOCAL',@p1,'0','True','False',@p2,@p3,'00:00:00','00:00:00','False')", cuenta, abierta, Hora(ap), Hora(ci))
    End Sub

    Friend Shared Function Codigos() As List(Of String)
        ' Each row comes back as "cuenta|codigo". The order by keeps the array comparisons in the
        ' tests stable.
        Return Filas("select cuenta_mst, codigo from temporales order by cuenta_mst, codigo")
    End Function

    ' Starts the program (with Spanish regional settings unless others are given) and waits until
    ' the condition holds.
    Friend Shared Function Corre(ByVal condicion As Func(Of Boolean), Optional ByVal lang As String = "es_ES.UTF-8") As Boolean
        Dim dir = IO.Path.Combine(Raiz, "001_controltellatra", "src", "bin", "Debug", "net48")
        ' The program loads server.dll from its own folder, so the copy in the test AppData is
        ' placed there first, overwriting any older copy.
        IO.File.Copy(IO.Path.Combine(AppData, "tellatra", "server.dll"), IO.Path.Combine(dir, "server.dll"), True)
        ' The exe path is quoted so that a folder with spaces reaches mono as one argument.
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(dir, "controltellatra.exe") & """")
        ' Process environment variables can only be set when UseShellExecute is False.
        psi.UseShellExecute = False
        ' The program reads its data from the test AppData instead of the user's.
        psi.EnvironmentVariables("appdata") = AppData
        ' LANG sets the culture mono gives the program, which decides how it formats and parses
        ' dates and times.
        psi.EnvironmentVariables("LANG") = lang
        ' The result of Espera, whether the condition held or the limit of 40 ran out, is what the
        ' function returns. The Finally kills the program either way so that it never runs into
        ' the next test.
        Using p As Process = Process.Start(psi)
            Try
                Return Espera(condicion, 40)
            Finally
                p.Kill()
            End Try
        End Using
    End Function

    <Fact>
    Public Sub Horario_avisa_apertura_y_cierre_no_recibidos_y_cierre_indebido()
        Prepara()
        ' Closed, with the window open since five minutes ago, so the opening is missing: APNR.
        Horario("1001", "0", -5, 5)
        ' Open, with the window closed five minutes ago, so the closing is missing: CINR.
        Horario("1002", "1", -10, -5)
        ' Closed inside a window that is still open; the rows below record an opening at -6 and a
        ' closing at -3, so the closing came early: CINB.
        Horario("1003", "0", -6, 5)
        Ejecuta("insert into apertura values ('1003','001','0','CUENTA','LOCAL',@p0,@p1)", Hoy, Hora(-6))
        Ejecuta("insert into cierre values ('1003','001','1','CUENTA','LOCAL',@p0,@p1)", Hoy, Hora(-3))
        ' Waits for exactly the three alerts before checking them.
        Assert.True(Corre(Function() Codigos().Count = 3))
        Assert.Equal({"1001|APNR", "1002|CINR", "1003|CINB"}, Codigos())
        Assert.Equal({"APERTURA NO RECIBIDA|6"}, Filas("select tipo, prioridad from temporales where codigo = 'APNR'"))
    End Sub

    <Fact>
    Public Sub Tolerancia_de_salida_de_una_fila_no_pasa_a_la_siguiente()
        Prepara()
        ' Account 1011 is closed and its window ended half an hour ago. Its exit tolerance of two
        ' hours is the value the next row must not inherit.
        Ejecuta("insert into horario (cuenta_mst,num_part,nom_cuenta,particion,apertura,cierre,activo1,activo2," & Dia & "_ap1," & Dia & "_ci1,ret_ing_" & Dia & ",ret_sal_" & Dia & ",ret_cie_activo) values ('1011','001','TIENDA','LOCAL','0','0','True','False',@p0,@p1,'00:00:00','02:00:00','False')", Hora(-90), Hora(-30))
        ' Account 1012 leaves its tolerance columns unset and closed its window five minutes ago.
        ' Had 1011's two hours carried over, no CINR would appear for it.
        Ejecuta("insert into horario (cuenta_mst,num_part,nom_cuenta,particion,apertura,cierre,activo1,activo2," & Dia & "_ap1," & Dia & "_ci1,ret_cie_activo) values ('1012','001','BODEGA','NAVE','1','0','True','False',@p0,@p1,'False')", Hora(-60), Hora(-5))
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1012|CINR"}, Codigos())
    End Sub

    <Fact>
    Public Sub Estacion_que_no_se_puede_leer_no_pierde_el_aviso()
        Prepara()
        Horario("1013", "0", -5, 5)
        ' The account gets a station, and then the station column is dropped, so reading the
        ' station fails. The APNR must still be written.
        Ejecuta("insert into cliente (cuenta,nombre,estacion) values ('1013','CUENTA','E1')")
        Ejecuta("alter table cliente drop column estacion")
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1013|APNR"}, Codigos())
    End Sub

    <Fact>
    Public Sub Cuenta_sin_estacion_no_toma_una_estacion_deshabilitada_de_letras()
        Prepara()
        Horario("1014", "0", -5, 5)
        ' The account has no cliente row, so no station can be taken from it; the disabled station
        ' E1 must not be taken either, and the alert stays.
        Ejecuta("insert into deshabilita_est values ('E1')")
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1014|APNR"}, Codigos())
    End Sub

    <Fact>
    Public Sub Retardo_de_cierre_avisa_cierre_no_recibido()
        Prepara()
        ' Neither window is active; only the close delay of 5 minutes is on, and the partition is
        ' open.
        Ejecuta("insert into horario (cuenta_mst,num_part,nom_cuenta,particion,apertura,cierre,activo1,activo2,ret_cie_" & Dia & ",ret_cie_activo) values ('1004','001','BODEGA','NAVE','1','0','False','False','00:05:00','True')")
        ' The opening 10 minutes ago exceeds the 5-minute delay, so the closing is overdue.
        Ejecuta("insert into apertura values ('1004','001','1','BODEGA','NAVE',@p0,@p1)", Hoy, Hora(-10))
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1004|CINR"}, Codigos())
    End Sub

    <Fact>
    Public Sub Inactividad_avisa_y_renueva_la_fecha()
        Prepara()
        ' The row fills every column by position; the last one, fecha_inact, is three days back.
        Ejecuta("insert into particiones values ('1005','001','GARAJE','GARAJE','T1',NULL,'1',@p0)", Format(Now.AddDays(-3), "dd/MM/yyyy"))
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1005|TIEX"}, Codigos())
        ' After the alert, the inactivity date is moved to today.
        Assert.Equal({Hoy}, Filas("select fecha_inact from particiones"))
    End Sub

    <Fact>
    Public Sub Autotest_vencido_avisa_autotest_no_recibido()
        Prepara()
        ' An active autotest every minute whose last report was 10 minutes ago, so it is overdue.
        Ejecuta("insert into autotest values ('1006','001','CASA','CASA','00:01:00','True',@p0,@p1,'0')", Hora(-10), Hoy)
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1006|ATNR"}, Codigos())
    End Sub

    <Fact>
    Public Sub Autotest_de_estacion_deshabilitada_va_al_historial_con_otra_cultura()
        Prepara()
        Ejecuta("insert into cliente (cuenta,nombre,estacion) values ('1006','CASA','E1')")
        Ejecuta("insert into estaciones values ('E1')")
        ' Account 1006 is in station E1 and E1 is disabled, so the alert goes to the history
        ' instead of temporales.
        Ejecuta("insert into deshabilita_est values ('E1')")
        ' The date in a form a month-first culture reads too; the program runs with US settings.
        Ejecuta("insert into autotest values ('1006','001','CASA','CASA','00:01:00','True',@p0,@p1,'0')", Hora(-10), Format(Now, "yyyy-MM-dd"))
        ' Format "Myyyy" gives the month without a leading zero (March 2026 gives hst_32026).
        ' Checking information_schema first keeps the second query from running on a table that
        ' doesn't exist yet.
        Dim historia = Function() Filas("select table_name from information_schema.tables where table_name = 't_1006historia'").Count = 1 AndAlso
                                  Filas("select codigo, fecha from t_1006historia", "hst_" & Format(Now, "Myyyy")).Count = 1
        Assert.True(Corre(historia, "en_US.UTF-8"))
        ' Even under US settings the history date must be in the dd/MM/yyyy form.
        Assert.Equal({"ATNR|" & Hoy}, Filas("select codigo, fecha from t_1006historia", "hst_" & Format(Now, "Myyyy")))
    End Sub

    <Fact>
    Public Sub Cuenta_deshabilitada_va_al_historial_con_la_fecha_de_hoy_en_otra_cultura()
        ' This test calls the program's code in process, starting from the account 2001 that
        ' Eventos.Arranca sets up.
        Eventos.Arranca()
        Ejecuta("insert into deshabilitada values ('2001')")
        Try
            ' With en-US on this thread, any date the call formats from the current culture would
            ' come out month-first.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
            Assert.True(cuenta_deshabilita("2001", "001", "E130", "003", "SIA", "01", "001"))
        Finally
            ' The other in-process tests expect Spanish settings, so es-ES is restored even when
            ' the call throws.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        End Try
        Assert.Equal({"CUENTA DESHABILITADA|" & Hoy}, Filas("select tipo, fecha from t_2001historia", "hst_" & Format(Now, "Myyyy")))
    End Sub

    <Fact>
    Public Sub Historial_que_no_se_puede_escribir_se_reintenta_una_vez()
        Eventos.Arranca()
        ' History databases are named per month, like the "Myyyy" form above.
        Dim hst = "hst_" & Format(Now, "Myyyy")
        ' A history table of another layout: every insert into it fails.
        Ejecuta("create database if not exists " & hst)
        ' The table has only a fecha column, so every insert that hist_dat makes into it fails.
        Ejecuta("create table " & hst & ".t_3001historia (fecha VARCHAR(255) NULL)")
        ' hist_dat runs on its own thread so that Join can bound how long the retries take.
        Dim hilo As New Threading.Thread(Sub() hist_dat("3001", "001", "E130", "ROBO", 1, "ALARMA", "TIENDA", "LOCAL", Now, Now, "", "01", "001"))
        hilo.Start()
        Assert.True(hilo.Join(30000))
        ' Two errors mean the first try plus exactly one retry.
        Assert.Equal({"2"}, Filas("select count(*) from errors_hst where evento = 'Control de Eventos - module1 - hist_dat'", "errors_log"))
    End Sub

    <Fact>
    Public Sub Apertura_recibida_borra_la_apertura_no_recibida()
        Prepara()
        ' A pending missed-opening alert at 09:30:00 for account 1007.
        Ejecuta("insert into temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part) values (@p0,@p1,'1007','OFICINA','PISO','APERTURA NO RECIBIDA','6','APNR','APERTURA NO RECIBIDA','001')", Hoy, "09:30:00")
        ' In the Spanish long-time form the alert reads 9:30:00, which sorts after 10:30:00 as text.
        Ejecuta("insert into apertura values ('1007','001','1','OFICINA','PISO',@p0,@p1)", Hoy, "10:30:00")
        ' Waits until the alert has left temporales.
        Assert.True(Corre(Function() Codigos().Count = 0))
        ' The removed alert is kept in the account's history.
        Assert.Equal({"APNR|APERTURA NO RECIBIDA"}, Filas("select codigo, tipo from t_1007historia", "hst_" & Format(Now, "Myyyy")))
    End Sub

    <Fact>
    Public Sub Backup_vuelca_los_esquemas_y_purga_los_envios_viejos()
        Eventos.Arranca()
        Dim carpeta = IO.Path.Combine(AppData, "copias")
        ' backup_db looks for mysqldump.exe in the test's base directory, so the built copy is
        ' placed there.
        IO.File.Copy(IO.Path.Combine(Raiz, "001_controltellatra", "src", "bin", "Debug", "net48", "mysqldump.exe"), AppDomain.CurrentDomain.BaseDirectory & "mysqldump.exe", True)
        ' The last backup was three days ago, with the target folder given.
        Ejecuta("insert into backup values ('1',@p0,@p1)", Format(Now.AddDays(-3), "dd/MM/yyyy"), carpeta)
        ' Sent-mail history rows from 100 and from 10 days ago; only the newer one should survive
        ' the purge.
        Ejecuta("insert into correos_hst (fecha) values (@p0),(@p1)", Now.AddDays(-100), Now.AddDays(-10))
        ' The event creates t_2001historia, so the month's history database has a table to dump.
        Eventos.Evento("2001", "1", "E130", "004")
        Assert.True(backup_db())
        ' Single also checks that exactly one backup folder was made.
        Dim copia = IO.Directory.GetDirectories(carpeta).Single()
        Assert.Contains("CREATE TABLE `temporales`", IO.File.ReadAllText(IO.Path.Combine(copia, "tellatra.sql")))
        Assert.Contains("t_2001historia", IO.File.ReadAllText(IO.Path.Combine(copia, "hst_" & Format(Now, "Myyyy") & ".sql")))
        ' After a backup that worked, its date becomes today.
        Assert.Equal({Hoy}, Filas("select fecha from backup"))
        Assert.Equal({Format(Now.AddDays(-10), "yyyy-MM-dd")}, Filas("select date_format(fecha, '%Y-%m-%d') from correos_hst"))
    End Sub

    <Fact>
    Public Sub Backup_sin_herramienta_no_se_da_por_hecho()
        Eventos.Arranca()
        ' Without the dump tool, no copy can be made.
        IO.File.Delete(AppDomain.CurrentDomain.BaseDirectory & "mysqldump.exe")
        Dim antes = Format(Now.AddDays(-3), "dd/MM/yyyy")
        Ejecuta("insert into backup values ('1',@p0,@p1)", antes, IO.Path.Combine(AppData, "copias_sin_herramienta"))
        ' backup_db still returns True, but the date below stays three days back.
        Assert.True(backup_db())
        Assert.Equal({antes}, Filas("select fecha from backup"))
    End Sub
End Class
