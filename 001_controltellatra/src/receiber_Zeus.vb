' Runs a TCP listener for the Zeus channel, acknowledges each incoming message and stores its
' Chr(20)-terminated frames as rows of receiber_serial. base_rcb_zeus must run first. It waits for
' the puerto_ip table and opens the shared recordset rst_rec_zeus, which escuchar_zeus and
' responde_ack later read for the port in puerto_zeus and the enable flag in zeus_ena.
' escuchar_zeus builds a socketServer, wires the event handlers and listens; each incoming message
' is answered by responde_ack on its own thread, which sends the ACK character and starts
' procesa_evento on another thread to split and insert the frames. Status and error text goes to
' list_rec_zeus through listbox1_thread_zeus, also on new threads, while InUse_IP3_Zeus tracks
' which socket slots are busy.
Imports System.Threading, ADODB
Imports HexideSockets
Module receiber_zeus
    Friend Server_rcb_IP3_Zeus As socketServer
    ''' <summary>
    ''' Set True once escuchar_zeus has wired a new server and cleared by a listen error or a
    ''' restart; reiniciar_conexion_rcb_zeus calls stopListen only while it is True.
    ''' </summary>
    Friend ServerOn_rcb_IP3_Zeus As Boolean = False
    ''' <summary>
    ''' Indexed by socket number and resized by each escuchar_zeus, so its contents are lost on
    ''' every restart. Set True on connect, False on disconnect or once a message has been answered.
    ''' </summary>
    Friend InUse_IP3_Zeus() As Boolean
    Private thread_box1_rcb_Zeus As System.Threading.Thread
    ''' <summary>
    ''' Reassigned by every logging call, so it refers only to the most recently started log thread;
    ''' nothing here joins it.
    ''' </summary>
    Friend thread_listbox1_Zeus As System.Threading.Thread
    Private thread_escribe_lb_Zeus As System.Threading.Thread
    Private tread_proceso_zeus As System.Threading.Thread
    Private thread_respuesta_zeus As System.Threading.Thread
    ''' <summary>
    ''' Six characters: "@", four spaces and the Chr(20) terminator. procesa_evento compares the
    ''' last six received characters against it.
    ''' </summary>
    Private Const tram_blank As String = "@    " & Chr(20)
    Private contador As Integer = 0
    Private ReadOnly contador_lock As New Object
    ''' <summary>
    ''' Spins without pause until Existe_acc reports the puerto_ip table on dbs_receiber, then opens
    ''' a dynamic, optimistic recordset over it. escuchar_zeus and responde_ack read this recordset,
    ''' so this must be called before them; an error while opening is only logged.
    ''' </summary>
    Friend Sub base_rcb_zeus()
        Try
            Do
            Loop Until Existe_acc(dbs_receiber, "puerto_ip")
            rst_rec_zeus = New Recordset
            rst_rec_zeus.Open("select * from puerto_ip", dbs_receiber, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        Catch ex As Exception
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start(CStr(valida_textbox(ex.Message)))
            errors_log(Err.Description.ToString, "Receiber - fm_rec_IP3_Zeus - base_internet")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Runs sql on the dbs connection with one positional input parameter bound to valor, so the
    ''' text is passed as a value and not spliced into the statement. Values over 255 characters use
    ''' the long Unicode type. The size is never below 1, so an empty value still gets a parameter
    ''' size of 1.
    ''' </summary>
    Private Sub ejecuta_sql(ByVal sql As String, ByVal valor As String)
        Dim cmd As New Command
        cmd.ActiveConnection = dbs
        cmd.CommandText = sql
        cmd.Parameters.Append(cmd.CreateParameter("valor", If(Len(valor) > 255, DataTypeEnum.adLongVarWChar, DataTypeEnum.adVarWChar), ParameterDirectionEnum.adParamInput, Math.Max(Len(valor), 1), valor))
        cmd.Execute()
    End Sub

    ''' <summary>
    ''' Stores one log row in list_rec_zeus as "dd-MM-yyyy - HH:mm:ss - text". Several callers
    ''' already put a date and time at the start of their text, so those rows carry two timestamps.
    ''' Failures here go only to errors_log.
    ''' </summary>
    Friend Sub listbox1_thread_zeus(ByVal tram_dat As Object)
        Try
            ejecuta_sql("insert into list_rec_zeus(trama)values(?)", Format(Now, "dd-MM-yyyy") & " - " & _
                                                        Format(Now, "HH:mm:ss") & " - " & tram_dat)
        Catch ex As Exception
            errors_log(ex.Message.ToString, "Receiber - fm_rec_Zeus - listbox thread")

            Err.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Called by socketServer for each received chunk. Empty data is ignored; otherwise the text
    ''' and socket number are packed into a two-element string array and answered on a new thread,
    ''' so this handler returns at once. If that thread cannot be started, the listener is restarted
    ''' on a separate thread and the error is logged.
    ''' </summary>
    Private Sub handleServerIncomingData(ByVal Sock As Integer, ByRef Data As String)

        If Data.Length > 0 Then
            Try
                Dim arguments(1) As String
                arguments(0) = Data
                ' Sock becomes text here; responde_ack turns it back into a number with Val.
                arguments(1) = Sock
                thread_respuesta_zeus = New System.Threading.Thread(AddressOf responde_ack)
                thread_respuesta_zeus.Start(arguments)
            Catch ex As Exception
                Dim hilo_reinicio As New Thread(AddressOf reiniciar_conexion_rcb_zeus)
                hilo_reinicio.Start()

                thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
                thread_listbox1_Zeus.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
                errors_log(Err.Description.ToString, "Receiber - frm_rec_IP3_ZEUS - IncomingData ")
                Err.Clear()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Acknowledges a message only while zeus_ena in the shared recordset is non-empty and not
    ''' "False". Otherwise nothing is sent or stored and the slot is just freed. procesa_evento
    ''' stores the frames on another thread, so the ACK can go out before they reach the database.
    ''' </summary>
    Private Sub responde_ack(ByVal valores() As Object)
        Dim tram_dat_zeus As String = valores(0).ToString
        Dim cual As Integer = Val(valores(1).ToString)
        Try
            If Not IsDBNull(rst_rec_zeus.Fields("zeus_ena").Value) And _
                 Not rst_rec_zeus.Fields("zeus_ena").Value.ToString = "" And _
                  Not rst_rec_zeus.Fields("zeus_ena").Value.ToString = "False" Then
                tread_proceso_zeus = New System.Threading.Thread(AddressOf procesa_evento)
                tread_proceso_zeus.Start(tram_dat_zeus)
                thread_box1_rcb_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
                Dim tram_rec = "Receive Sock = " & cual & " :" & tram_dat_zeus
                thread_box1_rcb_Zeus.Start(tram_rec)
                Dim tram_ack = Chr(6)
                ' The acknowledgement is the single ASCII ACK character, Chr(6), sent back on the
                ' socket the message arrived on.
                Server_rcb_IP3_Zeus.Send(cual, tram_ack)

                ' Reset on every accepted message; this variable is declared and read outside this
                ' module.
                contador_rec_ip3_zeus = 0
                ' One extra "@" frame is written for every 11 accepted messages. The counter
                ' climbs to 11, inserts, and restarts from 0. Each message runs on its own
                ' thread, so the counter is updated under a lock.
                SyncLock contador_lock
                    contador = contador + 1
                    If contador > 10 Then
                        dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Chr(64) & "','" & 1 & "','Zeus')")
                        contador = 0
                    End If
                End SyncLock
            End If
            ' The slot is freed whether or not the channel is enabled.
            InUse_IP3_Zeus(cual) = False
        Catch ex As Exception
            ' On any failure the client is dropped after a one second pause and its slot freed, so
            ' the slot can be reused.
            System.Threading.Thread.Sleep(1000)
            Server_rcb_IP3_Zeus.Disconnect(cual)
            InUse_IP3_Zeus(cual) = False
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
            errors_log(Err.Description.ToString, "Receiber - frm_rec_IP3_Zeus - Responde ACK")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Splits one message into frames that each end in Chr(20) and inserts each frame, terminator
    ''' included, into receiber_serial with tipo 1 and canal Zeus. A message with no Chr(20) is
    ''' ignored. A message whose last six characters equal tram_blank is dropped whole, including
    ''' any frames before it. Text after the last Chr(20) is not stored.
    ''' </summary>
    Private Sub procesa_evento(ByVal valores As Object)
        Dim tram As String = ""
        Dim tram_dat_zeus As String
        Try
            If Len(valores) > 0 Then
                tram_dat_zeus = valores

                If InStr(tram_dat_zeus, Chr(20)) > 0 Then 'Busca el fin de la trama
                    If Microsoft.VisualBasic.Right(tram_dat_zeus, 6) = tram_blank Then 'Valida que llego la trama numero 0
                        Exit Sub
                    End If
                    Dim pos1, pos2 As Integer
                    pos1 = 1
                    pos2 = InStr(tram_dat_zeus, Chr(20))
                    ' Example with "A" & Chr(20) & "B" & Chr(20) & "C": pos2 starts at 2 and a
                    ' terminator follows at 4, so "A" plus Chr(20) is stored and pos1, pos2 become
                    ' 3 and 4. No terminator follows 4, so the loop ends, "B" plus Chr(20) is
                    ' stored below, and "C" is left out.
                    Do Until InStr(pos2 + 1, tram_dat_zeus, Chr(20)) <= 0
                        tram = Mid(tram_dat_zeus, pos1, pos2 + 1 - pos1)
                        ejecuta_sql("insert into receiber_serial (trama,tipo,canal) values (?,'" & 1 & "','Zeus')", tram)
                        pos1 = pos2 + 1
                        pos2 = InStr(pos2 + 1, tram_dat_zeus, Chr(20))
                    Loop
                    ' When the loop ends no terminator follows pos2, so this stores the last
                    ' complete frame, from pos1 through pos2.
                    If InStr(pos2 + 1, tram_dat_zeus, Chr(20)) <= 0 Then
                        tram = Mid(tram_dat_zeus, pos1, pos2 + 1 - pos1)
                        ejecuta_sql("insert into receiber_serial (trama,tipo,canal) values (?,'" & 1 & "','Zeus')", tram)
                    Else
                        tram = tram_dat_zeus
                        ejecuta_sql("insert into receiber_serial (trama,tipo,canal) values (?,'" & 1 & "','Zeus')", tram)
                    End If
                End If
            End If
        Catch ex As Exception
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)

            errors_log(Err.Description.ToString, "Receiber - frm_rec_IP3_Zeus - Procesa Evento")
            Err.Clear()
        End Try

    End Sub

#Region " Handle Server Events "

    ' When the server gets a connection from a client.
    Friend Sub handleServerConnected(ByVal Sock As Integer, ByVal RemoteAddress As String)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start("Connection from " & RemoteAddress & " to socket space " & Sock & ".")
            ' Marks the slot busy; handleServerDisconnected and responde_ack clear it again.
            InUse_IP3_Zeus(Sock) = True
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerConnected")
            Err.Clear()
        End Try

    End Sub

    ' When the server connection has been refused.
    Private Sub handleServerConnectionRefused(ByVal Message As String)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start(Message)
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerConnectionRefused")
            Err.Clear()
        End Try

    End Sub

    ' When the server gets disconnected from the client.
    Private Sub handleServerDisconnected(ByVal Sock As Integer)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start("Socket " & Sock & ":  Disconnected.")
            ' Clears the slot flag so it reads free after the client leaves.
            InUse_IP3_Zeus(Sock) = False
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerConnectionRefused")
            Err.Clear()
        End Try

    End Sub

    ' When an error occurs with the connection.
    Private Sub handleServerConnectionError(ByVal Sock As Integer, ByVal Message As String)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start("Socket " & Sock & ":  " & Message)
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerConnectionError")
            Err.Clear()
        End Try

    End Sub

    ' When an error occurs disconnecting.
    Private Sub handleServerDisconnectError(ByVal Sock As Integer, ByVal Message As String)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start("Socket " & Sock & ":  " & Message)
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerDisconnectError")
            Err.Clear()
        End Try

    End Sub

    ' When there is an error with receiving data from the client.
    Private Sub handleServerIncomingDataError(ByVal Sock As Integer, ByVal Message As String)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start("Socket " & Sock & ":  " & Message)
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerIncomingDataError")
            Err.Clear()
        End Try

    End Sub

    ' When the server is unable to start.
    Private Sub handleServerListenError(ByVal Message As String)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start("Error:  " & Message)
            ' Cleared so reiniciar_conexion_rcb_zeus does not call stopListen on a server that
            ' failed to start listening.
            ServerOn_rcb_IP3_Zeus = False
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerListenError")
            Err.Clear()
        End Try

    End Sub

    ' When an error occurs sending data to a client.
    Private Sub handleServerSendDataError(ByVal Sock As Integer, ByVal Message As String)
        Try
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start("Socket " & Sock & ":  " & Message)
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Receiber - frm_rec_Zeus - handleServerSendDataError")
            Err.Clear()
        End Try

    End Sub

#End Region
    ''' <summary>
    ''' Stops the current listener if it is marked as running, waits half a second and calls
    ''' escuchar_zeus to set everything up again. If stopping throws, the error is logged and
    ''' escuchar_zeus is still called, so a restart is attempted either way.
    ''' </summary>
    Friend Sub reiniciar_conexion_rcb_zeus()
        Try
            If ServerOn_rcb_IP3_Zeus Then
                Server_rcb_IP3_Zeus.stopListen(True)
                ServerOn_rcb_IP3_Zeus = False
            End If
            System.Threading.Thread.Sleep(500)
            escuchar_zeus()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Servicio Receiber - receiber_Zeus - reiniciar_conexion_internet")
            Err.Clear()
            escuchar_zeus()
        End Try
    End Sub
    Friend Sub escuchar_zeus()
        Try
            ' Requery picks up a changed port. Only the first row is used; with no rows or an
            ' empty port, or with zeus_ena empty or "False", nothing is started or logged.
            rst_rec_zeus.Requery()
            If Not rst_rec_zeus.EOF Then
                rst_rec_zeus.MoveFirst()
                If Not IsDBNull(rst_rec_zeus.Fields("puerto_zeus").Value) And Not rst_rec_zeus.Fields("puerto_zeus").Value.ToString = "" And Not rst_rec_zeus.Fields("zeus_ena").Value.ToString = "" And Not rst_rec_zeus.Fields("zeus_ena").Value.ToString = "False" Then
                    ' With no network available, only a message in the language chosen by idioma
                    ' is logged. The listener is not started, and nothing here retries later.
                    If Not My.Computer.Network.IsAvailable Then
                        Dim msg As String
                        If idioma = "English" Then
                            msg = "Not Connected Network Service, Verify Connections"
                        Else
                            msg = "No Esta Conectado el Servicio de Red, verifique las conexiones"

                        End If

                        thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
                        thread_listbox1_Zeus.Start(msg)
                    Else
                        If Server_rcb_IP3_Zeus Is Nothing Then
                            Server_rcb_IP3_Zeus = New socketServer
                        Else
                            ' An existing server is stopped and polled once a second until its
                            ' status turns false, logging each wait. A fresh instance then
                            ' replaces it, and the handlers below are attached only to that new
                            ' instance.
                            Server_rcb_IP3_Zeus.stopListen(True)
                            Do Until Not Server_rcb_IP3_Zeus.status
                                System.Threading.Thread.Sleep(1000)
                                thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
                                thread_listbox1_Zeus.Start("Disconecting...")
                            Loop
                            Server_rcb_IP3_Zeus = New socketServer
                        End If


                        ServerOn_rcb_IP3_Zeus = True

                        ' Set up all the events.
                        AddHandler Server_rcb_IP3_Zeus.IncomingData, AddressOf handleServerIncomingData
                        AddHandler Server_rcb_IP3_Zeus.Connected, AddressOf handleServerConnected
                        AddHandler Server_rcb_IP3_Zeus.ConnectionError, AddressOf handleServerConnectionError
                        AddHandler Server_rcb_IP3_Zeus.ConnectionRefused, AddressOf handleServerConnectionRefused
                        AddHandler Server_rcb_IP3_Zeus.Disconnected, AddressOf handleServerDisconnected
                        AddHandler Server_rcb_IP3_Zeus.DisconnectError, AddressOf handleServerDisconnectError
                        AddHandler Server_rcb_IP3_Zeus.IncomingDataError, AddressOf handleServerIncomingDataError
                        AddHandler Server_rcb_IP3_Zeus.ListenError, AddressOf handleServerListenError
                        AddHandler Server_rcb_IP3_Zeus.SendDataError, AddressOf handleServerSendDataError

                        ' Indices 0 to 998 give 999 slots, matching the 999 passed to Listen.
                        ' Every busy flag starts False.
                        ReDim InUse_IP3_Zeus(998)

                        ' The port text goes through CInt, so a non-numeric port throws and is
                        ' logged by the handler below.
                        Server_rcb_IP3_Zeus.Listen(999, CInt(rst_rec_zeus.Fields("puerto_zeus").Value.ToString), Nothing)

                        thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
                        thread_listbox1_Zeus.Start("Now serving.")
                    End If
                End If
            End If
        Catch ex As Exception
            thread_listbox1_Zeus = New System.Threading.Thread(AddressOf listbox1_thread_zeus)
            thread_listbox1_Zeus.Start(valida_textbox(ex.Message))

            errors_log(Err.Description.ToString, "Receiber - fm_rec_IP3_Zeus - escuchar")
            Err.Clear()
        End Try
    End Sub
End Module
