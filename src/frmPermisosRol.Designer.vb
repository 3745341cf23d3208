<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmPermisosRol
    Inherits System.Windows.Forms.Form

End Class
