' Helpers that build styled WinForms controls: clickable status rows, bordered info cards, access
' buttons and centred benefit labels. Each call creates a new control and returns it; the caller
' places it in a layout. The row and button builders attach a click handler that runs the caller's
' Action, so all click behaviour comes from outside.
Option Strict On
Option Explicit On

Imports System.Data.SQLite
Imports System.Drawing.Drawing2D

Partial Public Class frmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a single-row, two-column panel with the title on the left and the detail on the
    ''' right.
    ''' </summary>
    Private Function CrearEstadoInicio(titulo As String, detalle As String, accion As Action) As Control
        Dim fila = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 0, 8),
            .BackColor = Color.FromArgb(248, 250, 252),
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(12, 0, 10, 0),
            .Cursor = Cursors.Hand
        }
        ' The title column has a fixed width of 78 pixels and the detail column takes whatever
        ' width is left. For example, in a 400-pixel row with 12 + 10 pixels of padding, the
        ' detail column gets 400 - 22 - 78 = 300 pixels.
        fila.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 78F))
        fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        Dim lblTitulo = New Label() With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(8, 37, 67),
            .Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Cursor = Cursors.Hand
        }

        Dim lblDetalle = New Label() With {
            .Text = detalle,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(66, 82, 100),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Cursor = Cursors.Hand
        }

        fila.Controls.Add(lblTitulo, 0, 0)
        fila.Controls.Add(lblDetalle, 1, 0)

        ' In WinForms a click on a child label is not passed on to its parent panel. The handler
        ' is therefore wired to the panel and to both labels, so a click anywhere in the row runs
        ' the action. If accion is Nothing, the click throws.
        AddHandler fila.Click, Sub() accion.Invoke()
        AddHandler lblTitulo.Click, Sub() accion.Invoke()
        AddHandler lblDetalle.Click, Sub() accion.Invoke()
        Return fila
    End Function
    Private Function CrearTarjeta(titulo As String, descripcion As String) As Control
        Dim tarjeta = New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 12, 12),
            .BackColor = Color.FromArgb(248, 250, 252),
            .Padding = New Padding(14),
            .BorderStyle = BorderStyle.FixedSingle
        }
        Dim detalle = New Label() With {
            .Text = descripcion,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(65, 75, 85)
        }
        Dim tituloLabel = New Label() With {
            .Text = titulo,
            .Dock = DockStyle.Top,
            .Height = 34,
            .Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold),
            .ForeColor = Color.FromArgb(20, 45, 75),
            .AutoEllipsis = True
        }
        ' The docking order follows the order in which controls are added. The title is added
        ' last, so it docks first and takes the top 34 pixels. The detail label then fills the
        ' rest; if the order were reversed, the title would overlap the detail text.
        tarjeta.Controls.Add(detalle)
        tarjeta.Controls.Add(tituloLabel)
        Return tarjeta
    End Function

    ''' <summary>
    ''' The button has a fixed 250×36 size and no Dock setting, so it keeps that size in any
    ''' container it is placed in.
    ''' </summary>
    Private Function CrearBotonAcceso(texto As String, accion As Action) As Control
        Dim boton = New Button() With {
            .Text = texto,
            .Width = 250,
            .Height = 36,
            .Margin = New Padding(0, 0, 0, 9),
            .BackColor = Color.FromArgb(245, 248, 250),
            .ForeColor = Color.FromArgb(20, 45, 75),
            .FlatStyle = FlatStyle.Flat,
            .TextAlign = ContentAlignment.MiddleLeft
        }
        AddHandler boton.Click, Sub() accion.Invoke()
        Return boton
    End Function

    ''' <summary>
    ''' Builds a purely informational label with no click handling.
    ''' </summary>
    Private Function CrearBeneficio(texto As String) As Control
        Return New Label() With {
            .Text = texto,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 12, 0),
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(20, 45, 75),
            .Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleCenter,
            .BorderStyle = BorderStyle.FixedSingle
        }
    End Function

End Class
