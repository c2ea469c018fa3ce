' Runs a TCP listener for the sia_ip3 receiver channel. base_rcb_IP3 makes sure the puerto_ip
' settings table exists and opens the shared recordset rst_rec_sia. escuchar then reads that
' recordset to pick the port and start a HexideSockets server with its event handlers, so
' base_rcb_IP3 has to run first. Each incoming chunk is handed to responde_ack on a new thread,
' which answers the sender and starts procesa_evento to store the chunk, split at CR characters,
' in receiber_serial. Status, send and error messages become timestamped rows of list_rec_sia
' through listbox1_thread, each on its own short-lived thread, and InUse_IP3_SIA tracks which
' socket slots are busy.
Option Strict Off
Option Explicit On 
Imports System
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows.Forms

Module receiber_SIA
    'Socket on Question #4 IP3
    Friend Server_rcb_IP3_SIA As HexideSockets.socketServer
    ''' <summary>
    ''' Set True by escuchar just before Listen and False by a listen error or a restart;
    ''' reiniciar_conexion_rcb_SIA calls stopListen only while it is True.
    ''' </summary>
    Friend ServerOn_rcb_IP3_SIA As Boolean = False
    ''' <summary>
    ''' One flag per socket number, indexed directly by the Sock value the server reports. escuchar
    ''' resizes it to 999 entries (0 to 998) each time it starts listening, which clears every flag.
    ''' Connect sets a flag; an answer, a disconnect or a failed answer clears it.
    ''' </summary>
    Friend InUse_IP3_SIA() As Boolean
    ''' <summary>
    ''' These thread fields keep only the most recently started thread; each new start replaces the
    ''' reference, and nothing joins or waits on them.
    ''' </summary>
    Dim thread_box1_rcb_SIA As Thread
    Friend thread_listbox1_SIA As Thread
    Dim thread_escribe_lb_SIA As System.Threading.Thread
    Dim tread_proceso_SIA As System.Threading.Thread
    Dim thread_respuesta_SIA As Thread
    ''' <summary>
    ''' Compared with the last six characters of received data in procesa_evento; data ending this
    ''' way is not stored.
    ''' </summary>
    Const tram_blank As String = "@    " & Chr(20)
    ''' <summary>
    ''' Counts answered messages for the keep-alive insert in responde_ack; it is shared by all
    ''' answer threads.
    ''' </summary>
    Dim contador As Integer = 0
    ' Se crea la base para el puerto IP3 SIA
    Friend Sub base_rcb_IP3()

        ' Any failure here leaves rst_rec_sia unopened, and escuchar and responde_ack both read
        ' it, so they fail in turn and only log.
        Try

            If Not Existe_acc(dbs_receiber, "puerto_ip") Then
                dbs_receiber.Execute("CREATE TABLE if not exists puerto_ip (" &
                         "puerto  VARCHAR(10)  NULL," &
                         "IP1  VARCHAR(255)  NULL," &
                        "IP2  VARCHAR(255)  NULL," &
                        "IP3  VARCHAR(255)  NULL," &
                        "d6500  VARCHAR(255)  NULL," &
                        "IP6  VARCHAR(255)  NULL," &
                        "IP5  VARCHAR(255)  NULL," &
                        "IP7  VARCHAR(255)  NULL," &
                         "d6500_1  VARCHAR(255)  NULL," &
                        "ip8  VARCHAR(255)  NULL," &
                        "puerto1  VARCHAR(255)  NULL," &
                              "risco  VARCHAR(10)  NULL," &
                              "sia_ip3  VARCHAR(10)  NULL," &
                             "ack_ip3_sia  VARCHAR(10)  NULL," &
                              "ack_ip3_risco  VARCHAR(10)  NULL," &
                             "dsc_ip3  VARCHAR(10)  NULL," &
                             "puerto_ip3_dsc  VARCHAR(255)  NULL," &
                             "puerto_ip3_sia  VARCHAR(255)  NULL," &
                             "puerto_ip3_risco  VARCHAR(255)  NULL," &
                             "IP4  VARCHAR(10)  NULL" &
                         ")")

            End If

            ' Waits until the table reports as existing before the recordset is opened on it.
            Do Until Existe_acc(dbs_receiber, "puerto_ip") = True
            Loop

            rst_rec_sia = New ADODB.Recordset

            If rst_rec_sia.State = ADODB.ObjectStateEnum.adStateClosed Then
                ' Dynamic, optimistic cursor over all of puerto_ip; escuchar and responde_ack read
                ' whichever row is current, and escuchar moves to the first row after each
                ' Requery.
                rst_rec_sia.Open("select * from puerto_ip", dbs_receiber, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            End If

        Catch e As Exception
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start(CStr(valida_textbox(e.Message)))

            errors_log(Err.Description.ToString, "Receiber - fm_rec_IP3_SIA - base_internet")
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Logs one line by inserting it into list_rec_sia with a "dd-MM-yyyy - HH:mm:ss - " prefix,
    ''' for example "05-03-2024 - 14:07:09 - Now serving.". It takes an Object so it can be started
    ''' as a parameterized thread.
    ''' </summary>
    Friend Sub listbox1_thread(ByVal tram_dat)

        Dim tram As String

        Try


            tram = "insert into list_rec_sia(trama)" & _
                   "values(?)"

            ' Failures are only written to errors_log, so a lost line is not retried.
            inserta_trama(tram, Format(Now, "dd-MM-yyyy") & " - " & Format(Now, "HH:mm:ss") & " - " & tram_dat)

        Catch e As Exception
            errors_log(e.Message.ToString, "Receiber - fm_rec_SIA - listbox thread")
            Err.Clear()

        End Try

    End Sub

    ''' <summary>
    ''' Runs a single-parameter insert on the dbs connection, not on dbs_receiber; the text is
    ''' always bound as a parameter, never pasted into the SQL.
    ''' </summary>
    Private Sub inserta_trama(ByVal sql As String, ByVal trama As String)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = dbs
        cmd.CommandText = sql
        ' The size is the text length, so the value is not cut, but at least 1, so an empty text
        ' still gets a positive size.
        cmd.Parameters.Append(cmd.CreateParameter("trama", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(1, Len(trama)), trama))
        cmd.Execute()
    End Sub

    ''' <summary>
    ''' Ignores empty chunks. The chunk and socket number travel together in one String array,
    ''' because a thread start takes a single argument; responde_ack reads them back by index.
    ''' </summary>
    Private Sub handleServerIncomingData(ByVal Sock As Integer, ByRef Data As String)

        If Data.Length > 0 Then

            Try
                Dim thread_pass(1) As String
                thread_pass(0) = Data
                thread_pass(1) = Sock

                thread_respuesta_SIA = New Thread(AddressOf responde_ack)
                thread_respuesta_SIA.Start(thread_pass)

            Catch e As Exception
                ' If the answer thread cannot be started, the listener is restarted on its own
                ' thread, while the error is logged here.
                Dim rcb As Thread
                rcb = New Thread(AddressOf reiniciar_conexion_rcb_SIA)
                rcb.Start()

                thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
                thread_listbox1_SIA.Start(FormatDateTime(Now, DateFormat.ShortDate) + " " + FormatDateTime(Now, DateFormat.LongTime) + " " + e.Message)

                errors_log(Err.Description.ToString, "Receiber - frm_rec_IP3_SIA - IncomingData ")
                Err.Clear()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Answers one chunk, but only while sia_ip3 in the current recordset row is non-null,
    ''' non-empty and not "False"; otherwise nothing is stored or sent and the socket slot is just
    ''' freed. valores(0) is the data and valores(1) the socket number as text, turned back into an
    ''' integer by Val.
    ''' </summary>
    Private Sub responde_ack(ByVal valores As Object())

        Dim dato As String = valores(0).ToString
        Dim sock As Integer = Val(valores(1).ToString)
        Dim data_send As String

        Try

            If Not IsDBNull(rst_rec_sia.Fields("sia_ip3").Value) And rst_rec_sia.Fields("sia_ip3").Value.ToString <> "" And rst_rec_sia.Fields("sia_ip3").Value.ToString <> "False" Then

                ' Storing the data runs on its own thread in parallel with building the answer, so
                ' it is never held up by the send.
                tread_proceso_SIA = New System.Threading.Thread(AddressOf procesa_evento)
                tread_proceso_SIA.Start(dato)

                thread_box1_rcb_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
                thread_box1_rcb_SIA.Start("Receive Sock = " & sock & " :" & dato)


                ' Data with a double quote gets a full ACK frame and the connection is closed; any
                ' other data gets the single byte Chr(6) and the connection stays open.
                If InStr(dato, Chr(34)) > 0 Then

                    Dim prim_comilla, sec_comilla, pleca As Integer
                    Dim secuencia, numero_log,
                        tramahexa, data_send2, tramacalc As String
                    Dim longtram As Integer
                    Dim calculohex As String
                    Dim linea As String
                    Dim numero_evento As String
                    Dim pos_l, pos_r, pos_numeral, pos_corchete As Integer

                    prim_comilla = InStr(dato, Chr(34))
                    sec_comilla = InStr(prim_comilla + 1, dato, Chr(34))
                    pleca = InStr(dato, "|")

                    ' The block after the closing quote is taken by position: four characters into
                    ' secuencia, then four into numero_log.
                    secuencia = Mid(dato, sec_comilla + 1, 4)
                    numero_log = Mid(dato, sec_comilla + 5, 4)
                    linea = ""
                    data_send2 = "" ' el dispositivo queda en cero

                    ' Example: with the text after the closing quote being "0012R1L0#1234[...]",
                    ' secuencia is "0012" and numero_log is "R1L0", so linea becomes "L0" and
                    ' data_send2 becomes "R1". If no R is found, data_send2 falls back to "R0".
                    If InStr(numero_log, "L", CompareMethod.Binary) > 0 Then pos_l = InStr(numero_log, "L") : linea = Mid(numero_log, pos_l, 2)
                    If InStr(numero_log, "R", CompareMethod.Binary) > 0 Then
                        pos_r = InStr(numero_log, "R") : data_send2 = Mid(numero_log, pos_r, 2)
                    Else
                        data_send2 = "R0"
                    End If
                    ' When numero_log holds no L, linea is its first two characters; for "0001"
                    ' that gives "00".
                    If InStr(linea, "L") = 0 Then linea = Mid(dato, sec_comilla + 5, 2)

                    numero_evento = ""
                    ' With a pipe, the event number is the four characters just before it, for
                    ' example "#1234" from "1234|". Without one, it is everything between the
                    ' first # and the next "[", so "#56789[" gives "#56789".
                    If pleca > 0 Then
                        numero_evento = "#" & Mid(dato, pleca - 4, 4)
                    Else
                        pos_numeral = InStr(dato, "#")
                        pos_corchete = InStr(pos_numeral, dato, "[")
                        numero_evento = "#" & Mid(dato, pos_numeral + 1, pos_corchete - (pos_numeral + 1))
                    End If


                    ' Example result: a double quote, then ACK, another double quote, then
                    ' 0012R1L0#1234[]_14:07:09,03-05-2024, repeating the incoming sequence, R, L
                    ' and event values and adding the current time and date.
                    data_send = Chr(34) & "ACK" & Chr(34) & secuencia & data_send2 & linea & numero_evento & "[]_" & Format(Now, "HH:mm:ss") & "," & Format(Now, "MM-dd-yyyy")
                    ' The CRC goes as four hex digits, zero-padded.
                    tramahexa = Right("0000" & Hex(calcuro_crc.crc16str(data_send)), 4)

                    longtram = data_send.Length
                    calculohex = Hex(longtram)

                    ' Pads the hex body length to four digits: 60 characters gives "3C" and then
                    ' "003C", and 300 gives "12C" and then "012C". Other lengths are left as Hex
                    ' returns them.
                    Select Case calculohex.Length
                        Case 2
                            calculohex = "00" + calculohex
                        Case 3
                            calculohex = "0" + calculohex
                    End Select


                    ' The frame on the wire is LF + CRC hex + length hex + body + CR, with the very
                    ' body the CRC was taken on.
                    tramacalc = Chr(10) + tramahexa + calculohex + data_send + Chr(13)

                    data_send = tramacalc

                    Server_rcb_IP3_SIA.Send(sock, data_send)

                    ' After an ACK frame the connection is closed from this side; the Disconnected
                    ' event then clears the slot as well.
                    Server_rcb_IP3_SIA.Disconnect(sock)

                Else
                    data_send = Chr(6)
                    Server_rcb_IP3_SIA.Send(sock, data_send)
                End If


                ' Logs what was sent, the framed ACK or the single byte.
                thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
                thread_listbox1_SIA.Start("Send Sock = " & sock & " :" & data_send)
                contador_rec_SIA = 0

                contador = contador + 1
                ' On every eleventh answered message a row with trama '@' and tipo 1 is added to
                ' receiber_serial on the SIA channel, and the count starts again.
                If contador > 10 Then
                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('@','" & 1 & "','SIA')")
                    contador = 0
                End If
            End If


            ' Reached whether or not sia_ip3 allowed an answer, so the slot is freed in both
            ' cases.
            InUse_IP3_SIA(sock) = False

        Catch e As Exception
            ' On failure the sender is given a second, then the socket is closed and its slot
            ' freed, so a half-built answer never keeps the slot busy.
            System.Threading.Thread.Sleep(1000)
            Server_rcb_IP3_SIA.Disconnect(sock)
            InUse_IP3_SIA(sock) = False

            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start(FormatDateTime(Now, DateFormat.ShortDate) + " " + FormatDateTime(Now, DateFormat.LongTime) + " " + e.Message)

            errors_log(Err.Description.ToString, "Receiber - frm_rec_IP3_SIA - Responde ACK")

            Err.Clear()

        End Try

    End Sub

    ''' <summary>
    ''' Splits the data at every CR, keeps the CR at the end of each piece, and stores each piece as
    ''' its own receiber_serial row with tipo 11 on the SIA channel. Only data that contains a CR is
    ''' split and stored.
    ''' </summary>
    Private Sub procesa_evento(ByVal valores As Object)
        Dim tram As String
        tram = ""
        Dim data As Object
        data = ""

        Try

            If Len(valores) > 0 Then

                data = valores

                Dim separador As Integer
                Dim primer_entrada As Integer

                If InStr(data, Chr(13)) > 0 Then

                    ' A chunk that ends with tram_blank is dropped as a whole.
                    If Microsoft.VisualBasic.Right(data, 6) = tram_blank Then
                        Exit Sub
                    End If

                    primer_entrada = 1


                    separador = InStr(data, Chr(13))

                    ' Trace for "A"+CR+"B"+CR: separador starts at 2. A further CR at 4 exists, so
                    ' "A"+CR is stored, primer_entrada becomes 3 and separador becomes 4. No CR
                    ' follows 4, so the loop ends.
                    Do While InStr(separador + 1, data, Chr(13)) > 0
                        tram = Mid(data, primer_entrada, separador + 1 - primer_entrada)

                        inserta_trama("insert into receiber_serial (trama,tipo,canal) values (?,'" & 11 & "','SIA')", tram)

                        primer_entrada = separador + 1
                        separador = InStr(separador + 1, data, Chr(13))

                    Loop

                    ' Stores the last piece, from primer_entrada through the final CR; in the
                    ' trace above that is "B"+CR.
                    If InStr(separador + 1, data, Chr(13)) <= 0 Then
                        tram = Mid(data, primer_entrada, separador + 1 - primer_entrada)
                        inserta_trama("insert into receiber_serial (trama,tipo,canal) values (?,'" & 11 & "','SIA')", tram)
                    Else
                        tram = data
                        inserta_trama("insert into receiber_serial (trama,tipo,canal) values (?,'" & 11 & "','SIA')", tram)
                    End If

                End If
            End If
        Catch e As Exception
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)

            thread_listbox1_SIA.Start(FormatDateTime(Now, DateFormat.ShortDate) + " " + FormatDateTime(Now, DateFormat.LongTime) + " " + e.Message)

            errors_log(Err.Description.ToString, "Receiber - frm_rec_IP3_SIA - Procesa Evento")
            Err.Clear()

        End Try
    End Sub

    ''' <summary>
    ''' Marks the socket slot busy as soon as a client connects, and logs the remote address.
    ''' </summary>
    Friend Sub handleServerConnected(ByVal Sock As Integer, ByVal RemoteAddress As String)
        Try
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start("Connection from " & RemoteAddress & " to socket space " & Sock & ".")
            InUse_IP3_SIA(Sock) = True

        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerConnected")
            Err.Clear()


        End Try

    End Sub

    Private Sub handleServerConnectionRefused(ByVal Message As String)
        Try
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start(Message)

        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerConnectionRefused")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Frees the slot whenever the server reports a socket closed, including after responde_ack
    ''' closes it.
    ''' </summary>
    Friend Sub handleServerDisconnected(ByVal Sock As Integer)

        Try
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start("Socket " & Sock & ":  " & "Disconnected.")
            InUse_IP3_SIA(Sock) = False
        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerConnectionRefused")
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' The remaining error handlers only log the socket and message to list_rec_sia and change no
    ''' state.
    ''' </summary>
    Private Sub handleServerConnectionError(ByVal Sock As Integer, ByVal Message As String)

        Try

            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start("Socket " & Sock & ":  " & Message)

        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerConnectionError")
            Err.Clear()

        End Try

    End Sub

    Private Sub handleServerDisconnectError(ByVal Sock As Integer, ByVal Message As String)

        Try
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start("Socket " & Sock & ":  " & Message)


        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerDisconnectError")
            Err.Clear()


        End Try

    End Sub

    Private Sub handleServerIncomingDataError(ByVal Sock As Integer, ByVal Message As String)

        Try

            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start("Socket " & Sock & ":  " & Message)


        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerIncomingDataError")
            Err.Clear()
        End Try

    End Sub

    Private Sub handleServerListenError(ByVal Message As String)

        Try
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start("Error:  " & Message)

            ' A failed listen leaves the server not running, so a later restart skips stopListen
            ' and goes straight to escuchar.
            ServerOn_rcb_IP3_SIA = False


        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerListenError")
            Err.Clear()

        End Try

    End Sub

    Private Sub handleServerSendDataError(ByVal Sock As Integer, ByVal Message As String)

        Try
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start("Socket " & Sock & ":  " & Message)


        Catch e As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_SIA - handleServerSendDataError")
            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Stops the listener if it is marked running, waits half a second, then starts it again
    ''' through escuchar. escuchar is still called if stopping throws, so a restart is always
    ''' attempted.
    ''' </summary>
    Friend Sub reiniciar_conexion_rcb_SIA()

        Try

            If ServerOn_rcb_IP3_SIA = True Then
                Server_rcb_IP3_SIA.stopListen(True)
                ServerOn_rcb_IP3_SIA = False
            End If

            System.Threading.Thread.Sleep(500)
            escuchar()

        Catch e As Exception
            errors_log(Err.Description.ToString, "Servicio Receiber - receiber_SIA - reiniciar_conexion_internet")
            Err.Clear()
            escuchar()
        End Try

    End Sub

    ''' <summary>
    ''' Starts, or restarts, listening on the configured port. It needs the recordset that
    ''' base_rcb_IP3 opens.
    ''' </summary>
    Friend Sub escuchar()

        Try

            ' Reloads the configuration so a changed port is picked up. With no row or an empty
            ' puerto_ip3_sia, or with sia_ip3 empty or "False", nothing is started or stopped.
            rst_rec_sia.Requery()

            If rst_rec_sia.EOF = False Then

                ' Only the first row of puerto_ip is used for the port and the on/off flag.
                rst_rec_sia.MoveFirst()

                If Not IsDBNull(rst_rec_sia.Fields("puerto_ip3_sia").Value) And rst_rec_sia.Fields("puerto_ip3_sia").Value.ToString <> "" And rst_rec_sia.Fields("sia_ip3").Value.ToString <> "" And rst_rec_sia.Fields("sia_ip3").Value.ToString <> "False" Then

                    ' Without an available network nothing is changed; a message in the chosen
                    ' language is logged instead.
                    If My.Computer.Network.IsAvailable = True Then

                        ' Create a Socket Server
                        If Server_rcb_IP3_SIA Is Nothing Then
                            Server_rcb_IP3_SIA = New HexideSockets.socketServer
                        Else
                            ' An existing server is stopped and waited on, one second and one log
                            ' line per check of status, and then replaced with a new instance, so
                            ' handlers are always attached to a fresh object.
                            Server_rcb_IP3_SIA.stopListen(True)

                            Do While Server_rcb_IP3_SIA.status = True
                                System.Threading.Thread.Sleep(1000)
                                thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
                                thread_listbox1_SIA.Start("Disconecting...")
                            Loop

                            Server_rcb_IP3_SIA = New HexideSockets.socketServer
                        End If

                        ' Marked running before Listen is called; a listen error sets it back to
                        ' False through handleServerListenError.
                        ServerOn_rcb_IP3_SIA = True
                        'wire up event handlers
                        AddHandler Server_rcb_IP3_SIA.IncomingData, AddressOf handleServerIncomingData
                        AddHandler Server_rcb_IP3_SIA.Connected, AddressOf handleServerConnected
                        AddHandler Server_rcb_IP3_SIA.ConnectionError, AddressOf handleServerConnectionError
                        AddHandler Server_rcb_IP3_SIA.ConnectionRefused, AddressOf handleServerConnectionRefused
                        AddHandler Server_rcb_IP3_SIA.Disconnected, AddressOf handleServerDisconnected
                        AddHandler Server_rcb_IP3_SIA.DisconnectError, AddressOf handleServerDisconnectError
                        AddHandler Server_rcb_IP3_SIA.IncomingDataError, AddressOf handleServerIncomingDataError
                        AddHandler Server_rcb_IP3_SIA.ListenError, AddressOf handleServerListenError
                        AddHandler Server_rcb_IP3_SIA.SendDataError, AddressOf handleServerSendDataError


                        ' Initialize the Socket Server.

                        ReDim InUse_IP3_SIA(998)
                        ' The port is the text of puerto_ip3_sia as stored, and 999 matches the
                        ' number of entries just given to InUse_IP3_SIA.
                        Server_rcb_IP3_SIA.Listen(999, rst_rec_sia.Fields("puerto_ip3_sia").Value.ToString, Nothing)

                        thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
                        thread_listbox1_SIA.Start("Now serving.")
                    Else
                        Dim mens As String

                        If idioma = "English" Then
                            mens = "Not Connected Network Service, Verify Connections"
                        Else
                            mens = "No Esta Conectado el Servicio de Red, verifique las conexiones"
                        End If

                        thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
                        thread_listbox1_SIA.Start(mens)

                    End If

                End If

            End If

        Catch e As Exception

            ' Errors are logged both to list_rec_sia and errors_log; no retry is made here.
            thread_listbox1_SIA = New System.Threading.Thread(AddressOf listbox1_thread)
            thread_listbox1_SIA.Start(valida_textbox(e.Message))

            errors_log(Err.Description.ToString, "Receiber - fm_rec_IP3_SIA - escuchar")
            Err.Clear()

        End Try


    End Sub

End Module
