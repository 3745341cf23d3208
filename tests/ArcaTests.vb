Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports ArcaSimulador

''' <summary>
''' ArcaFacturacionService against the stand-in of stubs/arca, started in this process on a free
''' loopback port, with a test certificate made by openssl as stubs/arca/README.md says.
''' </summary>
Public Class ArcaTests
    Implements IDisposable

    Private ReadOnly servidor As ServidorArca
    ''' <summary>
    ''' A fresh temp folder per instance, named from a hyphen-free GUID, holds the openssl output
    ''' and c.pfx. Instances never share files, and Dispose deletes the folder recursively.
    ''' </summary>
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "arca-prueba-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly servicio As ArcaFacturacionService

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own server, certificate
    ''' and service, and Dispose tears them down again.
    ''' </summary>
    Public Sub New()
        ' Binding to port 0 lets the OS pick an unused loopback port. The listener is stopped
        ' right after reading it so ServidorArca can bind that same port.
        Dim libre As New TcpListener(IPAddress.Loopback, 0)
        libre.Start()
        Dim puerto = DirectCast(libre.LocalEndpoint, IPEndPoint).Port
        libre.Stop()
        servidor = New ServidorArca(puerto)
        servidor.Iniciar()

        Directory.CreateDirectory(carpeta)
        ' Creates a self-signed RSA certificate valid for 2 days whose subject carries
        ' serialNumber=CUIT 20111111112, the same CUIT given to the config below. -nodes leaves
        ' k.pem unencrypted so the pkcs12 step can read it without a passphrase.
        Openssl("req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 2 -subj ""/CN=prueba/serialNumber=CUIT 20111111112""")
        ' Packs key and certificate into c.pfx with password "x", which must match
        ' CertificadoPassword below; the PBE and MAC algorithms are set explicitly instead of left
        ' to openssl's defaults.
        Openssl("pkcs12 -export -in c.pem -inkey k.pem -out c.pfx -passout pass:x -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        servicio = New ArcaFacturacionService(New ArcaConfig With {
            .Cuit = "20111111112", .PuntoVenta = 3, .CertificadoPfx = Path.Combine(carpeta, "c.pfx"), .CertificadoPassword = "x",
            .UrlWsaa = servidor.UrlWsaa, .UrlWsfe = servidor.UrlWsfe})
    End Sub

    Private Sub Openssl(argumentos As String)
        ' openssl runs without a shell, with carpeta as working directory, so the relative names
        ' k.pem, c.pem and c.pfx are read and written there.
        Using p = Process.Start(New ProcessStartInfo("openssl", argumentos) With {.UseShellExecute = False, .WorkingDirectory = carpeta, .RedirectStandardError = True})
            ' Reading stderr to the end before WaitForExit keeps the child from blocking on a full
            ' pipe.
            Dim salida = p.StandardError.ReadToEnd()
            p.WaitForExit()
            ' A non-zero exit aborts the constructor with the arguments and openssl's own message,
            ' so a failed certificate shows up here rather than inside the service.
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("openssl " & argumentos & ": " & salida)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        servidor.Detener()
        Directory.Delete(carpeta, True)
    End Sub

    <Fact>
    Public Sub UltimoNumeroYCaeAceptadoConSuSiguiente()
        Assert.Equal("AppServer: OK | DbServer: OK | AuthServer: OK", servicio.ProbarConexion())
        ' A freshly started server has issued nothing for type 6, so the last number is 0.
        Assert.Equal(0, servicio.ObtenerUltimoComprobante(6))
        Dim factura As New ArcaFacturaSolicitud With {.ImporteNeto = 100D, .ImporteIva = 21D, .ImporteTotal = 121D}
        Dim primera = servicio.SolicitarCAE(factura)
        ' The same request sent twice must get consecutive numbers 1 and 2, both "A", each with
        ' its own 14-digit CAE.
        Dim segunda = servicio.SolicitarCAE(factura)
        Assert.Equal({"A", "A"}, {primera.Resultado, segunda.Resultado})
        Assert.Equal({1, 2}, {primera.ComprobanteNumero, segunda.ComprobanteNumero})
        Assert.Matches("^\d{14}$", segunda.CAE)
        Assert.NotEqual(primera.CAE, segunda.CAE)
        Assert.Equal(2, servicio.ObtenerUltimoComprobante(6))
    End Sub

    <Fact>
    Public Sub CaeRechazadoPorSusTotales()
        ' 100 net + 21 IVA = 121, but 120 is sent as total, so the server answers "R".
        Dim r = servicio.SolicitarCAE(New ArcaFacturaSolicitud With {.ImporteNeto = 100D, .ImporteIva = 21D, .ImporteTotal = 120D})
        Assert.Equal("R", r.Resultado)
        Assert.Equal("", r.CAE)
        Assert.StartsWith("10048: ImpTotal 120.00", r.Observaciones)
        ' A rejected request does not consume a number: the last one stays 0.
        Assert.Equal(0, servicio.ObtenerUltimoComprobante(6))
    End Sub

    <Fact>
    Public Sub ConfigConservaLasDirecciones()
        ' This is the real config file path, so the previous bytes are kept and restored in
        ' Finally; Nothing in previo means the file did not exist and is deleted afterwards.
        Dim ruta = ArcaConfig.RutaArchivo()
        Dim previo = If(File.Exists(ruta), File.ReadAllBytes(ruta), Nothing)
        Try
            Dim cfg As New ArcaConfig With {.Cuit = "20111111112", .UrlWsaa = servidor.UrlWsaa, .UrlWsfe = servidor.UrlWsfe}
            cfg.Guardar()
            Dim leida = ArcaConfig.Cargar()
            Assert.Equal({servidor.UrlWsaa, servidor.UrlWsfe}, {leida.UrlWsaa, leida.UrlWsfe})
        Finally
            If previo Is Nothing Then File.Delete(ruta) Else File.WriteAllBytes(ruta, previo)
        End Try
    End Sub

End Class
