' Nested helper types for the main form: a flicker-free panel, a list entry pairing a client with
' its group, and one account payment.
Imports System.Data.SQLite

Partial Public Class frmPrincipal
    Inherits Form

    Private NotInheritable Class PanelResumen
        Inherits Panel

        ''' <summary>
        ''' With double buffering and ResizeRedraw, the panel repaints fully on each resize without
        ''' flicker.
        ''' </summary>
        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
        End Sub

    End Class

    Friend Class ItemClienteGrupo
        Public Id As Integer
        Public Texto As String          ' Nombre que se muestra en la lista
        Public GrupoId As Integer
        Public GrupoNombre As String
        Public Overrides Function ToString() As String
            ' Example: Texto "Ana" with GrupoNombre "VIP" shows "Ana    [VIP]", while a null or
            ' empty group shows just "Ana".
            Return Texto & If(String.IsNullOrEmpty(GrupoNombre), "", "    [" & GrupoNombre & "]")
        End Function
    End Class

    ' ========================== CLIENTES: CUENTA CORRIENTE ==========================
    ' Datos de un pago a cuenta corriente.
    Private Class DatosPagoCc
        Public Monto As Decimal
        Public Forma As String = ""
        ''' <summary>
        ''' Defaults to the moment the object is created.
        ''' </summary>
        Public Fecha As DateTime = DateTime.Now
        Public Obs As String = ""
    End Class

End Class
