Partial Class frmClienteMascotas
    Inherits Form

    Private txtApellido As TextBox, txtNombre As TextBox, txtDNI As TextBox
    Private txtTel As TextBox, txtWA As TextBox, txtEmail As TextBox
    Private txtDom As TextBox, txtLoc As TextBox, txtObs As TextBox
    Private chkActivo As CheckBox

    Private dgvMasc As DataGridView
    Private lblMascHint As Label
    Private btnNuevaM As Button, btnEditM As Button, btnElimM As Button

End Class
