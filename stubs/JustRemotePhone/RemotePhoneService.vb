' Stand-in for the remote-phone application's library (JustRemotePhone.RemotePhoneService), which
' 006_smsmsj's channel 7 creates with New and asks to send SMS through the phone. There is no phone
' here: each SMS it is asked to send is recorded as one line "number<TAB>text" (CR and LF written as
' \r and \n) in $appdata/tellatra/justremotephone.txt (the temp folder when appdata is not set).
' Only the members 006 calls: New(name), BeginConnect, Phone.SendSMS, BeginDisconnect.

Namespace RemotePhoneService
    Public Class Application
        Private conectado As Boolean

        Public Sub New(ByVal nombre As String)
            Me.Phone = New Phone(Me)
        End Sub

        Public ReadOnly Property Phone As Phone

        Public Sub BeginConnect(ByVal reconectar As Boolean)
            conectado = True
        End Sub

        Public Sub BeginDisconnect()
            conectado = False
        End Sub

        Friend ReadOnly Property Conectada As Boolean
            Get
                Return conectado
            End Get
        End Property
    End Class

    Public Class Phone
        Private ReadOnly aplicacion As Application

        Friend Sub New(ByVal aplicacion As Application)
            Me.aplicacion = aplicacion
        End Sub

        Public Sub SendSMS(ByVal numeros() As String, ByVal texto As String, ByVal id As Guid)
            If Not aplicacion.Conectada Then Throw New InvalidOperationException("Remote phone not connected")
            Dim carpeta As String = Environment.GetEnvironmentVariable("appdata")
            carpeta = If(String.IsNullOrEmpty(carpeta), Path.GetTempPath(), Path.Combine(carpeta, "tellatra"))
            Directory.CreateDirectory(carpeta)
            For Each numero As String In numeros
                File.AppendAllText(Path.Combine(carpeta, "justremotephone.txt"), numero & vbTab & texto.Replace(vbCr, "\r").Replace(vbLf, "\n") & vbLf)
            Next
        End Sub
    End Class
End Namespace
