Partial Public Class frmConfigEmpresa
    Inherits Form

    Private txtRazon, txtFantasia, txtCuit, txtIva, txtDomicilio, txtTelefono, txtEmail As TextBox
    Private nudPuntoVenta As NumericUpDown
    Private chkArca As CheckBox
    Private picLogo As PictureBox
End Class
