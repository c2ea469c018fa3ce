''' <summary>
''' Switches captions on three forms to English when the shared idioma value is "English"; otherwise
''' they keep their designed text. Each method sets properties on one form's default instance, so it
''' must run after that form is created but can run before it is shown.
''' </summary>
Public Class lenguaje
    Public Sub lgj_frm_pri()
        ' The match is exact and case-sensitive, so "english" leaves captions unchanged.
        If idioma = "English" Then
            frm_gpsMap.Text = "Tellatra GPS MAP"
            frm_gpsMap.HistorialToolStripMenuItem.Text = "File"
            frm_gpsMap.DispositivosToolStripMenuItem.Text = "Devices"
            frm_gpsMap.HistorialToolStripMenuItem1.Text = "History"
            frm_gpsMap.Label1.Text = "Tracking"
        End If
    End Sub
    Public Sub lgj_frm_hst()
        If idioma = "English" Then
            frm_gps_hst.Text = "GPS History Tellatra"
            frm_gps_hst.Label1.Text = "Account"
            ' ListView1 must already have at least six columns, or Item throws for the missing
            ' index.
            frm_gps_hst.ListView1.Columns.Item(0).Text = "Date"
            frm_gps_hst.ListView1.Columns.Item(1).Text = "Time"
            frm_gps_hst.ListView1.Columns.Item(2).Text = "Account"
            frm_gps_hst.ListView1.Columns.Item(3).Text = "Client Name"
            frm_gps_hst.ListView1.Columns.Item(4).Text = "Latitude"
            frm_gps_hst.ListView1.Columns.Item(5).Text = "Longitude"
        End If
    End Sub
    Public Sub lgj_frm_map_history()
        If idioma = "English" Then
            Frm_map_history.Text = "Hystory Map"
            Frm_map_history.SalirToolStripMenuItem.Text = "Exit"
        End If
    End Sub
End Class
