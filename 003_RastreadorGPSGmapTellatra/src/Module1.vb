' Holds the shared ADODB connections and recordsets used to reach a MySQL server through the ODBC
' 5.1 driver, plus helpers that parse incoming text. Connection settings come from the current
' record of server_rst, so that recordset must be open and positioned before carga_db or
' base_datver runs. base_datver opens base_ver on information_schema, and carga_hst_db needs it:
' it looks up a schema there, creates it if absent, then opens dbs1 on it. Most errors are caught
' and cleared, leaving the function's default return value.
Imports ADODB
Imports System.IO.File
Imports System.Text
Module Module1

    Public serv_cn As ADODB.Connection
    Public server_rst As ADODB.Recordset = New ADODB.Recordset
    Public rst_gps As ADODB.Recordset
    Public rs As ADODB.Recordset = New ADODB.Recordset
    Public dbs As ADODB.Connection = New ADODB.Connection
    Public dbs1 As ADODB.Connection = New ADODB.Connection
    Public base_ver As ADODB.Connection
    Public idioma As String = ""
    ''' <summary>
    ''' Opens the given connection on db_file and returns True; on failure it shows the error in a
    ''' message box and returns False.
    ''' </summary>
    Public Function carga_db(connection As ADODB.Connection, db_file As String) As Boolean
        Try
            connection.Open("Driver={mysql odbc 5.1 driver}; Server=" & server_rst!campo_srv & "; PORT=" & server_rst!campo_port & "; Database=" & db_file & "; UID=" & server_rst!campo_usr & "; PWD=" & server_rst!campo_psw)
            Return True
        Catch ex As Exception
            carga_db = False
            MsgBox(ex.Message)
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any tab-separated field of the table schema rowset text matches La_Tabla
    ''' after trimming and uppercasing. It returns False when the rowset is empty or an error
    ''' occurs.
    ''' </summary>
    Function Existe(dbs_his_dat As ADODB.Connection, La_Tabla As String) As Boolean

        Dim SetStr() As String
        Dim count As Integer
        Dim RD As ADODB.Recordset

        Try

            RD = dbs_his_dat.OpenSchema(SchemaEnum.adSchemaTables)
            If RD.EOF = False Then
                SetStr = Split(RD.GetString(), vbTab)
                For count = 0 To UBound(SetStr)
                    If Trim(UCase(SetStr(count))) = Trim(UCase(La_Tabla)) Then
                        Existe = True
                        Exit For
                    End If
                Next
            End If
            RD.Close()
            RD = Nothing
        Catch ex As Exception
            Err.Clear()
        End Try

    End Function
    ''' <summary>
    ''' Replaces base_ver with a new connection on each call, and failures are swallowed silently,
    ''' so base_ver may be left unopened.
    ''' </summary>
    Public Sub base_datver()
        Try


            base_ver = New ADODB.Connection
            base_ver.Open("Driver={mysql odbc 5.1 driver}; Server=" & server_rst!campo_srv & "; PORT=" & server_rst!campo_port & "; Database=information_schema; UID=" & server_rst!campo_usr & "; PWD=" & server_rst!campo_psw)
        Catch ex As Exception
            Err.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when dbs1 opens on db_name. It uses base_ver, so base_datver must have
    ''' succeeded first.
    ''' </summary>
    Public Function carga_hst_db(db_name As String) As Boolean
        Try
            carga_hst_db = False
            Dim DB_HST As ADODB.Recordset

            DB_HST = New ADODB.Recordset

            Dim cmd_hst As New ADODB.Command
            cmd_hst.ActiveConnection = base_ver
            ' The schema name goes in as a ? parameter, not concatenated text; no rows means the
            ' schema does not exist.
            cmd_hst.CommandText = "select schema_name from schemata WHERE schema_name = ?"
            cmd_hst.Parameters.Append(cmd_hst.CreateParameter("schema_name", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, 255, db_name))
            DB_HST.Open(cmd_hst)

            If DB_HST.EOF = True Then
                ' Backticks in the name are doubled for quoting, so a`b becomes `a``b`.
                base_ver.Execute("create database `" & Strings.Replace(db_name, "`", "``") & "`;")
                If carga_db(dbs1, db_name) = True Then
                    carga_hst_db = True
                End If
            Else
                If carga_db(dbs1, db_name) = True Then
                    carga_hst_db = True
                End If
            End If
            DB_HST.Close()
            DB_HST = Nothing
        Catch ex As Exception
            Err.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Returns the four characters after the first "|": "ABC|1234(77)" gives "1234". With no "|",
    ''' InStr returns 0, so Mid starts at 1 and returns the first four characters.
    ''' </summary>
    Public Function obten_cta(texto As String) As String
        Try
            Dim pos_barra As Integer
            pos_barra = InStr(texto, "|")
            obten_cta = Mid(texto, pos_barra + 1, 4)
        Catch ex As Exception
            Err.Clear()
        End Try
    End Function
    Public Function obten_id_disp(texto As String) As String
        Try


            Dim pos_barra As Integer
            Dim pos_abre As Integer
            Dim pos_cierra As Integer
            pos_barra = InStr(texto, "|")
            ' Both searches start at the "|" position, so the "(" and ")" found are the first ones
            ' at or after it.
            pos_abre = InStr(pos_barra, texto, "(")
            pos_cierra = InStr(pos_barra, texto, ")")
            ' For "ABC|1234(77)" this returns "77". A missing "|" (start 0) or a missing ")"
            ' (negative length) raises an exception, which is caught, so the function returns
            ' Nothing.
            obten_id_disp = Mid(texto, pos_abre + 1, pos_cierra - (pos_abre + 1))
        Catch ex As Exception
            Err.Clear()
        End Try
    End Function
End Module
