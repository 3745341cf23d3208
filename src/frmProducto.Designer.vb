Partial Class frmProducto
    Inherits Form

    ' Controles
    Private txtCodigo As TextBox
    Private txtDescripcion As TextBox
    Private cboCategoria As ComboBox
    Private cboProveedor As ComboBox
    Private txtUnidad As TextBox
    Private nudPeso As NumericUpDown
    Private cboPesoUnidad As ComboBox
    Private txtCodigoBarra As TextBox
    Private txtCodigoJuguete As TextBox
    Private chkTieneVto As CheckBox
    Private dtpVto As DateTimePicker
    Private nudCosto As NumericUpDown
    Private txtCostoBien As TextBox
    Private nudEfectivo As NumericUpDown
    Private nudTarjeta As NumericUpDown
    Private nudMayorista As NumericUpDown
    Private nudStock As NumericUpDown
    Private nudMinimo As NumericUpDown
    Private nudCritico As NumericUpDown
    Private nudAgregar As NumericUpDown
    Private nudResultado As NumericUpDown
    Private txtMotivoStock As TextBox
    ' Stock y precio independientes por sucursal (ProductoStockSucursal).
    Private dgvStockSuc As DataGridView
    Private chkActivo As CheckBox
    Private chkFraccionable As CheckBox
    Private chkFavorito As CheckBox
    Private chkAplicarFormula As CheckBox
    ' Ficha limpia de precios (estilo Bien): Costo Bien + % general + Precio de venta.
    Private lblCostoBienFicha As Label
    Private nudMargenVenta As NumericUpDown
    Private lblPrecioVentaFicha As Label
    Private picFoto As PictureBox

End Class
