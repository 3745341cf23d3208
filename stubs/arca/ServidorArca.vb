' ArcaSimulador: a local stand-in for ARCA's WSAA (loginCms) and WSFEv1 (FEDummy,
' FECompUltimoAutorizado, FECAESolicitar), for trying JalnoLin's ARCA dialog on this machine.
' It is NOT ARCA: its CAEs are worthless. It answers from each request (signature, ticket,
' numbering, totals) and keeps its tickets and last numbers in memory only while it runs.
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class ServidorArca

    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Shared ReadOnly NsWsaa As XNamespace = "http://wsaa.view.sua.dvadac.desein.afip.gov"
    Private Shared ReadOnly NsFe As XNamespace = "http://ar.gov.afip.dif.FEV1/"

    Private Class Ticket
        Public Sign As String
        Public Cuit As String
        Public Vence As DateTimeOffset
    End Class

    Private ReadOnly _oyente As New HttpListener()
    Private ReadOnly _puerto As Integer
    Private _detenido As Boolean
    ' Issued tickets by token, and the last authorized number by "cuit|ptoVta|cbteTipo".
    Private ReadOnly _tickets As New Dictionary(Of String, Ticket)
    Private ReadOnly _ultimos As New Dictionary(Of String, Integer)

    Public Sub New(puerto As Integer)
        _puerto = puerto
        _oyente.Prefixes.Add("http://127.0.0.1:" & puerto & "/")
    End Sub

    Public ReadOnly Property UrlWsaa As String
        Get
            Return "http://127.0.0.1:" & _puerto & "/ws/services/LoginCms"
        End Get
    End Property

    Public ReadOnly Property UrlWsfe As String
        Get
            Return "http://127.0.0.1:" & _puerto & "/wsfev1/service.asmx"
        End Get
    End Property

    ''' <summary>Starts listening and serves requests one at a time on a background thread.</summary>
    Public Sub Iniciar()
        _oyente.Start()
        Dim hilo As New Thread(AddressOf Atender) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Sub Detener()
        ' Mono's HttpListener still reports IsListening after Close, hence the own flag.
        _detenido = True
        _oyente.Close()
    End Sub

    Private Sub Atender()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = _oyente.GetContext()
            Catch When _detenido
                Return
            End Try
            Responder(ctx)
        Loop
    End Sub

    Private Sub Responder(ctx As HttpListenerContext)
        Dim estado = 200
        Dim nombre = "?"
        Dim respuesta As XElement
        Try
            Dim texto As String
            Using lector As New IO.StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                texto = lector.ReadToEnd()
            End Using
            Dim operacion = XDocument.Parse(texto).Root.Element(Soap + "Body").Elements().First()
            nombre = operacion.Name.LocalName
            Dim ruta = ctx.Request.Url.AbsolutePath
            If ruta.EndsWith("/LoginCms", StringComparison.OrdinalIgnoreCase) AndAlso operacion.Name = NsWsaa + "loginCms" Then
                respuesta = LoginCms(operacion)
            ElseIf ruta.EndsWith("/service.asmx", StringComparison.OrdinalIgnoreCase) AndAlso operacion.Name = NsFe + "FEDummy" Then
                ' FEDummy always answers OK for AppServer, DbServer and AuthServer without
                ' checking anything, whereas ARCA's FEDummy reports the actual state of its
                ' servers.
                respuesta = New XElement(NsFe + "FEDummyResponse", New XElement(NsFe + "FEDummyResult",
                    New XElement(NsFe + "AppServer", "OK"), New XElement(NsFe + "DbServer", "OK"), New XElement(NsFe + "AuthServer", "OK")))
            ElseIf ruta.EndsWith("/service.asmx", StringComparison.OrdinalIgnoreCase) AndAlso operacion.Name = NsFe + "FECompUltimoAutorizado" Then
                respuesta = UltimoAutorizado(operacion)
            ElseIf ruta.EndsWith("/service.asmx", StringComparison.OrdinalIgnoreCase) AndAlso operacion.Name = NsFe + "FECAESolicitar" Then
                respuesta = CaeSolicitar(operacion)
            Else
                Throw New InvalidOperationException("No se atiende " & operacion.Name.ToString() & " en " & ruta & ".")
            End If
        Catch ex As Exception
            estado = 500
            respuesta = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", ex.Message))
        End Try
        Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") & " " & nombre & " -> " & If(estado = 200, Resumen(respuesta), "fault: " & respuesta.Element("faultstring").Value))

        Dim sobre As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName), New XElement(Soap + "Body", respuesta))
        Dim bytes = New UTF8Encoding(False).GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & sobre.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = estado
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    ' ---------------------------------------------------------------- WSAA
    Private Function LoginCms(operacion As XElement) As XElement
        Dim cms As New SignedCms()
        cms.Decode(Convert.FromBase64String(CStr(operacion.Element(NsWsaa + "in0"))))
        ' Signature only: a test certificate is self-signed, not issued by ARCA's CA.
        cms.CheckSignature(True)
        Dim pedido = XDocument.Parse(Encoding.UTF8.GetString(cms.ContentInfo.Content)).Root
        If pedido.Name.LocalName <> "loginTicketRequest" Then Throw New InvalidOperationException("El CMS no contiene un loginTicketRequest.")
        ' ARCA's WSAA issues tickets for many services, but this stub refuses any service other
        ' than wsfe.
        If CStr(pedido.Element("service")) <> "wsfe" Then Throw New InvalidOperationException("Servicio no habilitado: '" & CStr(pedido.Element("service")) & "' (solo wsfe).")
        Dim cabecera = pedido.Element("header")
        Dim desde = DateTimeOffset.Parse(CStr(cabecera.Element("generationTime")), CultureInfo.InvariantCulture)
        Dim hasta = DateTimeOffset.Parse(CStr(cabecera.Element("expirationTime")), CultureInfo.InvariantCulture)
        Dim ahora = DateTimeOffset.Now
        If ahora < desde OrElse ahora > hasta Then Throw New InvalidOperationException("El pedido está fuera de su ventana generationTime / expirationTime.")
        Dim firmante = cms.SignerInfos(0).Certificate.Subject
        Dim cuit = Regex.Match(firmante, "CUIT\s*(\d{11})")
        If Not cuit.Success Then Throw New InvalidOperationException("El certificado no lleva 'serialNumber=CUIT nnnnnnnnnnn' en su sujeto: " & firmante)

        ' A new token and sign are issued on every valid loginCms, even when an earlier ticket for
        ' the same certificate and service has not expired yet; ARCA's WSAA refuses such a request
        ' until the existing ticket runs out.
        Dim token = Azar(96)
        Dim ticket As New Ticket With {.Sign = Azar(32), .Cuit = cuit.Groups(1).Value, .Vence = ahora.AddHours(12)}
        _tickets(token) = ticket
        Dim respuestaTicket As New XElement("loginTicketResponse", New XAttribute("version", "1.0"),
            New XElement("header",
                New XElement("source", "CN=ArcaSimulador"),
                New XElement("destination", firmante),
                New XElement("uniqueId", ahora.ToUnixTimeSeconds()),
                New XElement("generationTime", ahora.ToString("yyyy-MM-ddTHH:mm:ss.fffzzz", CultureInfo.InvariantCulture)),
                New XElement("expirationTime", ticket.Vence.ToString("yyyy-MM-ddTHH:mm:ss.fffzzz", CultureInfo.InvariantCulture))),
            New XElement("credentials", New XElement("token", token), New XElement("sign", ticket.Sign)))
        ' The ticket travels as text, so XLinq escapes it inside loginCmsReturn.
        Return New XElement(NsWsaa + "loginCmsResponse", New XAttribute(XNamespace.Xmlns + "ns1", NsWsaa.NamespaceName),
            New XElement("loginCmsReturn", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbLf & respuestaTicket.ToString(SaveOptions.DisableFormatting)))
    End Function

    ' ---------------------------------------------------------------- WSFEv1
    ''' <summary>The Errors block for a bad Auth, or Nothing when token, sign and CUIT are the ones issued.</summary>
    Private Function ErroresAuth(operacion As XElement, ByRef cuit As String) As XElement
        Dim auth = operacion.Element(NsFe + "Auth")
        Dim ticket As Ticket = Nothing
        If auth Is Nothing OrElse Not _tickets.TryGetValue(If(CStr(auth.Element(NsFe + "Token")), ""), ticket) OrElse ticket.Sign <> CStr(auth.Element(NsFe + "Sign")) Then
            Return Errores(600, "ValidacionDeToken: No validaron las firmas digitales (token o sign no emitidos por este WSAA).")
        End If
        If ticket.Vence < DateTimeOffset.Now Then Return Errores(600, "ValidacionDeToken: el token venció.")
        cuit = CStr(auth.Element(NsFe + "Cuit"))
        If cuit <> ticket.Cuit Then Return Errores(601, "CUIT representada " & cuit & " no incluida en el token (emitido para " & ticket.Cuit & ").")
        Return Nothing
    End Function

    Private Function UltimoAutorizado(operacion As XElement) As XElement
        Dim resultado As New XElement(NsFe + "FECompUltimoAutorizadoResult")
        Dim cuit As String = Nothing
        Dim errores = ErroresAuth(operacion, cuit)
        If errores IsNot Nothing Then
            resultado.Add(errores)
        Else
            Dim ptoVta = Entero(operacion, "PtoVta"), tipo = Entero(operacion, "CbteTipo")
            resultado.Add(New XElement(NsFe + "PtoVta", ptoVta), New XElement(NsFe + "CbteTipo", tipo), New XElement(NsFe + "CbteNro", Ultimo(cuit & "|" & ptoVta & "|" & tipo)))
        End If
        Return New XElement(NsFe + "FECompUltimoAutorizadoResponse", resultado)
    End Function

    Private Function CaeSolicitar(operacion As XElement) As XElement
        Dim resultado As New XElement(NsFe + "FECAESolicitarResult")
        Dim respuesta As New XElement(NsFe + "FECAESolicitarResponse", resultado)
        Dim cuit As String = Nothing
        Dim errores = ErroresAuth(operacion, cuit)
        If errores IsNot Nothing Then
            resultado.Add(errores)
            Return respuesta
        End If
        Dim pedido = operacion.Element(NsFe + "FeCAEReq")
        Dim cabecera = pedido.Element(NsFe + "FeCabReq")
        Dim ptoVta = Entero(cabecera, "PtoVta"), tipo = Entero(cabecera, "CbteTipo")
        Dim clave = cuit & "|" & ptoVta & "|" & tipo
        Dim detalles As New XElement(NsFe + "FeDetResp")
        Dim aprobados = 0, cantidad = 0
        For Each det In pedido.Element(NsFe + "FeDetReq").Elements(NsFe + "FECAEDetRequest")
            cantidad += 1
            Dim siguiente = Ultimo(clave) + 1
            Dim obs As New List(Of XElement)
            ' Only two things are checked per detail here. Numbering must be exactly the next
            ' number, with CbteDesde equal to CbteHasta, and ImpTotal must equal the sum of its
            ' parts. ARCA also validates the point of sale's enablement, document types, the VAT
            ' breakdown, dates and many other fields, and accepts number ranges in some cases. So
            ' a request approved here can still be rejected by ARCA.
            If Entero(det, "CbteDesde") <> siguiente OrElse Entero(det, "CbteHasta") <> siguiente Then
                obs.Add(Observacion(10016, "CbteDesde y CbteHasta deben ser el próximo número a autorizar: " & siguiente & "."))
            End If
            Dim suma = Importe(det, "ImpTotConc") + Importe(det, "ImpNeto") + Importe(det, "ImpOpEx") + Importe(det, "ImpTrib") + Importe(det, "ImpIVA")
            If Importe(det, "ImpTotal") <> suma Then
                obs.Add(Observacion(10048, "ImpTotal " & Importe(det, "ImpTotal").ToString(CultureInfo.InvariantCulture) & " debe ser igual a ImpTotConc + ImpNeto + ImpOpEx + ImpTrib + ImpIVA = " & suma.ToString(CultureInfo.InvariantCulture) & "."))
            End If
            Dim fila As New XElement(NsFe + "FECAEDetResponse",
                From campo In {"Concepto", "DocTipo", "DocNro", "CbteDesde", "CbteHasta", "CbteFch"}
                Select New XElement(NsFe + campo, CStr(det.Element(NsFe + campo))))
            If obs.Count = 0 Then
                _ultimos(clave) = siguiente
                aprobados += 1
                Dim fecha = DateTime.ParseExact(CStr(det.Element(NsFe + "CbteFch")), "yyyyMMdd", CultureInfo.InvariantCulture)
                fila.Add(New XElement(NsFe + "Resultado", "A"),
                         New XElement(NsFe + "CAE", Azar14()),
                         New XElement(NsFe + "CAEFchVto", fecha.AddDays(10).ToString("yyyyMMdd", CultureInfo.InvariantCulture)))
            Else
                fila.Add(New XElement(NsFe + "Resultado", "R"), New XElement(NsFe + "Observaciones", obs),
                         New XElement(NsFe + "CAE", ""), New XElement(NsFe + "CAEFchVto", ""))
            End If
            detalles.Add(fila)
        Next
        ' The client reads the first Resultado, so the header's goes before the details'.
        resultado.Add(New XElement(NsFe + "FeCabResp",
                          New XElement(NsFe + "Cuit", cuit), New XElement(NsFe + "PtoVta", ptoVta), New XElement(NsFe + "CbteTipo", tipo),
                          New XElement(NsFe + "FchProceso", DateTime.Now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)),
                          New XElement(NsFe + "CantReg", cantidad),
                          New XElement(NsFe + "Resultado", If(aprobados = cantidad, "A", If(aprobados = 0, "R", "P"))),
                          New XElement(NsFe + "Reproceso", "N")),
                      detalles)
        Return respuesta
    End Function

    Private Function Ultimo(clave As String) As Integer
        Dim numero = 0
        _ultimos.TryGetValue(clave, numero)
        Return numero
    End Function

    Private Shared Function Errores(codigo As Integer, mensaje As String) As XElement
        Return New XElement(NsFe + "Errors", New XElement(NsFe + "Err", New XElement(NsFe + "Code", codigo), New XElement(NsFe + "Msg", mensaje)))
    End Function

    Private Shared Function Observacion(codigo As Integer, mensaje As String) As XElement
        Return New XElement(NsFe + "Obs", New XElement(NsFe + "Code", codigo), New XElement(NsFe + "Msg", mensaje))
    End Function

    Private Shared Function Entero(padre As XElement, campo As String) As Integer
        Return Integer.Parse(Texto(padre, campo), CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Importe(padre As XElement, campo As String) As Decimal
        Return Decimal.Parse(Texto(padre, campo), NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Texto(padre As XElement, campo As String) As String
        Dim nodo = padre.Element(NsFe + campo)
        If nodo Is Nothing Then Throw New InvalidOperationException("Falta " & campo & " en " & padre.Name.LocalName & ".")
        Return nodo.Value.Trim()
    End Function

    Private Shared Function Azar(cantidad As Integer) As String
        Dim bytes(cantidad - 1) As Byte
        Using generador = RandomNumberGenerator.Create()
            generador.GetBytes(bytes)
        End Using
        Return Convert.ToBase64String(bytes)
    End Function

    Private Shared Function Azar14() As String
        Dim bytes(13) As Byte
        Using generador = RandomNumberGenerator.Create()
            generador.GetBytes(bytes)
        End Using
        Return String.Concat(bytes.Select(Function(b) (b Mod 10).ToString(CultureInfo.InvariantCulture)))
    End Function

    Private Shared Function Resumen(respuesta As XElement) As String
        Dim partes = respuesta.Descendants().Where(Function(n) Not n.HasElements AndAlso n.Name.LocalName <> "loginCmsReturn").
            Select(Function(n) n.Name.LocalName & "=" & n.Value)
        Return If(respuesta.Name.LocalName = "loginCmsResponse", "ticket emitido", String.Join(" ", partes))
    End Function
End Class
