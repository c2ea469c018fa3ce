' Stand-in for the ADO COM library (ADODB), handing on to MySqlConnector and Mono.Data.Sqlite.
' A Command holds SQL text with ? markers and the parameters bound to them in order.

Public Class Command

    Private ReadOnly m_parametros As New Parameters()

    Public Property ActiveConnection As Connection

    Public Property CommandText As String = ""

    Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdUnknown

    Public ReadOnly Property Parameters As Parameters
        Get
            Return m_parametros
        End Get
    End Property

    Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = DataTypeEnum.adEmpty, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
        Return New Parameter(Name, Type, Direction, Size, Value)
    End Function

    ''' <summary>
    ''' Runs the text with its parameters. A query that returns rows gives an open Recordset;
    ''' otherwise a closed one, with RecordsAffected set.
    ''' </summary>
    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByRef Parameters As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
        Dim rs As New Recordset
        Dim afectados As Integer
        rs.Carga(ActiveConnection, CommandText, New List(Of Parameter)(m_parametros.Lista), afectados)
        RecordsAffected = afectados
        Return rs
    End Function

End Class

Public Class Parameters

    Friend ReadOnly Lista As New List(Of Parameter)

    Public Sub Append(ByVal [Object] As Object)
        Lista.Add(DirectCast([Object], Parameter))
    End Sub

End Class

Public Class Parameter

    Private ReadOnly m_tipo As DataTypeEnum
    Private ReadOnly m_valor As Object

    Friend Sub New(ByVal nombre As String, ByVal tipo As DataTypeEnum, ByVal direccion As ParameterDirectionEnum, ByVal tamano As Integer, ByVal valor As Object)
        m_tipo = tipo
        m_valor = valor
    End Sub

    ''' <summary>The value coerced to the declared type, as ADO does when it binds it.</summary>
    Friend Function ValorBase() As Object
        If m_valor Is Nothing OrElse TypeOf m_valor Is DBNull Then Return DBNull.Value
        Select Case m_tipo
            Case DataTypeEnum.adDouble
                Return CDbl(m_valor)
            Case DataTypeEnum.adVarChar, DataTypeEnum.adVarWChar, DataTypeEnum.adLongVarWChar
                Return CStr(m_valor)
            Case Else
                Return m_valor
        End Select
    End Function

End Class
