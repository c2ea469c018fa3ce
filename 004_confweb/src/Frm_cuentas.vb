''' <summary>
''' Lists web-access accounts from the accesso_php table in a ListView and lets the user open or
''' delete them. Load opens the shared rst_accesoweb recordset, which stays open until the form
''' closes. Every list refresh goes through actualiza_lv1, which re-queries that recordset.
''' Double-clicking a row passes its id and user to frm_acceso_web. Right-clicking builds a
''' one-entry delete menu in the current language, and confirming it runs a parameterized delete
''' followed by a refresh.
''' </summary>
Public Class Frm_cuentas


    Dim lengua As lenguaje = New lenguaje
    Private Sub Frm_cuentas_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        rst_accesoweb.Close()
    End Sub


    Private Sub Frm_cuentas_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lengua.lgj_frm_cuentas()

        ' The recordset must be open before actualiza_lv1 runs, because that method calls Requery
        ' on it rather than opening it.
        rst_accesoweb = New ADODB.Recordset
        rst_accesoweb.Open("select * from accesso_php", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
        actualiza_lv1()
    End Sub

    Private Sub actualiza_lv1()
        ListView1.Items.Clear()
        ' Requery runs the select again, so rows deleted since the last pass disappear and the
        ' cursor starts again from the first record.
        rst_accesoweb.Requery()
        While rst_accesoweb.EOF = False
            ' Rows whose usuario is null or empty are skipped entirely, so an id present in the
            ' table may have no row in the list.
            If IsDBNull(rst_accesoweb.Fields("usuario").Value) = False Then
                If rst_accesoweb.Fields("usuario").Value.ToString <> "" Then
                    Dim itm As ListViewItem
                    itm = ListView1.Items.Add(rst_accesoweb.Fields("id").Value.ToString)
                    ' Each Add call appends a new cell, and its argument is only placeholder text
                    ' that is overwritten at once. The resulting cells are id, usuario, "apellidos
                    ' nombres" and correo.
                    itm.SubItems.Add(1).Text = rst_accesoweb.Fields("usuario").Value.ToString
                    itm.SubItems.Add(2).Text = rst_accesoweb.Fields("apellidos").Value.ToString + " " + rst_accesoweb.Fields("nombres").Value.ToString
                    itm.SubItems.Add(3).Text = rst_accesoweb.Fields("correo").Value.ToString
                    If IsDBNull(rst_accesoweb.Fields("clave").Value) = False Then
                        If rst_accesoweb.Fields("clave").Value.ToString <> "" Then
                            ' A fifth cell holding clave is appended only when clave is non-empty,
                            ' so rows can have four or five cells.
                            itm.SubItems.Add(3).Text = rst_accesoweb.Fields("clave").Value.ToString
                        End If
                    End If
                    itm = Nothing
                End If
            End If
            rst_accesoweb.MoveNext()
        End While
    End Sub


    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        If ListView1.Items.Count > 0 AndAlso ListView1.SelectedItems.Count > 0 Then
            ' FocusedItem supplies the id from the row text and the user from cell 1, which may
            ' differ from a selected item chosen another way.
            frm_acceso_web.cargar_web(ListView1.FocusedItem.Text, ListView1.FocusedItem.SubItems.Item(1).Text)
            frm_acceso_web.TopLevel = True
            frm_acceso_web.ShowDialog()
        End If
    End Sub

    Private Sub SalirToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub ListView1_MouseCaptureChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.MouseCaptureChanged

    End Sub

    Private Sub ListView1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListView1.MouseClick
        ' Clearing the menu first keeps exactly one entry, and its label must match the text that
        ' ContextMenuStrip1_ItemClicked compares against.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            If ListView1.Items.Count > 0 AndAlso ListView1.SelectedItems.Count > 0 Then
                ContextMenuStrip1.Items.Clear()
                With ContextMenuStrip1.Items
                    If idioma = "English" Then
                        .Add("Delete Register")
                    Else
                        .Add("Eliminar Registro")
                    End If
                End With
                ContextMenuStrip1.Show(ListView1, e.Location)

            End If
        End If
    End Sub

    ''' <summary>
    ''' The id from the row text is bound as a varchar parameter of up to 255 characters, and the
    ''' list is refreshed after the delete executes.
    ''' </summary>
    Private Sub borrar_registro(ByVal id As String)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = dbs
        cmd.CommandText = "delete from accesso_php where id = ?"
        cmd.Parameters.Append(cmd.CreateParameter("id", ADODB.DataTypeEnum.adVarChar, ADODB.ParameterDirectionEnum.adParamInput, 255, id))
        cmd.Execute()
        actualiza_lv1()
    End Sub

    Private Sub ContextMenuStrip1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        Dim r As String
        Try
            If ListView1.Items.Count > 0 AndAlso ListView1.SelectedItems.Count > 0 Then
                ' Any idioma value other than "English" falls through to the Spanish label check.
                ' A click acts only when its label matches the current language.
                If idioma = "English" Then
                    If e.ClickedItem.Text = "Delete Register" Then

                        r = MsgBox("You Want to Delete Register", MsgBoxStyle.YesNo, "Delete Register")
                        If r = vbYes Then
                            borrar_registro(ListView1.FocusedItem.Text)
                        End If
                    End If
                Else
                    If e.ClickedItem.Text = "Eliminar Registro" Then
                        r = MsgBox("Desdea Borrar el Registro", MsgBoxStyle.YesNo, "Eliminar Registro")
                        If r = vbYes Then
                            borrar_registro(ListView1.FocusedItem.Text)
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ' Any error from the confirmation or the delete is only shown in a message box, so the
            ' list may not reflect a partial failure.
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub
End Class
