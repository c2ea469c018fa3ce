Partial Public Class frm_rec_serial
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds only the most recently started list-writer thread; each frame starts a new one, and
    ''' earlier ones run on independently.
    ''' </summary>
    Private thread_escribe_lb_SERIAL As System.Threading.Thread
    ''' <summary>
    ''' Receives its frames through SerialPort3_DataReceived, which is raised either by the port
    ''' itself or by escucha_puerto.
    ''' </summary>
    Friend WithEvents SerialPort3 As System.IO.Ports.SerialPort

    ''' <summary>
    ''' Waits a fixed 300 ms, re-reads the puerto row, and lets the first protocol flag that is set
    ''' decide how the frame is read, stored and answered. The flags are checked in the order
    ''' surgard3, fbi3, d65003, sia3, ademco3, Silent3. Every enabled branch ends with Exit Sub, so
    ''' later flags are never consulted. With no row or no flag set, nothing is read and the bytes
    ''' stay buffered until the next event. A handled frame resets contador_serial3 to 0.
    ''' </summary>
    Private Sub SerialPort3_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort3.DataReceived
        Dim cadena As String
        Dim i As Integer

        Try

            ' The pause lets more of a frame reach the buffer before reading starts. Requery then
            ' picks up flag changes in the puerto table without reopening the port.
            System.Threading.Thread.Sleep(300)
            rst_serial.Requery()
            If Not rst_serial.EOF Then


                ' A flag counts as set only when it is non-null, non-empty and not False. The
                ' empty-string test runs before the Boolean comparison, so an empty value is
                ' rejected before it could be converted to compare with False.
                If Not IsDBNull(rst_serial.Fields("surgard3").Value) AndAlso Not rst_serial.Fields("surgard3").Value.ToString = "" AndAlso Not rst_serial.Fields("surgard3").Value = False Then
                    Try
                        ' With nothing buffered the branch still exits, so one enabled flag keeps
                        ' the others from running even for an empty event.
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            ' ReadChar blocks until a character arrives, or throws once the port's
                            ' ReadTimeout elapses, which lands in the Catch below. The inner For
                            ' of 21 does not bound the frame: when it runs out, the Do restarts
                            ' it. Reading goes on until Chr(20) appears or the string passes 500
                            ' characters.
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(20)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(20)) <= 0

                            ' Only frames accepted by valida_code are stored, as tipo 1 on canal
                            ' S3, with single quotes doubled for the SQL literal. The frame is
                            ' then shown on the list from a new thread, so this reading thread
                            ' does not wait on Me.Invoke.
                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 1 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            ' Chr(6), the ASCII ACK, goes back to the sender whether or not
                            ' valida_code accepted the frame.
                            SerialPort3.Write(Chr(6))
                            contador_serial3 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        ' Errors inside a branch are logged and the port is reopened from the
                        ' table. The outer handler's counter and list message are not reached.
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port3_Datareceibed")

                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If


                ' Uses the same reading scheme with Chr(13) as the terminator, and stores valid
                ' frames as tipo 3.
                If Not IsDBNull(rst_serial.Fields("fbi3").Value) AndAlso Not rst_serial.Fields("fbi3").Value.ToString = "" AndAlso Not rst_serial.Fields("fbi3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(13)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(13)) <= 0

                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 3 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SERIAL)

                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If

                            contador_serial3 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If



                ' Reads like the first branch, with Chr(20) as terminator and an ACK reply, and
                ' stores valid frames as tipo 5.
                If Not IsDBNull(rst_serial.Fields("d65003").Value) AndAlso Not rst_serial.Fields("d65003").Value.ToString = "" AndAlso Not rst_serial.Fields("d65003").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(20)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(20)) <= 0

                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 5 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(Chr(6))

                            contador_serial3 = 0
                        End If
                        Exit Sub
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port3_Datareceibed")
                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If


                ' SIA frames end in Chr(19). Passing 500 characters jumps to valida_sia3 and skips
                ' the poll test, so an over-long string is validated and answered like an event.
                If Not IsDBNull(rst_serial.Fields("sia3").Value) AndAlso Not rst_serial.Fields("sia3").Value.ToString = "" AndAlso Not rst_serial.Fields("sia3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then

                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)
                                    If InStr(cadena, Chr(19)) > 0 Then Exit For

                                    If Len(cadena) > 500 Then GoTo valida_sia3
                                Next
                            Loop While InStr(cadena, Chr(19)) <= 0


                            ' A poll is answered with the frame built by trama_sia1 and is not
                            ' stored. Each time the shared contador passes 10, a single "@" row
                            ' with tipo 7 is inserted and the count starts again; from 0, the
                            ' eleventh poll writes the row.
                            If trama_sia(cadena) Then
                                SerialPort3.Write(trama_sia1(cadena))
                                contador_serial3 = 0
                                contador += 1
                                If contador > 10 Then
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "" & "@" & "','" & 7 & "','S3')")
                                    contador = 0
                                End If
                                Exit Sub
                            End If

valida_sia3:
                            ' Events are stored as tipo 7. The reply is the same trama_sia1
                            ' answer, and it is sent even when valida_code rejects the frame.
                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 7 & "','S3')")

                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(trama_sia1(cadena))
                            contador_serial3 = 0

                        End If
                        Exit Sub

                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port3_Datareceibed")
                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try

                End If


                ' Ademco frames end in Chr(13), are stored as tipo 2 and are answered with ACK.
                If Not IsDBNull(rst_serial.Fields("ademco3").Value) AndAlso Not rst_serial.Fields("ademco3").Value.ToString = "" AndAlso Not rst_serial.Fields("ademco3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    cadena = cadena & Chr(SerialPort3.ReadChar)

                                    If InStr(cadena, Chr(13)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then Exit Do

                                Next
                            Loop While InStr(cadena, Chr(13)) <= 0

                            If valida_code(cadena) Then
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & Replace(cadena, "'", "''") & "','" & 2 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(Chr(6))
                            contador_serial3 = 0
                        End If

                        Exit Sub
                    Catch ex As Exception
                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port3_Datareceibed")

                        Err.Clear()
                        conf_puerto3()
                        Exit Sub
                    End Try
                End If

                ' Silent frames end in Chr(13) and are filtered as they are read: a double quote
                ' becomes "*", and single quotes and "{" are dropped. The 500-character limit
                ' therefore counts filtered characters only.
                If Not IsDBNull(rst_serial.Fields("Silent3").Value) AndAlso Not rst_serial.Fields("Silent3").Value.ToString = "" AndAlso Not rst_serial.Fields("Silent3").Value = False Then
                    Try
                        If SerialPort3.BytesToRead > 0 Then
                            cadena = ""
                            Do
                                For i = 1 To 21
                                    Dim caracter As String
                                    caracter = Chr(SerialPort3.ReadChar)
                                    If caracter = Chr(34) Then
                                        caracter = "*"
                                    ElseIf caracter = Chr(39) Then
                                        caracter = ""
                                    ElseIf caracter = Chr(123) Then
                                        caracter = ""
                                    End If
                                    cadena = cadena & caracter
                                    If InStr(cadena, Chr(13)) > 0 Then Exit For
                                    If Len(cadena) > 500 Then GoTo valida_silent3

                                Next
                            Loop While InStr(cadena, Chr(13)) <= 0

                            ' A frame that heart_b accepts is acknowledged but not stored. It is
                            ' counted in the same contador as SIA polls, and once the count passes
                            ' 10 a "@" row with tipo 4 is written.
                            If heart_b(cadena) = True Then
                                SerialPort3.Write(Chr(6))
                                contador_serial3 = 0
                                contador += 1
                                If contador > 10 Then
                                    dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & "" & "@" & "','" & 4 & "','S3')")
                                    contador = 0
                                End If
                                Exit Sub
                            End If

valida_silent3:
                            If valida_code(cadena) Then
                                ' Single quotes never reach cadena in this branch, so the frame
                                ' goes into the literal without doubling.
                                dbs.Execute("insert into receiber_serial (trama,tipo,canal) values ('" & cadena & "','" & 4 & "','S3')")
                                thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
                                thread_escribe_lb_SERIAL.Start(cadena)

                            End If
                            SerialPort3.Write(Chr(6))
                            contador_serial3 = 0

                        End If

                        Exit Sub

                    Catch ex As Exception


                        errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - Serial_port3_Datareceibed")


                        Err.Clear()

                        conf_puerto3()


                        Exit Sub
                    End Try

                End If



            End If

        Catch ex As Exception
            ' Failures outside the branches, such as an error in Requery or a field lookup, reopen
            ' the port and add one to contador_serial3. The timestamped message is posted to the
            ' list from a new thread and then logged.
            Err.Clear()
            conf_puerto3()
            contador_serial3 += 1
            thread_escribe_lb_SERIAL = New System.Threading.Thread(AddressOf Me.escribe_lb_SERIAL)
            thread_escribe_lb_SERIAL.Start(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
            errors_log(ex.Message, "Receiber - frm_rec_serial - Serial_port3_Datareceibed")

            Err.Clear()
        End Try


    End Sub

    Dim lengua As New lenguaje
    ''' <summary>
    ''' Signature that escribe_lb_SERIAL uses to marshal itself onto the form's thread; its Object
    ''' parameter matches what Thread.Start passes.
    ''' </summary>
    Private Delegate Sub delegado_lb_SERIAL(ByVal texto As Object)
    ''' <summary>
    ''' Mono's SerialPort declares DataReceived but never raises it; its internal OnDataReceived
    ''' raises it, so a thread per open port calls it while bytes wait. On .NET the method does not
    ''' exist, the port raises the event itself and no thread is started.
    ''' </summary>
    Private Shared ReadOnly evento_serial As Reflection.MethodInfo = GetType(System.IO.Ports.SerialPort).GetMethod("OnDataReceived", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance, Nothing, New Type() {GetType(System.IO.Ports.SerialDataReceivedEventArgs)}, Nothing)
    ''' <summary>
    ''' Holds one listener thread per port number, indexed by n from 3 to 7, so slots 0 to 2 stay
    ''' empty. An entry stays set once started, so reopening a port does not start a second thread
    ''' for it.
    ''' </summary>
    Private thread_puerto(7) As System.Threading.Thread

    ''' <summary>
    ''' rst_serial must be open before the conf_puerto calls, because each of them requeries it. A
    ''' failure in one port's setup is caught inside conf_puerto, so the later ports are still
    ''' configured.
    ''' </summary>
    Private Sub frm_rec_serial_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lengua.lgj_frm_receiver_serial()
            rst_serial = New ADODB.Recordset
            rst_serial.Open("select * from puerto", dbs_receiber, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            conf_puerto3()
            conf_puerto4()
            conf_puerto5()
            conf_puerto6()
            conf_puerto7()
        Catch ex As Exception
            escribe_lb_SERIAL(ex.Message)
            errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - frm_rec_serial_Load")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Applies edited settings by closing and reopening each port from the current puerto row.
    ''' Listener threads that are already running keep polling the same SerialPort objects.
    ''' </summary>
    Private Sub ActualizarToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ActualizarToolStripMenuItem.Click
        conf_puerto3()
        conf_puerto4()
        conf_puerto5()
        conf_puerto6()
        conf_puerto7()
    End Sub

    Private Sub SalirToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem.Click
        Me.Close()
    End Sub

    Friend Sub conf_puerto3()
        conf_puerto(SerialPort3, 3)
    End Sub
    Friend Sub conf_puerto4()
        conf_puerto(SerialPort4, 4)
    End Sub
    Friend Sub conf_puerto5()
        conf_puerto(SerialPort5, 5)
    End Sub
    Friend Sub conf_puerto6()
        conf_puerto(SerialPort6, 6)
    End Sub
    Friend Sub conf_puerto7()
        conf_puerto(SerialPort7, 7)
    End Sub

    ''' <summary>
    ''' Closes the port and opens it again with the settings of port n in receiber.dll's puerto
    ''' row (puerto, velocidad, num_bits, pariedad, bits); a port with no name stays closed.
    ''' </summary>
    Private Sub conf_puerto(ByVal puerto As System.IO.Ports.SerialPort, ByVal n As Integer)
        Try
            ' Closing first lets PortName be changed, which SerialPort refuses while the port is
            ' open.
            If puerto.IsOpen Then puerto.Close()
            rst_serial.Requery()
            If Not rst_serial.EOF Then
                If Not IsDBNull(rst_serial.Fields("puerto" & n).Value) And rst_serial.Fields("puerto" & n).Value.ToString <> "" Then
                    puerto.PortName = rst_serial.Fields("puerto" & n).Value.ToString
                    puerto.BaudRate = rst_serial.Fields("velocidad" & n).Value
                    puerto.DataBits = rst_serial.Fields("num_bits" & n).Value
                    ' Enum.Parse accepts a member name or its numeric value, so the column may
                    ' hold "None" or "0". Any other text throws; the port is then left closed and
                    ' the message goes to the list and the log.
                    puerto.Parity = [Enum].Parse(GetType(System.IO.Ports.Parity), rst_serial.Fields("pariedad" & n).Value.ToString)
                    puerto.StopBits = [Enum].Parse(GetType(System.IO.Ports.StopBits), rst_serial.Fields("bits" & n).Value.ToString)
                    puerto.Open()
                    If evento_serial IsNot Nothing And thread_puerto(n) Is Nothing Then
                        ' The thread receives the SerialPort object itself, so after a later Close
                        ' and Open it polls the reopened port.
                        thread_puerto(n) = New System.Threading.Thread(AddressOf escucha_puerto)
                        ' As a background thread it does not keep the process alive, and its loop
                        ' ends on its own once the form is disposed.
                        thread_puerto(n).IsBackground = True
                        thread_puerto(n).Start(puerto)
                    End If
                End If
            End If
        Catch ex As Exception
            escribe_lb_SERIAL(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & ex.Message)
            errors_log(Err.Description.ToString, "Receiber - frm_rec_serial - conf_puerto" & n)
            Err.Clear()
        End Try
    End Sub

    Private Sub escucha_puerto(ByVal puerto As Object)
        ' Polls every 100 ms. While bytes are waiting, the handler is raised through
        ' OnDataReceived with a Nothing argument, which the port 3 handler never reads. Invoke
        ' runs the handler synchronously on this thread, so the handling of one port never
        ' overlaps itself.
        Do Until Me.IsDisposed
            Try
                ' Errors, such as the port closing between the two checks, are swallowed so that
                ' polling continues.
                If puerto.IsOpen And puerto.BytesToRead > 0 Then evento_serial.Invoke(puerto, New Object() {Nothing})
            Catch ex As Exception
                Err.Clear()
            End Try
            System.Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' A SIA poll carries "NULL" as its message token: "NULL"0001L0#1234[] then Chr(19).
    ''' </summary>
    Private Function trama_sia(ByVal trama As String) As Boolean
        ' The quoted token may sit anywhere in the frame; "NULL" between double quotes at any
        ' position makes the frame a poll.
        trama_sia = InStr(trama, Chr(34) & "NULL" & Chr(34)) > 0
    End Function

    ''' <summary>
    ''' The reply to a SIA frame: "ACK", the block after the token up to "[" (sequence, line and
    ''' account), then [] and Chr(19). A frame without that shape gets Chr(6), as 001's SIA
    ''' receiver answers.
    ''' </summary>
    Private Function trama_sia1(ByVal trama As String) As String
        Dim sec_comilla, pos_corchete As Integer
        trama_sia1 = Chr(6)
        If InStr(trama, Chr(34)) > 0 Then
            ' Worked example: for "NULL"0001L0#1234[] followed by Chr(19), the quotes sit at
            ' positions 1 and 6 and "[" at 18. Mid therefore takes 11 characters from position 7,
            ' giving "ACK"0001L0#1234[] followed by Chr(19). With only one quote in the frame,
            ' sec_comilla is 0 and the default Chr(6) stays.
            sec_comilla = InStr(InStr(trama, Chr(34)) + 1, trama, Chr(34))
            pos_corchete = InStr(sec_comilla + 1, trama, "[")
            If sec_comilla > 0 And pos_corchete > 0 Then trama_sia1 = Chr(34) & "ACK" & Chr(34) & Mid(trama, sec_comilla + 1, pos_corchete - sec_comilla - 1) & "[]" & Chr(19)
        End If
    End Function

    ''' <summary>
    ''' Adds a frame or an error to the list; from a port's thread it goes through Invoke.
    ''' </summary>
    Private Sub escribe_lb_SERIAL(ByVal texto As Object)
        Try
            ' Calls from the listener threads or the per-frame threads are marshalled onto the
            ' form's thread with a blocking Invoke, and the call on that thread adds the text.
            ' Errors, such as an Invoke on a disposed form, are dropped.
            If Me.InvokeRequired Then
                Me.Invoke(New delegado_lb_SERIAL(AddressOf escribe_lb_SERIAL), texto)
            Else
                ListBox1.Items.Add(texto)
            End If
        Catch ex As Exception
            Err.Clear()
        End Try
    End Sub

End Class
