' Polls the sms_msj_4 table in an endless loop and turns each row into an SMS alert for modem 4.
' Each pass re-queries the shared rst_sms_conf recordset and goes on only if conf_puerto4 accepts
' it. It then opens sms_msj_4, reads the first row and deletes it. It builds the alert text and
' sends it to the row's num_sms1. The result is written to the history database and the on-screen
' list. When the table is empty, a placeholder row with cuenta "@" is inserted; the next pass
' deletes it and moves on. A menu handler opens the history form.
Imports System.IO.Ports
Partial Public Class Frm_pri
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Shared by every loop pass; the inner Catch uses it to close a recordset left open by a
    ''' failed pass.
    ''' </summary>
    Dim rst_sms_msj4 As ADODB.Recordset

#Region "Puerto 4"

    Private Sub puerto_4()

        Dim cuenta As String
        Dim nom_cuenta As String
        Dim descripcion As String
        Dim fecha As String
        Dim hora As String
        Dim mensaje As String
        Dim particion As String
        Dim num_part As String
        Dim tipo As String
        Dim num_cont As Integer
        Dim id As Double
        Dim num_sms As String
        Dim url As String
        Try

            Do

                ' Reset each pass, so history lines show an empty number when nothing was sent.
                num_sms = ""
                Try
                    rst_sms_conf.Requery()
                    If Not rst_sms_conf.EOF Then
                        If conf_puerto4(rst_sms_conf) = True Then
                            rst_sms_msj4 = New ADODB.Recordset()
                            rst_sms_msj4.Open("select * from sms_msj_4", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                            If Not rst_sms_msj4.EOF Then
                                rst_sms_msj4.MoveFirst()
                                ' The id is parsed from its text form and identifies the row for
                                ' borra_fila.
                                id = CDbl(rst_sms_msj4.Fields("id").Value.ToString())
                                If rst_sms_msj4.Fields("cuenta").Value.ToString = "@" Then
                                    borra_fila("sms_msj_4", id)
                                    rst_sms_msj4.Close()
                                    ' Continue Do jumps past the Close further down, so the
                                    ' recordset is closed just before this jump.
                                    Continue Do
                                End If
                                cuenta = valida_textbox(rst_sms_msj4.Fields("cuenta").Value.ToString())
                                nom_cuenta = valida_textbox(rst_sms_msj4.Fields("nom_cuenta").Value.ToString())
                                num_part = valida_textbox(rst_sms_msj4.Fields("num_part").Value.ToString())
                                particion = valida_textbox(rst_sms_msj4.Fields("particion").Value.ToString())
                                tipo = valida_textbox(rst_sms_msj4.Fields("tipo").Value.ToString())
                                descripcion = valida_textbox(rst_sms_msj4.Fields("descripcion").Value.ToString())
                                fecha = valida_textbox(rst_sms_msj4.Fields("fecha").Value.ToString())
                                hora = valida_textbox(rst_sms_msj4.Fields("hora").Value.ToString())
                                url = valida_textbox(rst_sms_msj4.Fields("url").Value.ToString())

                                ' The text has seven lines: company name from the config, date -
                                ' time, account - name, partition number - partition, type,
                                ' description and url.
                                mensaje = "ALERTA DE - " & rst_sms_conf.Fields("empresa").Value.ToString() & " " & vbNewLine & fecha & " - " & hora & " " & vbNewLine & cuenta & " - " & nom_cuenta & " " & vbNewLine & num_part & " - " & particion & " " & vbNewLine & tipo & " " & vbNewLine & descripcion & " " & vbNewLine & url

                                'elimina el registro
                                borra_fila("sms_msj_4", id)

                                num_cont = 0
                                ' Sends only when num_sms1 is neither DBNull nor an empty string.
                                ' The row is already deleted by this point, so it is consumed
                                ' whether or not a send happens.
                                If Not IsDBNull(rst_sms_msj4.Fields("num_sms1").Value) AndAlso rst_sms_msj4.Fields("num_sms1").Value.ToString <> "" Then
                                    num_sms = rst_sms_msj4.Fields("num_sms1").Value.ToString
                                    enviar_msg_4(rst_sms_msj4.Fields("num_sms1").Value.ToString, valida_textbox(mensaje))
                                End If

                                ' Runs even when no SMS was sent, so every consumed row leaves a
                                ' history entry.
                                carga_hst_db("Módem 4", Format(Now, "yyyy-MM-dd"), FormatDateTime(Now, DateFormat.ShortTime), num_sms & " - " & mensaje)
                                agrega_lb(Format(Now, "yyyy-MM-dd") & " " & FormatDateTime(Now, DateFormat.ShortTime) & " " & num_sms & " - " & mensaje, "Módem 4")

                            Else
                                Module1.dbs.Execute("insert into sms_msj_4(cuenta)values('@')")
                            End If
                            rst_sms_msj4.Close()

                        Else
                            agrega_lb("No Está configurado el Puerto 4", "Módem 4")
                        End If
                    End If
                Catch ex As Exception

                    ' A State above zero means the recordset is open, so only an opened recordset
                    ' is closed.
                    If rst_sms_msj4 IsNot Nothing AndAlso rst_sms_msj4.State > 0 Then rst_sms_msj4.Close()
                    agrega_lb(ex.Message, "Módem 4")
                    errors_log(Err.Description.ToString(), "SMS Mesaje - frm_pri - puerto_4")
                    Err.Clear()

                End Try

            Loop

        Catch ex As Exception
            agrega_lb(ex.Message, "Módem 4")
            errors_log(Err.Description.ToString(), "SMS Mesaje - frm_pri - puerto_4")
            Err.Clear()
            ' Reached only when an exception escapes the inner Try. After a one-second pause,
            ' inicialize_4 is called.
            Threading.Thread.Sleep(1000)
            inicialize_4()
        End Try


    End Sub
#End Region


    Private Sub HistoriaToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles HistoriaToolStripMenuItem.Click
        My.Forms.frm_sms.TopLevel = True

        ' ShowDialog opens the history form modally, so this handler waits until that form closes.
        My.Forms.frm_sms.ShowDialog()
    End Sub

End Class
