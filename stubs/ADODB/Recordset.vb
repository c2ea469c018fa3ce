' Stand-in for the ADO COM library (ADODB), handing on to MySqlConnector and Mono.Data.Sqlite.
' A Recordset reads the whole result of its query at Open and moves over it in memory.

Public Class Recordset

    Private m_conexion As Connection
    Private m_sql As String
    Private m_parametros As List(Of Parameter)
    Private m_nombres As String()
    Private m_filas As List(Of Object())
    Private m_pos As Integer
    Private m_abierto As Boolean
    Private ReadOnly m_fields As Fields

    Public Sub New()
        m_fields = New Fields(Me)
    End Sub

    ''' <summary>
    ''' Source is SQL text (with ActiveConnection a Connection) or a Command (which brings its own
    ''' connection and parameters). A statement that returns no rows is run and leaves the
    ''' Recordset closed, as in ADO.
    ''' </summary>
    Public Sub Open(Optional ByVal Source As Object = Nothing, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
        If m_abierto Then Throw New InvalidOperationException(Errores.Abierto)
        Dim afectados As Integer
        If TypeOf Source Is Command Then
            Dim cmd As Command = DirectCast(Source, Command)
            Dim cn As Connection = If(TypeOf ActiveConnection Is Connection, DirectCast(ActiveConnection, Connection), cmd.ActiveConnection)
            Carga(cn, cmd.CommandText, New List(Of Parameter)(cmd.Parameters.Lista), afectados)
        Else
            If Not TypeOf ActiveConnection Is Connection Then Throw New InvalidOperationException(Errores.SinConexion)
            Carga(DirectCast(ActiveConnection, Connection), CStr(Source), Nothing, afectados)
        End If
    End Sub

    ''' <summary>Runs the query and holds its rows; the Recordset opens only if rows came back.</summary>
    Friend Sub Carga(ByVal cn As Connection, ByVal sql As String, ByVal parametros As List(Of Parameter), ByRef afectados As Integer)
        If cn Is Nothing Then Throw New InvalidOperationException(Errores.SinConexion)
        Dim nombres As String() = Nothing
        Dim filas As List(Of Object()) = Nothing
        If cn.Ejecuta(sql, parametros, nombres, filas, afectados) Then
            m_conexion = cn
            m_sql = sql
            m_parametros = parametros
            m_nombres = nombres
            m_filas = filas
            m_pos = 0
            m_abierto = True
        End If
    End Sub

    ''' <summary>Runs the same query again and stands on its first row.</summary>
    Public Sub Requery(Optional ByVal Options As Integer = -1)
        If Not m_abierto Then Throw New InvalidOperationException(Errores.Cerrado)
        Dim nombres As String() = Nothing
        Dim filas As List(Of Object()) = Nothing
        Dim afectados As Integer
        If m_conexion.Ejecuta(m_sql, m_parametros, nombres, filas, afectados) Then
            m_nombres = nombres
            m_filas = filas
            m_pos = 0
        End If
    End Sub

    Public Sub Close()
        If Not m_abierto Then Throw New InvalidOperationException(Errores.Cerrado)
        m_abierto = False
        m_filas = Nothing
        m_nombres = Nothing
    End Sub

    Public ReadOnly Property State As Integer
        Get
            If m_abierto Then Return ObjectStateEnum.adStateOpen
            Return ObjectStateEnum.adStateClosed
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            If Not m_abierto Then Throw New InvalidOperationException(Errores.Cerrado)
            Return m_pos >= m_filas.Count
        End Get
    End Property

    Public Sub MoveFirst()
        If Not m_abierto Then Throw New InvalidOperationException(Errores.Cerrado)
        m_pos = 0
    End Sub

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException(Errores.SinFila)
        m_pos += 1
    End Sub

    ''' <summary>Only the empty filter (adFilterNone) is used by the parts; it changes nothing.</summary>
    Public Property Filter As Object = ""

    Public ReadOnly Property Fields As Fields
        Get
            Return m_fields
        End Get
    End Property

    ''' <summary>rs("x") and rs!x: the field by name or ordinal.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Return m_fields(Index)
        End Get
    End Property

    ''' <summary>
    ''' From the current row to the end: fields joined by ColumnDelimeter, each row ended by
    ''' RowDelimeter, NULL as NullExpr. Leaves the Recordset at EOF, as ADO does.
    ''' </summary>
    Public Function GetString(Optional ByVal StringFormat As StringFormatEnum = StringFormatEnum.adClipString, Optional ByVal NumRows As Integer = -1, Optional ByVal ColumnDelimeter As String = vbTab, Optional ByVal RowDelimeter As String = vbCr, Optional ByVal NullExpr As String = "") As String
        If Not m_abierto Then Throw New InvalidOperationException(Errores.Cerrado)
        Dim sb As New Text.StringBuilder()
        Dim n As Integer = 0
        While m_pos < m_filas.Count AndAlso (NumRows < 0 OrElse n < NumRows)
            Dim fila As Object() = m_filas(m_pos)
            For i As Integer = 0 To fila.Length - 1
                If i > 0 Then sb.Append(ColumnDelimeter)
                If TypeOf fila(i) Is DBNull Then sb.Append(NullExpr) Else sb.Append(fila(i).ToString())
            Next
            sb.Append(RowDelimeter)
            m_pos += 1
            n += 1
        End While
        Return sb.ToString()
    End Function

    Friend Function Ordinal(ByVal Index As Object) As Integer
        If Not m_abierto Then Throw New InvalidOperationException(Errores.Cerrado)
        If TypeOf Index Is String Then
            Dim nombre As String = DirectCast(Index, String)
            For i As Integer = 0 To m_nombres.Length - 1
                If String.Equals(m_nombres(i), nombre, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
        ElseIf Index IsNot Nothing AndAlso IsNumeric(Index) Then
            Dim i As Integer = CInt(Index)
            If i >= 0 AndAlso i < m_nombres.Length Then Return i
        End If
        Throw New IndexOutOfRangeException(Errores.SinCampo)
    End Function

    Friend Function ValorActual(ByVal ordinal As Integer) As Object
        ' Local copies, so a Requery from another thread swaps the rows without mixing them.
        Dim filas As List(Of Object()) = m_filas
        Dim pos As Integer = m_pos
        If Not m_abierto OrElse filas Is Nothing Then Throw New InvalidOperationException(Errores.Cerrado)
        If pos >= filas.Count Then Throw New InvalidOperationException(Errores.SinFila)
        Return filas(pos)(ordinal)
    End Function

End Class

''' <summary>ADO's class name for the Recordset; the parts create it with New RecordsetClass.</summary>
Public Class RecordsetClass
    Inherits Recordset
End Class

Public Class Fields

    Private ReadOnly m_rs As Recordset

    Friend Sub New(ByVal rs As Recordset)
        m_rs = rs
    End Sub

    ''' <summary>The field by name (any case) or by ordinal.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Field
        Get
            Return New Field(m_rs, m_rs.Ordinal(Index))
        End Get
    End Property

End Class

''' <summary>A column of the Recordset; Value reads the current row when asked.</summary>
Public Class Field

    Private ReadOnly m_rs As Recordset
    Private ReadOnly m_ordinal As Integer

    Friend Sub New(ByVal rs As Recordset, ByVal ordinal As Integer)
        m_rs = rs
        m_ordinal = ordinal
    End Sub

    ''' <summary>The value of the current row; DBNull.Value for NULL.</summary>
    Public ReadOnly Property Value As Object
        Get
            Return m_rs.ValorActual(m_ordinal)
        End Get
    End Property

    ' In ADO a Field stands for its Value (its default property), so "..." & rs!campo joins
    ' the value. These operators give the same for the parts that join fields into text.
    Public Shared Operator &(ByVal texto As String, ByVal campo As Field) As String
        Return texto & Convert.ToString(campo.Value)
    End Operator

    Public Shared Operator &(ByVal campo As Field, ByVal texto As String) As String
        Return Convert.ToString(campo.Value) & texto
    End Operator

End Class
