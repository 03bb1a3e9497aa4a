' Ejecuta actualizar.exe como lo hace la aplicación principal: updateversion.xml a su lado y
' actualizar.exe.config apuntando a un servidor HTTP en 127.0.0.1 con los archivos de stubs/.
Public Class ActualizarTests
    Implements IDisposable

    Private ReadOnly carpeta As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Binding to port 0 lets the OS pick a free loopback port, used both in the config and by the
    ''' HTTP server.
    ''' </summary>
    Private ReadOnly puerto As Integer = PuertoLibre()
    Private servidor As Process

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every run gets a fresh config and an "app"
    ''' request for version 1.0.0.
    ''' </summary>
    Public Sub New()
        File.WriteAllText(Path.Combine(carpeta, "actualizar.exe.config"),
            "<configuration><appSettings><add key=""servidor"" value=""http://127.0.0.1:" & puerto & "/"" /></appSettings></configuration>")
        File.WriteAllText(Path.Combine(carpeta, "updateversion.xml"), "<update><tipo>app</tipo><version>1.0.0</version></update>")
    End Sub

    <Fact>
    Public Sub DescargaDescomprimeYLimpia()
        Dim raiz = New DirectoryInfo(carpeta)
        ' Walks up from the build output until a folder holding stubs/ is found;
        ' stubs/update-server must contain apps/upgradeversion.xml and apps/downloadapps.xml.
        Do Until Directory.Exists(Path.Combine(raiz.FullName, "stubs"))
            raiz = raiz.Parent
        Loop
        servidor = Process.Start(New ProcessStartInfo("python3", $"-m http.server --bind 127.0.0.1 {puerto} --directory ""{raiz.FullName}/stubs/update-server""") With {.UseShellExecute = False})
        Dim espera = Stopwatch.StartNew()
        Do
            Try
                Using cliente As New TcpClient("127.0.0.1", puerto)
                End Using
                Exit Do
            Catch ex As SocketException When espera.ElapsedMilliseconds < 10000
                Threading.Thread.Sleep(100)
            End Try
        Loop

        Ejecutar()

        ' DemoApp.7z and leeme.txt come out of the downloaded zip, which is then deleted, and the
        ' request file is consumed.
        Assert.True(File.Exists(Path.Combine(carpeta, "DemoApp.7z")))
        Assert.True(File.Exists(Path.Combine(carpeta, "leeme.txt")))
        Assert.False(File.Exists(Path.Combine(carpeta, "update.zip")))
        Assert.False(File.Exists(Path.Combine(carpeta, "updateversion.xml")))
    End Sub

    <Fact>
    Public Sub SinServidorSaleSinDescargar()
        ' Nothing listens on the port, so the HEAD check fails and actualizar.exe exits before
        ' downloading.
        Ejecutar()

        Assert.False(File.Exists(Path.Combine(carpeta, "update.zip")))
        Assert.False(File.Exists(Path.Combine(carpeta, "DemoApp.7z")))
    End Sub

    ' actualizar.exe debe salir solo
    Private Sub Ejecutar()
        Dim inicio As New ProcessStartInfo("mono", "actualizar.exe") With {.WorkingDirectory = carpeta, .UseShellExecute = False}
        inicio.EnvironmentVariables("MONO_IOMAP") = "all"
        Using proceso = Process.Start(inicio)
            ' A false result after 60 seconds means actualizar.exe did not exit by itself.
            Assert.True(proceso.WaitForExit(60000))
        End Using
    End Sub

    Private Shared Function PuertoLibre() As Integer
        Dim escucha As New TcpListener(IPAddress.Loopback, 0)
        escucha.Start()
        PuertoLibre = CType(escucha.LocalEndpoint, IPEndPoint).Port
        escucha.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ?. skips the kill in the test that starts no server; File.Delete ignores files that are
        ' not there.
        servidor?.Kill()
        For Each archivo In {"DemoApp.7z", "leeme.txt", "updateversion.xml"}
            File.Delete(Path.Combine(carpeta, archivo))
        Next
    End Sub
End Class
