' The background threads, run as the program runs them: 001's exe started as the README says
' (Spanish regional settings) on rows put in the tables, then stopped.
Public Class Hilos
    Private Shared ReadOnly Dia As String = Split("lun mar mie jue vie sab dom")(Weekday(Now, FirstDayOfWeek.Monday) - 1)
    Private Shared ReadOnly Hoy As String = Format(Now, "dd/MM/yyyy")

    Friend Shared Function Hora(ByVal minutos As Integer) As String
        Return Format(Now.AddMinutes(minutos), "HH:mm:ss")
    End Function

    ' A partition with today's schedule (opening and closing minutes from now) and its state.
    Friend Shared Sub Horario(ByVal cuenta As String, ByVal abierta As String, ByVal ap As Integer, ByVal ci As Integer)
        Ejecuta("insert into particiones (cuenta_mst,num_part,nom_cuenta,particion,tabla) values (@p0,'001','CUENTA','LOCAL','T1')", cuenta)
        Ejecuta("insert into horario (cuenta_mst,num_part,nom_cuenta,particion,apertura,cierre,activo1,activo2," & Dia & "_ap1," & Dia & "_ci1,ret_ing_" & Dia & ",ret_sal_" & Dia & ",ret_cie_activo) values (@p0,'001','CUENTA','LOCAL',@p1,'0','True','False',@p2,@p3,'00:00:00','00:00:00','False')", cuenta, abierta, Hora(ap), Hora(ci))
    End Sub

    Friend Shared Function Codigos() As List(Of String)
        Return Filas("select cuenta_mst, codigo from temporales order by cuenta_mst, codigo")
    End Function

    ' Starts the program and waits until the condition holds.
    Friend Shared Function Corre(ByVal condicion As Func(Of Boolean)) As Boolean
        Dim dir = IO.Path.Combine(Raiz, "001_controltellatra", "src", "bin", "Debug", "net48")
        IO.File.Copy(IO.Path.Combine(AppData, "tellatra", "server.dll"), IO.Path.Combine(dir, "server.dll"), True)
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(dir, "controltellatra.exe") & """")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("appdata") = AppData
        psi.EnvironmentVariables("LANG") = "es_ES.UTF-8"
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
        Horario("1001", "0", -5, 5)
        Horario("1002", "1", -10, -5)
        Horario("1003", "0", -6, 5)
        Ejecuta("insert into apertura values ('1003','001','0','CUENTA','LOCAL',@p0,@p1)", Hoy, Hora(-6))
        Ejecuta("insert into cierre values ('1003','001','1','CUENTA','LOCAL',@p0,@p1)", Hoy, Hora(-3))
        Assert.True(Corre(Function() Codigos().Count = 3))
        Assert.Equal({"1001|APNR", "1002|CINR", "1003|CINB"}, Codigos())
        Assert.Equal({"APERTURA NO RECIBIDA|6"}, Filas("select tipo, prioridad from temporales where codigo = 'APNR'"))
    End Sub

    <Fact>
    Public Sub Retardo_de_cierre_avisa_cierre_no_recibido()
        Prepara()
        Ejecuta("insert into horario (cuenta_mst,num_part,nom_cuenta,particion,apertura,cierre,activo1,activo2,ret_cie_" & Dia & ",ret_cie_activo) values ('1004','001','BODEGA','NAVE','1','0','False','False','00:05:00','True')")
        Ejecuta("insert into apertura values ('1004','001','1','BODEGA','NAVE',@p0,@p1)", Hoy, Hora(-10))
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1004|CINR"}, Codigos())
    End Sub

    <Fact>
    Public Sub Inactividad_avisa_y_renueva_la_fecha()
        Prepara()
        Ejecuta("insert into particiones values ('1005','001','GARAJE','GARAJE','T1',NULL,'1',@p0)", Format(Now.AddDays(-3), "dd/MM/yyyy"))
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1005|TIEX"}, Codigos())
        Assert.Equal({Hoy}, Filas("select fecha_inact from particiones"))
    End Sub

    <Fact>
    Public Sub Autotest_vencido_avisa_autotest_no_recibido()
        Prepara()
        Ejecuta("insert into autotest values ('1006','001','CASA','CASA','00:01:00','True',@p0,@p1,'0')", Hora(-10), Hoy)
        Assert.True(Corre(Function() Codigos().Count = 1))
        Assert.Equal({"1006|ATNR"}, Codigos())
    End Sub

    <Fact>
    Public Sub Apertura_recibida_borra_la_apertura_no_recibida()
        Prepara()
        Ejecuta("insert into temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part) values (@p0,@p1,'1007','OFICINA','PISO','APERTURA NO RECIBIDA','6','APNR','APERTURA NO RECIBIDA','001')", Hoy, Hora(-20))
        Ejecuta("insert into apertura values ('1007','001','1','OFICINA','PISO',@p0,@p1)", Hoy, Hora(-5))
        Assert.True(Corre(Function() Codigos().Count = 0))
        Assert.Equal({"APNR|APERTURA NO RECIBIDA"}, Filas("select codigo, tipo from t_1007historia", "hst_" & Format(Now, "Myyyy")))
    End Sub

    <Fact>
    Public Sub Backup_vuelca_los_esquemas_y_purga_los_envios_viejos()
        Eventos.Arranca()
        Dim carpeta = IO.Path.Combine(AppData, "copias")
        IO.File.Copy(IO.Path.Combine(Raiz, "001_controltellatra", "src", "bin", "Debug", "net48", "mysqldump.exe"), AppDomain.CurrentDomain.BaseDirectory & "mysqldump.exe", True)
        Ejecuta("insert into backup values ('1',@p0,@p1)", Format(Now.AddDays(-3), "dd/MM/yyyy"), carpeta)
        Ejecuta("insert into correos_hst (fecha) values (@p0),(@p1)", Now.AddDays(-100), Now.AddDays(-10))
        Eventos.Evento("2001", "1", "E130", "004")
        Assert.True(backup_db())
        Dim copia = IO.Directory.GetDirectories(carpeta).Single()
        Assert.Contains("CREATE TABLE `temporales`", IO.File.ReadAllText(IO.Path.Combine(copia, "tellatra.sql")))
        Assert.Contains("t_2001historia", IO.File.ReadAllText(IO.Path.Combine(copia, "hst_" & Format(Now, "Myyyy") & ".sql")))
        Assert.Equal({Hoy}, Filas("select fecha from backup"))
        Assert.Equal({Format(Now.AddDays(-10), "yyyy-MM-dd")}, Filas("select date_format(fecha, '%Y-%m-%d') from correos_hst"))
    End Sub
End Class
