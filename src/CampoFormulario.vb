''' <summary>
''' Define un campo de formulario. El FormularioBase usa esta definición para generar
''' automáticamente la tabla, el diseñador de campos y la grilla de captura de datos.
''' </summary>
Public Class CampoFormulario
    Public Property Nombre As String
    Public Property Etiqueta As String
    Public Property Tipo As TipoCampo
    Public Property Requerido As Boolean
    Public Property Opciones As DataTable
    Public Property PermiteVacio As Boolean = True
    Public Property Alto As Integer = 28

    ''' <summary>Nombre de una casilla (Check) de este mismo formulario.
    ''' Si se indica, este campo queda controlado por la marca de esa casilla: cuando la
    ''' casilla está en <c>HabilitadoCuandoCheck</c> el campo se habilita (y se vuelve
    ''' obligatorio si además lo controla <c>RequeridoPorCheck</c>); en caso contrario se
    ''' inhabilita. Vacío = siempre habilitado y no obligatorio.</summary>
    Public Property HabilitadoPorCheck As String
    Public Property HabilitadoCuandoCheck As Boolean = True

    ''' <summary>Nombre de una casilla que controla si este campo es obligatorio; si se
    ''' indica, el campo es obligatorio únicamente cuando la casilla coincide con
    ''' <c>RequeridoCuandoCheck</c>. Vacío = se usa el flag fijo <c>Requerido</c>.</summary>
    Public Property RequeridoPorCheck As String
    Public Property RequeridoCuandoCheck As Boolean = True

    ''' <summary>Si está marcado, el campo es visible y se conserva en la grilla de captura,
    ''' pero no se puede editar y no se guarda: queda solo para referencia (por ejemplo, un
    ''' aviso) que el usuario puede ver al usar el formulario.</summary>
    Public Property SoloLectura As Boolean = False

    ''' <summary>Si está marcado, el campo ocupa toda la fila: su control se extiende desde el
    ''' borde izquierdo de la grilla de captura hasta el derecho, en vez de convivir con otro
    ''' campo en la misma fila.</summary>
    Public Property OcupaFila As Boolean = False

    Public Sub New(nombre As String, etiqueta As String, tipo As TipoCampo, Optional requerido As Boolean = False)
        Me.Nombre = nombre
        Me.Etiqueta = etiqueta
        Me.Tipo = tipo
        Me.Requerido = requerido
    End Sub
End Class

''' <summary>Clase de control que frmEdicion dibuja para cada campo.</summary>
Public Enum TipoCampo
    Texto
    Multilinea
    Entero
    DecimalNumero
    Password
    Combo
    FechaHora
    Check
    Imagen
    Seccion
    Ayuda
End Enum
