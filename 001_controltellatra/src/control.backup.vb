' Checks whether a database backup is due and, if it is, dumps selected schemas into a new
' timestamped folder; it also starts a background worker thread. backup_db reads the backup
' settings row for the interval, last backup date and target location, and chooses a destination
' only when enough days have passed. It then lists schema names and calls backup for each matching
' one. backup runs mysqldump and waits for it to finish. The stored date is written only after at
' least one dump succeeds. Errors are passed to errors_log and swallowed instead of being raised.
Imports ADODB
Imports Microsoft.VisualBasic.DateAndTime
Imports System
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging.ImageFormat
Imports System.Threading
Imports System.Diagnostics.Process
Imports System.Reflection

Partial Module control

#Region "Funciones y Procedimientos"

    ''' <summary>
    ''' Only the final Return sets the result, so this is True when the flow reaches its end, even
    ''' if no backup was due or every dump failed. It stays False when an exception reaches either
    ''' Catch.
    ''' </summary>
    Friend Function backup_db() As Boolean
        Try
            Dim intervalo As Integer
            Dim db_rec_aux As Recordset
            Dim str_dat_hoy As Date
            Dim str_nom_esq As String
            Dim str_pat_opt As String
            Dim resta As Long
            Dim ultima_vez_bd As Date
            Dim estado_actualiza_datos As Integer
            Dim db_rec_aux2 As Recordset
            Dim resta_a1 As Long
            Dim str_rut As String
            ' When the row has no date, this stays at Date's minimum value, which makes the day
            ' count very large, so a backup is taken.
            ultima_vez_bd = Nothing
            ' Turning the short date text back into a Date drops the time of day, so the day
            ' counts compare whole dates.
            str_dat_hoy = FormatDateTime(Now, DateFormat.ShortDate)
            str_nom_esq = Format(Now, "Myyyy")
            resta = 0
            intervalo = 0
            estado_actualiza_datos = 0
            Try
                resta_db_fecha()
                str_pat_opt = ""
                db_rec_aux = New ADODB.Recordset
                ' Only the first row is read. estado_actualiza_datos records whether a row
                ' existed, which later decides between insert and update.
                db_rec_aux.Open("select * from backup", dbs, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockReadOnly)
                If db_rec_aux.EOF = False Then
                    estado_actualiza_datos = 1
                    Try
                        If IsDBNull(db_rec_aux.Fields("intervalo").Value) = False Then
                            If db_rec_aux.Fields("intervalo").Value.ToString <> "" Then
                                ' Val returns 0 for text that does not start with a number, so
                                ' such an interval makes any backup that is at least one day old
                                ' due.
                                intervalo = Val(db_rec_aux.Fields("intervalo").Value.ToString)
                                If IsDBNull(db_rec_aux.Fields("fecha").Value) = False Then
                                    If db_rec_aux.Fields("fecha").Value.ToString <> "" Then
                                        ultima_vez_bd = FormatDateTime(CDate(db_rec_aux.Fields("fecha").Value), DateFormat.ShortDate)
                                    End If
                                End If
                                ' Example: a last backup 10 days ago with an interval of 7 gives
                                ' 10 > 7, so a destination is chosen. At exactly 7 days nothing is
                                ' chosen, str_pat_opt stays empty and the dump is skipped.
                                resta = Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, ultima_vez_bd, str_dat_hoy, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                resta_a1 = (Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, ultima_vez_bd, str_dat_hoy, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                                ' Both counts must pass. With a negative interval, the second test
                                ' still requires at least one day since the last backup.
                                If resta > intervalo And resta_a1 > 0 Then
                                    If IsDBNull(db_rec_aux.Fields("ubicacion_back").Value).ToString <> "" AndAlso db_rec_aux.Fields("ubicacion_back").Value.ToString <> "" Then
                                        ' The configured folder is created only when volume_drive
                                        ' accepts the path; otherwise the path is used as given.
                                        If volume_drive(db_rec_aux.Fields("ubicacion_back").Value.ToString) = True Then
                                            If Directory.Exists(db_rec_aux.Fields("ubicacion_back").Value.ToString) = False Then
                                                Directory.CreateDirectory(db_rec_aux.Fields("ubicacion_back").Value.ToString)
                                            End If
                                        End If
                                        ' Forward slashes become backslashes and a trailing
                                        ' separator is added, so "D:/copias" becomes "D:\copias\".
                                        str_pat_opt = valida_path1(db_rec_aux.Fields("ubicacion_back").Value.ToString) & "\"
                                    Else
                                        ' With no configured location, a fixed folder at the root
                                        ' of the system drive is used.
                                        If Directory.Exists(Environ("systemdrive") & "\backup_Tellatra") = False Then
                                            Directory.CreateDirectory(Environ("systemdrive") & "\backup_Tellatra")
                                        End If
                                        str_pat_opt = Environ("systemdrive") & "\backup_Tellatra\"
                                    End If
                                End If
                            Else
                                ' Empty interval text falls back to 30 days, the same default a
                                ' null interval gets below.
                                intervalo = 30
                                If IsDBNull(db_rec_aux.Fields("fecha").Value) = False Then
                                    If db_rec_aux.Fields("fecha").Value.ToString <> "" Then
                                        ultima_vez_bd = FormatDateTime(CDate(db_rec_aux.Fields("fecha").Value), DateFormat.ShortDate)
                                    End If
                                End If
                                resta = Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, ultima_vez_bd, str_dat_hoy, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                                resta_a1 = (Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, ultima_vez_bd, str_dat_hoy, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                                If resta > intervalo And resta_a1 > 0 Then
                                    If Directory.Exists(Environ("systemdrive") & "\backup_Tellatra") = False Then
                                        Directory.CreateDirectory(Environ("systemdrive") & "\backup_Tellatra")
                                    End If
                                    str_pat_opt = Environ("systemdrive") & "\backup_Tellatra\"
                                End If
                            End If
                        Else
                            intervalo = 30
                            If IsDBNull(db_rec_aux.Fields("fecha").Value) = False Then
                                If db_rec_aux.Fields("fecha").Value.ToString <> "" Then
                                    ultima_vez_bd = FormatDateTime(CDate(db_rec_aux.Fields("fecha").Value), DateFormat.ShortDate)
                                End If
                            End If
                            resta = Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, ultima_vez_bd, str_dat_hoy, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
                            resta_a1 = (Microsoft.VisualBasic.DateAndTime.DateDiff(DateInterval.Day, ultima_vez_bd, str_dat_hoy, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1))
                            If resta > intervalo And resta_a1 > 0 Then
                                If Directory.Exists(Environ("systemdrive") & "\backup_Tellatra") = False Then
                                    Directory.CreateDirectory(Environ("systemdrive") & "\backup_Tellatra")
                                End If
                                str_pat_opt = Environ("systemdrive") & "\backup_Tellatra\"
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure while reading the settings is dropped. str_pat_opt may then
                        ' still be empty, which skips the dump.
                        Err.Clear()
                    End Try
                Else
                    ' With no settings row, a backup is due at once. It uses the default folder,
                    ' and the 30-day interval is stored after a successful dump.
                    Try
                        intervalo = 30
                        estado_actualiza_datos = 0
                        If Directory.Exists(Environ("systemdrive") & "\backup_Tellatra") = False Then
                            Directory.CreateDirectory(Environ("systemdrive") & "\backup_Tellatra")
                        End If
                        str_pat_opt = Environ("systemdrive") & "\backup_Tellatra\"
                    Catch ex As Exception
                        Err.Clear()
                    End Try
                End If
                db_rec_aux.Close()
                db_rec_aux = Nothing
                ' The application's base folder is where backup looks for the dump tool, so the
                ' tool must sit next to the program.
                str_rut = System.AppDomain.CurrentDomain.BaseDirectory
                If str_rut <> "" Then
                    If str_pat_opt <> "" Then
                        Try
                            ' Each run gets its own subfolder named with the time (HHmmss) and
                            ' then the date (ddMMyyyy), so several runs on one day do not
                            ' overwrite each other.
                            Directory.CreateDirectory(str_pat_opt & "\Backup_Tellatra_" & Format(Now, "HHmmss_ddMMyyyy"))
                            str_pat_opt = (str_pat_opt & "Backup_Tellatra_" & Format(Now, "HHmmss_ddMMyyyy") & "\")
                            Dim copiado As Boolean = False
                            db_rec_aux2 = New ADODB.Recordset
                            ' Schema names come through base_ver. A name is dumped when it
                            ' contains one of the fragments below anywhere in it, not only at the
                            ' start.
                            db_rec_aux2.Open("select schema_name from schemata", base_ver)
                            Do While db_rec_aux2.EOF = False
                                If InStr(db_rec_aux2.Fields("schema_name").Value.ToString, "aud_") > 0 Then
                                    ' The call is on the left of Or, so backup runs for every
                                    ' matching schema, and copiado stays True once any dump
                                    ' succeeds.
                                    copiado = backup(str_rut, str_pat_opt, db_rec_aux2.Fields("schema_name").Value.ToString) Or copiado
                                End If

                                If InStr(db_rec_aux2.Fields("schema_name").Value.ToString, "bit_") > 0 Then
                                    copiado = backup(str_rut, str_pat_opt, db_rec_aux2.Fields("schema_name").Value.ToString) Or copiado
                                End If

                                If InStr(db_rec_aux2.Fields("schema_name").Value.ToString, "db_img") > 0 Then
                                    copiado = backup(str_rut, str_pat_opt, db_rec_aux2.Fields("schema_name").Value.ToString) Or copiado
                                End If

                                If InStr(db_rec_aux2.Fields("schema_name").Value.ToString, "hst_") > 0 Then
                                    copiado = backup(str_rut, str_pat_opt, db_rec_aux2.Fields("schema_name").Value.ToString) Or copiado
                                End If

                                If InStr(db_rec_aux2.Fields("schema_name").Value.ToString, "opr") > 0 Then
                                    copiado = backup(str_rut, str_pat_opt, db_rec_aux2.Fields("schema_name").Value.ToString) Or copiado
                                End If

                                ' A name that contains several fragments is dumped once per match
                                ' into the same .sql file.
                                If InStr(db_rec_aux2.Fields("schema_name").Value.ToString, "tellatra") > 0 Then
                                    copiado = backup(str_rut, str_pat_opt, db_rec_aux2.Fields("schema_name").Value.ToString) Or copiado
                                End If


                                db_rec_aux2.MoveNext()
                            Loop
                            db_rec_aux2.Close()
                            db_rec_aux2 = Nothing
                            ' The date is written only when a dump was made, so a run whose dumps
                            ' all fail is tried again at the next check. The update has no filter,
                            ' so every backup row gets the new date.
                            If copiado Then
                                If estado_actualiza_datos = 0 Then
                                    ' On this path intervalo holds the default of 30, and the date
                                    ' is stored as dd/MM/yyyy text.
                                    dbs.Execute("insert into backup (intervalo,fecha)values('" & intervalo & "','" & Format(Now, "dd/MM/yyyy") & "')")
                                ElseIf estado_actualiza_datos = 1 Then
                                    dbs.Execute("update backup set fecha = '" & Format(Now, "dd/MM/yyyy") & "'")
                                End If
                            End If
                        Catch ex As Exception
                            Err.Clear()
                        End Try
                    End If
                End If

                Return (True)
            Catch ex As Exception
                ' Recordsets that are still open are closed before logging, and each Close is
                ' guarded by a state check.
                Try
                    If db_rec_aux Is Nothing = False Then
                        If db_rec_aux.State > 0 Then
                            db_rec_aux.Close()
                        End If
                        db_rec_aux = Nothing
                    End If
                    If db_rec_aux2 Is Nothing = False Then
                        If db_rec_aux2.State > 0 Then
                            db_rec_aux2.Close()
                        End If
                        db_rec_aux2 = Nothing
                    End If
                Catch ex2 As Exception
                    Err.Clear()
                End Try
                Try
                    ' The log call sits in its own Try, so a failure while logging cannot escape
                    ' the handler.
                    errors_log(Err.Description.ToString, "Control de Eventos - control - backup_db1")
                Catch ex2 As Exception
                    Err.Clear()
                End Try
                Err.Clear()
                ' Exit Try leaves without reaching the Return, so the function's result stays
                ' False.
                Exit Try
            End Try
        Catch ex As Exception
            Try
                errors_log(Err.Description.ToString, "Control de Eventos - control - backup_db2")
            Catch ex2 As Exception
                Err.Clear()
            End Try
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Copies the text one character at a time and turns each "/" into "\". On an exception it logs
    ''' and returns Nothing.
    ''' </summary>
    Private Function valida_path1(ByVal texto As String) As String
        Try
            Dim cont1 As Integer
            Dim char1 As String
            Dim path_rec As String
            ' For empty text the loop does not run, and path_rec stays Nothing.
            For cont1 = 1 To texto.Length
                char1 = Mid(texto, cont1, 1)
                If char1 = "/" Then
                    char1 = "\"
                End If
                path_rec = path_rec & char1
            Next
            valida_path1 = path_rec
        Catch ex As Exception
            Try
                errors_log(Err.Description.ToString, "Control de Eventos - control - valida_path1")
            Catch ex2 As Exception
                Err.Clear()
            End Try
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Exports one schema to str_dst followed by the schema name and ".sql". Returns True when the
    ''' dump tool ran and ended with exit code 0.
    ''' </summary>
    Private Function backup(ByVal str_opt As String, ByVal str_dst As String, ByVal db_nam As String) As Boolean
        Try
            Dim ejecucion1 As System.Diagnostics.Process
            ejecucion1 = New System.Diagnostics.Process()
            ' mysqldump.exe is expected in the application folder passed as str_opt. It is named
            ' with its full path, because shell execute does not search the working directory on
            ' every platform (Mono looks in the process's current folder and the PATH).
            ejecucion1.StartInfo.FileName = str_opt & "mysqldump.exe"
            ' Setting the working directory to the application folder keeps any relative file the
            ' tool opens next to it.
            ejecucion1.StartInfo.WorkingDirectory = str_opt
            ' The result file is str_dst plus the schema name plus ".sql", written through -r. The
            ' quotes keep paths that contain spaces as single arguments.
            ejecucion1.StartInfo.Arguments = "--host=localhost --user=root --password=PASSWORD_PLACEHOLDER --database """ & db_nam & """ -r """ & str_dst & db_nam & ".sql"""
            ejecucion1.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            ejecucion1.Start()
            ' Waiting makes the dumps run one after another, so backup_db blocks until each one
            ' finishes.
            ejecucion1.WaitForExit()
            ' Any nonzero exit code counts as a failed dump. If Start throws, the result is left
            ' False.
            backup = (ejecucion1.ExitCode = 0)
            ejecucion1.Close()
            ejecucion1 = Nothing
        Catch ex As Exception
            Try
                errors_log(Err.Description.ToString, "Control de Eventos - control - backup")
            Catch ex2 As Exception
                Err.Clear()
            End Try
            Err.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Starts busca_falla_retardo_cierres on a new thread held in the shared thread_busca_falla. If
    ''' creating or starting it throws, one more thread is created and started, and a second failure
    ''' is passed on to the caller.
    ''' </summary>
    Friend Function inicia_busca_falla_retardo_cierres() As Boolean
        Try
            thread_busca_falla = New Thread(AddressOf busca_falla_retardo_cierres)
            thread_busca_falla.Start()
        Catch ex As Exception
            Err.Clear()
            thread_busca_falla = New Thread(AddressOf busca_falla_retardo_cierres)
            thread_busca_falla.Start()
        End Try
    End Function
#End Region

End Module
