' The IP receivers (receiber_SIA, receiber_Zeus, Receiber_SIA_Ixdalin), started as Frm_pri starts
' them, with frames sent to 127.0.0.1 on the ports set in puerto_ip.
Public Class Receptores
    ''' <summary>
    ''' Code page 28591 (ISO-8859-1) maps each byte 0 to 255 to the character of the same value, so
    ''' frames go out and come back byte for byte.
    ''' </summary>
    Private Shared ReadOnly latin As System.Text.Encoding = System.Text.Encoding.GetEncoding(28591)
    Private Shared ReadOnly cid As String = """ADM-CID""0001R1L1#1234[#1234|1140 01 001]"
    ''' <summary>
    ''' A heartbeat frame, ending in Chr(20).
    ''' </summary>
    Private Shared ReadOnly latido As String = "1011           @    " & Chr(20)

    ' Clean databases, the connections Frm_pri's Load opens, and puerto_ip set as given.
    Private Sub Arranca(ByVal ajustes As String)
        Prepara()
        ' The program loads server.dll from the directory it runs in, here the test assembly's.
        IO.File.Copy(IO.Path.Combine(AppData, "tellatra", "server.dll"), AppDomain.CurrentDomain.BaseDirectory & "server.dll", True)
        ' A State of 0 means closed, so the connections are opened only once and later tests reuse
        ' them.
        If server_rst.State = 0 Then base_dat()
        If dbs.State = 0 Then carga_db(dbs, "tellatra")
        If base_ver.State = 0 Then base_datver()
        database_rec()
        ' ajustes is a SET list spliced into the update as is.
        dbs_receiber.Execute("update puerto_ip set " & ajustes)
    End Sub

    ' A DC-09 frame: LF, CRC, length ('0' and 3 hex digits), body, CR.
    Private Function Dc09(ByVal cuerpo As String) As String
        ' The CRC and the length are in hex, zero-padded. A body of 40 characters gives Hex "28"
        ' and so "0028".
        Return Chr(10) & Right("0000" & Hex(crc16str(cuerpo)), 4) & "0" & Right("000" & Hex(cuerpo.Length), 3) & cuerpo & Chr(13)
    End Function

    ' Sends the text over TCP and returns what comes back up to the given end character.
    Private Function PorTcp(ByVal puerto As Integer, ByVal texto As String, ByVal fin As Char) As String
        Using c As New System.Net.Sockets.TcpClient("127.0.0.1", puerto)
            ' Without a reply, ReadByte throws after 10 seconds instead of waiting forever.
            c.ReceiveTimeout = 10000
            Dim s = c.GetStream(), b = latin.GetBytes(texto), r = "", x As Integer
            s.Write(b, 0, b.Length)
            ' Reads one byte at a time until the end character or until the peer closes the stream
            ' (-1); the end character is kept in the result.
            Do
                x = s.ReadByte()
                If x >= 0 Then r &= ChrW(x)
            Loop Until x < 0 OrElse ChrW(x) = fin
            Return r
        End Using
    End Function

    Private Function Guardadas(ByVal canal As String) As List(Of String)
        ' canal is spliced into the SQL; every caller passes a constant.
        Return Filas("select trama, tipo from receiber_serial where canal = '" & canal & "' order by id")
    End Function

    <Fact>
    Public Sub Sia_dc09_se_guarda_y_se_responde_ack()
        Arranca("sia_ip3 = 1, puerto_ip3_sia = '47011'")
        base_rcb_IP3()
        escuchar()
        Dim trama = Dc09(cid)
        Dim ack = PorTcp(47011, trama, Chr(13))
        ' A DC-09 reply starts with LF.
        Assert.StartsWith(Chr(10) & "", ack)
        Assert.Contains("""ACK""0001R1L1#1234[]_", ack)
        ' The receiver stores frames asynchronously, so the test polls.
        Assert.True(Espera(Function() Guardadas("SIA").Count = 1))
        ' The frame is stored exactly as sent, with tipo 11 for this receiver.
        Assert.Equal(trama & "|11", Guardadas("SIA")(0))
        Assert.NotEmpty(Filas("select trama from list_rec_sia"))
    End Sub

    <Fact>
    Public Sub Ack_sia_lleva_crc_y_largo_de_su_cuerpo()
        ' 0xBB3D is the standard check value for CRC-16 in its ARC variant over "123456789".
        Assert.Equal(&HBB3D, CInt(crc16str("123456789")))
        Arranca("sia_ip3 = 1, puerto_ip3_sia = '47011'")
        base_rcb_IP3()
        escuchar()
        Dim ack = PorTcp(47011, Dc09(cid), Chr(13))
        ' Drops the LF, the 4 CRC digits and the 4 length digits in front, and the CR at the end.
        Dim cuerpo = ack.Substring(9, ack.Length - 10)
        Assert.Equal(Right("0000" & Hex(crc16str(cuerpo)), 4), ack.Substring(1, 4))
        Assert.Equal("0" & Right("000" & Hex(cuerpo.Length), 3), ack.Substring(5, 4))
    End Sub

    <Fact>
    Public Sub Zeus_se_guarda_y_se_responde_06()
        Arranca("zeus_ena = 1, puerto_zeus = '47012'")
        base_rcb_zeus()
        escuchar_zeus()
        Dim trama = "5011 181234E13001001" & Chr(20)
        Assert.Equal(ChrW(6).ToString, PorTcp(47012, trama, Chr(6)))
        Assert.True(Espera(Function() Guardadas("Zeus").Count = 1))
        Assert.Equal(trama & "|1", Guardadas("Zeus")(0))
        Assert.NotEmpty(Filas("select trama from list_rec_zeus"))
    End Sub

    <Fact>
    Public Sub Ixdalin_por_udp_se_guarda_y_se_responde()
        Arranca("puerto = '47013', puerto_sia_ixdalin_1 = 1")
        start_ixdalin_sia()
        Dim trama = Dc09(cid)
        Using u As New System.Net.Sockets.UdpClient()
            u.Client.ReceiveTimeout = 10000
            u.Send(latin.GetBytes(trama), trama.Length, "127.0.0.1", 47013)
            Dim r = latin.GetString(u.Receive(Nothing))
            Dim cuerpo = r.Substring(9, r.Length - 10)
            ' This reply writes its length as four zero-padded hex digits rather than "0" plus
            ' three.
            Assert.Equal(Chr(10) & Right("0000" & Hex(crc16str(cuerpo)), 4) & Right("0000" & Hex(cuerpo.Length), 4) & cuerpo & Chr(13), r)
        End Using
        Assert.True(Espera(Function() Guardadas("SIA_Ixdalin").Count = 1))
        ' The Ixdalin receiver stores with tipo 12.
        Assert.Equal(trama & "|12", Guardadas("SIA_Ixdalin")(0))
    End Sub

    <Fact>
    Public Sub Ixdalin_apagado_no_arranca_la_recepcion()
        Prepara()
        ' The overdue autotest gives the run a visible sign that the program's threads are
        ' working.
        Ejecuta("insert into autotest values ('1006','001','CASA','CASA','00:01:00','True',@p0,@p1,'0')", Hilos.Hora(-10), Format(Now, "dd/MM/yyyy"))
        ' The program's start, with every receiver off, until two seconds after its autotest
        ' thread has run a pass.
        Dim visto As Date = Date.MaxValue
        Assert.True(Hilos.Corre(Function()
                                    ' Records when the ATNR first appears, then waits two more
                                    ' seconds.
                                    If visto = Date.MaxValue AndAlso Hilos.Codigos().Count = 1 Then visto = Now
                                    Return visto <> Date.MaxValue AndAlso Now > visto.AddSeconds(2)
                                End Function))
        ' Without receivers, nothing reaches the GPRS list.
        Assert.Empty(Filas("select trama from list_rec_gprs"))
    End Sub

    <Fact>
    Public Sub Cadena_nula_o_vacia_vuelve_a_bytes_sin_fallar()
        Assert.Null(getBytesFromRealString(Nothing))
        ' An empty byte array turned to a string and back yields Nothing rather than an error.
        Assert.Null(getBytesFromRealString(getRealStringFromBytes(New Byte() {})))
    End Sub

    <Fact>
    Public Sub Latidos_se_responden_y_no_se_guardan()
        Arranca("sia_ip3 = 1, puerto_ip3_sia = '47011', zeus_ena = 1, puerto_zeus = '47012'")
        base_rcb_IP3()
        escuchar()
        base_rcb_zeus()
        escuchar_zeus()
        ' A heartbeat on the SIA port is answered with 06 too.
        Assert.Equal(ChrW(6).ToString, PorTcp(47011, latido, Chr(6)))
        Assert.Equal(ChrW(6).ToString, PorTcp(47012, latido, Chr(6)))
        ' Gives the receivers a second to store anything they would store.
        Threading.Thread.Sleep(1000)
        Assert.Empty(Filas("select trama from receiber_serial where canal in ('SIA', 'Zeus')"))
    End Sub

    <Fact>
    Public Sub Receptor_apagado_no_escucha()
        Arranca("sia_ip3 = 0, puerto_ip3_sia = '47021', zeus_ena = 0, puerto_zeus = '47022'")
        base_rcb_IP3()
        escuchar()
        base_rcb_zeus()
        escuchar_zeus()
        ' With the receiver off, nothing listens, so the connection is refused.
        Assert.Throws(Of System.Net.Sockets.SocketException)(Function() New System.Net.Sockets.TcpClient("127.0.0.1", 47021))
        Assert.Throws(Of System.Net.Sockets.SocketException)(Function() New System.Net.Sockets.TcpClient("127.0.0.1", 47022))
    End Sub
End Class
