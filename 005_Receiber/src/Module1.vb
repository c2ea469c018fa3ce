' Holds the connections, recordsets, counters and language setting that the receiver shares
' module-wide, plus the helpers that write events and errors to its databases. Connection settings
' come from the current row of server_rst, which must be positioned before base_datver opens
' base_ver on information_schema or carga_db opens a named database with the same server and
' credentials. hist_dat files an event into a per-month MySQL database and a per-account history
' table, creating either when missing, and tries once more through re_hist_dat; cuenta_deshabilita
' and cuenta_desh feed it for disabled accounts. The registra_falla methods queue a port failure
' row in temporales on dbs, and the serial variants also set a flag in the local dbs_receiber
' database. Values from outside pass through comando_sql as bound parameters, and errors go to
' errors_log when that database exists on the server.
Imports System.IO
Imports ADODB


Module Module1
    ''' <summary>
    ''' Supplies the MySQL server, port, user and password to carga_db and base_datver through its
    ''' campo_srv, campo_port, campo_usr and campo_psw fields. Both read whatever row it sits on
    ''' when they run, so it must be open and positioned on a row first. Declaring it with New only
    ''' creates the object; it holds no rows until it is opened.
    ''' </summary>
    Public server_rst As New ADODB.Recordset
    Public serv_cn As ADODB.Connection
    ''' <summary>
    ''' Main MySQL connection for the deshabilitada, particiones and temporales tables, used by
    ''' cuenta_deshabilita, cuenta_desh and every registra_falla method. New only creates the
    ''' object, so it must be opened before those methods run. If it is not, each query raises an
    ''' error: the registra_falla methods catch and log it, while cuenta_deshabilita passes it to
    ''' its caller.
    ''' </summary>
    Public dbs As New Connection
    Public rs As New Recordset
    ''' <summary>
    ''' Connection to information_schema, set by base_datver. errors_log and hist_dat query its
    ''' schemata table to test whether a database exists, and crear_basdat runs CREATE DATABASE
    ''' through it. hist_dat drops it and asks base_datver for a fresh one when a lookup through it
    ''' fails.
    ''' </summary>
    Public base_ver As ADODB.Connection
    ''' <summary>
    ''' Local Jet database opened by database_rec; in this module only the serial registra_falla
    ''' methods use it, to set the conectar flags of its puerto table.
    ''' </summary>
    Public dbs_receiber As ADODB.Connection
    Public rst_rec_ip As ADODB.Recordset
    Public rst_gprs As ADODB.Recordset
    Public rst_rec_ip2 As ADODB.Recordset
    Public rst_rec_ip3 As ADODB.Recordset
    Public rst_rec_risco As ADODB.Recordset
    Public rst_rec_sia As ADODB.Recordset
    Public rst_rec_ademco_ip As ADODB.Recordset
    Public rst_internet As ADODB.Recordset
    Public rst_serial As ADODB.Recordset
    ''' <summary>
    ''' Recordset used by cuenta_deshabilita. Each call replaces it with a new object, opens it,
    ''' reads EOF and closes it again before returning.
    ''' </summary>
    Public rst_ctadesh As ADODB.Recordset
    Public rst_rec_ademco_ip1 As ADODB.Recordset
    Public contador As Integer
    Public contador_ip1 As Integer
    Public contador_ip2 As Integer
    Public contador_internet As Integer
    Public contador_gprs As Integer
    Public contador_serial1 As Integer
    Public contador_serial2 As Integer
    Public contador_serial3 As Integer
    Public contador_serial4 As Integer
    Public contador_serial5 As Integer
    Public contador_serial6 As Integer
    Public contador_serial7 As Integer
    Public contador_serial8 As Integer
    Public contador_rec_Ip3 As Integer
    Public contador_rec_risco As Integer
    Public contador_rec_SIA As Integer
    Public contador_ademco_ip As Integer
    Public contador_ademco_ip1 As Integer

    ''' <summary>
    ''' Windows Sleep from kernel32. It suspends the calling thread for the given number of
    ''' milliseconds and processes no messages while it waits.
    ''' </summary>
    Declare Sub Sleep Lib "kernel32" Alias "Sleep" (
    ByVal dwMilliseconds As Long)

    ''' <summary>
    ''' Chooses the language of every text this module writes. Only the exact, case-sensitive value
    ''' English selects the English texts. Any other value, including the empty starting value or
    ''' english in lower case, selects the Spanish ones.
    ''' </summary>
    Public idioma As String = ""

    ''' <summary>
    ''' Builds a text command on the given connection whose ? markers are filled in order by
    ''' valores, so these values never become part of the SQL text. Each value is bound as an
    ''' unnamed input adVarChar parameter, which makes the binding purely positional: the first
    ''' value fills the first marker, the second the second, and so on. The number of values has to
    ''' match the number of markers. Callers either Execute the result or pass it to Recordset.Open,
    ''' where it brings its own connection.
    ''' </summary>
    Private Function comando_sql(ByVal conexion As ADODB.Connection, ByVal sql As String, ByVal ParamArray valores() As String) As ADODB.Command
        Dim comando As New ADODB.Command
        Dim texto As String
        comando.ActiveConnection = conexion
        comando.CommandText = sql
        comando.CommandType = CommandTypeEnum.adCmdText
        For Each valor As String In valores
            ' A Nothing value is bound as an empty string, not as a database NULL.
            texto = If(valor, "")
            ' The parameter size is the text length with a floor of 1, because an ADO
            ' variable-length parameter needs a positive size. For example, abc is bound with size
            ' 3, and an empty string is bound with size 1 and an empty value.
            comando.Parameters.Append(comando.CreateParameter("", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(Len(texto), 1), texto))
        Next
        comando_sql = comando
    End Function

    ''' <summary>
    ''' Opens the given connection on the named MySQL database, using the server, port, user and
    ''' password fields of server_rst's current row. server_rst must be open and positioned on a
    ''' row. Returns False on any failure, and logs it unless the database is errors_log itself,
    ''' which errors_log opens through here.
    ''' </summary>
    Public Function carga_db(ByVal connection As ADODB.Connection, ByVal db_file As String) As Boolean

        Try
            ' The ODBC string combines the four server_rst fields with db_file as the database, so
            ' every database opened here shares one server and one set of credentials. The same
            ' connection object can be passed again only after it has been closed, because Open
            ' fails on an object that is already open.
            connection.Open("Driver={mysql odbc 5.1 driver}; Server=" & server_rst.Fields("campo_srv").Value & "; PORT=" & server_rst.Fields("campo_port").Value & "; Database=" & db_file & "; UID=" & server_rst.Fields("campo_usr").Value & "; PWD=" & server_rst.Fields("campo_psw").Value)
            carga_db = True
        Catch ex As Exception
            carga_db = False
            ' Err.Description holds the caught exception's message, because Visual Basic fills the
            ' Err object when a Catch block is entered.
            If db_file <> "errors_log" Then errors_log(Err.Description.ToString, "Receiber - Module1 - carga_db")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Stores one error line in errors_hst of the errors_log database, but only when base_ver can
    ''' see that database. Otherwise nothing is written and no error reaches the caller. Each call
    ''' opens its own connection and closes it before returning. Any failure, including a closed or
    ''' missing base_ver, is swallowed here, so callers can log from inside their own Catch blocks
    ''' without a second exception.
    ''' </summary>
    Public Function errors_log(ByVal msg_error As String, ByVal campo_err As String) As Boolean
        Dim rst As New ADODB.Recordset
        Dim cn As New ADODB.Connection
        Try
            ' schemata can be named without a database prefix because base_ver is opened on
            ' information_schema. EOF means the server has no errors_log database.
            rst.Open("select schema_name from schemata WHERE schema_name = 'errors_log'", base_ver)
            If rst.EOF = False Then
                If carga_db(cn, "errors_log") = True Then
                    ' The date and time go in as literal dd/MM/yyyy and HH:mm:ss text, whatever
                    ' the regional settings. The message first passes through valida_textbox, so
                    ' quotes, slashes, backslashes, braces, brackets, ampersands and pipes are
                    ' dropped from the stored text. The message and the event label are both bound
                    ' as parameters.
                    comando_sql(cn, "insert into errors_hst (fecha,hora,mensaje,evento) values ('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "',?,?)", valida_textbox(msg_error), campo_err).Execute()
                End If
            End If
            ' There is no Finally, so the same cleanup appears here on success and again in the
            ' Catch. The recordset and the connection are closed only when State is non-zero,
            ' because closing an object that is already closed raises an error.
            If Not rst Is Nothing Then
                If rst.State > 0 Then
                    rst.Close()
                End If
                rst = Nothing
            End If
            If Not cn Is Nothing Then
                If cn.State > 0 Then
                    cn.Close()
                End If
                cn = Nothing
            End If
        Catch ex As Exception
            If Not rst Is Nothing Then
                If rst.State > 0 Then
                    rst.Close()
                End If
                rst = Nothing
            End If
            If Not cn Is Nothing Then
                If cn.State > 0 Then
                    cn.Close()
                End If
                cn = Nothing
            End If
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Replaces base_ver with a new connection and opens it on information_schema using the
    ''' server_rst settings. A failure is swallowed, which leaves base_ver as a closed connection
    ''' object. Later lookups through it then fail and are handled by their callers; hist_dat calls
    ''' this method again before repeating its lookup.
    ''' </summary>
    Public Sub base_datver()
        Try
            base_ver = New ADODB.Connection
            base_ver.Open("Driver={mysql odbc 5.1 driver}; Server=" & server_rst.Fields("campo_srv").Value & "; PORT=" & server_rst.Fields("campo_port").Value & "; Database=information_schema; UID=" & server_rst.Fields("campo_usr").Value & "; PWD=" & server_rst.Fields("campo_psw").Value)
        Catch ex As Exception
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Opens dbs_receiber on a Jet 4.0 database file kept under the user's application data folder.
    ''' There is no Try, so a missing file or a rejected password is raised to the caller and
    ''' dbs_receiber stays closed.
    ''' </summary>
    Public Sub database_rec()
        dbs_receiber = New Connection
        ' Environ reads the APPDATA environment variable, so the file is looked up in the roaming
        ' profile of the account the program runs under.
        Dim Aux As String = Environ("appdata") & "\tellatra\receiber.dll"
        dbs_receiber.Open("Provider = Microsoft.Jet.OLEDB.4.0; data source=" & Aux & ";Jet OLEDB:Database Password=DB_PASSWORD_PLACEHOLDER")
    End Sub

    ''' <summary>
    ''' Runs CREATE DATABASE through base_ver with the name quoted in backticks. It returns True
    ''' when the statement succeeds. When it fails, for example because the database already exists
    ''' or base_ver is closed, the error is logged through errors_log and False is returned.
    ''' </summary>
    Public Function crear_basdat(ByVal base As ADODB.Connection, ByVal nom_base As String) As Boolean
        Try
            base_ver.Execute("create database `" & nom_base & "`;")
            crear_basdat = True
        Catch ex As Exception
            crear_basdat = False
            errors_log(Err.Description.ToString, "Receiber - Module1 - crear_basedat")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Returns the account with every space removed and all other characters kept in order. For
    ''' example, " 12 34 " becomes "1234", and an empty or all-space account gives an empty string.
    ''' hist_dat applies it first, so table names and the stored cuenta_mst value never contain
    ''' spaces.
    ''' </summary>
    Private Function val_cuenta(ByVal cuenta As String) As String
        Dim Long_Cuenta As Integer
        Dim Cuenta_Buf As String
        Dim Resultado As String
        Dim List_Caracter As Integer
        Cuenta_Buf = ""
        Resultado = ""
        List_Caracter = 1
        For Long_Cuenta = List_Caracter To Len(cuenta)
            Cuenta_Buf = Mid(cuenta, Long_Cuenta, 1)
            If Cuenta_Buf <> " " Then
                Resultado = Resultado & Cuenta_Buf
            End If
        Next Long_Cuenta
        val_cuenta = Resultado
    End Function

    ''' <summary>
    ''' Builds the quoted history table name for an account, for example 1234 gives
    ''' `t_1234historia`. Any backtick inside the account is doubled so it cannot close the quoted
    ''' identifier early, so 12`3 gives `t_12``3historia`.
    ''' </summary>
    Private Function tabla_historia(ByVal cuenta As String) As String
        tabla_historia = "`t_" & Replace(cuenta, "`", "``") & "historia`"
    End Function
    ''' <summary>
    ''' Reports whether La_Tabla appears among the tables that the given connection's schema rowset
    ''' lists. A match is any piece of the flattened schema text that equals the name after both are
    ''' trimmed and upper-cased, so the test ignores case and surrounding spaces. When no table is
    ''' listed, the result stays False. An error, such as a closed connection, is logged, and the
    ''' function then returns False unless a match had already been found.
    ''' </summary>
    Public Function Existe(ByVal dbs_his_dat As ADODB.Connection, ByVal La_Tabla As String) As Boolean
        Try
            Dim RsSchema As ADODB.Recordset, i As Integer, ArrSchema() As String
            ' OpenSchema with adSchemaTables lists the tables visible through the connection, so
            ' when hist_dat calls this, the check covers the month database that db is open on.
            RsSchema = dbs_his_dat.OpenSchema(SchemaEnum.adSchemaTables)

            If Not RsSchema.EOF Then
                ' GetString with adClipString joins the rowset's column values with tab
                ' characters, and the split turns that text into pieces that the loop compares one
                ' by one.
                ArrSchema = Split(RsSchema.GetString(StringFormatEnum.adClipString), vbTab)
                For i = 0 To UBound(ArrSchema)
                    If Trim(UCase(ArrSchema(i))) = Trim(UCase(La_Tabla)) Then
                        Existe = True
                        Exit For
                    End If
                Next
            End If
            ' The schema recordset is closed whether or not a match was found.
            RsSchema.Close()
            RsSchema = Nothing
        Catch Ex As Exception
            errors_log(Err.Description.ToString, "Receiber - Module1 - Existe")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Looks the account up in deshabilitada through a parameterised query. If a row exists, it
    ''' writes a disabled-account event into the account's history through cuenta_desh and returns
    ''' True; otherwise it returns False. Only the existence of a row matters, not its contents.
    ''' There is no Try, so a failed query, for example on a closed dbs, reaches the caller.
    ''' </summary>
    Public Function cuenta_deshabilita(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String) As Boolean
        rst_ctadesh = New ADODB.Recordset
        ' The Command already carries its connection, so the connection argument is left empty.
        rst_ctadesh.Open(comando_sql(dbs, "select * from deshabilitada where cuenta_mst = ?", cuenta), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
        If rst_ctadesh.EOF = False Then
            Call cuenta_desh(cuenta, num_part, codigo, us_zn, canal, receptor, linea)
            ' The recordset is closed on both branches before the function returns.
            rst_ctadesh.Close()

            cuenta_deshabilita = True
        Else
            cuenta_deshabilita = False
            rst_ctadesh.Close()
        End If
    End Function

    ''' <summary>
    ''' Writes an ACCOUNT DISABLED event at priority 9 into the account's history. The account and
    ''' partition names come from particiones, or are "NO FOUND" / "NO ENCONTRADO" when the
    ''' partition is not listed. Time and date are passed as Date values (TimeOfDay and Today), so
    ''' no text is read back through the regional settings on the way into hist_dat.
    ''' </summary>
    Private Function cuenta_desh(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal us_zn As String, ByVal canal As String, ByVal receptor As String, ByVal linea As String) As Boolean
        Dim rst_cta_deshabilitada As New ADODB.Recordset
        Try
            ' The partition is matched on both account and partition number; the row found
            ' supplies the account and partition names written into the history event.
            rst_cta_deshabilitada.Open(comando_sql(dbs, "select * from particiones where cuenta_mst = ? and num_part = ?", cuenta, num_part), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_cta_deshabilitada.EOF = False Then
                If idioma = "English" Then
                    ' Priority is passed as the text 9 and converted to hist_dat's Integer
                    ' parameter. ToString turns a NULL name or partition field into an empty
                    ' string, so a row with empty names is still written.
                    If hist_dat(cuenta, num_part, codigo, "ACCOUNT DISABLED", "9", "ACCOUNT DISABLED", rst_cta_deshabilitada.Fields("nom_cuenta").Value.ToString, rst_cta_deshabilitada.Fields("particion").Value.ToString, TimeOfDay, _
                    Today, "Automatic Dispatch System", receptor, linea) = True Then
                    End If
                Else
                    hist_dat(cuenta, num_part, codigo, "CUENTA DESHABILITADA", "9", "CUENTA DESHABILITADA", rst_cta_deshabilitada.Fields("nom_cuenta").Value.ToString, rst_cta_deshabilitada.Fields("particion").Value.ToString, TimeOfDay, _
                   Today, "Despacho Automático del Sistema", receptor, linea)
                End If
            Else
                If idioma = "English" Then
                    ' When particiones has no such partition, fixed not-found texts take the place
                    ' of the account and partition names, so the disabled event is still recorded.
                    If hist_dat(cuenta, num_part, codigo, "ACCOUNT DISABLED", "9", "ACCOUNT DISABLED", "NO FOUND", "NO FOUND", _
                    TimeOfDay, Today, "Despacho Automático del Sistema", receptor, linea) = True Then
                    End If
                Else
                    hist_dat(cuenta, num_part, codigo, "CUENTA DESHABILITADA", "9", "CUENTA DESHABILITADA", "NO ENCONTRADO", "NO ENCONTRADO", _
                   TimeOfDay, Today, "Despacho Automático del Sistema", receptor, linea)
                End If
            End If
            rst_cta_deshabilitada.Close()
            rst_cta_deshabilitada = Nothing

        Catch ex As Exception
            ' An error here comes from the partition lookup or its Close, because hist_dat handles
            ' its own failures. The recordset is closed only if it is still open, and then the
            ' error is logged.
            If rst_cta_deshabilitada.State > 0 Then
                rst_cta_deshabilitada.Close()
                rst_cta_deshabilitada = Nothing
            End If
            errors_log(Err.Description.ToString, "Receiber - Module1 - cuenta_desh")
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Appends one event row to the account's history table in the current month's database,
    ''' creating the database and the table when they do not exist. The database is found through
    ''' base_ver, and its own connection db is opened through carga_db and closed again on every
    ''' call. fecha_d and hora_d are the event's date and time as passed in, while the row's hora_d
    ''' and fecha_d columns receive the moment of writing. prioridad is stored as text.
    ''' </summary>
    Public Function hist_dat(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal tipo As String, ByVal prioridad As Integer, _
    ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora_d As Date, ByVal fecha_d As Date, _
    ByVal comentario As String, ByVal receptor As String, ByVal linea As String, Optional ByVal reintento As Boolean = False) As Boolean
        Dim db As New ADODB.Connection
        Dim Nombre_Db As String
        Dim opr As String
        Dim rst_dbases As ADODB.Recordset
        Try


            ' Spaces are removed before the account is used anywhere below, so "12 34" and "1234"
            ' write to one table and store the same cuenta_mst.
            cuenta = val_cuenta(cuenta)
            ' The name is hst_ followed by the month without a leading zero and then the
            ' four-digit year. For example, month 3 gives hst_3 followed by the year, and month 11
            ' gives hst_11 followed by the year. The month comes from the clock at write time, not
            ' from fecha_d, so each row lands in the database of the month it is written in.
            Nombre_Db = "hst_" & Format(Now, "Myyyy")
