' ArcaSimulador: local stand-in for ARCA's WSAA and WSFEv1 (see ServidorArca.vb and README.md).
' Usage: mono ArcaSimulador.exe [port]   (default 8290; it listens on 127.0.0.1 only)
Module Programa
    Sub Main(args As String())
        Dim puerto = If(args.Length > 0, Integer.Parse(args(0)), 8290)
        Dim servidor As New ServidorArca(puerto)
        servidor.Iniciar()
        Console.WriteLine("ArcaSimulador (stand-in de ARCA, no emite CAE reales) escuchando en 127.0.0.1:" & puerto & ".")
        Console.WriteLine("Claves para arca.cfg:")
        Console.WriteLine("UrlWsaa=" & servidor.UrlWsaa)
        Console.WriteLine("UrlWsfe=" & servidor.UrlWsfe)
        Console.WriteLine("Ctrl+C termina.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
