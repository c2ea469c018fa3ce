''' <summary>
''' Loads the mail history into the list box, newest id first, after setting the form's captions for
''' the chosen language.
''' </summary>
Public Class frm_correo
    Dim lengua As New lenguaje
    Dim rst_hst As ADODB.Recordset

    Private Sub frm_correo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The worker thread uses dbs all the time, so the history is read on a connection of its own.
        Dim dbs_hst As New ADODB.Connection
        Try
            lengua.lgj_frm_correo()
            ListBox1.Items.Clear()
            ' If carga_db returns False nothing is read and the list stays empty.
            If carga_db(dbs_hst, "tellatra") Then
                rst_hst = New ADODB.Recordset
                rst_hst.Open("select * from correos_hst order by id desc;", dbs_hst, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                Do While rst_hst.EOF = False
                    ' Each line reads as short date, two spaces, the hour text, a space, then the
                    ' message; a null fecha fails in FormatDateTime, and the error ends the
                    ' listing at that row.
                    ListBox1.Items.Add(FormatDateTime(rst_hst.Fields("fecha").Value, DateFormat.ShortDate) & "  " & rst_hst.Fields("hora").Value.ToString & " " & rst_hst.Fields("text").Value.ToString)
                    rst_hst.MoveNext()
                Loop
                rst_hst.Close()
                dbs_hst.Close()
            End If
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Servidor - Correo - frm_correo_Load")
            Err.Clear()
        End Try
    End Sub
End Class
