' The rules the jobs rest on: schedule windows, holidays, partition padding, code lookup, dates.
Public Class Reglas
    <Fact>
    Public Sub Sin_apertura_no_recibida_fuera_de_la_ventana()
        Prepara()
        ' A window that opens in five minutes: not started yet, so no alert.
        Hilos.Horario("1001", "0", 5, 10)
        ' A closed account whose window has already ended.
        Hilos.Horario("1008", "0", -10, -5)
        ' Account 1002 always alerts, which gives Corre something to wait for.
        Hilos.Horario("1002", "1", -10, -5)
        Assert.True(Hilos.Corre(Function() Hilos.Codigos().Count > 0))
        ' The extra two seconds let a late APNR show before the check.
        Threading.Thread.Sleep(2000)
        Assert.Equal({"1002|CINR"}, Hilos.Codigos())
    End Sub

    <Fact>
    Public Sub Feriado_calla_la_apertura_no_recibida()
        Prepara()
        ' A holiday today silences the missed opening but not the missed closing.
        Ejecuta("insert into feriado values (@p0)", Format(Now, "dd/MM/yyyy"))
        Hilos.Horario("1001", "0", -5, 5)
        Hilos.Horario("1002", "1", -10, -5)
        Assert.True(Hilos.Corre(Function() Hilos.Codigos().Count > 0))
        Threading.Thread.Sleep(2000)
        Assert.Equal({"1002|CINR"}, Hilos.Codigos())
    End Sub

    ' Inside the first of two windows, before the second opens: an opening in schedule.
    <Fact>
    Public Sub Apertura_en_la_primera_de_dos_ventanas_no_queda_fuera_de_horario()
        Eventos.Arranca()
        Dim dia As String = Split("lun mar mie jue vie sab dom")(Weekday(Now, FirstDayOfWeek.Monday) - 1)
        ' It is now inside the first window, 25 minutes before the second opens, with an opening
        ' tolerance of 10 minutes.
        Ejecuta("insert into horario (cuenta_mst,num_part,nom_cuenta,particion,apertura,cierre,activo1,activo2," & dia & "_ap1," & dia & "_ci1," & dia & "_ap2," & dia & "_ci2,ret_ing_" & dia & ",ret_ape_" & dia & ") values ('2001','001','JOYERIA','TIENDA','0','1','True','True',@p0,@p1,@p2,@p3,'00:00:00','00:10:00')", Hilos.Hora(-5), Hilos.Hora(5), Hilos.Hora(30), Hilos.Hora(60))
        Eventos.Evento("2001", "1", "E401", "001")
        ' The event is logged as a plain opening, not as one out of schedule.
        Assert.Equal({"APERTURA|E401 - (SIA)"}, Filas("select tipo, codigo from temporales"))
    End Sub

    <Fact>
    Public Sub Particion_de_una_cifra_se_rellena_a_tres()
        Eventos.Arranca()
        Eventos.Evento("2001", "1", "E130", "003")
        Eventos.Evento("2001", "0", "E130", "003")
        ' Both events match partition 001 and take its name.
        Assert.Equal({"001|JOYERIA", "001|JOYERIA"}, Filas("select num_part, nom_cuenta from temporales"))
    End Sub

    <Fact>
    Public Sub Codigo_con_calificador_en_cifra_se_busca_por_su_letra()
        Eventos.Arranca()
        Eventos.Evento("2001", "1", "1130", "003")
        ' Qualifier digit 1 stands for the letter E, so 1130 is looked up as E130 while the stored
        ' code keeps the digit.
        Assert.Equal({"ROBO|1130 - (SIA)|PUERTA - (003)"}, Filas("select tipo, codigo, descripcion from temporales"))
    End Sub

    <Fact>
    Public Sub Evento_renueva_la_fecha_de_inactividad_de_un_mes_anterior()
        Eventos.Arranca()
        Eventos.Evento("2001", "1", "E130", "004")
        ' After an event, the partition's inactivity date becomes today.
        Assert.Equal({Format(Now, "dd/MM/yyyy")}, Filas("select fecha_inact from particiones"))
    End Sub

    <Fact>
    Public Sub Falla_de_puerto_en_ingles_lleva_codigo_FPRI()
        Eventos.Arranca("English")
        registra_falla("COM3")
        ' In English, a port failure gets the code FPRI and an English description.
        Assert.Equal({"FPRI|FAILURE COM3 RECEPTION PORT"}, Filas("select codigo, descripcion from temporales"))
    End Sub
End Class
