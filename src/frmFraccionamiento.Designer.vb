Partial Class frmFraccionamiento
    Inherits System.Windows.Forms.Form

    Private dgv As System.Windows.Forms.DataGridView
End Class
