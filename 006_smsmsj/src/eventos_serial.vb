''' <summary>
''' Mono's SerialPort never raises DataReceived (on Windows a thread of the port raises it), so the
''' modem handlers would never see a +CME/+CMS answer. Under Mono one background thread per port
''' raises DataReceived, through the port's own OnDataReceived, for bytes that have lain unread and
''' unchanged for 3 s: the sender threads read the answers they wait for after 1 s (a read with
''' nothing to read blocks under Mono), the rest (e.g. the answer to a sent SMS) reaches the handler.
''' </summary>
Module eventos_serial
    Private vigilados As New List(Of SerialPort)

    Public Sub vigila_puerto(ByVal puerto As SerialPort)
        If Type.GetType("Mono.Runtime") Is Nothing Then Exit Sub
        SyncLock vigilados
            If vigilados.Contains(puerto) Then Exit Sub
            vigilados.Add(puerto)
        End SyncLock
        Dim hilo As New Thread(Sub() vigila(puerto))
        hilo.IsBackground = True
        hilo.Start()
    End Sub

    Private Sub vigila(ByVal puerto As SerialPort)
        Dim evento As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim args As Object = Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {SerialData.Chars}, Nothing)
        Dim desde As Date = Date.MaxValue
        Dim bytes, antes As Integer
        Do
            Try
                bytes = 0
                If puerto.IsOpen Then bytes = puerto.BytesToRead
                If bytes = 0 OrElse bytes <> antes Then
                    desde = Now
                ElseIf Now >= desde.AddMilliseconds(3000) Then
                    desde = Now
                    evento.Invoke(puerto, New Object() {args})
                End If
                antes = bytes
            Catch ex As Exception
                desde = Now
                Err.Clear()
            End Try
            Thread.Sleep(100)
        Loop
    End Sub
End Module
