Module Module2
    ' The accesso_php list that Frm_cuentas opens on load and Frm_pri releases on close.
    Public rst_accesoweb As ADODB.Recordset
End Module
