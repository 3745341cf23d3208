' Defines a paint-message filter that forwards each WM_PAINT to TemaPribera, a settings class
' stored in arca.cfg, and a service that calls ARCA's WSAA and WSFE SOAP services. To request a
' CAE, the service first validates the settings, signs a login ticket request with the PFX
' certificate, and trades it at WSAA for a token and sign. It then asks WSFE for the last
' authorized number, submits the next number, and checks the reply for errors. No credentials are
' cached, so each public call makes a fresh WSAA login. The only state the service holds is the
' ArcaConfig it receives.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
''' <summary>
''' A holder of public fields with no behavior of its own; nothing in this class sets or reads them.
''' </summary>
Friend NotInheritable Class EstadoTema
    Public Explicito As Boolean
    Public Excluido As Boolean
    Public Aplicando As Boolean
    Public Normalizado As Boolean
    Public AppCambioTexto As Boolean
    Public IconoAgregado As Boolean
    Public PrefijoOculto As Boolean
    Public ForeOriginal As Color
    Public ImagenOriginal As Image
    Public ImagenTema As Image
End Class

''' <summary>
''' Once registered as a message filter, it sees messages taken from the thread's queue before they
''' are dispatched, and passes each paint message's window handle to TemaPribera.AlPintarControl.
''' </summary>
Friend NotInheritable Class FiltroTemaPribera
    Implements IMessageFilter

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' WM_PAINT
        If m.Msg = 15 Then
            TemaPribera.AlPintarControl(m.HWnd)
        End If
        ' Returning False lets every message, paint included, reach its control as usual;
        ' returning True would swallow it and the control would not repaint.
        Return False
    End Function
End Class

''' <summary>
''' Settings kept as Key=Value lines in a UTF-8 text file; Cargar reads them and Guardar rewrites
''' the whole file.
''' </summary>
Public Class ArcaConfig
    Public Property Ambiente As String = "HOMO" ' HOMO o PROD
    Public Property Cuit As String = ""
    Public Property PuntoVenta As Integer = 1
    Public Property CertificadoPfx As String = ""
    Public Property CertificadoPassword As String = ""
    ' Optional WSAA and WSFE addresses (keys UrlWsaa and UrlWsfe); empty keeps the ARCA ones of
    ' Ambiente.
    Public Property UrlWsaa As String = ""
    Public Property UrlWsfe As String = ""

    Public ReadOnly Property EsProduccion As Boolean
        Get
            ' The comparison ignores case, and any value other than PROD counts as homologation.
            Return Ambiente.Equals("PROD", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public Shared Function RutaArchivo() As String
        ' The file sits beside the executable, but the password in it is protected for the Windows
        ' user who saved it, so another user loading the same file gets an empty password.
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "arca.cfg")
    End Function

    Public Shared Function Cargar() As ArcaConfig
        Dim cfg As New ArcaConfig()
        Dim ruta = RutaArchivo()
        ' A missing file yields the defaults: HOMO, point of sale 1 and empty strings.
        If Not File.Exists(ruta) Then Return cfg

        For Each linea In File.ReadAllLines(ruta, System.Text.Encoding.UTF8)
            ' The line is split at its first '=', so a value may contain '='; for example
            ' "CertificadoPassword=abc==" keeps "abc==" with its base64 padding.
            If String.IsNullOrWhiteSpace(linea) OrElse Not linea.Contains("=") Then Continue For
            Dim idx = linea.IndexOf("="c)
            Dim clave = linea.Substring(0, idx).Trim()
            Dim valor As String = linea.Substring(idx + 1).Trim()
            ' Keys match without regard to case, unknown keys are ignored, and a repeated key
            ' keeps its last value.
            Select Case clave.ToUpperInvariant()
                Case "AMBIENTE" : cfg.Ambiente = If(valor.Equals("PROD", StringComparison.OrdinalIgnoreCase), "PROD", "HOMO")
                Case "CUIT" : cfg.Cuit = valor
                ' A property passed ByRef is copied back, so "PuntoVenta=abc" sets it to 0, which
                ' the check after the loop turns into 1.
                Case "PUNTOVENTA" : Integer.TryParse(valor, cfg.PuntoVenta)
                Case "CERTIFICADOPFX"
                    cfg.CertificadoPfx = valor
                Case "CERTIFICADOPASSWORD"
                    ' The stored text is base64 of user-protected bytes; if it cannot be decoded,
                    ' the password becomes empty.
                    cfg.CertificadoPassword = Desproteger(valor)
                Case "URLWSAA" : cfg.UrlWsaa = valor
                Case "URLWSFE" : cfg.UrlWsfe = valor
            End Select
        Next
        ' Zero or negative values fall back to 1, the same as the default.
        If cfg.PuntoVenta <= 0 Then cfg.PuntoVenta = 1
        Return cfg
    End Function

    ''' <summary>
    ''' The URL keys are written only when set, so after a reload they stay empty and the service
    ''' uses the default addresses for the Ambiente.
    ''' </summary>
    Public Sub Guardar()
        Dim lineas As New List(Of String)
        lineas.Add("Ambiente=" & If(EsProduccion, "PROD", "HOMO"))
        lineas.Add("CUIT=" & Cuit.Trim())
        lineas.Add("PuntoVenta=" & PuntoVenta.ToString())
        lineas.Add("CertificadoPfx=" & CertificadoPfx.Trim())
        lineas.Add("CertificadoPassword=" & Proteger(CertificadoPassword))
        If Not String.IsNullOrWhiteSpace(UrlWsaa) Then lineas.Add("UrlWsaa=" & UrlWsaa.Trim())
        If Not String.IsNullOrWhiteSpace(UrlWsfe) Then lineas.Add("UrlWsfe=" & UrlWsfe.Trim())
        File.WriteAllLines(RutaArchivo(), lineas.ToArray(), System.Text.Encoding.UTF8)
    End Sub

    Public Sub Validar()
        ' Checks run in order and the first failure throws; the CUIT only needs at least 10
        ' characters after trimming.
        If Cuit.Trim().Length < 10 Then Throw New InvalidOperationException("Cargá el CUIT emisor.")
        If PuntoVenta <= 0 Then Throw New InvalidOperationException("Cargá un punto de venta válido.")
        If String.IsNullOrWhiteSpace(CertificadoPfx) Then Throw New InvalidOperationException("Seleccioná el certificado PFX/P12.")
        If Not File.Exists(CertificadoPfx) Then Throw New FileNotFoundException("No se encontró el certificado PFX/P12.", CertificadoPfx)
    End Sub

    ''' <summary>
    ''' Protects the text with the Windows data protection API for the current user and no extra
    ''' entropy, then encodes it as base64 so it fits on one line; empty text stays empty.
    ''' </summary>
    Private Shared Function Proteger(texto As String) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(texto)
        Dim protegido = System.Security.Cryptography.ProtectedData.Protect(bytes, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
        Return Convert.ToBase64String(protegido)
    End Function

    ''' <summary>
    ''' Any failure, such as bad base64 or data protected by another user, returns "". The problem
    ''' then shows up when the certificate is opened with the wrong password.
    ''' </summary>
    Private Shared Function Desproteger(texto As String) As String
        If String.IsNullOrEmpty(texto) Then Return ""
        Try
            Dim bytes = Convert.FromBase64String(texto)
            Dim plano = System.Security.Cryptography.ProtectedData.Unprotect(bytes, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Return System.Text.Encoding.UTF8.GetString(plano)
        Catch
            Return ""
        End Try
    End Function

End Class

''' <summary>
''' Builds each SOAP request by joining strings and posts it through EnviarSoap. Replies are read by
''' element local name, so namespaces in the response do not matter.
''' </summary>
Public Class ArcaFacturacionService

    Private ReadOnly _cfg As ArcaConfig

    Public Sub New(cfg As ArcaConfig)
        _cfg = cfg
    End Sub

    ' =====================================================================
    '  CONEXION WSFE
    ' =====================================================================
    Public Function ProbarConexion() As String
        ' FEDummy needs no Auth block, so it tests whether the service can be reached without a
        ' certificate; a missing status node shows as empty.
        Dim bodyFEDummy = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ar=""http://ar.gov.afip.dif.FEV1/""><soapenv:Header/><soapenv:Body><ar:FEDummy/></soapenv:Body></soapenv:Envelope>"
        Dim xml = XDocument.Parse(EnviarSoap(UrlWsfe(), "http://ar.gov.afip.dif.FEV1/FEDummy", bodyFEDummy))
        Return "AppServer: " & ValorNodo(xml, "AppServer") & " | DbServer: " & ValorNodo(xml, "DbServer") & " | AuthServer: " & ValorNodo(xml, "AuthServer")
    End Function

    ''' <summary>
    ''' The public overload logs in on its own, while the private one lets SolicitarCAE use one
    ''' ticket for both of its WSFE calls.
    ''' </summary>
    Public Function ObtenerUltimoComprobante(cbteTipo As Integer) As Integer
        Return ObtenerUltimoComprobante(cbteTipo, ObtenerCredenciales())
    End Function

    Private Function ObtenerUltimoComprobante(cbteTipo As Integer, cred As ArcaCredenciales) As Integer
        Dim body = EnvelopeWsfe("<ar:FECompUltimoAutorizado>" & AuthXml(cred) &
                                "<ar:PtoVta>" & _cfg.PuntoVenta & "</ar:PtoVta><ar:CbteTipo>" & cbteTipo & "</ar:CbteTipo>" &
                                "</ar:FECompUltimoAutorizado>")
        Dim xml As XDocument = XDocument.Parse(EnviarSoap(UrlWsfe(), "http://ar.gov.afip.dif.FEV1/FECompUltimoAutorizado", body))
        ValidarErrores(xml)
        ' If CbteNro is missing, 0 is passed as the fallback, which would make the next number 1.
        Return Controles.ValorEntero(ValorNodo(xml, "CbteNro"), 0)
    End Function

    ''' <summary>
    ''' The number is computed here as last authorized plus one; for example, if the last was 41, 42
    ''' is sent as both CbteDesde and CbteHasta in a single record (CantReg 1), dated today.
    ''' </summary>
    Public Function SolicitarCAE(solicitud As ArcaFacturaSolicitud) As ArcaFacturaResultado
        Dim cred = ObtenerCredenciales()
        Dim ultimo = ObtenerUltimoComprobante(solicitud.ComprobanteTipo, cred)
        Dim nuevoNumero = ultimo + 1
        Dim fechaCbte = DateTime.Today.ToString("yyyyMMdd")
        Dim ivaXml = ""
        ' The Iva block is sent only when there is VAT; its single AlicIva uses the whole net
        ' amount as its base.
        If solicitud.ImporteIva > 0 Then
            ivaXml = "<ar:Iva><ar:AlicIva><ar:Id>5</ar:Id><ar:BaseImp>" &
                     FormatearImporte(solicitud.ImporteNeto) &
                     "</ar:BaseImp><ar:Importe>" &
                     FormatearImporte(solicitud.ImporteIva) &
                     "</ar:Importe></ar:AlicIva></ar:Iva>"
        End If
        ' Non-taxed, exempt and other-tax amounts are fixed at 0.00, and the currency is pesos at
        ' a rate of 1.00.
        Dim detalle = "<ar:FECAEDetRequest><ar:Concepto>" & solicitud.Concepto & "</ar:Concepto>" &
                      "<ar:DocTipo>" & solicitud.DocTipo & "</ar:DocTipo>" &
                      "<ar:DocNro>" & solicitud.DocNro & "</ar:DocNro>" &
                      "<ar:CbteDesde>" & nuevoNumero & "</ar:CbteDesde>" &
                      "<ar:CbteHasta>" & nuevoNumero & "</ar:CbteHasta>" &
                      "<ar:CbteFch>" & fechaCbte & "</ar:CbteFch>" &
                      "<ar:ImpTotal>" & FormatearImporte(solicitud.ImporteTotal) & "</ar:ImpTotal>" &
                      "<ar:ImpTotConc>0.00</ar:ImpTotConc>" &
                      "<ar:ImpNeto>" & FormatearImporte(solicitud.ImporteNeto) & "</ar:ImpNeto>" &
                      "<ar:ImpOpEx>0.00</ar:ImpOpEx>" &
                      "<ar:ImpTrib>0.00</ar:ImpTrib>" &
                      "<ar:ImpIVA>" & FormatearImporte(solicitud.ImporteIva) & "</ar:ImpIVA>" &
                      "<ar:MonId>PES</ar:MonId><ar:MonCotiz>1.00</ar:MonCotiz>" &
                      ivaXml &
                      "</ar:FECAEDetRequest>"
        Dim bodyStr = EnvelopeWsfe("<ar:FECAESolicitar>" & AuthXml(cred) &
                                   "<ar:FeCAEReq><ar:FeCabReq><ar:CantReg>1</ar:CantReg><ar:PtoVta>" & _cfg.PuntoVenta & "</ar:PtoVta><ar:CbteTipo>" & solicitud.ComprobanteTipo & "</ar:CbteTipo></ar:FeCabReq>" &
                                   "<ar:FeDetReq>" & detalle & "</ar:FeDetReq></ar:FeCAEReq>" &
                                   "</ar:FECAESolicitar>")
        Dim xml As XDocument = XDocument.Parse(EnviarSoap(UrlWsfe(), "http://ar.gov.afip.dif.FEV1/FECAESolicitar", bodyStr))
        ' Err entries throw before any result is built; with no errors, Resultado is returned
        ' exactly as received, so the caller must check its value.
        ValidarErrores(xml)
        Dim resultado As New ArcaFacturaResultado With {
            .Resultado = ValorNodo(xml, "Resultado"),
            .PuntoVenta = _cfg.PuntoVenta,
            .ComprobanteTipo = solicitud.ComprobanteTipo,
            .ComprobanteNumero = nuevoNumero,
            .CAE = ValorNodo(xml, "CAE"),
            .VencimientoCAE = ValorNodo(xml, "CAEFchVto")
        }
        ' Each Obs becomes "Code: Msg", joined with " | "; the result is an empty string when
        ' there are none.
        resultado.Observaciones = String.Join(" | ", xml.Descendants().Where(Function(n) n.Name.LocalName = "Obs").Select(Function(n) ValorNodo(n, "Code") & ": " & ValorNodo(n, "Msg")))
        Return resultado
    End Function

    ''' <summary>
    ''' Validar runs first, so missing settings or a missing certificate fail before any network
    ''' call.
    ''' </summary>
    Private Function ObtenerCredenciales() As ArcaCredenciales
        _cfg.Validar()
        ' uniqueId is the current Unix time in seconds, and the ticket is valid from 10 minutes
        ' before now to 10 minutes after, written with the local UTC offset (zzz, such as
        ' "-03:00").
        Dim loginRequest =
            "<?xml version=""1.0"" encoding=""UTF-8""?>" &
            "<loginTicketRequest version=""1.0"">" &
            "<header><uniqueId>" & DateTimeOffset.Now.ToUnixTimeSeconds().ToString() &
            "</uniqueId><generationTime>" & DateTime.Now.AddMinutes(-10).ToString("yyyy-MM-ddTHH:mm:sszzz") &
            "</generationTime><expirationTime>" & DateTime.Now.AddMinutes(10).ToString("yyyy-MM-ddTHH:mm:sszzz") &
            "</expirationTime></header><service>wsfe</service></loginTicketRequest>"
        Dim cms = FirmarCms(loginRequest)
        Dim soap = "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:wsaa=""http://wsaa.view.sua.dvadac.desein.afip.gov""><soapenv:Header/><soapenv:Body><wsaa:loginCms><wsaa:in0>" & cms & "</wsaa:in0></wsaa:loginCms></soapenv:Body></soapenv:Envelope>"
        ' The empty SOAP action makes EnviarSoap send no SOAPAction header to WSAA.
        Dim respuesta = EnviarSoap(UrlWsaa(), "", soap)
        ' loginCmsReturn carries an XML document as text, so it is parsed a second time to read
        ' token and sign.
        Dim loginXml = ValorNodo(XDocument.Parse(respuesta), "loginCmsReturn")
        If String.IsNullOrWhiteSpace(loginXml) Then Throw New InvalidOperationException("ARCA no devolvió credenciales WSAA.")
        Dim login = XDocument.Parse(loginXml)
        Return New ArcaCredenciales With {
            .Token = ValorNodo(login, "token"),
            .Sign = ValorNodo(login, "sign")
        }
    End Function

    ''' <summary>
    ''' The CMS is not detached (False), so the signed ticket request travels inside the signature.
    ''' The signer is named by issuer and serial, only the end certificate is included, and Using
    ''' disposes the certificate after signing.
    ''' </summary>
    Private Function FirmarCms(xml As String) As String
        Using cert = New Security.Cryptography.X509Certificates.X509Certificate2(_cfg.CertificadoPfx, _cfg.CertificadoPassword, Security.Cryptography.X509Certificates.X509KeyStorageFlags.MachineKeySet Or Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)
        If Not cert.HasPrivateKey Then Throw New InvalidOperationException("El certificado no tiene clave privada.")
        Dim contenido = New Security.Cryptography.Pkcs.ContentInfo(System.Text.Encoding.UTF8.GetBytes(xml))
        Dim signed = New Security.Cryptography.Pkcs.SignedCms(contenido, False)
        Dim signer = New Security.Cryptography.Pkcs.CmsSigner(Security.Cryptography.Pkcs.SubjectIdentifierType.IssuerAndSerialNumber, cert) With {
            .IncludeOption = Security.Cryptography.X509Certificates.X509IncludeOption.EndCertOnly
        }
        signed.ComputeSignature(signer)
        Return Convert.ToBase64String(signed.Encode())
        End Using
    End Function

    Private Function EnviarSoap(url As String, soapAction As String, body As String) As String
        ' This setting is process-wide and is set again on every call.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(body)
        Dim req = DirectCast(Net.WebRequest.Create(url), Net.HttpWebRequest)
        req.Method = "POST"
        req.ContentType = "text/xml; charset=utf-8"
        ' The SOAP action is sent inside double quotes, as SOAP 1.1 expects.
        If Not String.IsNullOrEmpty(soapAction) Then req.Headers.Add("SOAPAction", """" & soapAction & """")
        req.ContentLength = bytes.Length
        req.Timeout = 60000
        Using reqStream = req.GetRequestStream()
            reqStream.Write(bytes, 0, bytes.Length)
        End Using
        ' An HTTP error status makes GetResponse throw a WebException, so a fault sent with status
        ' 500 never reaches ValidarErrores.
        Using res = DirectCast(req.GetResponse(), Net.HttpWebResponse)
            Dim stream = res.GetResponseStream()
            If stream Is Nothing Then Throw New InvalidOperationException("ARCA no devolvió respuesta.")
            Using sr As New System.IO.StreamReader(stream)
                Return sr.ReadToEnd()
            End Using
        End Using
    End Function

    Private Function EnvelopeWsfe(contenido As String) As String
        Return "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:ar=""http://ar.gov.afip.dif.FEV1/""><soapenv:Header/><soapenv:Body>" & contenido & "</soapenv:Body></soapenv:Envelope>"
    End Function

    ''' <summary>
    ''' Token and sign are escaped for XML, and the CUIT is inserted trimmed.
    ''' </summary>
    Private Function AuthXml(cred As ArcaCredenciales) As String
        Return "<ar:Auth><ar:Token>" & Security.SecurityElement.Escape(cred.Token) & "</ar:Token><ar:Sign>" & Security.SecurityElement.Escape(cred.Sign) & "</ar:Sign><ar:Cuit>" & _cfg.Cuit.Trim() & "</ar:Cuit></ar:Auth>"
    End Function

    ''' <summary>
    ''' A configured address wins; otherwise the address depends on EsProduccion.
    ''' </summary>
    Private Function UrlWsaa() As String
        If Not String.IsNullOrWhiteSpace(_cfg.UrlWsaa) Then Return _cfg.UrlWsaa.Trim()
        Return If(_cfg.EsProduccion, "https://wsaa.afip.gov.ar/ws/services/LoginCms", "https://wsaahomo.afip.gov.ar/ws/services/LoginCms")
    End Function

    Private Function UrlWsfe() As String
        If Not String.IsNullOrWhiteSpace(_cfg.UrlWsfe) Then Return _cfg.UrlWsfe.Trim()
        Return If(_cfg.EsProduccion, "https://servicios1.afip.gov.ar/wsfev1/service.asmx", "https://wswhomo.afip.gov.ar/wsfev1/service.asmx")
    End Function

    ''' <summary>
    ''' Returns the first matching descendant in document order, whatever its namespace, or "" when
    ''' there is none.
    ''' </summary>
    Private Shared Function ValorNodo(xml As XContainer, nombre As String) As String
        Dim nodo = xml.Descendants().FirstOrDefault(Function(n) n.Name.LocalName = nombre)
        Return If(nodo Is Nothing, "", nodo.Value)
    End Function

    ''' <summary>
    ''' Each Err becomes "Code: Msg"; an entry with an empty Code starts with ":" and is dropped.
    ''' For example, Code 7 with Msg "x" gives "7: x" and throws, while Msg "x" alone gives ": x"
    ''' and is ignored.
    ''' </summary>
    Private Shared Sub ValidarErrores(xml As XDocument)
        Dim errores As List(Of String) = xml.Descendants().Where(Function(n) n.Name.LocalName = "Err").Select(Function(n) ValorNodo(n, "Code") & ": " & ValorNodo(n, "Msg")).ToList()
        Dim reales As List(Of String) = errores.Where(Function(s) Not s.StartsWith(":")).ToList()
        If reales.Count > 0 Then Throw New InvalidOperationException(String.Join(" | ", reales))
    End Sub

    ''' <summary>
    ''' Uses the invariant culture so the decimal point is always '.', with two decimals rounded
    ''' away from zero: 1234.5 gives "1234.50" and 2.345 gives "2.35".
    ''' </summary>
    Private Shared Function FormatearImporte(valor As Decimal) As String
        Return valor.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
