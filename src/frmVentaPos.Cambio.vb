' Provides two modal pickers that the point-of-sale form builds entirely in code: one records a
' product exchange and one picks a single product from a list. Each method creates a throwaway
' Form and fills a ListBox from the list it receives. A reload lambda re-filters that list on
' every keystroke. Choices are written into locals captured by the event lambdas, and they are
' read only when ShowDialog returns OK. Cancelling returns Nothing. The exchange dialog also reads
' the ticket number of the sale in progress for its title.
Imports JalnoLin.JalnoLin.Db

Partial Public Class frmVentaPos
    Inherits Form

    Public Delegate Sub VentaRegistradaEventHandler()

    ' Venta en curso: su número queda vacío hasta que se registra.
    Private Class VentaEnCurso
        ''' <summary>
        ''' Starts empty, so the exchange dialog's title shows no number until a sale is registered.
        ''' </summary>
        Public NroTicket As String = ""
    End Class
    ''' <summary>
    ''' ReadOnly fixes only the reference; NroTicket itself can still be reassigned.
    ''' </summary>
    Private ReadOnly _ventaActual As New VentaEnCurso

#Region " Cambio de producto (devolución) "

    ''' <summary>
    ''' Built only when the exchange dialog is confirmed; a cancelled dialog yields Nothing instead.
    ''' </summary>
    Private Class ResultadoCambio
        Public Devuelto As ProdPos
        Public Cantidad As Integer
        Public NuevoPrecio As Decimal
    End Class

    Private Function FormularioCambio(existentes As List(Of ProdPos)) As ResultadoCambio
        ' These locals are assigned only inside confirmar, after validation passes, so they hold
        ' defaults unless the user confirmed.
        Dim resDevuelto As ProdPos = Nothing
        Dim resCantidad As Integer = 0
        Dim resPrecio As Decimal = 0D

        Dim f As New Form With {
            .Text = "Cambio de producto",
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MinimizeBox = False,
            .MaximizeBox = False,
            .StartPosition = FormStartPosition.CenterScreen,
            .ClientSize = New Size(420, 410),
            .Font = Me.Font
        }

        ' A new Font object is created here; it is kept and disposed explicitly after the dialog
        ' closes.
        Dim lblTitulo As New Label With {
            .Text = "Reemplazo de producto — " & _ventaActual.NroTicket,
            .Font = New Font(Me.Font.FontFamily, 11, FontStyle.Bold),
            .Location = New Point(15, 12),
            .Size = New Size(390, 26)
        }

        Dim lblQueda As New Label With {.Text = "Nuevo producto:", .Location = New Point(15, 50), .AutoSize = True}
        ' The gray "Buscar..." text matches the string given to InstalarPlaceholder.
        Dim txtBuscar As New TextBox With {.Text = "Buscar...", .ForeColor = Color.Gray, .Location = New Point(15, 72), .Size = New Size(390, 0)}
        BuscadorPalabras.InstalarPlaceholder(txtBuscar, "Buscar...")
        Dim lstBuscar As New ListBox With {.Location = New Point(15, 94), .Size = New Size(390, 110), .IntegralHeight = False, .DisplayMember = "Descripcion"}

        ' Rebuilds the list from existentes. An empty filter shows every product; otherwise
        ' CoincideBusqueda decides. BeginUpdate/EndUpdate stop the list from repainting on each
        ' added item.
        Dim recargar As Action(Of String) = Sub(f2)
                                                 lstBuscar.BeginUpdate()
                                                 lstBuscar.Items.Clear()
                                                 For Each p2 In existentes
                                                     If f2 = "" OrElse CoincideBusqueda(p2, f2) Then lstBuscar.Items.Add(p2)
                                                 Next
                                                 lstBuscar.EndUpdate()
                                             End Sub
        ' Fills the full list before the dialog is shown.
        recargar.Invoke("")
        ' Filters using BuscadorPalabras.TextoBusqueda rather than the raw box text.
        AddHandler txtBuscar.TextChanged, Sub() recargar.Invoke(BuscadorPalabras.TextoBusqueda(txtBuscar))

        Dim lblNuevoPrecio As New Label With {.Text = "Valor total:", .Location = New Point(15, 330), .AutoSize = True}
        ' Accepts 0 to 9,999,999 with two decimals, and the arrows step by 10.
        Dim nudPrecio As New NumericUpDown With {.Location = New Point(15, 350), .Size = New Size(130, 0), .Minimum = 0D, .Maximum = 9999999, .DecimalPlaces = 2, .Increment = 10, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right, .Value = 0D}
        Dim lblNuevaCant As New Label With {.Text = "Cant:", .Location = New Point(160, 330), .AutoSize = True}
        ' The minimum of 1 means the confirmed quantity is never zero.
        Dim nudCant As New NumericUpDown With {.Location = New Point(160, 350), .Size = New Size(90, 0), .Minimum = 1, .Maximum = 999999, .Value = 1, .TextAlign = HorizontalAlignment.Center}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(225, 374), .Size = New Size(85, 0), .AutoSize = True}
        Dim btnConfirmar As New Button With {.Text = "Confirmar", .Location = New Point(315, 374), .Size = New Size(90, 0), .AutoSize = True}

        AddHandler lstBuscar.SelectedIndexChanged, Sub()
                                                       Dim dev = TryCast(lstBuscar.SelectedItem, ProdPos)
                                                       If dev IsNot Nothing Then
                                                           ' The price is clamped because assigning a Value
                                                           ' outside Minimum..Maximum throws. For example, a
                                                           ' price of -5 becomes 0, and 12,000,000 becomes
                                                           ' 9,999,999.
                                                           nudPrecio.Value = Math.Min(Math.Max(dev.Precio, 0D), nudPrecio.Maximum)
                                                       End If
                                                   End Sub

        ' Checks run in order: first a selection, then a positive value. Either failure shows a
        ' message and leaves the dialog open.
        Dim confirmar As Action = Sub()
                                      Dim devuelto = TryCast(lstBuscar.SelectedItem, ProdPos)
                                      If devuelto Is Nothing Then
                                          MessageBox.Show("Elegí de la lista el producto que devuelve.", "Cambio", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                          Return
                                      End If
                                      ' A zero value, including a negative price clamped to 0,
                                      ' must be typed in by hand before confirming.
                                      If nudPrecio.Value <= 0 Then
                                          MessageBox.Show("Ingresá el valor del producto que devuelve.", "Cambio", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                          nudPrecio.Focus()
                                          Return
                                      End If
                                      resDevuelto = devuelto
                                      resCantidad = CInt(nudCant.Value)
                                      resPrecio = nudPrecio.Value
                                      ' Setting DialogResult is what makes ShowDialog report OK
                                      ' below.
                                      f.DialogResult = DialogResult.OK
                                      f.Close()
                                  End Sub
        AddHandler btnConfirmar.Click, Sub() confirmar.Invoke()
        AddHandler lstBuscar.DoubleClick, Sub() confirmar.Invoke()
        ' Closing without setting DialogResult makes ShowDialog return Cancel, so the method
        ' returns Nothing.
        AddHandler btnCancelar.Click, Sub() f.Close()
        AddHandler f.Shown, Sub() txtBuscar.Focus()

        f.Controls.AddRange({lblTitulo, lblQueda, txtBuscar, lstBuscar, lblNuevoPrecio, nudPrecio, lblNuevaCant, nudCant, btnCancelar, btnConfirmar})
        ' Escape triggers Cancelar. Clearing AcceptButton keeps Enter from doing anything at the
        ' form level.
        f.CancelButton = btnCancelar
        f.AcceptButton = Nothing

        Dim aceptado As Boolean = f.ShowDialog() = DialogResult.OK
        ' The title font is captured before the form is disposed so it can be released afterwards.
        Dim fuenteTitulo As Font = lblTitulo.Font
        f.Dispose()
        fuenteTitulo.Dispose()
        If aceptado Then Return New ResultadoCambio With {.Devuelto = resDevuelto, .Cantidad = resCantidad, .NuevoPrecio = resPrecio}
        Return Nothing
    End Function

#End Region

#Region " Selección de producto "

    ''' <summary>
    ''' Works like the exchange dialog but has no price or quantity fields. It returns the chosen
    ''' ProdPos, or Nothing on cancel.
    ''' </summary>
    Private Function ElegirProducto(lista As List(Of ProdPos)) As ProdPos
        Dim elegido As ProdPos = Nothing

        Dim f As New Form With {
            .Text = "Elegir producto",
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MinimizeBox = False,
            .MaximizeBox = False,
            .StartPosition = FormStartPosition.CenterScreen,
            .ClientSize = New Size(420, 300),
            .Font = Me.Font
        }

        ' This box has no placeholder, so its trimmed text is used directly as the filter.
        Dim txtBuscar As New TextBox With {.Location = New Point(15, 15), .Size = New Size(390, 0)}
        Dim lstBuscar As New ListBox With {.Location = New Point(15, 40), .Size = New Size(390, 210), .IntegralHeight = False, .DisplayMember = "Descripcion"}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Location = New Point(225, 262), .Size = New Size(85, 0), .AutoSize = True}
        Dim btnAceptar As New Button With {.Text = "Aceptar", .Location = New Point(315, 262), .Size = New Size(90, 0), .AutoSize = True}

        Dim recargar As Action(Of String) = Sub(f2)
                                                 lstBuscar.BeginUpdate()
                                                 lstBuscar.Items.Clear()
                                                 For Each p2 In lista
                                                     ' Matches a case-insensitive substring of
                                                     ' Descripcion; for example, "cola" matches "Coca
                                                     ' Cola 1L".
                                                     If f2 = "" OrElse p2.Descripcion.IndexOf(f2, StringComparison.OrdinalIgnoreCase) >= 0 Then lstBuscar.Items.Add(p2)
                                                 Next
                                                 lstBuscar.EndUpdate()
                                             End Sub
        recargar.Invoke("")
        AddHandler txtBuscar.TextChanged, Sub() recargar.Invoke(txtBuscar.Text.Trim())

        ' With nothing selected, Aceptar and double-click do nothing and the dialog stays open.
        Dim seleccionar As Action = Sub()
                                        If lstBuscar.SelectedItem IsNot Nothing Then
                                            elegido = CType(lstBuscar.SelectedItem, ProdPos)
                                            f.DialogResult = DialogResult.OK
                                            f.Close()
                                        End If
                                    End Sub
        AddHandler btnAceptar.Click, Sub() seleccionar.Invoke()
        AddHandler lstBuscar.DoubleClick, Sub() seleccionar.Invoke()
        AddHandler btnCancelar.Click, Sub() f.Close()
        AddHandler f.Shown, Sub() txtBuscar.Focus()

        f.Controls.AddRange({txtBuscar, lstBuscar, btnCancelar, btnAceptar})
        f.CancelButton = btnCancelar

        ' The result is read before disposing, and elegido is returned only on OK.
        Dim aceptado As Boolean = f.ShowDialog() = DialogResult.OK
        f.Dispose()
        If aceptado Then Return elegido
        Return Nothing
    End Function

#End Region

End Class
