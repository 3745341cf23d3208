''' <summary>
''' Plain data classes: a request with voucher type, concept, document type and number and three
''' amounts, preset to the defaults shown; a result with the assigned numbers and codes; and a token
''' and sign pair visible only inside the assembly.
''' </summary>
Public Class ArcaFacturaSolicitud
    Public Property ComprobanteTipo As Integer = 6
    Public Property Concepto As Integer = 1
    Public Property DocTipo As Integer = 99
    Public Property DocNro As Long = 0
    Public Property ImporteNeto As Decimal = 0D
    Public Property ImporteIva As Decimal = 0D
    Public Property ImporteTotal As Decimal = 0D
End Class

Public Class ArcaFacturaResultado
    Public Property Resultado As String
    Public Property PuntoVenta As Integer
    Public Property ComprobanteTipo As Integer
    Public Property ComprobanteNumero As Integer
    Public Property CAE As String
    ''' <summary>
    ''' VencimientoCAE is stored as text, so any date parsing is left to whoever reads it.
    ''' </summary>
    Public Property VencimientoCAE As String
    Public Property Observaciones As String
End Class

Friend Class ArcaCredenciales
    Public Property Token As String
    Public Property Sign As String
End Class
