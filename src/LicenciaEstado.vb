''' <summary>
''' Holds a license key and an expiry date. The license counts as valid through the whole expiry
''' day, and one fixed key, compared ignoring case, marks a trial.
''' </summary>
Public Class LicenciaEstado
    Public Property Clave As String
    Public Property FechaLimite As Date
    Public Property DiasRestantes As Integer

    Public ReadOnly Property EstaVigente As Boolean
        Get
            Return FechaLimite.Date >= Date.Today
        End Get
    End Property

    Public ReadOnly Property EsPrueba As Boolean
        Get
            Return String.Equals(Clave, "PRIBERA-PRUEBA", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property
End Class
