Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Partial Public Class frmVentaPos
    Inherits System.Windows.Forms.Form

    Public Event VentaRegistrada As VentaRegistradaEventHandler

    ' ════════════ Estado interno ════════════
    Private ReadOnly _productos As New List(Of ProdPos)
    Private _acBuscar As BuscadorPalabras
    Private ReadOnly _carrito As New List(Of ItemPos)
    Private _manualSeq As Integer = 0
    ' IDs de los productos "especiales" de uso interno.
    Private _prodVariosId As Integer = 0
    Private _prodBanoId As Integer = 0

    ' Filtro de grupos de la grilla de productos.
    Private _grupoActivo As String = "Todos"
    Private _grupoPorBusqueda As Boolean = False
    Private pnlGrupos As Panel
    Private cboGrupo As ComboBox
    Private _cargandoGrupos As Boolean = False

    ' Sucursal donde se registra la venta.
    Private cboSucursal As ComboBox

    ' Cliente / mascota asociados a la venta.
    Private txtCliente As TextBox
    Private btnCliMasc As Button
    Private btnQuitarCli As Button
    ''' <summary>
    ''' Nothing means the sale has no client linked.
    ''' </summary>
    Private _clienteIdSel As Integer? = Nothing
    Private cboMascota As ComboBox
    ''' <summary>
    ''' Nothing means no pet is linked, even when a client is.
    ''' </summary>
    Private _mascotaIdSel As Integer? = Nothing
    ''' <summary>
    ''' -1 means no client's pets are loaded yet, so the first lookup for any real id reloads the
    ''' list.
    ''' </summary>
    Private _ultimoCliMascotas As Integer = -1   ' cliente de las mascotas ya cargadas
    ' Clientes en memoria (nombre sin distinguir mayúsculas -> id).
    Private ReadOnly _clientesLookup As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ' Descuentos del POS. Tipo $ = monto fijo; tipo % = porcentaje.
    Private numDescuento As NumericUpDown
    Private cboTipoDescuento As ComboBox

    ' Recargos manuales del POS.
    Private numRecargoManual As NumericUpDown
    Private cboTipoRecargo As ComboBox

    ' Formas de pago disponibles.
    Private pnlPagoTipos As TableLayoutPanel
    Private _fpSel As FormaPagoPos
    Private ReadOnly _fpBotones As New List(Of Button)
    Private ReadOnly _formasPago As New List(Of FormaPagoPos)

    ' Pie del total.
    Private pie As Panel
    Private pnlDesc As Panel
    Private btnDescToggle As Button
    Private _mixto As Boolean = False   ' cobro mixto entre dos formas de pago
    Private chkDomicilio As CheckBox    ' la venta se lleva a domicilio (delivery)
    Private lblUltimoItem As Label
    Private btnMixto As Button          ' arma un cobro mixto entre dos formas de pago
    Private pnlMixto As Panel
    Private cboMixtoA As ComboBox       ' forma de pago #1 del mixto
    Private numMixtoA As NumericUpDown  ' monto que se cobra con la forma #1
    Private cboMixtoB As ComboBox       ' forma de pago #2 del mixto
    Private numMixtoB As NumericUpDown  ' monto que se cobra con la forma #2
    Private lblMixtoResto As Label

    ' Controles compartidos
    Private txtBuscar As TextBox
    Private lstProductos As ListBox
    Private dgv As DataGridView
    Private lblTotal As Label
    Private lblRecargo As Label
    Private pnlAccesos As FlowLayoutPanel  ' accesos directos a productos
    Private picProducto As PictureBox      ' foto del producto elegido
    Private btnActualizar As Button
    Private _fpDatos As String = ""
    ''' <summary>
    ''' -1 means no photo is showing, so the first selected product always loads its photo.
    ''' </summary>
    Private _ultFotoId As Integer = -1     ' producto cuya foto ya está mostrándose
    Private _tmrCambios As System.Windows.Forms.Timer
    Private _tmrFoto As System.Windows.Forms.Timer
    ' Sucursal del pool real de stock.
    Private _sucStockPoolId As Integer = 0

    ' Paleta fija.
    Private ReadOnly cAzul As Color = Color.FromArgb(0, 120, 190)
    Private ReadOnly cAzulOsc As Color = Color.FromArgb(8, 37, 67)
    Private ReadOnly cVerde As Color = Color.FromArgb(34, 150, 90)
    Private ReadOnly cBg As Color = Color.FromArgb(248, 250, 252)
    Private ReadOnly cSec As Color = Color.FromArgb(100, 116, 139)
    Private ReadOnly cBorde As Color = Color.FromArgb(226, 232, 240)
    Private ReadOnly cCeleste As Color = Color.FromArgb(227, 244, 250)
    Private ReadOnly cAmarilloL As Color = Color.FromArgb(255, 249, 219)
    Private ReadOnly cAmarillo As Color = Color.FromArgb(245, 200, 60)
    Private ReadOnly cAmarilloD As Color = Color.FromArgb(122, 88, 0)

    Public Sub New()
        Text = "Nueva venta"
        ShowIcon = False
        Controles.AdaptarPantalla(Me)
        StartPosition = FormStartPosition.CenterParent
        ' This becomes the restored size once the window is un-maximized; it must stay at or above
        ' MinimumSize.
        Me.ClientSize = New Size(1000, 740)
        MinimumSize = New Size(880, 560)
        WindowState = FormWindowState.Maximized
        Me.BackColor = cBg
        Me.Font = New Font("Segoe UI", 9.0F)
        Try
            ' If the icon cannot be read from the executable, the error is swallowed so the window
            ' still opens with the default icon.
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch ex As Exception
        End Try
        Construir()
        CargarDatos()
    End Sub

    ''' <summary>
    ''' Runs once, after the first display, so the footer is measured against the real maximized
    ''' size rather than the 1000x740 design size.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        AjustarAltoPie()
        MostrarFotoProducto()
    End Sub

    ''' <summary>
    ''' Timers are stopped before the base close so no Tick fires against a closed form; a failure
    ''' here is swallowed so the base handler always runs.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        Try
            If _tmrCambios IsNot Nothing Then
                _tmrCambios.Stop()
            End If
            If _tmrFoto IsNot Nothing Then
                _tmrFoto.Stop()
            End If
        Catch ex As Exception
        End Try
        MyBase.OnFormClosed(e)
    End Sub

End Class
