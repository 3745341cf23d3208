Partial Class frmListaPrecios
    Inherits Form

    Private cboProveedor As ComboBox
    Private cboRubro As ComboBox
    Private cboSucursal As ComboBox
    Private txtBuscar As TextBox
    Private lblConteo As Label
    Private dgv As DataGridView
End Class
