''' <summary>
''' Holds the logged-in user's id, names and role as shared state for the process; EsAdministrador
''' compares the role with "Administrador", ignoring case.
''' </summary>
Public NotInheritable Class Sesion

    Private Sub New()
    End Sub

    Public Shared Property UsuarioId As Integer
    Public Shared Property Nombre As String = ""
    Public Shared Property Usuario As String = ""
    Public Shared Property Rol As String = ""

    Public Shared ReadOnly Property EsAdministrador As Boolean
        Get
            Return String.Equals(Rol, "Administrador", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

End Class