' Restart point for the database lookup after base_ver has been rebuilt in the Catch below.
creadb:
            ' A new recordset is created on every pass, so a repeated lookup does not reuse the
            ' one released in the Catch.
            rst_dbases = New ADODB.Recordset
            Try
                ' Nombre_Db consists only of the fixed prefix and digits from the current date, so
                ' it is placed directly in the query text.
                rst_dbases.Open("select schema_name from schemata WHERE schema_name = '" & Nombre_Db & "'", base_ver)
                ' EOF means the month database is missing, so it is created and then opened. If
                ' creation fails, db stays closed; the table check and insert that follow then
                ' raise an error and reach the outer Catch, which retries the whole write once.
                If rst_dbases.EOF = True Then
                    If crear_basdat(base_ver, Nombre_Db) = True Then
                        carga_db(db, Nombre_Db)
                    End If
                Else
                    carga_db(db, Nombre_Db)
                End If
                rst_dbases.Close()
                rst_dbases = Nothing
            Catch ex As Exception
                ' A failed lookup is handled as a lost base_ver: the recordset and base_ver are
                ' released, base_datver opens a new information_schema connection, and GoTo
                ' repeats the lookup on that connection. Err is cleared first, so the failed
                ' lookup is never logged.
                If Not rst_dbases Is Nothing Then
                    If rst_dbases.State > 0 Then
                        rst_dbases.Close()
                    Else
                        rst_dbases = Nothing
                    End If
                End If
                Err.Clear()
                If Not base_ver Is Nothing Then
                    If base_ver.State > 0 Then
                        base_ver.Close()
                    Else
                        base_ver = Nothing
                    End If
                End If
                Call base_datver()
                GoTo creadb
            End Try
            ' opr is always the fixed automatic-control text in the chosen language; the
            ' comentario argument goes into its own column.
            If idioma = "English" Then
                opr = "Automatic Control System"
            Else
                opr = "Control Automático del Sistema"
            End If

            ' Existe receives the bare name t_<account>historia, while the SQL statements use the
            ' backtick-quoted form from tabla_historia. For an account made only of letters and
            ' digits, both name the same table.
            If Not Existe(db, "t_" & cuenta & "historia") Then
                ' A new table gets every column that the insert below fills. receptor and linea
                ' hold at most 5 characters, and descripcion and comentario at most 1000. hora and
                ' hora_d are TIME columns, while both date columns are kept as text.
                db.Execute("CREATE TABLE " & tabla_historia(cuenta) & " (fecha  VARCHAR(255)  NULL,hora  TIME  NULL,fecha_d  VARCHAR(255)   NULL,hora_d  TIME   NULL,nombre  VARCHAR(255)  NULL,particion  VARCHAR(255)  NULL,tipo  VARCHAR(255)  NULL,codigo  VARCHAR(255)  NULL,descripcion  VARCHAR(1000)  NULL,comentario  VARCHAR(1000)  NULL,num_part  VARCHAR(255)  NULL,cuenta_mst  VARCHAR(255)  NULL,prioridad  VARCHAR(255)  NULL,receptor  VARCHAR(5)  NULL,linea  VARCHAR(5)  NULL,opr  VARCHAR(255)  NULL)engine=MyISAM")
            End If
            Try
                ' These two ALTER statements add receptor or linea to a table that lacks them, so
                ' the insert's column list always matches the table. When the column already
                ' exists, the server rejects the statement and the empty Catch discards the error,
                ' so running them on every call leaves such tables unchanged.
                db.Execute("alter table " & tabla_historia(cuenta) & "  add receptor VARCHAR(5) NULL")
            Catch ex As Exception
            End Try
            Try
                db.Execute("alter table " & tabla_historia(cuenta) & "  add linea VARCHAR(5) NULL")
            Catch ex As Exception
            End Try
            ' The values bind to the ? markers in order: cuenta_mst, fecha, prioridad, hora,
            ' nombre, particion, tipo, codigo, descripcion and num_part, then comentario, opr,
            ' receptor and linea. hora_d and fecha_d sit between them as literals. The fecha and
            ' hora columns get the fecha_d and hora_d arguments. The hora_d and fecha_d columns
            ' get the current time and date. Dates become text as dd/MM/yyyy and HH:mm:ss, as 001
            ' writes these tables, whatever the regional settings.
            comando_sql(db, "insert into " & tabla_historia(cuenta) & " (cuenta_mst,fecha,prioridad,hora,nombre,particion,tipo,codigo,descripcion,num_part,hora_d,fecha_d,comentario,opr,receptor,linea) VALUES (?,?,?,?,?,?,?,?,?,?,'" & Format(Now, "HH:mm:ss") & "','" & Format(Now, "dd/MM/yyyy") & "',?,?,?,?)", _
                cuenta, Format(fecha_d, "dd/MM/yyyy"), CStr(prioridad), Format(hora_d, "HH:mm:ss"), nom_cuenta, particion, tipo, codigo, descripcion, num_part, comentario, opr, receptor, linea).Execute()
            ' Closing on success means each call leaves no open connection to the month database
            ' behind.
            db.Close()
            db = Nothing

        Catch ex As Exception
            ' Any failure in the steps above lands here: the connection is closed if open, the
            ' error is logged, and the whole write is attempted once more through re_hist_dat.
            ' A failure of that second attempt is logged and not retried.
            If db.State > 0 Then
                db.Close()
                db = Nothing
            End If
            errors_log(Err.Description.ToString, "Receiber - Module1 - hist_dat")
            Err.Clear()
            If Not reintento Then Call re_hist_dat(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_d, fecha_d, comentario, receptor, linea)
        End Try

    End Function

    ''' <summary>
    ''' Calls hist_dat again with the same arguments, as its retry. hist_dat calls this from its own
    ''' Catch once; the retry does not call it again.
    ''' </summary>
    Private Sub re_hist_dat(ByVal cuenta As String, ByVal num_part As String, ByVal codigo As String, ByVal tipo As String, ByVal prioridad As Integer, _
    ByVal descripcion As String, ByVal nom_cuenta As String, ByVal particion As String, ByVal hora_d As Date, ByVal fecha_d As Date, _
    ByVal comentario As String, ByVal receptor As String, ByVal linea As String)
        Call hist_dat(cuenta, num_part, codigo, tipo, prioridad, descripcion, nom_cuenta, particion, hora_d, fecha_d, comentario, receptor, linea, True)
    End Sub

    ''' <summary>
    ''' Returns the text with double quotes, ampersands, slashes, backslashes, braces, square
    ''' brackets and pipes removed, keeping every other character in order. For example, a/b&amp;c
    ''' gives abc, and an empty or Nothing text gives an empty string. errors_log runs every message
    ''' through it before storing it.
    ''' </summary>
    Public Function valida_textbox(ByVal text As String)
        Dim List_Caracter As Integer
        Dim Resultado As String
        Resultado = ""
        For List_Caracter = 1 To Len(text)
            If Mid(text, List_Caracter, 1) = Chr(34) Then
            ElseIf Mid(text, List_Caracter, 1) = "&" Then
            ElseIf Mid(text, List_Caracter, 1) = "/" Then
            ElseIf Mid(text, List_Caracter, 1) = "\" Then
            ElseIf Mid(text, List_Caracter, 1) = "{" Then
            ElseIf Mid(text, List_Caracter, 1) = "}" Then
            ElseIf Mid(text, List_Caracter, 1) = "[" Then
            ElseIf Mid(text, List_Caracter, 1) = "]" Then
            ElseIf Mid(text, List_Caracter, 1) = "|" Then
            Else
                Resultado = Resultado & Mid(text, List_Caracter, 1)
            End If
        Next
        valida_textbox = Resultado
    End Function

    ''' <summary>
    ''' Queues an IP 1 reception-port failure as a row in temporales on dbs, under system account
    ''' 0000 and partition 001. If particiones has that partition, its account name, partition name
    ''' and number fill the row. Otherwise fixed monitoring-system and receiver names and partition
    ''' 001 are written. The other fields are fixed: priority 1, code FPRI, color 0, empty estado
    ''' and procedimiento, receptor 01, linea 000, plus the current date and time as dd/MM/yyyy and
    ''' HH:mm:ss.
    ''' </summary>
    Public Sub registra_falla_ip1()
        Dim rst_particiones As New ADODB.Recordset
        Try


            ' The fixed entry for account 0000, partition 001 supplies the names used on
            ' system-generated rows.
            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    ' Only the values read from particiones are bound as parameters; the type,
                    ' priority, code and description are literal text in the SQL.
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE IP 1 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION IP 1" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    ' Without a particiones row, no value comes from outside the method, so the
                    ' whole statement is literal and runs directly on dbs.
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE IP 1 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION IP 1" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing


        Catch ex As Exception
            ' Any failure in the lookup or the insert ends here and is logged, so the caller goes
            ' on without knowing whether the failure row was queued.
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - reggistra_falla_ip1")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Queues the same failure row as registra_falla_ip1, with the Internet port named in the
    ''' description text. If particiones has no partition 001 for account 0000, the fixed system
    ''' names are used instead.
    ''' </summary>
    Public Sub registra_falla_internet()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE INTERNET RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION INTERNET" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE INTERNET RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION INTERNET" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)

                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_internet")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Queues the same failure row as registra_falla_ip1 for serial port 1, then sets conectar1 to
    ''' True in the puerto table of the local dbs_receiber database.
    ''' </summary>
    Public Sub registra_falla_serial1()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 1 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 1" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 1 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 1" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            ' This update runs only after the insert has succeeded, because any earlier error
            ' jumps straight to the Catch. It needs dbs_receiber to be open; otherwise it fails
            ' and is logged. The value is the text True, and because there is no WHERE clause,
            ' every row of puerto is changed.
            dbs_receiber.Execute("update puerto set conectar1 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial1")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as registra_falla_serial1, naming serial port 2 in the description and setting
    ''' conectar2 in puerto afterwards.
    ''' </summary>
    Public Sub registra_falla_serial2()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 2 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 2" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 2 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 2" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            ' The flag lives in the local Jet database, not in dbs, so the two writes are not one
            ' transaction. The failure row can be queued while this update fails.
            dbs_receiber.Execute("update puerto set conectar2 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial2")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as registra_falla_serial1, naming serial port 3 in the description and setting
    ''' conectar3 in puerto afterwards.
    ''' </summary>
    Public Sub registra_falla_serial3()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 3 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 3" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 3 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 3" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            dbs_receiber.Execute("update puerto set conectar3 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial3")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as registra_falla_serial1, naming serial port 4 in the description and setting
    ''' conectar4 in puerto afterwards.
    ''' </summary>
    Public Sub registra_falla_serial4()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 4 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 4" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 4 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 4" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            dbs_receiber.Execute("update puerto set conectar4 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial4")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as registra_falla_serial1, naming serial port 5 in the description and setting
    ''' conectar5 in puerto afterwards.
    ''' </summary>
    Public Sub registra_falla_serial5()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 5 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 5" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 5 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 5" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            dbs_receiber.Execute("update puerto set conectar5 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial5")
            Err.Clear()

        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as registra_falla_serial1, naming serial port 6 in the description and setting
    ''' conectar6 in puerto afterwards.
    ''' </summary>
    Public Sub registra_falla_serial6()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 6 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 6" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 6 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 6" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            dbs_receiber.Execute("update puerto set conectar6 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial6")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as registra_falla_serial1, naming serial port 7 in the description and setting
    ''' conectar7 in puerto afterwards.
    ''' </summary>
    Public Sub registra_falla_serial7()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 7 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 7" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 7 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 7" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            dbs_receiber.Execute("update puerto set conectar7 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial7")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as registra_falla_serial1, naming serial port 8 in the description and setting
    ''' conectar8 in puerto afterwards.
    ''' </summary>
    Public Sub registra_falla_serial8()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE SERIES 8 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION SERIAL 8" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE SERIES 8 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION SERIAL 8" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing
            dbs_receiber.Execute("update puerto set conectar8 = 'True'")


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_serial8")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Queues the registra_falla_ip1 failure row with GPRS named as the port. No conectar flag is
    ''' touched.
    ''' </summary>
    Public Sub registra_falla_gprs()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE GPRS RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION GPRS" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE GPRS RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION GPRS" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_gprs")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Queues the registra_falla_ip1 failure row with IP 2 named as the port. No conectar flag is
    ''' touched.
    ''' </summary>
    Public Sub registra_falla_ip2()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE IP 2 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION IP 2" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE IP 2 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION IP 2" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_ip2")
            Err.Clear()
        End Try

    End Sub
    ''' <summary>
    ''' Queues the registra_falla_ip1 failure row with IP 3 named as the port. No conectar flag is
    ''' touched.
    ''' </summary>
    Public Sub registra_falla_ip3()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE IP 3 RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION IP 3" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE IP 3 RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION IP 3" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_ip3")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Queues the registra_falla_ip1 failure row with RISCO named as the port. No conectar flag is
    ''' touched.
    ''' </summary>
    Public Sub registra_falla_RISCO()
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "','" & "FAILURE RISCO RECEPTION PORT" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "','" & "FALLA DE PUERTO DE RECEPCION RISCO" & "',?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "','FAILURE RISCO RECEPTION PORT" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                Else
                    dbs.Execute("INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "','FALLA DE PUERTO DE RECEPCION RISCO" & "','001','0','','','01','000')", , CommandTypeEnum.adCmdText)
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_RISCO")
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' General form of the failure row, with the port name taken from puerto. For example, COM3
    ''' gives FAILURE COM3 RECEPTION PORT in English and FALLA DE PUERTO DE RECEPCION COM3 in
    ''' Spanish. Unlike the fixed variants, the description is bound as a parameter in all four
    ''' branches, so any characters in the port name stay out of the SQL text. No conectar flag is
    ''' set.
    ''' </summary>
    Public Sub registra_falla(ByVal puerto As String)
        Dim rst_particiones As New ADODB.Recordset
        Try


            rst_particiones.Open("select * from particiones where cuenta_mst = '0000' and num_part = '001'", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
            If rst_particiones.EOF = False Then
                If idioma = "English" Then
                    ' The values bind in marker order: account name, partition name, description,
                    ' then partition number.
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FAILURE RECEPTION PORT" & "','" & "1" & "','" & "FPRI" & "',?,?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, "FAILURE " & puerto & " RECEPTION PORT", rst_particiones.Fields("num_part").Value.ToString).Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "',?,?,'" & "FALLA DE PUERTO DE RECEPCION" & "','" & "1" & "','" & "FPRI" & "',?,?,'0','','','01','000')", rst_particiones.Fields("nom_cuenta").Value.ToString, rst_particiones.Fields("particion").Value.ToString, "FALLA DE PUERTO DE RECEPCION " & puerto, rst_particiones.Fields("num_part").Value.ToString).Execute()
                End If
            Else
                If idioma = "English" Then
                    ' Without a particiones row, only the description is bound; the names and
                    ' partition 001 are literals.
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','MONITORING SYSTEM','RECEIVER','FAILURE RECEPTION PORT','" & "1" & "','FPRI" & "',?,'001','0','','','01','000')", "FAILURE " & puerto & " RECEPTION PORT").Execute()
                Else
                    comando_sql(dbs, "INSERT INTO temporales (fecha,hora,cuenta_mst,nom_cuenta,particion,tipo,prioridad,codigo,descripcion,num_part,color,estado,procedimiento,receptor,linea) VALUES('" & Format(Now, "dd/MM/yyyy") & "','" & Format(Now, "HH:mm:ss") & "','" & "0000" & "','SISTEMA DE MONITOREO','RECEPTOR','FALLA DE PUERTO DE RECEPCION','" & "1" & "','FPRI" & "',?,'001','0','','','01','000')", "FALLA DE PUERTO DE RECEPCION " & puerto).Execute()
                End If
            End If
            rst_particiones.Close()
            rst_particiones = Nothing


        Catch ex As Exception
            rst_particiones = Nothing
            errors_log(Err.Description.ToString, "Servicio Receiber - Receiber_Tellatra - registra_falla_RISCO")
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Appends one line to a daily text file for each channel, kept in the hst_receiber folder
    ''' under the user's application data. The folder is created first when needed. The file name is
    ''' the channel, a spaced dash and the date as ddMMyyyy, so a new file starts each day. Each
    ''' line starts with the short date and long time in the current regional format, followed by
    ''' the text. The function returns True once the line is written and False on any error, which
    ''' is swallowed.
    ''' </summary>
    Public Function escribe_archivo(ByVal text As String, ByVal canal As String) As Boolean
        Try
            escribe_archivo = False

            If Not System.IO.Directory.Exists(Environ("appdata") & "\tellatra\hst_receiber") Then
                System.IO.Directory.CreateDirectory(Environ("appdata") & "\tellatra\hst_receiber")
            End If

            ' canal becomes part of the file name, so a channel containing characters that file
            ' names do not allow makes the writer throw, and the function returns False.
            Dim Archivo As String = Environ("appdata") & "\tellatra\hst_receiber\" & canal & " - " & Format(Now, "ddMMyyyy") & ".txt"
            ' True opens the file for appending and creates it when it is missing. Close flushes
            ' the line to disk before the next call reopens the file.
            Dim Escritor As New StreamWriter(Archivo, True)
            Escritor.WriteLine(FormatDateTime(Now, DateFormat.ShortDate) & " " & FormatDateTime(Now, DateFormat.LongTime) & " " & text)
            Escritor.Close()
            escribe_archivo = True
        Catch ex As Exception
            Err.Clear()
            escribe_archivo = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when every character of trama is a letter or digit, or one of the listed
    ''' punctuation marks, the space, or control characters 10, 13, 14, 19 and 20. The first
    ''' character outside that set returns False at once. An empty string passes because the loop
    ''' never runs, and a Nothing trama makes trama.Length throw, which the Catch turns into False.
    ''' </summary>
    Public Function valida_code(ByVal trama As String) As Boolean
        Dim counter As Integer
        Try
            For counter = 1 To trama.Length
                ' Mid returns a one-character String, which Visual Basic converts to Char here.
                ' IsLetterOrDigit accepts any Unicode letter or digit, so accented letters pass as
                ' well.
                If Char.IsLetterOrDigit(Mid(trama, counter, 1)) = True Then
                ElseIf Mid(trama, counter, 1) = Chr(34) Then
                ElseIf Mid(trama, counter, 1) = "#" Then
                ElseIf Mid(trama, counter, 1) = "-" Then
                ElseIf Mid(trama, counter, 1) = "[" Then
                ElseIf Mid(trama, counter, 1) = "]" Then
                ElseIf Mid(trama, counter, 1) = "|" Then
                ElseIf Mid(trama, counter, 1) = "_" Then
                ElseIf Mid(trama, counter, 1) = ":" Then
                ElseIf Mid(trama, counter, 1) = "." Then
                ElseIf Mid(trama, counter, 1) = "," Then
                ElseIf Mid(trama, counter, 1) = Chr(10) Then
                ElseIf Mid(trama, counter, 1) = Chr(14) Then
                ElseIf Mid(trama, counter, 1) = Chr(13) Then
                ElseIf Mid(trama, counter, 1) = Chr(20) Then
                ElseIf Mid(trama, counter, 1) = Chr(19) Then
                ElseIf Mid(trama, counter, 1) = " " Then
                ElseIf Mid(trama, counter, 1) = "@" Then
                ElseIf Mid(trama, counter, 1) = "/" Then
                ElseIf Mid(trama, counter, 1) = "(" Then
                ElseIf Mid(trama, counter, 1) = ")" Then
                ElseIf Mid(trama, counter, 1) = "*" Then
                Else
                    ' Any character not covered above, such as a tab or a semicolon, rejects the
                    ' whole frame.
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Err.Clear()
            Return False
        End Try

    End Function


End Module
