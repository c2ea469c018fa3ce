' Queues an event record into a per-channel table and checks numeric identifiers. sms_msj reads
' the first row of sms_conf through the shared connection dbs. For channels 1 to 6 it inserts the
' event into the table sms_msj_<puerto> only when that channel's configuration columns are filled
' in, while channel 7 depends only on the shared telefono flag. Every insert escapes caller text
' with sql_texto and stamps the row with the shared fecha_mon and hora_mon values, so those must
' hold the wanted date and time before sms_msj is called. us_zn1_id accepts a string only when it
' is all digits and numerically equal to a given integer.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Module Module2

    ''' <summary>
    ''' The arguments map one to one onto the insert columns, with num_sms stored in num_sms1.
    ''' puerto picks both the target table and which sms_conf columns must be present. Failures are
    ''' logged through errors_log rather than thrown to the caller.
    ''' </summary>
    Function sms_msj(ByVal cuenta As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal tipo As String, ByVal prioridad As String, ByVal codigo As String, ByVal descripcion As String, ByVal num_part As String, ByVal num_sms As String, ByVal puerto As String, ByVal url As String) As Boolean
        Dim sms As New ADODB.Recordset
        Dim tn_sms As String

        ' puerto is a String, so + concatenates: puerto "3" gives sms_msj_3. The table name comes
        ' straight from puerto, so it has to match an existing table for the insert to succeed.
        tn_sms = "sms_msj_" + (puerto)
        Try
            ' The recordset is read-only, and only the record current after Open, the first row,
            ' is ever consulted.
            sms.Open("select * from sms_conf", dbs, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockReadOnly)
            ' If sms_conf has no rows, nothing is queued for channels 1 to 6. Channel 7 further
            ' down does not read this table.
            If sms.EOF = False Then
                ' With Option Strict Off, puerto is converted to a number for each comparison, so
                ' "1" and "01" both select channel 1. A non-numeric puerto throws here and ends in
                ' the Catch.
                If puerto = 1 Then
                    ' Each empty Then with an Else body works as "go on only if not blank". For
                    ' channel 1 the insert runs only when puerto1, num_bits1, pariedad1,
                    ' velocidad1 and bits1 are all non-null and non-empty.
                    If IsDBNull(sms.Fields("puerto1").Value) = False Then
                        If sms.Fields("puerto1").Value.ToString = "" Then
                        Else
                            If IsDBNull(sms.Fields("puerto1").Value) = False Then
                                If sms.Fields("puerto1").Value.ToString = "" Then
                                Else
                                    If IsDBNull(sms.Fields("num_bits1").Value) = False Then
                                        If sms.Fields("num_bits1").Value.ToString = "" Then
                                        Else
                                            If IsDBNull(sms.Fields("pariedad1").Value) = False Then
                                                If sms.Fields("pariedad1").Value.ToString = "" Then
                                                Else
                                                    If IsDBNull(sms.Fields("velocidad1").Value) = False Then
                                                        If sms.Fields("velocidad1").Value.ToString = "" Then
                                                        Else
                                                            If IsDBNull(sms.Fields("bits1").Value) = False Then
                                                                If sms.Fields("bits1").Value.ToString = "" Then
                                                                Else
                                                                    ' Every caller value passes through sql_texto before
                                                                    ' it is placed between single quotes. fecha_mon and
                                                                    ' hora_mon are placed as they are.
                                                                    dbs.Execute("insert into " & tn_sms & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url) & "','" & sql_texto(num_sms) & "','" & fecha_mon & "','" & hora_mon & "')")
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf puerto = 2 Then
                    ' Channel 2 uses the same five-column gate as channel 1, with the columns
                    ' suffixed 2.
                    If IsDBNull(sms.Fields("puerto2").Value) = False Then
                        If sms.Fields("puerto2").Value.ToString = "" Then
                        Else
                            If IsDBNull(sms.Fields("puerto2").Value) = False Then
                                If sms.Fields("puerto2").Value.ToString = "" Then
                                Else
                                    If IsDBNull(sms.Fields("num_bits2").Value) = False Then
                                        If sms.Fields("num_bits2").Value.ToString = "" Then
                                        Else
                                            If IsDBNull(sms.Fields("pariedad2").Value) = False Then
                                                If sms.Fields("pariedad2").Value.ToString = "" Then
                                                Else
                                                    If IsDBNull(sms.Fields("velocidad2").Value) = False Then
                                                        If sms.Fields("velocidad2").Value.ToString = "" Then
                                                        Else
                                                            If IsDBNull(sms.Fields("bits2").Value) = False Then
                                                                If sms.Fields("bits2").Value.ToString = "" Then
                                                                Else
                                                                    dbs.Execute("insert into " & tn_sms & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url) & "','" & sql_texto(num_sms) & "','" & fecha_mon & "','" & hora_mon & "')")
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf puerto = 3 Then
                    ' puerto3
                    If IsDBNull(sms.Fields("puerto3").Value) = False Then
                        ' Channel 3 uses the same gate with the columns suffixed 3, and inserts
                        ' into sms_msj_3.
                        If sms.Fields("puerto3").Value.ToString = "" Then
                        Else
                            If IsDBNull(sms.Fields("puerto3").Value) = False Then
                                If sms.Fields("puerto3").Value.ToString = "" Then
                                Else
                                    If IsDBNull(sms.Fields("num_bits3").Value) = False Then
                                        If sms.Fields("num_bits3").Value.ToString = "" Then
                                        Else
                                            If IsDBNull(sms.Fields("pariedad3").Value) = False Then
                                                If sms.Fields("pariedad3").Value.ToString = "" Then
                                                Else
                                                    If IsDBNull(sms.Fields("velocidad3").Value) = False Then
                                                        If sms.Fields("velocidad3").Value.ToString = "" Then
                                                        Else
                                                            If IsDBNull(sms.Fields("bits3").Value) = False Then
                                                                If sms.Fields("bits3").Value.ToString = "" Then
                                                                Else
                                                                    dbs.Execute("insert into " & tn_sms & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url) & "','" & sql_texto(num_sms) & "','" & fecha_mon & "','" & hora_mon & "')")
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf puerto = 4 Then
                    ' Channel 4 uses the same gate with the columns suffixed 4, and inserts into
                    ' sms_msj_4.
                    If IsDBNull(sms.Fields("puerto4").Value) = False Then
                        If sms.Fields("puerto4").Value.ToString = "" Then
                        Else
                            If IsDBNull(sms.Fields("puerto4").Value) = False Then
                                If sms.Fields("puerto4").Value.ToString = "" Then
                                Else
                                    If IsDBNull(sms.Fields("num_bits4").Value) = False Then
                                        If sms.Fields("num_bits4").Value.ToString = "" Then
                                        Else
                                            If IsDBNull(sms.Fields("pariedad4").Value) = False Then
                                                If sms.Fields("pariedad4").Value.ToString = "" Then
                                                Else
                                                    If IsDBNull(sms.Fields("velocidad4").Value) = False Then
                                                        If sms.Fields("velocidad4").Value.ToString = "" Then
                                                        Else
                                                            If IsDBNull(sms.Fields("bits4").Value) = False Then
                                                                If sms.Fields("bits4").Value.ToString = "" Then
                                                                Else
                                                                    dbs.Execute("insert into " & tn_sms & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url) & "','" & sql_texto(num_sms) & "','" & fecha_mon & "','" & hora_mon & "')")
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf puerto = 5 Then
                    ' Channels 5 and 6 need a single non-blank column, script1 or script1_1, and
                    ' none of the five port settings that channels 1 to 4 check.
                    If IsDBNull(sms.Fields("script1").Value) = False Then
                        If sms.Fields("script1").Value.ToString = "" Then
                        Else
                            dbs.Execute("insert into " & tn_sms & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url) & "','" & sql_texto(num_sms) & "','" & fecha_mon & "','" & hora_mon & "')")
                        End If
                    End If
                ElseIf puerto = 6 Then
                    ' The channel 6 gate is the script1_1 column alone. A null or empty value
                    ' skips the insert without logging anything.
                    If IsDBNull(sms.Fields("script1_1").Value) = False Then
                        If sms.Fields("script1_1").Value.ToString = "" Then
                        Else
                            dbs.Execute("insert into " & tn_sms & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url) & "','" & sql_texto(num_sms) & "','" & fecha_mon & "','" & hora_mon & "')")
                        End If
                    End If
                End If


            End If


            ' This line is reached only when nothing threw. It releases the recordset before the
            ' independent channel 7 step.
            sms.Close()
            sms = Nothing
        Catch e2 As Exception
            ' Any failure opening or reading the configuration, or inserting, is logged and the
            ' recordset closed. The channel 7 block below still runs because it has its own Try.
            If sms IsNot Nothing AndAlso sms.State > 0 Then sms.Close()
            ' Inside a Catch, Err carries the caught exception's description. The source tag names
            ' this function in the log.
            errors_log(Err.Description.ToString, "Servidor - Module2 - sms_msj")
            Err.Clear()
        End Try
        '********************************************************************************
        ' MODULO PARA ENVIO SMS
        '********************************************************************************


        '********************************
        ' telefono2
        Try
            ' Channel 7 skips sms_conf and inserts into sms_msj_7 whenever the shared telefono
            ' flag is True. A puerto outside 1 to 7 matches no branch and queues nothing.
            If puerto = 7 Then
                If telefono = True Then
                    dbs.Execute("insert into " & tn_sms & " (cuenta,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,url,num_sms1,fecha,hora) values ('" & sql_texto(cuenta) & "','" & sql_texto(nom_cuenta) & "','" & sql_texto(particion) & "','" & sql_texto(tipo) & "','" & sql_texto(prioridad) & "','" & sql_texto(codigo) & "','" & sql_texto(descripcion) & "','" & sql_texto(num_part) & "','" & sql_texto(url) & "','" & sql_texto(num_sms) & "','" & fecha_mon & "','" & hora_mon & "')")
                End If
            End If
        Catch e2 As Exception
            ' A failed channel 7 insert is logged, and the function still returns normally.
            errors_log(Err.Description.ToString, "Servidor - Module2 - sms_msj")
            ' Clearing Err keeps this error's description from carrying over into later Err checks
            ' by the caller.
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when every character of us_zn is a digit and its value equals bus_uszn.
    ''' For example, "0012" with bus_uszn 12 gives True, while "12a" gives False at the third
    ''' character.
    ''' </summary>
    Function us_zn1_id(ByVal bus_uszn As Integer, ByVal us_zn As String) As Boolean
        Dim xtelf As Integer
        Dim longitud_cadena As Integer
        longitud_cadena = Len(us_zn)
        Dim inicio As Integer
        Dim fin As Integer
        Dim xtelef1 As Integer
        inicio = 1
        fin = longitud_cadena
        For xtelf = inicio To fin
            ' Characters are tested one at a time with Mid, so any character that is not numeric
            ' on its own, such as a letter, makes the result False before any conversion.
            If IsNumeric(Mid(us_zn, xtelf, 1)) = False Then
                us_zn1_id = False
                ' Jumps past the conversion and the comparison to the end, leaving the False
                ' already assigned as the result.
                GoTo MOD_3
            End If
        Next
        ' An empty us_zn skips the loop, and CInt("") then throws. A digit string beyond the
        ' Integer range, such as "3000000000", throws OverflowException. Neither exception is
        ' caught in this function.
        xtelef1 = CInt(us_zn)

        ' With Option Strict Off, the string is converted to a number for this comparison, so
        ' leading zeros are ignored: "007" equals 7.
        If us_zn = bus_uszn Then
            us_zn1_id = True
        Else
            us_zn1_id = False
        End If

' The label is the shared exit point. The function returns whichever of True or False was last
' assigned.
MOD_3:
    End Function

End Module
