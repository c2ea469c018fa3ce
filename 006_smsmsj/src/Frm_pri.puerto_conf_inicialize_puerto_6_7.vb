Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Receive events of each modem port; every 101 events the handler queues one '@' row.
    ''' </summary>
    Private contador1, contador2, contador3, contador4 As Integer
    ''' <summary>
    ''' What each modem port's handler read after its last line break: a reply line not ended yet,
    ''' joined to the next read so that a reply split across two events is decoded whole.
    ''' </summary>
    Private resto1, resto2, resto3, resto4 As String
    Dim rst_sms_msj6 As Recordset
    Dim rst_sms_msj7 As Recordset

#Region "Configuración Puertos"
    ''' <summary>
    ''' Opens the modem port N with sms_conf's puertoN, velocidadN, num_bitsN, pariedadN and bitsN
    ''' (closing it first, so a reset reopens it) and puts the modem in text mode. An empty puertoN
    ''' leaves the channel off.
    ''' </summary>
    Private Function abre_puerto(ByVal puerto As SerialPort, ByVal rst_serial As Recordset, ByVal n As String) As Boolean
        abre_puerto = False
        Try
            If puerto.IsOpen Then puerto.Close()
            If rst_serial.Fields("puerto" & n).Value.ToString <> "" Then
                puerto.PortName = rst_serial.Fields("puerto" & n).Value.ToString
                puerto.BaudRate = rst_serial.Fields("velocidad" & n).Value
                puerto.DataBits = rst_serial.Fields("num_bits" & n).Value
                puerto.Parity = [Enum].Parse(GetType(Parity), rst_serial.Fields("pariedad" & n).Value.ToString, True)
                puerto.StopBits = [Enum].Parse(GetType(StopBits), rst_serial.Fields("bits" & n).Value.ToString, True)
                puerto.Open()
                puerto.Write("AT+CMGF=1" & vbCr)
                Thread.Sleep(1000)
                puerto.DiscardInBuffer()
                vigila_puerto(puerto)
                abre_puerto = True
            End If
        Catch ex As Exception
            agrega_lb(Err.Description, "Módem " & n)
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - puerto_conf" & n)
            Err.Clear()
        End Try
    End Function
    Private Function puerto_conf1(ByVal rst_serial As Recordset) As Boolean
        puerto_conf1 = abre_puerto(SerialPort1, rst_serial, "1")
    End Function
    Private Function puerto_conf2(ByVal rst_serial As Recordset) As Boolean
        puerto_conf2 = abre_puerto(SerialPort2, rst_serial, "2")
    End Function
    Private Function puerto_conf3(ByVal rst_serial As Recordset) As Boolean
        puerto_conf3 = abre_puerto(SerialPort3, rst_serial, "3")
    End Function
    Private Function puerto_conf4(ByVal rst_serial As Recordset) As Boolean
        puerto_conf4 = abre_puerto(SerialPort4, rst_serial, "4")
    End Function
    ''' <summary>
    ''' Web service 1 sends as script1 + number + script2 + script3 + text; it is on when script1 is
    ''' set.
    ''' </summary>
    Private Function puerto_conf5(ByVal rst_serial As Recordset) As Boolean
        puerto_conf5 = False
        Try
            script1 = rst_serial.Fields("script1").Value.ToString
            script2 = rst_serial.Fields("script2").Value.ToString
            script3 = rst_serial.Fields("script3").Value.ToString
            puerto_conf5 = script1 <> ""
        Catch ex As Exception
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - puerto_conf5")
            Err.Clear()
        End Try
    End Function
    Private Function puerto_conf6(ByVal rst_serial As Recordset) As Boolean
        puerto_conf6 = False
        Try
            script1_1 = rst_serial.Fields("script1_1").Value.ToString
            script2_1 = rst_serial.Fields("script2_1").Value.ToString
            script3_1 = rst_serial.Fields("script3_1").Value.ToString
            puerto_conf6 = script1_1 <> ""
        Catch ex As Exception
            errors_log(CStr(Err.Description), "SMS Mesaje - frm_pri - puerto_conf6")
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' The remote phone is on when serv_com.justphone is True (telefono, read by base_dat).
    ''' </summary>
    Private Function puerto_conf7(ByVal rst_serial As Recordset) As Boolean
        puerto_conf7 = telefono
    End Function
#End Region

    ''' <summary>
    ''' The signal of a "+CSQ: rssi,ber" answer, 0 to 31; 99 (not known) reads as 0.
    ''' </summary>
    Private Function obtenerCobertura(ByVal respuesta As String) As Integer
        obtenerCobertura = Val(Mid(respuesta, respuesta.IndexOf("+CSQ: ") + 7))
        If obtenerCobertura > 31 Then obtenerCobertura = 0
    End Function

    Private Delegate Sub DELagrega_lb(ByVal texto As String, ByVal etiqueta As String)
    ''' <summary>
    ''' Adds a line to the form's list from any thread (through Invoke), keeping the last 200.
    ''' </summary>
    Private Sub agrega_lb(ByVal texto As String, ByVal etiqueta As String)
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New DELagrega_lb(AddressOf agrega_lb), New Object() {texto, etiqueta})
            Else
                ListBox1.Items.Add(etiqueta & ": " & Replace(texto, vbCrLf, " "))
                If ListBox1.Items.Count > 200 Then ListBox1.Items.RemoveAt(0)
                ListBox1.TopIndex = ListBox1.Items.Count - 1
            End If
        Catch ex As Exception
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps one line of the history in sms_msj_hst, the table 001 purges after 90 days.
    ''' </summary>
    Private Sub carga_hst_db(ByVal modem As String, ByVal fecha As String, ByVal hora As String, ByVal texto As String)
        Try
            Dim comando As New ADODB.Command
            comando.ActiveConnection = dbs
            comando.CommandText = "insert into sms_msj_hst (fecha, hora, modem, text) values (?, ?, ?, ?)"
            For Each valor As String In New String() {fecha, hora, modem, texto}
                comando.Parameters.Append(comando.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(valor), 1), valor))
            Next
            comando.Execute()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - carga_hst_db")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the row of id from a channel's queue table, with the id as a parameter.
    ''' </summary>
    Private Sub borra_fila(ByVal tabla As String, ByVal id As Double)
        Dim comando As New ADODB.Command
        comando.ActiveConnection = dbs
        comando.CommandText = "delete from " & tabla & " where id = ?"
        comando.Parameters.Append(comando.CreateParameter("id", ADODB.DataTypeEnum.adDouble, ADODB.ParameterDirectionEnum.adParamInput, 0, id))
        comando.Execute()
    End Sub

#Region "Threads"
    ''' <summary>
    ''' Starts a sender thread again after it failed. A thread aborted by reset_modem is not
    ''' started again here: reset_modem starts its new one.
    ''' </summary>
    Private Function reinicia(ByVal hilo As Thread, ByVal rutina As ThreadStart) As Thread
        reinicia = hilo
        Try
            If (Thread.CurrentThread.ThreadState And Threading.ThreadState.AbortRequested) = 0 Then
                reinicia = New Thread(rutina)
                reinicia.Start()
            End If
        Catch ex As Exception
            errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - reinicia")
            Err.Clear()
        End Try
    End Function
    Private Sub inicialize_1()
        thread_puerto_1 = reinicia(thread_puerto_1, AddressOf puerto_1)
    End Sub
    Private Sub inicialize_2()
        thread_puerto_2 = reinicia(thread_puerto_2, AddressOf puerto_2)
    End Sub
    Private Sub inicialize_3()
        thread_puerto_3 = reinicia(thread_puerto_3, AddressOf puerto_3)
    End Sub
    Private Sub inicialize_4()
        thread_puerto_4 = reinicia(thread_puerto_4, AddressOf puerto_4)
    End Sub
    Private Sub inicialize_5()
        thread_puerto_5 = reinicia(thread_puerto_5, AddressOf puerto_5)
    End Sub
    Private Sub inicialize_6()
        thread_puerto_6 = reinicia(thread_puerto_6, AddressOf puerto_6)
    End Sub
    Private Sub inicialize_7()
        thread_puerto_7 = reinicia(thread_puerto_7, AddressOf puerto_7)
    End Sub

    ''' <summary>
    ''' One pass of a queue channel, as puerto_5 makes it: the first row of sms_msj_<n> is deleted,
    ''' and unless it is an '@' placeholder its alert goes through enviar to num_sms1 and into the
    ''' history and the list under etiqueta. An empty table gets a placeholder.
    ''' </summary>
    Private Sub envia_fila(ByVal rst As Recordset, ByVal n As String, ByVal etiqueta As String, ByVal enviar As Func(Of String, String, Boolean))
        Dim num_sms As String = ""
        Dim mesj As String
        Dim id As Double
        rst.Open("select * from sms_msj_" & n, dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
        If rst.EOF = False Then
            rst.MoveFirst()
            id = rst.Fields("id").Value.ToString
            If rst.Fields("cuenta").Value.ToString = "@" Then
                borra_fila("sms_msj_" & n, id)
            Else
                mesj = "ALERTA DE - " & rst_sms_conf.Fields("empresa").Value.ToString & " " & vbCrLf & valida_textbox(rst.Fields("fecha").Value.ToString) & " - " & valida_textbox(rst.Fields("hora").Value.ToString) & " " & vbCrLf & valida_textbox(rst.Fields("cuenta").Value.ToString) & " - " & valida_textbox(rst.Fields("nom_cuenta").Value.ToString) & " " & vbCrLf & valida_textbox(rst.Fields("num_part").Value.ToString) & " - " & valida_textbox(rst.Fields("particion").Value.ToString) & " " & vbCrLf & valida_textbox(rst.Fields("tipo").Value.ToString) & " " & vbCrLf & valida_textbox(rst.Fields("descripcion").Value.ToString) & " " & vbCrLf & valida_textbox(rst.Fields("url").Value.ToString)
                borra_fila("sms_msj_" & n, id)
                If rst.Fields("num_sms1").Value.ToString <> "" Then num_sms = rst.Fields("num_sms1").Value.ToString : enviar(num_sms, valida_textbox(mesj))
                carga_hst_db(etiqueta, Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), num_sms & " - " & mesj)
                agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & " " & num_sms & " - " & mesj, etiqueta)
            End If
        Else
            dbs.Execute("insert into sms_msj_" & n & "(cuenta)values('@')")
        End If
        rst.Close()
    End Sub

    '############# procedimiento que ejecuta el thread thread_puerto_6 - Web Service 2, as puerto_5 #############
    Private Sub puerto_6()
        Try
            Do While True
                Try
                    If My.Computer.Network.IsAvailable Then
                        rst_sms_conf.Requery(-1)
                        If rst_sms_conf.EOF = False Then
                            If script1_1 <> "" Then
                                rst_sms_msj6 = New Recordset
                                envia_fila(rst_sms_msj6, "6", "Web Service 2", AddressOf enviar_msg_6)
                            Else
                                agrega_lb("No Está configurado el Servicio", "Web Service 2")
                            End If
                        End If
                    Else
                        agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & _
                                   "Not Connected Network Service, Verify Connections", "Web Service 2")
                    End If
                Catch ex As Exception
                    If rst_sms_msj6 IsNot Nothing AndAlso rst_sms_msj6.State > 0 Then rst_sms_msj6.Close()
                    agrega_lb(ex.Message, "Webservice 2")
                    Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - Web Service 2")
                    Err.Clear()
                End Try
            Loop
        Catch ex As Exception
            agrega_lb(ex.Message, "Webservice 2")
            Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - Web Service 2")
            Err.Clear()
            Thread.Sleep(1000)
            inicialize_6()
        End Try
    End Sub

    '############# procedimiento que ejecuta el thread thread_puerto_7 - Just Remote Phone, as puerto_5 #############
    Private Sub puerto_7()
        Try
            Do While True
                Try
                    rst_sms_conf.Requery(-1)
                    If rst_sms_conf.EOF = False Then
                        If telefono Then
                            rst_sms_msj7 = New Recordset
                            envia_fila(rst_sms_msj7, "7", "Just Remote Phone", AddressOf enviar_msg_7)
                        Else
                            agrega_lb("No Está configurado el Servicio", "Just Remote Phone")
                        End If
                    End If
                Catch ex As Exception
                    If rst_sms_msj7 IsNot Nothing AndAlso rst_sms_msj7.State > 0 Then rst_sms_msj7.Close()
                    agrega_lb(ex.Message, "Just Remote Phone")
                    Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - Just Remote Phone")
                    Err.Clear()
                End Try
            Loop
        Catch ex As Exception
            agrega_lb(ex.Message, "Just Remote Phone")
            Call errors_log(Err.Description.ToString, "SMS Mesaje - frm_pri - Just Remote Phone")
            Err.Clear()
            Thread.Sleep(1000)
            inicialize_7()
        End Try
    End Sub
#End Region
End Class
