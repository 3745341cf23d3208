' Manages the single license row (Id=1) in LicenciaSistema: it seeds a trial row, reports the
' limit date and days left, and extends the limit when a renewal code checks out. Codes have three
' dash-separated parts: a fixed prefix, the limit date as a yyyyMMdd number XORed with ClaveXor in
' eight hex digits, and a CalcularFirma signature of that date.
Imports System.Text
Imports System.Security.Cryptography

Public NotInheritable Class LicenciaService

    Private Sub New()
    End Sub

    Private Const SecretoLicencia As String = "SECRETO_LICENCIA_PLACEHOLDER"
    Private Const DiasIniciales As Integer = 30
    Private Const ClaveXor As UInteger = &HE05A7113UI

    Public Const ContactoWhatsApp As String = "5491155550000"
    Public Const ContactoWhatsAppTexto As String = "11 5555 0000"
    Public Const ContactoEmail As String = "ventas@sistemas-vet.example"

    Public Shared Sub AsegurarLicenciaInicial()
        ' The count check stops repeated calls from adding a second row or resetting the trial
        ' limit.
        Dim n As Integer = Convert.ToInt32(BaseDatos.ObtenerValor("SELECT COUNT(*) FROM LicenciaSistema WHERE Id=1"))
        If n > 0 Then Exit Sub
        Dim hasta As Date = Date.Today.AddDays(DiasIniciales)
        BaseDatos.EjecutarSQL("INSERT INTO LicenciaSistema (Id, Clave, FechaLimite) VALUES (1, @Clave, @FechaLimite)",
                BaseDatos.Param("@Clave", "PRIBERA-PRUEBA"),
                BaseDatos.Param("@FechaLimite", hasta.ToString("yyyy-MM-dd")))
    End Sub

    Public Shared Function ObtenerEstado() As LicenciaEstado
        Dim dt = BaseDatos.ObtenerTabla("SELECT TOP 1 Clave, FechaLimite FROM LicenciaSistema WHERE Id=1")
        If dt.Rows.Count = 0 Then
            AsegurarLicenciaInicial()
            dt = BaseDatos.ObtenerTabla("SELECT TOP 1 Clave, FechaLimite FROM LicenciaSistema WHERE Id=1")
        End If
        Dim fecha As Date = Convert.ToDateTime(dt.Rows(0)("FechaLimite")).Date
        ' Both dates are day-only, so a limit ten days ahead gives 10, today gives 0, and an
        ' expired limit goes negative.
        Return New LicenciaEstado With {
            .Clave = Convert.ToString(dt.Rows(0)("Clave")),
            .FechaLimite = fecha,
            .DiasRestantes = CInt((fecha - Date.Today).TotalDays)
        }
    End Function

    Public Shared Function AplicarCodigo(codigo As String, ByRef mensaje As String) As Boolean
        Dim c As String = NormalizarCodigo(codigo)
        If c = "" Then
            mensaje = "Ingresá un código de renovación."
            Return False
        End If
        Dim partes = c.Split("-"c)
        ' The code is already uppercased with spaces removed, so a lowercase prefix passes, while
        ' extra dashes give more than three parts and are refused.
        If partes.Length <> 3 OrElse partes(0) <> "PRIBERA" Then
            mensaje = "El código no tiene el formato esperado."
            Return False
        End If

        Dim fecha As Date
        Dim valido As Boolean = False
        Try
            ' Non-hex text or a value past the UInteger range throws here, and the Catch leaves
            ' valido False so the plain-date form is still tried.
            Dim bin As UInteger = Convert.ToUInt32(partes(1), 16) Xor ClaveXor
            ' The decoded number must read as a real yyyyMMdd date, and the signature is
            ' recomputed from it, so an altered hex or signature part fails.
            If Date.TryParseExact(bin.ToString(), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) AndAlso partes(2) = CalcularFirma(fecha.ToString("yyyyMMdd")) Then
                valido = True
            End If
        Catch
        End Try
        ' Also accepted is a middle part that is the plain yyyyMMdd date, signed the same way.
        If Not valido AndAlso Date.TryParseExact(partes(1), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) AndAlso partes(2) = CalcularFirma(partes(1)) Then
            valido = True
        End If

        If Not valido Then
            mensaje = "El código no es válido."
            Return False
        End If
        ' A limit equal to today passes, and only earlier days are refused.
        If fecha.Date < Date.Today Then
            mensaje = "El código ya está vencido."
            Return False
        End If

        BaseDatos.EjecutarSQL("UPDATE LicenciaSistema SET Clave=@Clave, FechaLimite=@FechaLimite, UltimoCodigo=@Codigo, FechaActualizacion=CURRENT_TIMESTAMP WHERE Id=1",
                BaseDatos.Param("@Clave", "PRIBERA-ACTIVA"),
                BaseDatos.Param("@FechaLimite", fecha.ToString("yyyy-MM-dd")),
                BaseDatos.Param("@Codigo", c))
        mensaje = "Licencia activada hasta el " & fecha.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "."
        Return True
    End Function

    Public Shared Function GenerarCodigoRenovacion(fechaLimite As Date) As String
        Dim f As String = fechaLimite.ToString("yyyyMMdd")
        ' An eight-digit yyyyMMdd value fits in a UInteger, and X8 pads the result to eight
        ' uppercase hex digits, the form AplicarCodigo parses back.
        Dim hex As String = (UInteger.Parse(f) Xor ClaveXor).ToString("X8")
        Return "PRIBERA-" & hex & "-" & CalcularFirma(f)
    End Function

    Private Shared Function NormalizarCodigo(codigo As String) As String
        If codigo Is Nothing Then Return ""
        ' Uppercasing matters because the hex part and the signature are both produced in
        ' uppercase and compared by plain string equality.
        Return codigo.Trim().ToUpperInvariant().Replace(" ", "")
    End Function

    Private Shared Function CalcularFirma(fecha As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim bytes = sha.ComputeHash(Encoding.UTF8.GetBytes(SecretoLicencia & "|" & fecha))
            Dim sb As New System.Text.StringBuilder()
            ' Only the first six hash bytes are kept, giving a twelve-character signature.
            For i As Integer = 0 To 5
                sb.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:X2}", bytes(i)))
            Next
            Return sb.ToString()
        End Using
    End Function

End Class
