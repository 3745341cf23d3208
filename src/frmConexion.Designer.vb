Imports System.Windows.Forms

Partial Class frmConexion
    Inherits Form

    Private txtConexion As TextBox
End Class
