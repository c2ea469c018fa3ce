''' <summary>
''' Stores mail history lines through a parameterized ADODB command on the shared dbs connection; a
''' failed insert is logged and cleared, never raised to the caller.
''' </summary>
Module Module2
    ''' <summary>
    ''' Keeps one line of the list in correos_hst, the table 001 purges after 90 days.
    ''' </summary>
    Public Sub carga_hst_db(ByVal fecha As String, ByVal hora As String, ByVal texto As String)
        Try
            Dim comando As New ADODB.Command
            comando.ActiveConnection = dbs
            comando.CommandText = "insert into correos_hst (fecha, hora, text) values (?, ?, ?)"
            For Each valor As String In New String() {fecha, hora, texto}
                ' Values bind in placeholder order as wide-string inputs sized to their length, at
                ' least 1 so an empty value still gets a valid size.
                comando.Parameters.Append(comando.CreateParameter("", ADODB.DataTypeEnum.adVarWChar, ADODB.ParameterDirectionEnum.adParamInput, Math.Max(Len(valor), 1), valor))
            Next
            comando.Execute()
        Catch ex As Exception
            errors_log(Err.Description.ToString, "Servidor - Correo - carga_hst_db")
            Err.Clear()
        End Try
    End Sub
End Module
