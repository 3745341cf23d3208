Partial Class frmServicio
    Inherits System.Windows.Forms.Form
    Private txtCodigo As System.Windows.Forms.TextBox
    Private txtNombre As System.Windows.Forms.TextBox
    Private cboTipo As System.Windows.Forms.ComboBox
    Private nudDuracion As System.Windows.Forms.NumericUpDown
    Private nudCosto As System.Windows.Forms.NumericUpDown
    Private nudPrecioGeneral As System.Windows.Forms.NumericUpDown
    Private nudMargenVenta As System.Windows.Forms.NumericUpDown
    Private lblCostoFicha As System.Windows.Forms.Label
    Private lblPrecioVentaFicha As System.Windows.Forms.Label
    Private lblGananciaFicha As System.Windows.Forms.Label
    Private chkActivo As System.Windows.Forms.CheckBox
    Private dgvSuc As System.Windows.Forms.DataGridView
    Private chkLlevaStock As System.Windows.Forms.CheckBox
    Private nudStock As System.Windows.Forms.NumericUpDown
End Class
