Public Class frm_sms
    Dim rst_hst As ADODB.Recordset

    ''' <summary>
    ''' Lists sms_msj_hst, newest first. The sender threads use dbs all the time, so the history
    ''' is read on a connection of its own.
    ''' </summary>
    Private Sub frm_sms_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim dbs_hst As New ADODB.Connection
        Try
            ListBox1.Items.Clear()
            If carga_db(dbs_hst, "tellatra") Then
                rst_hst = New ADODB.Recordset
                rst_hst.Open("select * from sms_msj_hst order by id desc", dbs_hst, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
                Do While rst_hst.EOF = False
                    ListBox1.Items.Add(Format(rst_hst.Fields("fecha").Value, "yyyy-MM-dd") & "  " & rst_hst.Fields("hora").Value.ToString & " " & rst_hst.Fields("modem").Value.ToString & " - " & rst_hst.Fields("text").Value.ToString)
                    rst_hst.MoveNext()
                Loop
                rst_hst.Close()
                dbs_hst.Close()
            End If
        Catch ex As Exception
            errors_log(Err.Description.ToString, "SMS Mesaje - frm_sms - frm_sms_Load")
            Err.Clear()
        End Try
    End Sub

    Private Sub frm_sms_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The next Historia opens a new default instance, so Load reads the table again.
        Me.Dispose()
    End Sub
End Class
