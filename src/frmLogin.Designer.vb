Partial Class frmLogin
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtPassword As New TextBox()
    Private ReadOnly lblError As New Label()
    Private ReadOnly lblTitulo As New Label()
    Private ReadOnly lblSubtitulo As New Label()
    Private ReadOnly picLogo As New PictureBox()

End Class
