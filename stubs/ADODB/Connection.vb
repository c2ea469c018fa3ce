' Stand-in for the ADO COM library (ADODB), handing on to MySqlConnector and Mono.Data.Sqlite.
' A Connection opens MySQL for the ODBC strings ("Driver={mysql odbc 5.1 driver}; Server=...")
' and a SQLite file for the Jet strings ("Provider = Microsoft.Jet.OLEDB.4.0; data source=...").


Public Class Connection

    Private m_cn As DbConnection
    Private m_jet As Boolean

    ''' <summary>adStateOpen (1) while open, adStateClosed (0) otherwise, as ADO's State.</summary>
    Public ReadOnly Property State As Integer
        Get
            If m_cn Is Nothing Then Return ObjectStateEnum.adStateClosed
            Return ObjectStateEnum.adStateOpen
        End Get
    End Property

    ''' <summary>
    ''' The Jet string opens the SQLite file named by data source (the password is not used; a
    ''' missing file fails as in Jet). The MySQL ODBC string opens MySQL with its keys.
    ''' </summary>
    Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
        If m_cn IsNot Nothing Then Throw New InvalidOperationException(Errores.Abierto)
        Dim claves As Dictionary(Of String, String) = LeeCadena(ConnectionString)
        Dim cn As DbConnection
        If claves.ContainsKey("provider") AndAlso claves("provider").ToLowerInvariant().StartsWith("microsoft.jet") Then
            ' MONO_IOMAP does not reach the native SQLite library, so the path is turned here.
            Dim archivo As String = Valor(claves, "data source").Replace("\"c, "/"c)
            Dim sb As New SqliteConnectionStringBuilder()
            sb.DataSource = archivo
            sb.FailIfMissing = True
            cn = New SqliteConnection(sb.ConnectionString)
            m_jet = True
        ElseIf claves.ContainsKey("driver") AndAlso claves("driver").ToLowerInvariant().Contains("mysql") Then
            Dim sb As New MySqlConnectionStringBuilder()
            sb.Server = Valor(claves, "server")
            If Valor(claves, "port") <> "" Then sb.Port = CUInt(Valor(claves, "port"))
            sb.Database = Valor(claves, "database")
            sb.UserID = If(UserID <> "", UserID, Valor(claves, "uid"))
            sb.Password = If(Password <> "", Password, Valor(claves, "pwd"))
            ' As the ODBC driver: zero dates read as a date (DateTime.MinValue) instead of failing,
            ' and CHAR(36) columns stay text instead of becoming Guid.
            sb.AllowUserVariables = True
            sb.ConvertZeroDateTime = True
            sb.GuidFormat = MySqlGuidFormat.None
            cn = New MySqlConnection(sb.ConnectionString)
            m_jet = False
        Else
            Throw New ArgumentException("[Microsoft][ODBC Driver Manager] Data source name not found and no default driver specified")
        End If
        cn.Open()
        m_cn = cn
    End Sub

    Public Sub Close()
        If m_cn Is Nothing Then Throw New InvalidOperationException(Errores.Cerrado)
        SyncLock Me
            m_cn.Dispose()
            m_cn = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the text. A statement that returns rows gives an open Recordset holding them; any
    ''' other gives a closed Recordset and sets RecordsAffected.
    ''' </summary>
    Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
        Dim rs As New Recordset
        Dim afectados As Integer
        rs.Carga(Me, CommandText, Nothing, afectados)
        RecordsAffected = afectados
        Return rs
    End Function

    ''' <summary>
    ''' adSchemaTables only: one row per table with ADO's columns TABLE_CATALOG, TABLE_SCHEMA,
    ''' TABLE_NAME, TABLE_TYPE, TABLE_GUID, DESCRIPTION, TABLE_PROPID, DATE_CREATED, DATE_MODIFIED.
    ''' </summary>
    Public Function OpenSchema(ByVal Schema As SchemaEnum, Optional ByVal Restrictions As Object = Nothing, Optional ByVal SchemaID As Object = Nothing) As Recordset
        If Schema <> SchemaEnum.adSchemaTables Then Throw New NotSupportedException("Object or provider is not capable of performing requested operation.")
        Dim sql As String
        If m_jet Then
            sql = "select null as TABLE_CATALOG, null as TABLE_SCHEMA, name as TABLE_NAME, upper(type) as TABLE_TYPE, null as TABLE_GUID, null as DESCRIPTION, null as TABLE_PROPID, null as DATE_CREATED, null as DATE_MODIFIED from sqlite_master where type in ('table', 'view') and name not like 'sqlite_%' order by name"
        Else
            sql = "select TABLE_SCHEMA as TABLE_CATALOG, null as TABLE_SCHEMA, TABLE_NAME, case TABLE_TYPE when 'BASE TABLE' then 'TABLE' else TABLE_TYPE end as TABLE_TYPE, null as TABLE_GUID, TABLE_COMMENT as DESCRIPTION, null as TABLE_PROPID, CREATE_TIME as DATE_CREATED, UPDATE_TIME as DATE_MODIFIED from information_schema.TABLES where TABLE_SCHEMA = database() order by TABLE_NAME"
        End If
        Return Execute(sql)
    End Function

    ''' <summary>
    ''' Runs sql with the parameters bound in order to its ? markers, under a lock so threads
    ''' sharing the connection take turns as they do on an ADO connection. Rows are read whole.
    ''' </summary>
    Friend Function Ejecuta(ByVal sql As String, ByVal parametros As List(Of Parameter), ByRef nombres As String(), ByRef filas As List(Of Object()), ByRef afectados As Integer) As Boolean
        If m_cn Is Nothing Then Throw New InvalidOperationException(Errores.Cerrado)
        SyncLock Me
            Using cmd As DbCommand = m_cn.CreateCommand()
                cmd.CommandText = sql
                If parametros IsNot Nothing Then
                    For Each p As Parameter In parametros
                        Dim dp As DbParameter = cmd.CreateParameter()
                        dp.Value = p.ValorBase()
                        cmd.Parameters.Add(dp)
                    Next
                End If
                Using rd As DbDataReader = cmd.ExecuteReader()
                    If rd.FieldCount = 0 Then
                        ' Any further statements of a batch run before the count is read.
                        While rd.NextResult()
                        End While
                        afectados = rd.RecordsAffected
                        Return False
                    End If
                    ReDim nombres(rd.FieldCount - 1)
                    For i As Integer = 0 To rd.FieldCount - 1
                        nombres(i) = rd.GetName(i)
                    Next
                    filas = New List(Of Object())
                    While rd.Read()
                        Dim fila(rd.FieldCount - 1) As Object
                        For i As Integer = 0 To rd.FieldCount - 1
                            fila(i) = LeeValor(rd, i)
                        Next
                        filas.Add(fila)
                    End While
                    afectados = -1
                    Return True
                End Using
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' The value as the reader gives it, DBNull for NULL. A SQLite column declared BOOLEAN or BIT
    ''' (a Jet Yes/No field) comes back as Boolean whether it holds 1/0 or the text True/False,
    ''' as Jet reads 'True' written into a Yes/No field.
    ''' </summary>
    Private Function LeeValor(ByVal rd As DbDataReader, ByVal i As Integer) As Object
        If rd.IsDBNull(i) Then Return DBNull.Value
        If m_jet Then
            Dim tipo As String = rd.GetDataTypeName(i).ToUpperInvariant()
            If tipo.StartsWith("BOOL") OrElse tipo = "BIT" OrElse tipo = "YESNO" OrElse tipo = "LOGICAL" Then
                ' Mono.Data.Sqlite reads text stored in such a column as False, so text is read
                ' as text here; GetString refuses numeric storage, which GetValue then converts.
                Dim texto As String = Nothing
                Try
                    texto = rd.GetString(i)
                Catch ex As InvalidCastException
                End Try
                If texto Is Nothing Then Return rd.GetValue(i)
                texto = texto.Trim()
                Dim numero As Double
                If Double.TryParse(texto, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, numero) Then Return numero <> 0
                If String.Equals(texto, "True", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(texto, "False", StringComparison.OrdinalIgnoreCase) Then Return False
                Return texto
            End If
        End If
        Return rd.GetValue(i)
    End Function

    ''' <summary>Splits "key=value; key=value" into lower-case keys with trimmed values.</summary>
    Private Shared Function LeeCadena(ByVal cadena As String) As Dictionary(Of String, String)
        Dim claves As New Dictionary(Of String, String)
        For Each parte As String In cadena.Split(";"c)
            Dim igual As Integer = parte.IndexOf("="c)
            If igual > 0 Then
                claves(parte.Substring(0, igual).Trim().ToLowerInvariant()) = parte.Substring(igual + 1).Trim()
            End If
        Next
        Return claves
    End Function

    Private Shared Function Valor(ByVal claves As Dictionary(Of String, String), ByVal clave As String) As String
        If claves.ContainsKey(clave) Then Return claves(clave)
        Return ""
    End Function

End Class

''' <summary>ADO's error texts for the states the parts can reach.</summary>
Friend Module Errores
    Public Const Cerrado As String = "Operation is not allowed when the object is closed."
    Public Const Abierto As String = "Operation is not allowed when the object is open."
    Public Const SinFila As String = "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record."
    Public Const SinConexion As String = "The connection cannot be used to perform this operation. It is either closed or invalid in this context."
    Public Const SinCampo As String = "Item cannot be found in the collection corresponding to the requested name or ordinal."
End Module
