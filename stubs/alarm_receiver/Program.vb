' Stand-in for an alarm receiver (the device whose serial output 005_Receiber reads): it writes
' frames to one end of a pty pair made by socat and shows what comes back on it.
'   mono alarm_receiver.exe <pty> <frame> [<frame> ...]
' A frame may hold \r, \n and \xHH (e.g. \x14 for Chr(20), \x13 for Chr(19)). After each frame it
' waits (ALARM_WAIT_MS, default 1500 ms) and prints "sent: ..." and "received: ...", bytes below
' 32 or above 126 shown as <HH>.

Module Program
    Private ReadOnly recibido As New List(Of Byte)

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: alarm_receiver <pty> <frame> [<frame> ...]")
            Return 2
        End If
        Dim espera As Integer = If(Environment.GetEnvironmentVariable("ALARM_WAIT_MS"), "1500")
        Dim linea As New FileStream(args(0), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
        Dim lector As New Threading.Thread(Sub() Lee(linea))
        lector.IsBackground = True
        lector.Start()
        For i = 1 To args.Length - 1
            Dim trama As Byte() = Text.Encoding.GetEncoding(28591).GetBytes(Regex.Unescape(args(i)))
            linea.Write(trama, 0, trama.Length)
            linea.Flush()
            Threading.Thread.Sleep(espera)
            SyncLock recibido
                Console.WriteLine("sent: " & Muestra(trama))
                Console.WriteLine("received: " & Muestra(recibido.ToArray()))
                recibido.Clear()
            End SyncLock
        Next
        Return 0
    End Function

    Private Sub Lee(ByVal linea As FileStream)
        Dim b(255) As Byte
        Do
            Dim n As Integer = linea.Read(b, 0, b.Length)
            If n <= 0 Then Exit Do
            SyncLock recibido
                recibido.AddRange(b.Take(n))
            End SyncLock
        Loop
    End Sub

    Private Function Muestra(ByVal bytes As Byte()) As String
        Dim sb As New Text.StringBuilder()
        For Each c In bytes
            If c < 32 Or c > 126 Then sb.Append("<" & c.ToString("X2") & ">") Else sb.Append(Chr(c))
        Next
        Return sb.ToString()
    End Function
End Module
