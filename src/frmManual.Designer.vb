Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Class frmManual
    Inherits Form

    Private txtManual   As RichTextBox
    Private cboSeccion  As ComboBox
    Private printDoc    As PrintDocument

End Class
