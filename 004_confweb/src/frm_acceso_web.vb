''' <summary>
''' Lets an operator give a user web access to customer accounts, and choose for each account which
''' entries of the tipos table that access covers. cargar_web must run first: it puts the user id in
''' Label1, and every later query and insert reads Label1 as id_usr. It also fills ListView1 from
''' web_conf. Selecting an account there fills ListView2 with every tipo, checked where web_tipo
''' holds a row for that user and account, and checking or unchecking an item writes web_tipo at
''' once. All parameterised SQL goes through crear_comando on the shared dbs connection.
''' </summary>
Public Class frm_acceso_web
    Dim lengua As New lenguaje
    ''' <summary>
    ''' Set to 1 by actualiza_lv2 just before it checks an item in code; ListView2_ItemCheck skips
    ''' its database work while the flag is 1 and then resets it to 0, so showing saved types does
    ''' not write them again.
    ''' </summary>
    Dim val_check As Integer = 0

    Dim rst_web As New ADODB.Recordset
    Dim rst_tipos As New ADODB.Recordset
    Dim rst_web_tipo As New ADODB.Recordset
    ''' <summary>
    ''' Label1 becomes the id_usr for every later handler. ListView2 is cleared because it is only
    ''' filled once an account is selected in ListView1.
    ''' </summary>
    Friend Sub cargar_web(ByVal id As String, ByVal usuario As String)
        lengua.lgj_frm_accesso_web()
        Me.Label1.Text = id
        Me.Label2.Text = usuario
        Me.ListView1.Items.Clear()
        Me.ListView2.Items.Clear()
        actualiza_lv1(id)
    End Sub

    ''' <summary>
    ''' Binds each value, in order, to the ? placeholders as a Unicode string input parameter, so
    ''' these values are not spliced into the SQL text. The size is the value's length with a floor
    ''' of one: "abc" gets 3 and an empty string gets 1.
    ''' </summary>
    Private Function crear_comando(ByVal sql As String, ByVal ParamArray valores() As String) As ADODB.Command
        Dim comando As New ADODB.Command
        comando.ActiveConnection = dbs
        comando.CommandText = sql
        For Each valor As String In valores
            comando.Parameters.Append(comando.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(valor), 1), valor))
        Next
        Return comando
    End Function

    Private Sub actualiza_lv1(ByVal id As String)
        ' A fresh recordset on each call, because the previous one was closed at the end of the
        ' last call.
        rst_web = New ADODB.Recordset
        Me.ListView1.Items.Clear()

        rst_web.Open(crear_comando("select * from web_conf where id_usr = ?", id), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Do While rst_web.EOF = False
            Dim elemento As ListViewItem
            elemento = Me.ListView1.Items.Add(rst_web.Fields("cuenta_mst").Value.ToString)
            ' SubItems.Add(1) creates a subitem with the text "1", and the assignment overwrites
            ' it, so subitem 1 holds the web_conf id that Button2 and
            ' ListView1_SelectedIndexChanged read back; subitem 2 holds the account name.
            elemento.SubItems.Add(1).Text = rst_web.Fields("id").Value.ToString
            elemento.SubItems.Add(2).Text = rst_web.Fields("nom_cuenta").Value.ToString

            elemento = Nothing

            rst_web.MoveNext()
        Loop
        rst_web.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Try
            Dim rst_cliente As ADODB.Recordset
            Dim nom_cliente As String
            Dim i As Integer

            If Me.TextBox1.Text = "" Then
                If idioma = "English" Then
                    MsgBox("Enter the Account for Web Access", MsgBoxStyle.Critical, "Error")
                Else
                    MsgBox("Ingrese la Cuenta para Acceso Web", MsgBoxStyle.Critical, "Error")
                End If
                Exit Sub
            End If
            rst_cliente = New ADODB.Recordset
            ' The account must exist in cliente; its nombre is copied into web_conf as nom_cuenta
            ' so ListView1 can show it from web_conf alone.
            rst_cliente.Open(crear_comando("select * from cliente where cuenta = ?", Me.TextBox1.Text), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If rst_cliente.EOF Then
                If idioma = "English" Then
                    MsgBox("The Cccount does not Exist", MsgBoxStyle.Critical, "Error")
                Else
                    MsgBox("La cuenta no existe", MsgBoxStyle.Critical, "Error")
                End If
                rst_cliente.Close()
                Exit Sub
            End If
            nom_cliente = rst_cliente.Fields("nombre").Value.ToString
            rst_cliente.Close()
            If Me.ListView1.Items.Count > 0 Then

                ' Duplicates are checked against the loaded list, not the table, so this relies on
                ' actualiza_lv1 having loaded web_conf for this user.
                For i = 0 To Me.ListView1.Items.Count - 1
                    If Me.TextBox1.Text = Me.ListView1.Items.Item(i).Text Then
                        If idioma = "English" Then
                            MsgBox("Account Already this Entered", MsgBoxStyle.Critical, "Error")
                        Else
                            MsgBox("La Cuenta Ya esta Ingresada", MsgBoxStyle.Critical, "Error")
                        End If
                        Exit Sub
                    End If
                Next

            End If


            ' Label1 supplies id_usr. The id column is not supplied, so the list is reloaded to
            ' pick up the new row together with its id.
            crear_comando("Insert into web_conf(id_usr,cuenta_mst,nom_cuenta)values(?,?,?)", Me.Label1.Text, Me.TextBox1.Text, nom_cliente).Execute()
            Me.TextBox1.Text = "" : nom_cliente = ""
            actualiza_lv1(Me.Label1.Text)
        Catch ex As Exception
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If Me.ListView1.Items.Count > 0 Then
            If Me.ListView1.SelectedItems.Count > 0 Then
                ' The focused item identifies the row. Its subitem 1 id, converted with CLng, goes
                ' into the SQL text, while the user and account are bound as parameters.
                crear_comando("delete from web_conf where id = " & CLng(Me.ListView1.FocusedItem.SubItems(1).Text) & " and id_usr = ? and cuenta_mst = ?", Me.Label1.Text, Me.ListView1.FocusedItem.Text).Execute()
                ' Every type assignment for the same user and account is removed too, and
                ' ListView2 is cleared because it showed the removed account's types.
                crear_comando("delete from web_tipo where id_usr = ? and cuenta_mst = ?", Me.Label1.Text, Me.ListView1.FocusedItem.Text).Execute()
                actualiza_lv1(Me.Label1.Text)
                Me.ListView2.Items.Clear()
            Else
                If idioma = "English" Then
                    MsgBox("You must Choose a Number for Delete", MsgBoxStyle.Critical, "Error")
                Else
                    MsgBox("Debe Elejir un Número para Eliminar", MsgBoxStyle.Critical, "Error")
                End If
            End If
        Else
            If idioma = "English" Then
                MsgBox("There are no numbers to Remove", MsgBoxStyle.Critical, "Error")
            Else
                MsgBox("No Existen Números para Eliminar", MsgBoxStyle.Critical, "Error")
            End If
        End If
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        ' Letters, digits, control keys such as Backspace, and separators such as space pass
        ' through. Any character that is not one of these and not punctuation is swallowed.
        If Char.IsLetterOrDigit(e.KeyChar) Then
            e.Handled = False
        ElseIf Char.IsControl(e.KeyChar) Then
            e.Handled = False
        ElseIf Char.IsSeparator(e.KeyChar) Then
            e.Handled = False
        ElseIf Char.IsPunctuation(e.KeyChar) Then

            ' e.Handled starts as False, so this compares False with (KeyChar <> "'"), which holds
            ' only when the key is an apostrophe; the next test does the same for a double quote.
            ' Example: ' and " are blocked, while - or . reach the Else and are allowed.
            If e.Handled = (e.KeyChar <> "'"c) Then
                e.Handled = True

            ElseIf e.Handled = (e.KeyChar <> """"c) Then
                e.Handled = True
            Else
                e.Handled = False
            End If
        Else
            e.Handled = True
        End If
    End Sub

    Private Sub ListView2_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles ListView2.ItemCheck
        Try
            ' Zero means the user clicked. While actualiza_lv2 checks items in code the flag is 1,
            ' and this block is skipped.
            If val_check = 0 Then
                If Me.ListView1.Items.Count > 0 Then
                    If Me.ListView1.SelectedItems.Count > 0 Then
                        If Me.ListView2.Items.Count > 0 Then
                            ' ItemCheck fires before the change, so Checked still holds the old
                            ' state. False means the item is being checked and a row is added;
                            ' True means it is being unchecked and the row is deleted.
                            If Me.ListView2.Items.Item(e.Index).Checked = False Then

                                'agregar tipo
                                rst_web_tipo = New ADODB.Recordset
                                ' Looks for an existing row first, so the same tipo is not
                                ' inserted twice for this user and account.
                                rst_web_tipo.Open(crear_comando("select * from web_tipo where cuenta_mst = ? and id_usr = ? and tipo = ?", Me.ListView1.FocusedItem.Text, Me.Label1.Text, Me.ListView2.Items.Item(e.Index).Text), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                                If rst_web_tipo.EOF Then
                                    crear_comando("insert into web_tipo(id_usr,cuenta_mst,tipo) values (?,?,?)", Me.Label1.Text, Me.ListView1.FocusedItem.Text, Me.ListView2.Items.Item(e.Index).Text).Execute()

                                End If

                            ElseIf Me.ListView2.Items.Item(e.Index).Checked = True Then
                                crear_comando("delete from web_tipo where cuenta_mst = ? and id_usr = ? and tipo = ?", Me.ListView1.FocusedItem.Text, Me.Label1.Text, Me.ListView2.Items.Item(e.Index).Text).Execute()
                            End If
                        End If
                    End If
                End If
            End If
            ' Reset after every event, so only the one programmatic check that raised the flag is
            ' skipped.
            val_check = 0
        Catch ex As Exception
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub

    Private Sub ListView2_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView2.SelectedIndexChanged

    End Sub

    Private Sub ListView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        If Me.ListView1.Items.Count > 0 Then
            If Me.ListView1.SelectedItems.Count > 0 Then
                ' Rebuilds the type list whenever a selected account exists, passing the user and
                ' the selected row's id.
                actualiza_lv2(Me.Label1.Text, Me.ListView1.FocusedItem.SubItems(1).Text)
            End If
        End If
    End Sub
    Private Sub actualiza_lv2(ByVal id_usr As String, ByVal id_web_conf As Long)
        Try

            rst_web_tipo = New ADODB.Recordset
            ' Loads the focused account's saved types once. The loop below rewinds this recordset
            ' for every tipo.
            rst_web_tipo.Open(crear_comando("select * from web_tipo where cuenta_mst = ? and id_usr = ?", Me.ListView1.FocusedItem.Text, Me.Label1.Text), , ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Me.ListView2.Items.Clear()
            rst_tipos = New ADODB.Recordset
            rst_tipos.Open("select * from tipos  order by nombre asc", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            Do While rst_tipos.EOF = False
                Dim item As ListViewItem
                item = Me.ListView2.Items.Add(rst_tipos.Fields("nombre").Value.ToString)

                ' Requery runs the query again and returns to the first row, so each tipo scans
                ' all saved types. For example, 3 tipos and 2 saved rows give 3 requeries of 2
                ' rows each.
                rst_web_tipo.Requery()
                Do While rst_web_tipo.EOF = False
                    If rst_web_tipo.Fields("tipo").Value.ToString = rst_tipos.Fields("nombre").Value.ToString Then
                        ' Raised before the assignment, because setting Checked fires ItemCheck
                        ' and the handler must not write the row back.
                        val_check = 1
                        item.Checked = True
                    End If
                    rst_web_tipo.MoveNext()
                Loop
                item = Nothing

                rst_tipos.MoveNext()
            Loop
            rst_tipos.Close()
            rst_web_tipo.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Sub

    Private Sub SalirToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SalirToolStripMenuItem.Click
        Me.Close()
    End Sub


    Private Sub frm_acceso_web_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Drops the form's recordset references when the form closes.
        rst_web = Nothing
        rst_tipos = Nothing
        rst_web_tipo = Nothing
    End Sub

    Private Sub TextBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged

    End Sub
End Class
