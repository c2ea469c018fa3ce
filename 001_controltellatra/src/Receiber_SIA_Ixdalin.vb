' Listens on a UDP port chosen from the puerto_ip table and stores each CR-terminated segment of
' accepted datagrams in receiber_serial. It also answers every non-empty datagram with an
' acknowledgment frame sent back to its sender. start_ixdalin_sia opens the settings recordset,
' then conecte binds one socket and starts ReceiveMessages on a background thread. ReceiveMessages
' loops forever, building each reply with responde_ack and crc16str_ixdalin. Status text and
' errors go through listbox1_thread, each on a new thread, into list_rec_gprs. The socket, the
' recordset and the datagram counter are module-level state shared by these routines.
Imports ADODB
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading


Module Receiber_SIA_Ixdalin

    ''' <summary>
    ''' The one socket shared by the receive loop, which reads from it, and by the reply, which
    ''' sends back through it; conecte creates it only while it is Nothing, so calling conecte again
    ''' never binds a second port.
    ''' </summary>
    Dim receivingUdpClient_sia_ixdalin As UdpClient
    Dim ThreadReceive_sia_ixdalin As Threading.Thread
    Dim thread_listbox1_sia_ixdalin As Threading.Thread
    Dim thread_escribe_lb_sia_ixdalin As Threading.Thread
    Dim att_evt_sia_ixdalin As Threading.Thread
    ''' <summary>
    ''' Port number taken from whichever enabled column conecte picks; the recordset text is
    ''' converted on assignment, so a non-numeric value raises and is logged by conecte's handler.
    ''' </summary>
    Dim SocketNO_sia_ixdalin As Integer
    Dim Buffer_sia_ixdalin As String
    ''' <summary>
    ''' Count of non-empty datagrams answered since the last "@" row; only ReceiveMessages changes
    ''' it.
    ''' </summary>
    Dim contador_sia_ixdalin As Integer = 0
    Dim ip_host_sia_ixdalin As String

    ''' <summary>
    ''' basedat_sia_ixdalin must run first, because conecte requeries the recordset it opens.
    ''' </summary>
    Public Sub start_ixdalin_sia()
        basedat_sia_ixdalin()
        ' conecte creates the UdpClient and starts the receive thread.
        conecte()
    End Sub

    ''' <summary>
    ''' Restarts ReceiveMessages on a new thread over the existing socket, so listening resumes
    ''' after ReceiveMessages' own handler runs; if Start raises, one more attempt is made in the
    ''' handler.
    ''' </summary>
    Private Sub iniciaThreadReceibe()
        Try
            ThreadReceive_sia_ixdalin = New Thread(AddressOf ReceiveMessages)
            ThreadReceive_sia_ixdalin.Start()
        Catch ex As Exception
            ThreadReceive_sia_ixdalin = New Thread(AddressOf ReceiveMessages)
            ThreadReceive_sia_ixdalin.Start()
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Opens a fresh recordset over puerto_ip with a dynamic, optimistic cursor on dbs_receiber;
    ''' conecte reads only the row it is positioned on after Requery. On failure the message is
    ''' logged and also posted to the status list.
    ''' </summary>
    Private Sub basedat_sia_ixdalin()
        Try
            rst_sia_ixdalin = New RecordsetClass
            If rst_sia_ixdalin.State = ObjectStateEnum.adStateClosed Then
                rst_sia_ixdalin.Open("select puerto,puerto1," _
                                   & "puerto_sia_ixdalin_1,puerto_sia_ixdalin_2" _
                                   & " from puerto_ip", dbs_receiber, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            End If
        Catch ex As Exception
            errors_log(ex.Message.ToString, "Receiber - frm_rec_sia_ixdalin" & ex.Message)
            thread_listbox1_sia_ixdalin = New Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_sia_ixdalin.Start(ex.Message)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Tries two port settings in order: puerto enabled by puerto_sia_ixdalin_1, then puerto1
    ''' enabled by puerto_sia_ixdalin_2. A pair counts as enabled only when its port is non-null and
    ''' non-empty and its flag's text is exactly "True".
    ''' </summary>
    Public Sub conecte()
        Try
            rst_sia_ixdalin.Requery()
            If Not IsDBNull(rst_sia_ixdalin.Fields("puerto").Value) Then
                If Not rst_sia_ixdalin.Fields("puerto").Value.ToString = "" Then
                    If Not IsDBNull(rst_sia_ixdalin.Fields("puerto_sia_ixdalin_1").Value) Then
                        If Not rst_sia_ixdalin.Fields("puerto_sia_ixdalin_1").Value.ToString = "" Then
                            If rst_sia_ixdalin.Fields("puerto_sia_ixdalin_1").Value.ToString = "True" Then
                                If My.Computer.Network.IsAvailable Then
                                    If receivingUdpClient_sia_ixdalin Is Nothing Then
                                        SocketNO_sia_ixdalin = rst_sia_ixdalin.Fields("puerto").Value.ToString
                                        receivingUdpClient_sia_ixdalin = New UdpClient(SocketNO_sia_ixdalin)
                                        ThreadReceive_sia_ixdalin = New Threading.Thread(AddressOf ReceiveMessages)
                                        ThreadReceive_sia_ixdalin.Start()
                                        thread_listbox1_sia_ixdalin = New Threading.Thread(AddressOf listbox1_thread)
                                        thread_listbox1_sia_ixdalin.Start("Now serving.")
                                    End If
                                    ' Returning here, whether or not a socket was just made, means
                                    ' the second pair is consulted only when the first is disabled
                                    ' or the network is down.
                                    Return
                                Else
                                    Dim mensaje As String
                                    If idioma = "English" Then
                                        mensaje = "Not Connected Network Service, Verify Connections"
                                    Else
                                        mensaje = "No Esta Conectado el Servicio de Red, verifique las conexiones"
                                    End If
                                    ' With the network down the message is posted and control
                                    ' falls through to the second pair, which can post the same
                                    ' message again.
                                    thread_listbox1_sia_ixdalin = New Threading.Thread(AddressOf listbox1_thread)
                                    thread_listbox1_sia_ixdalin.Start(mensaje)
                                End If
                            End If
                        End If
                    End If
                End If
            End If


            If Not IsDBNull(rst_sia_ixdalin.Fields("puerto1").Value) Then
                If Not rst_sia_ixdalin.Fields("puerto1").Value.ToString = "" Then
                    If Not IsDBNull(rst_sia_ixdalin.Fields("puerto_sia_ixdalin_2").Value) Then
                        If Not rst_sia_ixdalin.Fields("puerto_sia_ixdalin_2").Value.ToString = "" Then
                            If rst_sia_ixdalin.Fields("puerto_sia_ixdalin_2").Value.ToString = "True" Then
                                If My.Computer.Network.IsAvailable Then
                                    If receivingUdpClient_sia_ixdalin Is Nothing Then
                                        SocketNO_sia_ixdalin = rst_sia_ixdalin.Fields("puerto1").Value.ToString
                                        receivingUdpClient_sia_ixdalin = New UdpClient(SocketNO_sia_ixdalin)
                                        ThreadReceive_sia_ixdalin = New Threading.Thread(AddressOf ReceiveMessages)
                                        ThreadReceive_sia_ixdalin.Start()
                                        thread_listbox1_sia_ixdalin = New Threading.Thread(AddressOf listbox1_thread)
                                        thread_listbox1_sia_ixdalin.Start("Now serving.")
                                    End If
                                    Return
                                Else
                                    Dim mensaje As String
                                    If idioma = "English" Then
                                        mensaje = "Not Connected Network Service, Verify Connections"
                                    Else
                                        mensaje = "No Esta Conectado el Servicio de Red, verifique las conexiones"
                                    End If
                                    thread_listbox1_sia_ixdalin = New Threading.Thread(AddressOf listbox1_thread)
                                    thread_listbox1_sia_ixdalin.Start(mensaje)
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            errors_log(ex.Message.ToString, "Receiber - frm_rec_sia_ixdalin" & ex.Message)
            thread_listbox1_sia_ixdalin = New Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_sia_ixdalin.Start(ex.Message)
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Each blocking Receive yields one datagram and fills RemoteIpEndPoint with the sender, which
    ''' the reply then targets. The payload is decoded as ASCII, so any byte above 127 becomes "?".
    ''' </summary>
    Public Sub ReceiveMessages()
        Dim msg As String
        Dim idx As Integer
        Dim pos_cr As Integer
        Try
            While True
                Dim RemoteIpEndPoint As New Net.IPEndPoint(IPAddress.Any, 0)
                Dim receiveBytes As Byte() = receivingUdpClient_sia_ixdalin.Receive(RemoteIpEndPoint)
                Dim returnData As String
                Dim remoto As String
                remoto = RemoteIpEndPoint.Address.ToString
                returnData = Encoding.ASCII.GetString(receiveBytes)

                ' Empty datagrams get no row and no reply, and do not count toward the "@" row.
                If returnData.Length > 0 Then
                    Dim mensaje As String
                    mensaje = returnData
                    ' Only datagrams accepted by valida_code are stored, and only when they hold
                    ' at least one CR; the acknowledgment below is still sent for every non-empty
                    ' datagram.
                    If valida_code(mensaje) = True Then
                        If InStr(mensaje, vbCr) > 0 Then
                            msg = ""
                            idx = 1
                            pos_cr = InStr(mensaje, vbCr)

                            ' Each segment runs from idx through its CR, CR included. Example: for
                            ' "A<CR>B<CR>C<CR>" pos_cr takes 2, 4, 6; the loop stores "A<CR>" (Mid
                            ' from 1, length 2) and "B<CR>" (from 3, length 2), then stops because
                            ' no CR follows position 6.
                            Do Until InStr(pos_cr + 1, mensaje, vbCr) = 0
                                msg = Mid(mensaje, idx, pos_cr + 1 - idx)
                                ' Quotes are doubled so that a segment holding an apostrophe still
                                ' forms a valid insert. Data rows use tipo 12 and canal
                                ' 'SIA_Ixdalin'.
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(msg, "'", "''") & "','" & 12 & "','SIA_Ixdalin')")
                                thread_listbox1_SIA = New Threading.Thread(AddressOf listbox1_thread)
                                thread_listbox1_SIA.Start(msg)
                                idx = pos_cr + 1
                                pos_cr = InStr(pos_cr + 1, mensaje, vbCr)
                            Loop
                            ' The loop has just found no later CR, so this stores the last
                            ' CR-terminated segment, "C<CR>" in the example (from 5, length 2);
                            ' text after the final CR is never stored.
                            If Not InStr(pos_cr + 1, mensaje, vbCr) Then
                                msg = Mid(mensaje, idx, (pos_cr + 1) - idx)
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(msg, "'", "''") & "','" & 12 & "','SIA_Ixdalin')")
                                thread_listbox1_SIA = New Threading.Thread(AddressOf listbox1_thread)
                                thread_listbox1_SIA.Start(msg)
                            Else
                                msg = mensaje
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(msg, "'", "''") & "','" & 12 & "','SIA_Ixdalin')")
                                thread_listbox1_SIA = New Threading.Thread(AddressOf listbox1_thread)
                                thread_listbox1_SIA.Start(msg)
                            End If
                        End If
                    End If

                    Dim IpDestino As System.Net.IPAddress
                    Dim dataToSend() As Byte

                    IpDestino = Net.IPAddress.Parse(remoto)

                    Dim Response, str_crc, str_longitud As String

                    ' For a datagram of at least 16 characters responde_ack yields 8 characters,
                    ' so the response is TAB, those 8 and "[]", 11 characters in all.
                    Response = Chr(9) & responde_ack(mensaje) & "[]"
                    Dim crc(2) As Integer
                    crc = crc16str_ixdalin(Response)
                    ' Prefixing "0000" and keeping the right four characters pads to four hex
                    ' digits, e.g. 26 becomes "001A"; a value above FFFF keeps only its low four
                    ' digits.
                    str_crc = Right("0000" & Hex(crc(0)), 4)
                    str_longitud = Right("0000" & Hex(crc(1)), 4)
                    ' The frame is LF, the two values from crc16str_ixdalin (CRC, then length) as
                    ' four hex digits each, index 0 first, the TAB-led response, then CR.
                    dataToSend = System.Text.Encoding.ASCII.GetBytes(Chr(10) & str_crc & str_longitud & Response & Chr(13))
                    ' Sent through the same bound socket, so the reply leaves from the listening
                    ' port to the address and port the datagram came from.
                    receivingUdpClient_sia_ixdalin.Client.SendTo(dataToSend, dataToSend.Length, SocketFlags.None, RemoteIpEndPoint)
                    ' Zeroed on every answered datagram, including ones valida_code rejected.
                    contador_rec_SIA_ixdalin = 0
                    contador_sia_ixdalin = contador_sia_ixdalin + 1

                    ' The "@" row is written after every 601st datagram, not on a timer. Its canal
                    ' is 'SIAIxdalin' without the underscore used on data rows, so queries must
                    ' match each spelling.
                    If contador_sia_ixdalin > 600 Then
                        dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "@" & "','" & 1 & "','SIAIxdalin')")
                        contador_sia_ixdalin = 0
                    End If
                End If
                ' The pause after each datagram limits the loop to about two datagrams a second;
                ' later ones wait in the socket's receive buffer.
                Threading.Thread.Sleep(500)
            End While

        Catch ex As Exception
            ' Any exception ends the While loop; after logging and posting the message,
            ' iniciaThreadReceibe starts a new listening thread and this one returns.
            Threading.Thread.Sleep(500)
            errors_log(ex.Message.ToString, "Receiber - frm_rec_gprs1 - ReceibeMessages " & ex.Message)
            thread_listbox1_sia_ixdalin = New Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_sia_ixdalin.Start(ex.Message)
            Err.Clear()
            iniciaThreadReceibe()
        End Try
    End Sub

    ''' <summary>
    ''' Each status message runs on its own thread, so callers never wait for the database. A
    ''' non-empty message becomes one list_rec_gprs row prefixed "dd-MM-yyyy - HH:mm:ss - ", with
    ''' quotes doubled; failures are only logged.
    ''' </summary>
    Private Sub listbox1_thread(ByVal tram_dat As Object)
        Try
            If tram_dat <> "" Then
                dbs.Execute("insert into list_rec_gprs(trama)values('" _
                            & Format(Now, "dd-MM-yyyy") & " - " & Format(Now, "HH:mm:ss") & " - " & Replace(CStr(tram_dat), "'", "''") & "')")
            End If

        Catch ex As Exception
            errors_log(ex.Message.ToString, "Receiber - frm_rec_gprs1 - listbox1_thread")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Reads fixed positions: characters 9-12, 13-14 and 15-16, skipping the first 8. Example:
    ''' "0123456789ABCDEFGH" gives "89AB", "CD" and "EF", returning "89ABCDEF". Mid returns "" past
    ''' the end, so a shorter datagram gives a shorter result.
    ''' </summary>
    Private Function responde_ack(ByVal valores As String) As String
        Dim valida As String
        Dim acc, longitud As Integer
        Dim code_con As String
        Dim cod_dev, sec_nbr As String

        valida = valores

        Try
            acc = 8  'Código hasta aqui no incluido - acumulador para cambiar string
            longitud = Len(valida)

            cod_dev = Mid(valida, acc + 1, 4)  'Código de dispositivo 4
            sec_nbr = Mid(valida, acc + 5, 2)  'Secuencia de datos 2
            code_con = Mid(valida, acc + 7, 2)
            responde_ack = cod_dev & sec_nbr & code_con
        Catch ex As Exception
            Err.Clear()
        End Try
    End Function

End Module
