Imports System.Globalization
Imports System.IO

''' <summary>
''' Configuración de las notificaciones: tipos, activo/inactivo, intervalo de
''' re-aviso y días de anticipación. Se guarda en notificaciones.cfg (junto al
''' .exe) — local a la PC, a diferencia de las alarmas que están en la base.
''' </summary>
Public Class NotifConfig
    Public Property Tipo As String
    Public Property Activo As Boolean = True
    ''' <summary>
    ''' These defaults apply when the file lacks a type or holds an invalid value.
    ''' </summary>
    Public Property IntervaloMinutos As Integer = 60
    Public Property DiasAnticipacion As Integer = 7
    ' Minutos de anticipación para avisar de los turnos (0 = al horario exacto).
    Public Property MinutosAntes As Integer = 15
End Class

Public Module ConfigNotificaciones

    Public ReadOnly Tipos As String() = {"Turnos", "Stock", "Recordatorios", "Pedidos"}

    Private ReadOnly Property Ruta As String
        Get
            Return Path.Combine(Application.StartupPath, "notificaciones.cfg")
        End Get
    End Property

    ''' <summary>Anticipación por defecto (días) según el tipo.</summary>
    Public Function DiasDefault(tipo As String) As Integer
        ' Matching is case-sensitive, and unknown types get 7 days.
        Select Case tipo
            Case "Turnos" : Return 0
            Case "Stock" : Return 0
            Case "Recordatorios" : Return 7
            Case "Pedidos" : Return 7     ' una semana antes de la entrega
            Case Else : Return 7
        End Select
    End Function

    Public Function Cargar() As Dictionary(Of String, NotifConfig)
        Dim dic As New Dictionary(Of String, NotifConfig)(StringComparer.OrdinalIgnoreCase)
        ' Every type starts with its defaults, so a missing file, missing lines or a read error
        ' still return all four types. Stock uses MinutosAntes 0.
        For Each t In Tipos
            dic(t) = New NotifConfig With {.Tipo = t, .Activo = True, .IntervaloMinutos = 60, .DiasAnticipacion = DiasDefault(t), .MinutosAntes = If(t = "Stock", 0, 15)}
        Next
        Try
            If File.Exists(Ruta) Then
                For Each linea In File.ReadAllLines(Ruta)
                    ' Line format: Tipo|Activo|Intervalo|Dias|Minutos, and the fifth field is
                    ' optional. The SUSPENDER line and unknown types fail ContainsKey and are
                    ' skipped.
                    Dim p = linea.Split("|"c)
                    If p.Length >= 4 AndAlso dic.ContainsKey(p(0)) Then
                        ' Only "1" means active; any other value disables the type.
                        dic(p(0)).Activo = p(1).Trim() = "1"
                        Dim iv As Integer
                        ' The interval must be greater than zero, and days and minutes must be
                        ' zero or more. Otherwise the default stays.
                        If Integer.TryParse(p(2), iv) AndAlso iv > 0 Then dic(p(0)).IntervaloMinutos = iv
                        Dim da As Integer
                        If Integer.TryParse(p(3), da) AndAlso da >= 0 Then dic(p(0)).DiasAnticipacion = da
                        Dim ma As Integer
                        If p.Length >= 5 AndAlso Integer.TryParse(p(4), ma) AndAlso ma >= 0 Then dic(p(0)).MinutosAntes = ma
                    End If
                Next
            End If
        Catch
        End Try
        Return dic
    End Function

    ''' <summary>Guarda la config y, si <paramref name="suspendidas"/>, la marca.</summary>
    Public Sub Guardar(cfg As Dictionary(Of String, NotifConfig), Optional suspendidas As Boolean = False)
        Try
            Dim lineas As New List(Of String)
            ' Written in Tipos order; types absent from cfg are left out and return to their
            ' defaults on the next load.
            For Each t In Tipos
                If cfg.ContainsKey(t) Then
                    Dim n = cfg(t)
                    lineas.Add(String.Join("|", {t, If(n.Activo, "1", "0"), n.IntervaloMinutos.ToString(CultureInfo.InvariantCulture), n.DiasAnticipacion.ToString(CultureInfo.InvariantCulture), n.MinutosAntes.ToString(CultureInfo.InvariantCulture)}))
                End If
            Next
            ' The SUSPENDER line is always written, so calling Guardar(cfg) without the second
            ' argument turns suspension off.
            lineas.Add("SUSPENDER|" & If(suspendidas, "1", "0"))
            File.WriteAllLines(Ruta, lineas)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la configuración de notificaciones: " & ex.Message, "Notificaciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>True si las notificaciones están suspendidas (no se generan).</summary>
    Public Function EstanSuspendidas() As Boolean
        Try
            If File.Exists(Ruta) Then
                For Each linea In File.ReadAllLines(Ruta)
                    Dim p = linea.Split("|"c)
                    ' Any value other than "0" counts as suspended.
                    If p.Length >= 2 AndAlso p(0).Trim() = "SUSPENDER" Then Return p(1).Trim() <> "0"
                Next
            End If
        Catch
        End Try
        ' A missing file or missing SUSPENDER line means suspended, so a new install generates
        ' nothing until the config is first saved.
        Return True   ' por defecto suspendidas hasta que se configuren
    End Function

    ''' <summary>Guarda sólo la suspensión, preservando el resto de la config.</summary>
    Public Sub GuardarSuspension(suspendidas As Boolean)
        ' Goes through Cargar, so invalid values in the file are rewritten as their defaults.
        Guardar(Cargar(), suspendidas)
    End Sub

End Module
