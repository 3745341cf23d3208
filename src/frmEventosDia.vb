''' <summary>
''' Modal window with one day's events: the day's orders and, with ModoAgenda, its turnos.
''' frmPrincipal fills Lista with its day cards (LlenarEventosDia).
''' </summary>
Public Class frmEventosDia
    Inherits Form

    ' Set by the calendar cards right before they open the window. True also lists the turnos.
    Public Shared ModoAgenda As Boolean

    Public ReadOnly Fecha As Date
    ' The cards are 790 px wide; the client width leaves room for the padding and the scroll bar.
    Public ReadOnly Lista As New FlowLayoutPanel() With {
        .Name = "grillaEventosHoy", .Dock = DockStyle.Fill,
        .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True,
        .Padding = New Padding(12), .BackColor = Color.FromArgb(247, 249, 252)}

    Public Sub New(fecha As Date)
        Me.Fecha = fecha.Date
        Text = "Eventos del " & Me.Fecha.ToString("dd/MM/yyyy")
        ShowIcon = False
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        ClientSize = New Size(850, 560)
        BackColor = Color.White
        Font = New Font("Segoe UI", 9.5F)
        Dim pHead As New Panel() With {.Dock = DockStyle.Top, .Height = 46, .BackColor = Color.FromArgb(8, 37, 67)}
        pHead.Controls.Add(New Label() With {.Text = Text, .Dock = DockStyle.Fill,
                           .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 12, FontStyle.Bold),
                           .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(16, 0, 0, 0)})
        ' The Fill list goes in before the Top header, so the header keeps its 46 px.
        Controls.Add(Lista) : Controls.Add(pHead)
        Controles.AdaptarPantalla(Me)
    End Sub

End Class
