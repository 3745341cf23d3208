Partial Class frmLicencia
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblEstado As New System.Windows.Forms.Label()
    Private ReadOnly txtCodigo As New System.Windows.Forms.TextBox()

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'frmLicencia
        '
        Me.ClientSize = New System.Drawing.Size(452, 230)
        Me.Name = "frmLicencia"
        Me.ResumeLayout(False)

    End Sub

End Class
