' Hosts the main window of an alert sender that runs up to seven delivery channels, each polling
' its own queue table on a dedicated thread. On load it opens the settings database through
' base_dat when server_rst is closed. Then, if carga_db succeeds for dbs, it opens the shared
' sms_conf recordset and starts a thread for each channel whose puerto_confN check passes,
' resetting that channel's three status images first. Each worker pass requeries sms_conf, takes
' the first queued row, deletes it, builds a multi-line alert, sends it when a number is present,
' and records it in history and in the on-screen list. reset_modem aborts and restarts one
' channel's thread, and closing the form, or any failure during a reset, closes the recordsets and
' connections and ends the process.
Imports ADODB
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Net.Sockets

Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Status images come in groups of three per channel: channel N uses boxes 3N-2 to 3N. The
    ''' verde_off light goes to box 3N-2, except on channel 1, whose light is PictureBox3; the other
    ''' two boxes of the group get modem_off.
    ''' </summary>
    Friend WithEvents PictureBox10 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox11 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox12 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox7 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox8 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox9 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox13 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox14 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox15 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox16 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox17 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox18 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox19 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox20 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox21 As System.Windows.Forms.PictureBox
    '##################################################################################################################
    '################# este procedimiento resetea el modem X ####### fecha de inicio: 06-09-12 ####################
    '##################################################################################################################
    Private Sub reset_modem(ByVal modem As Integer)
        ' Accepts channel numbers 1 to 7; any other value matches no branch and does nothing. The
        ' running thread is aborted before puerto_confN rechecks the shared sms_conf recordset, so
        ' if the check fails the channel stays stopped and its images keep their last state.
        Try
            If modem = 1 Then
                thread_puerto_1.Abort()
                If puerto_conf1(rst_sms_conf) Then
                    Me.PictureBox3.Image = My.Resources.verde_off
                    Me.PictureBox1.Image = My.Resources.modem_off
                    Me.PictureBox2.Image = My.Resources.modem_off

                    ' A new Thread object is needed because an aborted thread cannot be started
                    ' again; replacing the field lets a later reset abort this new thread.
                    thread_puerto_1 = New Threading.Thread(AddressOf puerto_1)
                    thread_puerto_1.Start()

                End If
            ElseIf modem = 2 Then
                thread_puerto_2.Abort()
                If puerto_conf2(rst_sms_conf) Then
                    Me.PictureBox4.Image = My.Resources.verde_off
                    Me.PictureBox6.Image = My.Resources.modem_off
                    Me.PictureBox5.Image = My.Resources.modem_off

                    thread_puerto_2 = New Threading.Thread(AddressOf puerto_2)
                    thread_puerto_2.Start()

                End If

            ElseIf modem = 3 Then
                thread_puerto_3.Abort()
                If puerto_conf3(rst_sms_conf) Then
                    Me.PictureBox7.Image = My.Resources.verde_off
                    Me.PictureBox9.Image = My.Resources.modem_off
                    Me.PictureBox8.Image = My.Resources.modem_off

                    thread_puerto_3 = New Threading.Thread(AddressOf puerto_3)
                    thread_puerto_3.Start()

                End If

            ElseIf modem = 4 Then
                thread_puerto_4.Abort()
                ' Example: reset_modem(4) aborts thread_puerto_4 and, if puerto_conf4 passes,
                ' shows verde_off in PictureBox10 and modem_off in PictureBox11 and PictureBox12
                ' before starting a new puerto_4 thread.
                If puerto_conf4(rst_sms_conf) Then
                    Me.PictureBox10.Image = My.Resources.verde_off
                    Me.PictureBox12.Image = My.Resources.modem_off
                    Me.PictureBox11.Image = My.Resources.modem_off

                    thread_puerto_4 = New Threading.Thread(AddressOf puerto_4)
                    thread_puerto_4.Start()

                End If

            ElseIf modem = 5 Then
                thread_puerto_5.Abort()
                If puerto_conf5(rst_sms_conf) Then
                    Me.PictureBox13.Image = My.Resources.verde_off
                    Me.PictureBox15.Image = My.Resources.modem_off
                    Me.PictureBox14.Image = My.Resources.modem_off

                    thread_puerto_5 = New Threading.Thread(AddressOf puerto_5)
                    thread_puerto_5.Start()

                End If

            ElseIf modem = 6 Then
                thread_puerto_6.Abort()
                If puerto_conf6(rst_sms_conf) Then
                    Me.PictureBox16.Image = My.Resources.verde_off
                    Me.PictureBox18.Image = My.Resources.modem_off
                    Me.PictureBox17.Image = My.Resources.modem_off

                    thread_puerto_6 = New Threading.Thread(AddressOf puerto_6)
                    thread_puerto_6.Start()

                End If

            ElseIf modem = 7 Then
                thread_puerto_7.Abort()
                If puerto_conf7(rst_sms_conf) Then
                    Me.PictureBox19.Image = My.Resources.verde_off
                    Me.PictureBox21.Image = My.Resources.modem_off
                    Me.PictureBox20.Image = My.Resources.modem_off

                    thread_puerto_7 = New Threading.Thread(AddressOf puerto_7)
                    thread_puerto_7.Start()

                End If

            End If
        Catch ex As Exception
            ' Any error during a reset is treated as fatal: thread exit is requested, every
            ' recordset and connection whose State is above zero (open) is closed, and End stops
            ' the process.
            Application.ExitThread()
            If rst_sms_conf.State > 0 Then rst_sms_conf.Close()
            If server_rst.State > 0 Then server_rst.Close() : server_rst = Nothing
            If serv_cn.State > 0 Then serv_cn.Close() : serv_cn = Nothing
            Application.Exit()
            End
        End Try
    End Sub

    ''' <summary>
    ''' Opens serv_cn on the settings file in the user's roaming application-data folder and loads
    ''' serv_com into server_rst with a dynamic cursor and optimistic locking. Only the current
    ''' first row's justphone field is read: telefono becomes True only for the exact text "True",
    ''' while null, empty or any other text leaves telefono unchanged.
    ''' </summary>
    Private Sub base_dat()
        Try
            Dim base_datos As String = Environ("appdata") & "\tellatra\server.dll"
            serv_cn = New Connection
            serv_cn.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & base_datos & ";Jet OLEDB:Database Password=" & "DB_PASSWORD")
            server_rst.Open("select * from serv_com", serv_cn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not IsDBNull(server_rst.Fields("justphone").Value) Then
                If Not server_rst.Fields("justphone").Value.ToString = "" Then
                    If server_rst.Fields("justphone").Value.ToString = "True" Then
                        telefono = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures are shown in a message box and then swallowed, so Frm_pri_Load carries on
            ' even if server_rst did not open.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Nothing)
            Err.Clear()
        End Try
    End Sub
    '############### evento que se ejecuta cuando se cierra el formulario #############
    Private Sub Frm_pri_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Shuts down in the same order as the reset failure path, and also releases dbs, which is
        ' checked against Nothing first. End then terminates the process, so worker threads still
        ' in their endless loops cannot keep it running.
        Application.ExitThread()
        If rst_sms_conf.State > 0 Then rst_sms_conf.Close()
        If server_rst.State > 0 Then server_rst.Close() : server_rst = Nothing
        If serv_cn.State > 0 Then serv_cn.Close() : serv_cn = Nothing
        If dbs IsNot Nothing Then
            If dbs.State > 0 Then dbs.Close()
            dbs = Nothing
        End If
        Application.Exit()
        End
    End Sub


    '##########################################################################################################################
    '############################## Aca se conecta la base de datos dbs ####### 
    '##########################################################################################################################

    Private rst_sms_conf As New Recordset
    ''' <summary>
    ''' Queue recordset for channel 1; puerto_1 creates a new one on every pass and closes it before
    ''' the next pass or in its error handler.
    ''' </summary>
    Private rst_sms_msj1 As Recordset
    ''' <summary>
    ''' Queue recordset for the web-service channel, handled by puerto_5 the same way as
    ''' rst_sms_msj1.
    ''' </summary>
    Private rst_sms_msj5 As Recordset
    ''' <summary>
    ''' One worker thread per channel. A channel that was never configured leaves its field as
    ''' Nothing; reset_modem aborts the current thread and stores its replacement here.
    ''' </summary>
    Private thread_puerto_1 As Thread
    Private thread_puerto_2 As Thread
    Private thread_puerto_3 As Thread
    Private thread_puerto_4 As Thread
    Private thread_puerto_5 As Thread
    Private thread_puerto_6 As Thread
    Private thread_puerto_7 As Thread
    ''' <summary>
    ''' puerto_5 polls its queue only while this is not empty; otherwise it adds a not-configured
    ''' notice to the list on every pass.
    ''' </summary>
    Private script1 As String

    Private Sub Frm_pri_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '##########################################################################################################################
        '############################## Aca se conecta el servidor de configuraciones server.dll ####### 
        '##########################################################################################################################

        If server_rst.State = 0 Then 'si el administrador cierra server.dll entonces este se volverá a abrir
            ' A State of 0 means server_rst is closed, so the settings database is opened only
            ' when it is not already open.
            base_dat()
        End If
        ' Everything below depends on dbs. If carga_db fails, no recordset is opened and no
        ' channel thread starts.
        If carga_db(dbs, "tellatra") Then 'creación de objeto dbs de la base de datos y tablas necesarias sms_msj.mdb
            base_datver()
            ' A read-only dynamic cursor shared by every worker thread and by reset_modem. The
            ' workers call Requery on it each pass so that changes to sms_conf become visible.
            rst_sms_conf.Open("select * from sms_conf", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
            ' Each channel is checked and started on its own, so one unconfigured channel does not
            ' stop the others from starting.
            If puerto_conf1(rst_sms_conf) Then
                Me.PictureBox3.Image = My.Resources.verde_off
                Me.PictureBox1.Image = My.Resources.modem_off
                Me.PictureBox2.Image = My.Resources.modem_off

                thread_puerto_1 = New Threading.Thread(AddressOf puerto_1)
                thread_puerto_1.Start()
            End If
            If puerto_conf2(rst_sms_conf) Then

                Me.PictureBox4.Image = My.Resources.verde_off
                Me.PictureBox6.Image = My.Resources.modem_off
                Me.PictureBox5.Image = My.Resources.modem_off

                thread_puerto_2 = New Threading.Thread(AddressOf puerto_2)
                thread_puerto_2.Start()
            End If
            If puerto_conf3(rst_sms_conf) Then
                Me.PictureBox7.Image = My.Resources.verde_off
                Me.PictureBox9.Image = My.Resources.modem_off
                Me.PictureBox8.Image = My.Resources.modem_off

                thread_puerto_3 = New Threading.Thread(AddressOf puerto_3)
                thread_puerto_3.Start()
            End If
            If puerto_conf4(rst_sms_conf) Then

                Me.PictureBox10.Image = My.Resources.verde_off
                Me.PictureBox12.Image = My.Resources.modem_off
                Me.PictureBox11.Image = My.Resources.modem_off

                thread_puerto_4 = New Threading.Thread(AddressOf puerto_4)
                thread_puerto_4.Start()
            End If
            If puerto_conf5(rst_sms_conf) Then

                Me.PictureBox13.Image = My.Resources.verde_off
                Me.PictureBox15.Image = My.Resources.modem_off
                Me.PictureBox14.Image = My.Resources.modem_off

                thread_puerto_5 = New Threading.Thread(AddressOf puerto_5)
                thread_puerto_5.Start()
            End If
            If puerto_conf6(rst_sms_conf) Then

                Me.PictureBox16.Image = My.Resources.verde_off
                Me.PictureBox18.Image = My.Resources.modem_off
                Me.PictureBox17.Image = My.Resources.modem_off

                thread_puerto_6 = New Threading.Thread(AddressOf puerto_6)
                thread_puerto_6.Start()
            End If
            If puerto_conf7(rst_sms_conf) Then

                Me.PictureBox19.Image = My.Resources.verde_off
                Me.PictureBox20.Image = My.Resources.modem_off
                Me.PictureBox21.Image = My.Resources.modem_off

                thread_puerto_7 = New Threading.Thread(AddressOf puerto_7)
                thread_puerto_7.Start()
            End If
        End If
    End Sub

    '###########################################################################################################################################################################################
    '##################################################################################################################################################
    'procedimiento que ejecuta el thread thread_puerto_1
    Private Sub puerto_1()
        ' Body of thread_puerto_1. Each pass of the endless loop handles at most one row of
        ' sms_msj_1, taking whichever row the select returns first.
        Dim num As String, num_sms As String
        Dim mesj As String
        Dim cuenta, nom_cuenta, num_part, part, tipo, descp, fecha, hora, r_url As String
        Dim id As Double
        Dim rows As Integer
        Try
            Do While True '################### siempre en ejecucion  (loop infinito)
                ' Cleared on each pass so that a row without a number is logged with an empty
                ' number rather than the previous row's number.
                num_sms = ""
                Try
                    ' Requery(-1) reruns the sms_conf select with unspecified options. If sms_conf
                    ' has no rows, the pass does nothing and the loop starts again at once.
                    rst_sms_conf.Requery(-1)
                    If rst_sms_conf.EOF = False Then
                        ' conf_puerto1 decides whether channel 1 may send on this pass; if it may
                        ' not, a notice is added to the list on every pass.
                        If conf_puerto1(rst_sms_conf) Then
                            rst_sms_msj1 = New Recordset
                            rst_sms_msj1.Open("select * from sms_msj_1", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                            If rst_sms_msj1.EOF = False Then
                                rst_sms_msj1.MoveFirst()
                                ' The id field's text is implicitly converted to a Double, which
                                ' is then used as the key for borra_fila.
                                id = rst_sms_msj1.Fields("id").Value.ToString
                                ' For a row marked '@', the row is deleted and the recordset
                                ' closed before Continue Do, so nothing is sent or logged for it.
                                If rst_sms_msj1.Fields("cuenta").Value.ToString = "@" Then 'si la cuenta es '@' es por que este fué borrado por el usuario no tiene sentido enviarlo - fecha([06-10-11])
                                    borra_fila("sms_msj_1", id)
                                    rst_sms_msj1.Close()
                                    Continue Do
                                End If
                                cuenta = valida_textbox(rst_sms_msj1.Fields("cuenta").Value.ToString) 'esta función lee sin caracteres raros - fecha(19/07/2012)
                                nom_cuenta = valida_textbox(rst_sms_msj1.Fields("nom_cuenta").Value.ToString)
                                num_part = valida_textbox(rst_sms_msj1.Fields("num_part").Value.ToString)
                                part = valida_textbox(rst_sms_msj1.Fields("particion").Value.ToString)
                                tipo = valida_textbox(rst_sms_msj1.Fields("tipo").Value.ToString)
                                descp = valida_textbox(rst_sms_msj1.Fields("descripcion").Value.ToString)
                                fecha = valida_textbox(rst_sms_msj1.Fields("fecha").Value.ToString)
                                hora = valida_textbox(rst_sms_msj1.Fields("hora").Value.ToString)
                                r_url = valida_textbox(rst_sms_msj1.Fields("url").Value.ToString)
                                ' Builds seven lines joined by CRLF: "ALERTA DE - " plus empresa,
                                ' "fecha - hora", "cuenta - nom_cuenta", "num_part - part", tipo,
                                ' descp and url. Each line except the last ends with a space
                                ' before its line break.
                                mesj = "ALERTA DE - " & rst_sms_conf.Fields("empresa").Value.ToString & " " & vbCrLf & fecha & " - " & hora & " " & vbCrLf & cuenta & " - " & nom_cuenta & " " & vbCrLf & num_part & " - " & part & " " & vbCrLf & tipo & " " & vbCrLf & descp & " " & vbCrLf & r_url
                                '#############################################################################################################################################
                                borra_fila("sms_msj_1", id) 'con esto borramos el mensaje aunque no se envie :p
                                rows = 0
                                ' The message is sent only when num_sms1 is neither null nor empty
                                ' text. The whole message goes through valida_textbox again before
                                ' enviar_msg_1, while the history and the list keep the unfiltered
                                ' mesj.
                                If Not IsDBNull(rst_sms_msj1.Fields("num_sms1").Value) Then 'si no es nulo el numero envia el mensaje
                                    If rst_sms_msj1.Fields("num_sms1").Value.ToString <> "" Then num_sms = rst_sms_msj1.Fields("num_sms1").Value.ToString : enviar_msg_1(rst_sms_msj1.Fields("num_sms1").Value.ToString, valida_textbox(mesj))
                                End If
                                ' History and list get the same entry. Example: a row with number
                                ' 555 produces a list line made of the yyyy-MM-dd date, a space,
                                ' the short time, a space, then "555 - " followed by the message.
                                carga_hst_db("Módem 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), num_sms & " - " & mesj) 'ingrerso a la db historico con carga_hst_db - fecha(24/07/2012) 
                                agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & " " & num_sms & " - " & mesj, "Módem 1") 'dejo mensaje de salida en la lista del formulario
                            Else
                                ' When the queue is empty, a placeholder row with cuenta '@' is
                                ' inserted. If a later pass reads that row first, the '@' branch
                                ' deletes it, so an idle queue repeats the insert-and-delete cycle
                                ' without pausing.
                                dbs.Execute("insert into sms_msj_1(cuenta)values('@')") 'si la cuenta es nulo no tiene sentido esperar que se habra la cosa...
                            End If
                            rst_sms_msj1.Close()
                        Else
                            agrega_lb("No Está configurado el Puerto 1", "Módem 1")
                        End If
                    End If
                Catch ex As Exception
                    ' A failure within one pass closes the queue recordset if it is open, then
                    ' shows and logs the error, and the loop continues with the next pass.
                    If rst_sms_msj1 IsNot Nothing AndAlso rst_sms_msj1.State > 0 Then rst_sms_msj1.Close()
                    agrega_lb(ex.Message, "Módem 1")
                    Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - puerto_1")
                    Err.Clear()
                End Try
            Loop
        Catch ex As Exception
            ' Reached only when an exception escapes the inner handler. A ThreadAbortException
            ' raised by reset_modem also arrives here, because the runtime raises it again at the
            ' end of each catch block.
            agrega_lb(ex.Message, "Módem 1")
            Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - puerto_1")
            Err.Clear()
            ' Waits one second before calling inicialize_1.
            Thread.Sleep(1000)
            inicialize_1() 'si ocurre una excepcion reiniciamos el thread - fecha(22/07/2012)
        End Try
    End Sub
    '#############################################################################################################################################
    '############# procedimiento que ejecuta el thread thread_puerto_5 - Webservice Simplemente - fecha(22/09/2012) #############
    '#############################################################################################################################################
    Private Sub puerto_5()
        ' Body of thread_puerto_5. It uses the same queue loop as puerto_1, but works on
        ' sms_msj_5, is gated by network availability and a non-empty script1 instead of
        ' conf_puerto1, and sends through enviar_msg_5.
        Dim num As String, num_sms As String
        Dim mesj As String
        Dim cuenta, nom_cuenta, num_part, part, tipo, descp, fecha, hora, r_url As String
        Dim id As Double
        Dim rows As Integer
        Try
            Do While True '################### siempre en ejecucion  (loop infinito)
                num_sms = ""
                Try
                    ' While no network is available, sms_conf and the queue are not read at all;
                    ' each pass only adds a timestamped notice to the list.
                    If My.Computer.Network.IsAvailable Then 'validamos la conectividad por la red antes de segir
                        rst_sms_conf.Requery(-1)
                        If rst_sms_conf.EOF = False Then
                            If script1 <> "" Then
                                rst_sms_msj5 = New Recordset
                                rst_sms_msj5.Open("select * from sms_msj_5", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                                If rst_sms_msj5.EOF = False Then
                                    rst_sms_msj5.MoveFirst()
                                    ' The id field's text is implicitly converted to a Double and
                                    ' used as the key for borra_fila on sms_msj_5.
                                    id = rst_sms_msj5.Fields("id").Value.ToString
                                    ' A row marked '@' is deleted without sending, its recordset
                                    ' is closed, and the loop restarts at once.
                                    If rst_sms_msj5.Fields("cuenta").Value.ToString = "@" Then 'si la cuenta es '@' es por que este fué borrado por el usuario no tiene sentido enviarlo - fecha([06-10-11])
                                        borra_fila("sms_msj_5", id)
                                        rst_sms_msj5.Close()
                                        Continue Do
                                    End If
                                    cuenta = valida_textbox(rst_sms_msj5.Fields("cuenta").Value.ToString) 'esta función lee sin caracteres raros - fecha(19/07/2012)
                                    nom_cuenta = valida_textbox(rst_sms_msj5.Fields("nom_cuenta").Value.ToString)
                                    num_part = valida_textbox(rst_sms_msj5.Fields("num_part").Value.ToString)
                                    part = valida_textbox(rst_sms_msj5.Fields("particion").Value.ToString)
                                    tipo = valida_textbox(rst_sms_msj5.Fields("tipo").Value.ToString)
                                    descp = valida_textbox(rst_sms_msj5.Fields("descripcion").Value.ToString)
                                    fecha = valida_textbox(rst_sms_msj5.Fields("fecha").Value.ToString)
                                    hora = valida_textbox(rst_sms_msj5.Fields("hora").Value.ToString)
                                    r_url = valida_textbox(rst_sms_msj5.Fields("url").Value.ToString)
                                    ' Same seven-line layout as in puerto_1, with empresa taken
                                    ' from the shared sms_conf row.
                                    mesj = "ALERTA DE - " & rst_sms_conf.Fields("empresa").Value.ToString & " " & vbCrLf & fecha & " - " & hora & " " & vbCrLf & cuenta & " - " & nom_cuenta & " " & vbCrLf & num_part & " - " & part & " " & vbCrLf & tipo & " " & vbCrLf & descp & " " & vbCrLf & r_url
                                    '#############################################################################################################################################
                                    borra_fila("sms_msj_5", id) 'con esto borramos el mensaje aunque no se envie :p
                                    rows = 0
                                    ' The message is sent only when num_sms1 has text. Either way,
                                    ' the entry is recorded in history and in the list under "Web
                                    ' Service 1".
                                    If Not IsDBNull(rst_sms_msj5.Fields("num_sms1").Value) Then 'si no es nulo el numero envia el mensaje
                                        If rst_sms_msj5.Fields("num_sms1").Value.ToString <> "" Then num_sms = rst_sms_msj5.Fields("num_sms1").Value.ToString : enviar_msg_5(rst_sms_msj5.Fields("num_sms1").Value.ToString, valida_textbox(mesj))
                                    End If
                                    carga_hst_db("Web Service 1", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), num_sms & " - " & mesj) 'ingrerso a la db historico con carga_hst_db - fecha(24/07/2012) 
                                    agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & " " & num_sms & " - " & mesj, "Web Service 1") 'dejo mensaje de salida en la lista del formulario
                                Else
                                    ' When the queue is empty, an '@' placeholder is inserted; a
                                    ' later pass that reads it first deletes it, exactly as in
                                    ' puerto_1.
                                    dbs.Execute("insert into sms_msj_5(cuenta)values('@')") 'si la cuenta es nulo no tiene sentido esperar que se habra la cosa...
                                End If
                                rst_sms_msj5.Close()
                            Else
                                agrega_lb("No Está configurado el Servicio", "Web Service 1")
                            End If
                        End If
                    Else
                        agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & _
                                   "Not Connected Network Service, Verify Connections", "Web Service 1")
                    End If
                Catch ex As Exception
                    ' A per-pass failure closes the queue recordset if it is open, then shows and
                    ' logs the error, and the loop continues.
                    If rst_sms_msj5 IsNot Nothing AndAlso rst_sms_msj5.State > 0 Then rst_sms_msj5.Close()
                    agrega_lb(ex.Message, "Webservice 1")
                    Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - Web Service 1")
                    Err.Clear()
                End Try
            Loop
        Catch ex As Exception
            agrega_lb(ex.Message, "Webservice 1")
            Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - Web Service 1")
            Err.Clear()
            ' As in puerto_1, this waits one second after an exception that escaped the loop
            ' before calling inicialize_5.
            Thread.Sleep(1000)
            inicialize_5() 'si ocurre una excepcion reiniciamos el thread - fecha(22/07/2012)
        End Try
    End Sub

End Class
