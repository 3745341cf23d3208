Partial Class frmArca
    Inherits Form

    Private cboAmbiente As ComboBox
    Private txtCuit As TextBox
    Private nudPuntoVenta As NumericUpDown
    Private txtCertificado As TextBox
    Private txtPassword As TextBox
    Private cboTipoComprobante As ComboBox
    Private cboConcepto As ComboBox
    Private cboDocTipo As ComboBox
    Private txtDocNro As TextBox
    Private txtNeto As TextBox
    Private txtIva As TextBox
    Private txtTotal As TextBox
    Private txtResultado As TextBox
End Class
