''' <summary>
''' Every method changes texts only when idioma equals "English" exactly; any other value keeps the
''' texts set in the designer. Forms are reached through their default instances.
''' </summary>
Public Class lenguaje
    ''' <summary>
    ''' Renames the main form's title, its account label, the Assign and Delete buttons and nine
    ''' column headers of its client list.
    ''' </summary>
    Sub lgj_frm_pri()
        If idioma = "English" Then
            Frm_pri.Text = "Configure Web Access Clients"
            Frm_pri.Label1.Text = "Assign Account"
            Frm_pri.Button1.Text = "Assign"
            Frm_pri.Button2.Text = "Delete"
            Frm_pri.ColumnHeader1.Text = "Names"
            Frm_pri.ColumnHeader2.Text = "Surnames"
            Frm_pri.ColumnHeader3.Text = "Company"
            Frm_pri.ColumnHeader4.Text = "Position"
            ' ColumnHeader8 carries User and ColumnHeader10 carries Comments, so the header
            ' numbers do not run in the order of these captions.
            Frm_pri.ColumnHeader8.Text = "User"
            Frm_pri.ColumnHeader5.Text = "Mail"
            Frm_pri.ColumnHeader6.Text = "Phone 1"
            Frm_pri.ColumnHeader7.Text = "Phone 2"
            Frm_pri.ColumnHeader10.Text = "Comments"
        End If
    End Sub
    ''' <summary>
    ''' Renames the accounts form's title, its Exit menu item and three column headers.
    ''' </summary>
    Sub lgj_frm_cuentas()
        If idioma = "English" Then
            Frm_cuentas.Text = "Web Access Accounts"
            Frm_cuentas.SalirToolStripMenuItem.Text = "Exit"
            Frm_cuentas.ColumnHeader2.Text = "User"
            Frm_cuentas.ColumnHeader3.Text = "Name"
            Frm_cuentas.ColumnHeader4.Text = "Mail"
        End If
    End Sub
    ''' <summary>
    ''' Renames the web access form's title, Exit item, Save and Delete buttons and three headers,
    ''' with ColumnHeader4 as Client and ColumnHeader3 as Type.
    ''' </summary>
    Sub lgj_frm_accesso_web()
        If idioma = "English" Then
            frm_acceso_web.Text = "Web Access Administration"
            frm_acceso_web.SalirToolStripMenuItem.Text = "Exit"
            frm_acceso_web.Button1.Text = "Save"
            frm_acceso_web.Button2.Text = "Delete"
            frm_acceso_web.ColumnHeader2.Text = "Account"
            frm_acceso_web.ColumnHeader4.Text = "Client"
            frm_acceso_web.ColumnHeader3.Text = "Type"
        End If
    End Sub
End Class
