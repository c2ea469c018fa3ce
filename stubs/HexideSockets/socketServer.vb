' Stand-in for the HexideSockets library's socketServer, the TCP server 001's receivers
' (receiber_SIA, receiber_Zeus) use: a working server on System.Net.Sockets with the members and
' events they call. Each client gets a slot number 0 .. max-1 ("Sock"); text goes both ways as
' Latin-1, one char per byte. Events are raised on the server's own threads.

Public Class socketServer
    Public Event Connected(ByVal Sock As Integer, ByVal RemoteAddress As String)
    Public Event ConnectionRefused(ByVal Message As String)
    Public Event ConnectionError(ByVal Sock As Integer, ByVal Message As String)
    Public Event Disconnected(ByVal Sock As Integer)
    Public Event DisconnectError(ByVal Sock As Integer, ByVal Message As String)
    Public Event IncomingData(ByVal Sock As Integer, ByRef Data As String)
    Public Event IncomingDataError(ByVal Sock As Integer, ByVal Message As String)
    Public Event ListenError(ByVal Message As String)
    Public Event SendDataError(ByVal Sock As Integer, ByVal Message As String)

    Private Shared ReadOnly texto As Encoding = Encoding.GetEncoding(28591)
    Private escucha As TcpListener
    Private clientes() As TcpClient = New TcpClient() {}
    Private ReadOnly candado As New Object

    ''' <summary>True while the server is listening.</summary>
    Public ReadOnly Property status As Boolean
        Get
            Return escucha IsNot Nothing
        End Get
    End Property

    ''' <summary>Listens on the port (on every address when direccion is Nothing) for up to
    ''' maxConexiones clients at once; a bind failure raises ListenError.</summary>
    Public Sub Listen(ByVal maxConexiones As Integer, ByVal puerto As Integer, ByVal direccion As String)
        Try
            Dim ip As IPAddress = If(String.IsNullOrEmpty(direccion), IPAddress.Any, IPAddress.Parse(direccion))
            Dim l As New TcpListener(ip, puerto)
            ' As on Windows, the port can be taken again while closed connections linger.
            l.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            l.Start()
            SyncLock candado
                clientes = New TcpClient(maxConexiones - 1) {}
                escucha = l
            End SyncLock
            Dim hilo As New Thread(AddressOf acepta)
            hilo.IsBackground = True
            hilo.Start(l)
        Catch ex As Exception
            RaiseEvent ListenError(ex.Message)
        End Try
    End Sub

    ''' <summary>Stops listening; with cerrarClientes the connected clients are dropped too.</summary>
    Public Sub stopListen(ByVal cerrarClientes As Boolean)
        Dim l As TcpListener
        SyncLock candado
            l = escucha
            escucha = Nothing
        End SyncLock
        If l IsNot Nothing Then l.Stop()
        If cerrarClientes Then
            For i = 0 To clientes.Length - 1
                If clientes(i) IsNot Nothing Then Disconnect(i)
            Next
        End If
    End Sub

    Public Sub Send(ByVal Sock As Integer, ByVal Data As String)
        Try
            Dim c As TcpClient = clientes(Sock)
            If c Is Nothing Then Throw New InvalidOperationException("Socket " & Sock & " is not connected.")
            Dim bytes() As Byte = texto.GetBytes(Data)
            SyncLock c
                c.GetStream().Write(bytes, 0, bytes.Length)
            End SyncLock
        Catch ex As Exception
            RaiseEvent SendDataError(Sock, ex.Message)
        End Try
    End Sub

    Public Sub Disconnect(ByVal Sock As Integer)
        Try
            If suelta(Sock, Nothing) Then RaiseEvent Disconnected(Sock)
        Catch ex As Exception
            RaiseEvent DisconnectError(Sock, ex.Message)
        End Try
    End Sub

    ' Frees the slot (only if it still holds the given client, when one is given) and closes it.
    Private Function suelta(ByVal Sock As Integer, ByVal cual As TcpClient) As Boolean
        Dim c As TcpClient
        SyncLock candado
            c = clientes(Sock)
            If c Is Nothing OrElse (cual IsNot Nothing AndAlso c IsNot cual) Then Return False
            clientes(Sock) = Nothing
        End SyncLock
        c.Close()
        Return True
    End Function

    Private Sub acepta(ByVal l As Object)
        Dim escuchador As TcpListener = DirectCast(l, TcpListener)
        Do
            Dim c As TcpClient
            Try
                c = escuchador.AcceptTcpClient()
            Catch ex As Exception
                ' stopListen closes the listener; any other failure ends listening too.
                SyncLock candado
                    If escucha Is escuchador Then escucha = Nothing Else Return
                End SyncLock
                RaiseEvent ListenError(ex.Message)
                Return
            End Try
            Dim Sock As Integer = -1
            SyncLock candado
                For i = 0 To clientes.Length - 1
                    If clientes(i) Is Nothing Then clientes(i) = c : Sock = i : Exit For
                Next
            End SyncLock
            If Sock < 0 Then
                c.Close()
                RaiseEvent ConnectionRefused("Connection refused: all " & clientes.Length & " sockets in use.")
                Continue Do
            End If
            Try
                RaiseEvent Connected(Sock, CType(c.Client.RemoteEndPoint, IPEndPoint).Address.ToString)
                Dim hilo As New Thread(AddressOf recibe)
                hilo.IsBackground = True
                hilo.Start(New Object() {Sock, c})
            Catch ex As Exception
                suelta(Sock, c)
                RaiseEvent ConnectionError(Sock, ex.Message)
            End Try
        Loop
    End Sub

    Private Sub recibe(ByVal par As Object)
        Dim Sock As Integer = CInt(par(0))
        Dim c As TcpClient = DirectCast(par(1), TcpClient)
        Dim buf(4095) As Byte
        Try
            Dim n As Integer = c.GetStream().Read(buf, 0, buf.Length)
            Do While n > 0
                Dim Data As String = texto.GetString(buf, 0, n)
                RaiseEvent IncomingData(Sock, Data)
                n = c.GetStream().Read(buf, 0, buf.Length)
            Loop
        Catch ex As Exception
            ' A client closed by Disconnect ends its read here without an error.
            If clientes(Sock) Is c Then RaiseEvent IncomingDataError(Sock, ex.Message)
        End Try
        If suelta(Sock, c) Then RaiseEvent Disconnected(Sock)
    End Sub
End Class
