' Shared by the suite's test projects: prepares the databases and the settings files the programs
' read, with db/setup.sh, and gives the tests plain access to MariaDB to put rows and read them back.

' The programs keep their state in modules, so the tests of one assembly run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module Suite
    Public ReadOnly Raiz As String = BuscaRaiz()
    Public ReadOnly AppData As String = IO.Path.Combine(IO.Path.GetTempPath(), "tellatra_tests_" & Process.GetCurrentProcess().Id)

    Private Function BuscaRaiz() As String
        Dim dir As String = IO.Path.GetDirectoryName(New Uri(GetType(Suite).Assembly.CodeBase).LocalPath)
        Do Until IO.File.Exists(IO.Path.Combine(dir, "db", "setup.sh"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    ''' <summary>Runs db/setup.sh (clean databases, server.dll and receiber.dll) and points appdata at it.</summary>
    Public Sub Prepara(Optional ByVal lenguaje As String = "Español")
        Dim psi As New ProcessStartInfo("bash", """" & IO.Path.Combine(Raiz, "db", "setup.sh") & """ """ & AppData & """")
        psi.UseShellExecute = False
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("TELLATRA_LENGUAJE") = lenguaje
        Using p As Process = Process.Start(psi)
            Dim err As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("db/setup.sh: " & err)
        End Using
        Environment.SetEnvironmentVariable("appdata", AppData)
    End Sub

    Private Function Conexion(ByVal base As String) As MySqlConnection
        Dim cn As New MySqlConnection("Server=127.0.0.1;Port=3306;User ID=tellatra;Password=tellatra;Database=" & base)
        cn.Open()
        Return cn
    End Function

    ''' <summary>Runs a statement; values go as parameters @p0, @p1, ...</summary>
    Public Sub Ejecuta(ByVal sql As String, ParamArray valores() As Object)
        Using cn = Conexion("tellatra"), cmd As New MySqlCommand(sql, cn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows of a query, each as its fields' texts joined by '|'.</summary>
    Public Function Filas(ByVal sql As String, Optional ByVal base As String = "tellatra") As List(Of String)
        Dim lista As New List(Of String)
        Using cn = Conexion(base), cmd As New MySqlCommand(sql, cn), rd = cmd.ExecuteReader()
            While rd.Read()
                Dim campos(rd.FieldCount - 1) As String
                For i = 0 To rd.FieldCount - 1
                    campos(i) = Convert.ToString(rd.GetValue(i))
                Next
                lista.Add(String.Join("|", campos))
            End While
        End Using
        Return lista
    End Function

    ''' <summary>Waits up to the given seconds for a condition that a program's thread makes true.</summary>
    Public Function Espera(ByVal condicion As Func(Of Boolean), Optional ByVal segundos As Integer = 20) As Boolean
        Dim fin As Date = Now.AddSeconds(segundos)
        Do Until condicion()
            If Now > fin Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function
End Module
