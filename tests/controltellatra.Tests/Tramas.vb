' Frames as the receivers store them in receiber_serial, taken by Frm_pri's loop (inicia_tramas)
' and handed to event_CID; account 2001 and its contacts as Eventos.Arranca makes them.
Public Class Tramas
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own form and runs this
    ''' constructor and Dispose once.
    ''' </summary>
    Private ReadOnly f As New Frm_pri

    Public Sub New()
        Eventos.Arranca()
        ' Threads started after this, such as the form's frame loop, take Spanish settings by
        ' default.
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo("es-ES")
        ' Maps code BA in table T1 to ROBO, so the SIA-DCS frames find their type.
        Ejecuta("insert into tabla (tabla,codigo,tipo,prioridad,descripcion,no_busca_zona,nin_tra,entrada,salida,autotest) values ('T1','BA','ROBO','1','ROBO SIA','False','False','False','False','False')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
        ' Waits for the frame loop's thread to end so that it doesn't outlive the test.
        f.thread_tramas.Join()
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
    End Sub

    ' Puts the rows, lets the loop take them all and gives back what event_CID left in temporales.
    Private Function Toma(ByVal lista As String, ParamArray valores() As Object) As List(Of String)
        ' lista holds the VALUES tuples, and valores fills their @p placeholders.
        Ejecuta("insert into receiber_serial (trama,tipo,canal) values " & lista, valores)
        f.inicia_tramas()
        ' The loop deletes each row it takes, so an empty table means every row was handled.
        Assert.True(Espera(Function() Filas("select id from receiber_serial").Count = 0))
        ' Ordered by indice, so the alerts come back in the order they were written.
        Return Filas("select codigo, descripcion, num_part, receptor, linea from temporales order by indice")
    End Function

    ''' <summary>
    ''' The frames are escaped for Regex.Unescape (\x14, \r, \n). Each expected row is
    ''' codigo|descripcion|num_part|receptor|linea; for example, R2L3 becomes receptor 2 and linea
    ''' 3.
    ''' </summary>
    <Theory>
    <InlineData("5011 182001E13001003\x14", "1", "S3", "E130 - (S3)|PUERTA - (003)|001|01|1")>
    <InlineData("2001 18 1130 01 003\r", "2", "S4", "E130 - (S4)|PUERTA - (003)|001||")>
    <InlineData("\n1A2B0040""ADM-CID""0001R2L3#2001[#2001|1130 01 003]\r", "11", "SIA", "E130 - (SIA)|PUERTA - (003)|001|2|3")>
    <InlineData("""SIA-DCS""0002L0#2001[#2001|Nri1/BA03]\x13", "7", "S5", "BA - (S5)|PUERTA - (03)|001||0")>
    <InlineData("\n1A2B0050""SIA-DCS""0003R1L1#2001[#2001|Nri1/BA03]_10:20:30,12-15-2026\r", "12", "SIA_Ixdalin", "BA - (SIA_Ixdalin)|PUERTA - (03)|001|1|1")>
    Public Sub Trama_llega_a_event_CID_y_avisa(ByVal trama As String, ByVal tipo As String, ByVal canal As String, ByVal esperado As String)
        Assert.Equal({esperado}, Toma("(@p0,@p1,@p2)", System.Text.RegularExpressions.Regex.Unescape(trama), tipo, canal))
        ' Each handled frame also queues exactly one mail.
        Assert.Single(Filas("select id from correos"))
    End Sub

    ' [X…] and [Y…] go on as signed degrees, the fix timed by the frame's stamp or else by now.
    <Fact>
    Public Sub Posicion_dc09_llega_al_recorrido_gps()
        ' The first frame gives west and south as letters and carries a time stamp; the second
        ' gives signed degrees and no stamp.
        Toma("(@p0,'11','SIA'),(@p1,'12','SIA_Ixdalin')", """ADM-CID""0004R1L1#2001[#2001|1130 01 003][XW058.38][YS34.6]_10:20:30,12-15-2026", """ADM-CID""0005R1L1#2001[#2001|1130 01 003][X+58.5][Y-34.7]")
        Dim recorrido = Filas("select fecha, hora, latitud, longitud from t_2001gps", "hst_" & Format(Now, "Myyyy"))
        ' W and S become negative, and the stamp 10:20:30,12-15-2026 becomes 20261215 and
        ' 10:20.30.
        Assert.Equal("20261215|10:20.30|-34.6|-58.38", recorrido(0))
        ' Without a stamp, the fix takes today's date and the current time.
        Assert.Matches("^" & Format(Now, "yyyyMMdd") & "\|\d\d:\d\d\.\d\d\|-34\.7\|58\.5$", recorrido(1))
        ' gps_reg holds the account's latest fix.
        Assert.Equal({"-34.7|58.5"}, Filas("select latitud, longitud from gps_reg where cuenta_mst = '2001'"))
    End Sub

    <Fact>
    Public Sub En_orden_sin_latidos_y_la_ilegible_en_errors_log()
        ' Out of six rows, only two give alerts, in insertion order. The '@' marker, the Zeus
        ' heartbeat and the "NULL" frame leave none, and "basura" can't be read.
        Assert.Equal({"E130 - (S3)|PUERTA - (003)|001|01|1", "BA - (S3)|PUERTA - (03)|001||0"}, Toma("('@','7','S3'),('5011 182001E13001003','1','S3'),('basura','2','S3'),('1011           @    ','1','Zeus'),('""NULL""0001L0#2001[]','11','SIA'),('""SIA-DCS""0002L0#2001[#2001|Nri1/BA03]','7','S3')"))
        Assert.Equal({"Trama ilegible: basura"}, Filas("select mensaje from errors_hst", "errors_log"))
    End Sub
End Class
