' Normalizes account identifiers and keeps a history table with one current event per account and
' partition, using the connection dbs. hist_cuenta asks val_cuenta_rpt whether an event code is
' excluded. If the code is not excluded, it updates or inserts the hist_cuentas row keyed by
' cuenta_mst and num_part. verifica_evento checks short event codes against tabla. Every text
' value passes through sql_texto before it is concatenated into SQL.
Partial Module Module2

    ''' <summary>
    ''' Keeps only letters and digits, in their original order: "12-AB 3" gives "12AB3", and an
    ''' empty input gives an empty result.
    ''' </summary>
    Public Function val_cuenta_id(ByVal cuenta As String) As String
        Dim car As String = "", c_id As String = "", num As Integer
        For num = 1 To Len(cuenta)
            car = Mid(cuenta, num, 1)
            If Char.IsLetterOrDigit(car, 0) Then
                c_id &= car
            End If
        Next
        val_cuenta_id = c_id
    End Function

    Public Function hist_cuenta(ByVal fecha As String, ByVal hora As String, ByVal cuenta_mst As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal num_part As String, ByVal codigo As String, ByVal tipo As String, ByVal descricpcion As String) As Boolean
        Dim rs_1 As New ADODB.Recordset

        Try
            ' Codes listed in val_cuenta_rpt skip the database write entirely, but the function
            ' still returns True for them.
            If Not val_cuenta_rpt(codigo) Then
                rs_1.Open("select cuenta_mst, num_part from hist_cuentas where cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                ' A matching row means this account and partition pair already has history, so its
                ' fields are overwritten with the latest event. Otherwise a new row is inserted,
                ' so repeated events replace rather than add rows for that pair.
                If Not rs_1.EOF Then
                    dbs.Execute("update hist_cuentas set fecha = '" & sql_texto(fecha) & "', hora = '" & sql_texto(hora) & "', nom_cuenta = '" & sql_texto(nom_cuenta) & "', particion = '" & sql_texto(particion) & "', codigo = '" & sql_texto(codigo) & "', tipo = '" & sql_texto(tipo) & "', descripcion = '" & sql_texto(descricpcion) & "' where cuenta_mst = '" & sql_texto(cuenta_mst) & "' and num_part = '" & sql_texto(num_part) & "'")
                Else
                    dbs.Execute("insert into hist_cuentas (fecha,hora,cuenta_mst,nom_cuenta,num_part,particion,codigo,tipo,descripcion) values('" & sql_texto(fecha) & "','" & sql_texto(hora) & "','" & sql_texto(cuenta_mst) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(num_part) & "','" & sql_texto(particion) & "','" & sql_texto(codigo) & "','" & sql_texto(tipo) & "','" & sql_texto(descricpcion) & "')")
                End If
                rs_1.Close()
                rs_1 = Nothing
            End If
            hist_cuenta = True
        Catch ex As Exception
            If Not rs_1 Is Nothing Then
                If rs_1.State > 0 Then rs_1.Close()
                rs_1 = Nothing
            End If
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Does an exact, case-sensitive match against seven fixed event codes.
    ''' </summary>
    Private Function val_cuenta_rpt(ByVal text As String) As Boolean
        If text = "ATNR" Then Return True
        If text = "APNR" Then Return True
        If text = "CINR" Then Return True
        If text = "TIEX" Then Return True
        If text = "CINB" Then Return True
        If text = "INOP" Then Return True
        If text = "CIOP" Then Return True
        Return False
    End Function

    Private Function verifica_evento(ByVal codigo As String, ByVal evento As String) As Boolean
        ' Codes of three or more characters are accepted without a lookup. Shorter codes pass only
        ' if some tabla.codigo contains them as a substring, so "13" matches "E130".
        If Len(codigo) < 3 Then
            Dim rs As New ADODB.Recordset
            rs.Open("select codigo from tabla where codigo like '%" & sql_texto(codigo) & "%'", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not rs.EOF Then
                verifica_evento = True
                rs.Close()
                rs = Nothing
            Else
                rs.Close()
                rs = Nothing
                verifica_evento = False
            End If
        Else
            verifica_evento = True
        End If
    End Function

End Module
