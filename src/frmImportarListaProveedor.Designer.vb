Partial Class frmImportarListaProveedor
    Inherits Form

    Private cboProveedor As ComboBox
    Private cboRubro As ComboBox
    Private cboMapCodigo As ComboBox
    Private cboMapDescripcion As ComboBox
    Private cboMapRaza As ComboBox
    Private cboMapPeso As ComboBox
    Private cboMapRubro As ComboBox
    Private cboMapCosto As ComboBox
    Private cboMapStock As ComboBox
    Private txtArchivo As TextBox
    Private cboHoja As ComboBox
    Private grilla As DataGridView
    Private lblResumen As Label
    Private btnAplicar As Button
    Private numStockTodos As NumericUpDown

End Class
