' Reads a supplier pricing formula as an ordered list of operator, number and optional percent
' steps, and ignores any other text in it. It then applies those steps to a base cost, undoes them
' in reverse to recover a cost from a list total, or derives a sale price with a fixed markup.
' Every method is Shared, and the only state they share is the compiled regex and the margin
' constant. Each public method parses the formula again through ObtenerOperaciones before doing
' anything else.
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class CalculadoraFormulaProveedor
    ''' <summary>
    ''' Group 1 is the operator (+, -, *, /, x or X), group 2 is the digits with an optional decimal
    ''' part after a dot or comma, and group 3 is an optional %. For "Costo Sin iva * 1.24 -13% -4%"
    ''' the matches are *1.24, -13% and -4%.
    ''' </summary>
    Private Shared ReadOnly OperacionRegex As New Regex("([+\-*/xX])\s*([0-9]+(?:[\.,][0-9]+)?)\s*(%)?", RegexOptions.Compiled)
    ''' <summary>
    ''' A margin of 45 means the sale price is cost times 1.45, so a cost of 100 becomes 145.
    ''' </summary>
    Private Const MargenPrecioVentaPorcentaje As Decimal = 45D

    Private Class OperacionFormula
        Public Property Operador As String
        Public Property Numero As Decimal
        Public Property EsPorcentaje As Boolean
        Public Property TextoNumero As String
        ''' <summary>
        ''' Character offset of the match in the formula. It lets Replace remove exactly that step
        ''' later.
        ''' </summary>
        Public Property CoincidenciaIndex As Integer
    End Class

    ''' <summary>
    ''' Applies the steps from left to right with no operator precedence. A percent step scales by a
    ''' factor: +13% multiplies by 1.13 and -13% by 0.87. Example "*1.24 -13% -4%" on 100: 124, then
    ''' 107.88, then 103.5648, which rounds to 103.56.
    ''' </summary>
    Public Shared Function TryCalcularCostoPorFormula(formula As String, costoBase As Decimal, ByRef costoReal As Decimal, ByRef mensajeError As String) As Boolean
        ' The output starts at the base value, so any failed return leaves the caller with the
        ' unchanged base.
        costoReal = costoBase
        mensajeError = ""

        If String.IsNullOrWhiteSpace(formula) Then
            mensajeError = "La formula esta vacia."
            Return False
        End If

        If costoBase <= 0D Then
            mensajeError = "El costo base debe ser mayor a cero."
            Return False
        End If

        Dim operaciones = ObtenerOperaciones(formula, mensajeError)
        If operaciones Is Nothing Then
            Return False
        End If

        Dim resultado As Decimal = costoBase
        For Each item As OperacionFormula In operaciones
            Dim operador = NormalizarOperador(item.Operador)

            If item.EsPorcentaje Then
                Select Case operador
                    Case "+"
                        resultado = resultado * (1D + (item.Numero / 100D))
                    Case "-"
                        resultado = resultado * (1D - (item.Numero / 100D))
                    Case "*"
                        resultado = resultado * (item.Numero / 100D)
                    Case "/"
                        If item.Numero = 0D Then
                            mensajeError = "No se puede dividir por cero."
                            Return False
                        End If
                        resultado = resultado / (item.Numero / 100D)
                End Select
            Else
                Select Case operador
                    Case "+"
                        resultado = resultado + item.Numero
                    Case "-"
                        resultado = resultado - item.Numero
                    Case "*"
                        resultado = resultado * item.Numero
                    Case "/"
                        If item.Numero = 0D Then
                            mensajeError = "No se puede dividir por cero."
                            Return False
                        End If
                        resultado = resultado / item.Numero
                End Select
            End If
        Next

        ' Only the final value is rounded; the steps before it keep full Decimal precision. A
        ' value of 2.345 becomes 2.35.
        costoReal = Math.Round(resultado, 2, MidpointRounding.AwayFromZero)
        Return True
    End Function

    ''' <summary>
    ''' Inverts TryCalcularCostoPorFormula by walking the steps backwards and applying the opposite
    ''' of each. Example: 103.56 with "*1.24 -13% -4%" gives /0.96 = 107.875, then /0.87 ≈ 123.994,
    ''' then /1.24 ≈ 99.995, which rounds to 100.00.
    ''' </summary>
    Public Shared Function TryCalcularCostoRealDesdeTotal(formula As String, totalLista As Decimal, ByRef costoReal As Decimal, ByRef mensajeError As String) As Boolean
        costoReal = totalLista
        mensajeError = ""

        If String.IsNullOrWhiteSpace(formula) Then
            mensajeError = "La formula esta vacia."
            Return False
        End If

        If totalLista <= 0D Then
            mensajeError = "El total debe ser mayor a cero."
            Return False
        End If

        Dim operaciones = ObtenerOperaciones(formula, mensajeError)
        If operaciones Is Nothing Then
            Return False
        End If

        Dim resultado As Decimal = totalLista

        For i As Integer = operaciones.Count - 1 To 0 Step -1
            Dim operacion = operaciones(i)
            Dim operador = NormalizarOperador(operacion.Operador)

            If operacion.EsPorcentaje Then
                Select Case operador
                    Case "+"
                        Dim factor = 1D + (operacion.Numero / 100D)
                        ' A factor of zero, such as -100% or *0%, would throw on division, so it
                        ' returns an error instead.
                        If factor = 0D Then
                            mensajeError = "No se puede dividir por cero."
                            Return False
                        End If
                        resultado = resultado / factor
                    Case "-"
                        Dim factor = 1D - (operacion.Numero / 100D)
                        If factor = 0D Then
                            mensajeError = "No se puede dividir por cero."
                            Return False
                        End If
                        resultado = resultado / factor
                    Case "*"
                        Dim factor = operacion.Numero / 100D
                        If factor = 0D Then
                            mensajeError = "No se puede dividir por cero."
                            Return False
                        End If
                        resultado = resultado / factor
                    Case "/"
                        resultado = resultado * (operacion.Numero / 100D)
                End Select
            Else
                Select Case operador
                    Case "+"
                        resultado = resultado - operacion.Numero
                    Case "-"
                        resultado = resultado + operacion.Numero
                    Case "*"
                        ' Undoing a multiplication by zero has no inverse, so it fails here rather
                        ' than throwing.
                        If operacion.Numero = 0D Then
                            mensajeError = "No se puede dividir por cero."
                            Return False
                        End If
                        resultado = resultado / operacion.Numero
                    Case "/"
                        resultado = resultado * operacion.Numero
                End Select
            End If
        Next

        costoReal = Math.Round(resultado, 2, MidpointRounding.AwayFromZero)
        Return True
    End Function

    ''' <summary>
    ''' Returns both the cost after the formula and a sale price carrying the fixed margin. If the
    ''' last step is a percent discount, the price is based on the cost before that discount.
    ''' Example: 100 with "*1.24 -13% -4%" gives a cost of 103.56, while the price is built from
    ''' 107.88 and comes out as 156.43.
    ''' </summary>
    Public Shared Function TryCalcularCostoYPrecioVenta(formula As String, costoSinIva As Decimal, ByRef costoFormula As Decimal, ByRef precioVenta As Decimal, ByRef mensajeError As String) As Boolean
        costoFormula = 0D
        precioVenta = 0D
        mensajeError = ""

        If Not TryCalcularCostoPorFormula(formula, costoSinIva, costoFormula, mensajeError) Then
            Return False
        End If

        ' The first call already accepted this formula, so parsing it again only serves to inspect
        ' the last step.
        Dim operaciones = ObtenerOperaciones(formula, mensajeError)
        If operaciones Is Nothing Then
            Return False
        End If

        Dim costoConIva As Decimal = costoFormula
        If operaciones.Count > 0 Then
            Dim ultima = operaciones(operaciones.Count - 1)
            If ultima.EsPorcentaje AndAlso NormalizarOperador(ultima.Operador) = "-" Then
                ' Removes the first match found at or after the last step's offset, which is that
                ' step itself, then recalculates the cost. If that step was the only one, the
                ' shortened formula yields no steps, and costoConIva keeps costoSinIva because the
                ' called method presets its output.
                TryCalcularCostoPorFormula(OperacionRegex.Replace(formula, "", 1, ultima.CoincidenciaIndex), costoSinIva, costoConIva, mensajeError)
                ' The sale price carries the MargenPrecioVentaPorcentaje markup on cost.
                precioVenta = Math.Round(costoConIva * (1D + MargenPrecioVentaPorcentaje / 100D), 2, MidpointRounding.AwayFromZero)
                Return True
            End If
        End If

        ' With no trailing percent discount, the price builds on the full formula cost: 124 gives
        ' 179.80.
        precioVenta = Math.Round(costoConIva * (1D + MargenPrecioVentaPorcentaje / 100D), 2, MidpointRounding.AwayFromZero)
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing and sets mensajeError when there are no matches or a number cannot be read.
    ''' The order of the list follows the order of the matches in the text.
    ''' </summary>
    Private Shared Function ObtenerOperaciones(formula As String, ByRef mensajeError As String) As List(Of OperacionFormula)
        Dim coincidencias = OperacionRegex.Matches(formula)

        If coincidencias.Count = 0 Then
            mensajeError = "No se encontraron operaciones validas. Ejemplo: Costo Sin iva * 1.24 -13% -4%"
            Return Nothing
        End If

        Dim items As New List(Of OperacionFormula)()

        For Each coincidencia As Match In coincidencias
            Dim numero As Decimal
            ' A comma is swapped for a dot so that "1,24" and "1.24" both parse as 1.24 under the
            ' invariant culture. TryParse still fails on a digit string too large for Decimal.
            If Not Decimal.TryParse(coincidencia.Groups(2).Value.Replace(","c, "."c), NumberStyles.Number, CultureInfo.InvariantCulture, numero) Then
                mensajeError = "No se pudo leer el numero: " & coincidencia.Groups(2).Value
                Return Nothing
            End If

            items.Add(New OperacionFormula With {
                .Operador = coincidencia.Groups(1).Value,
                .Numero = numero,
                .EsPorcentaje = coincidencia.Groups(3).Success,
                .TextoNumero = coincidencia.Groups(2).Value,
                .CoincidenciaIndex = coincidencia.Index
            })
        Next

        Return items
    End Function

    ''' <summary>
    ''' Maps x and X to * so that callers' Select Case blocks only ever see +, -, * or /.
    ''' </summary>
    Private Shared Function NormalizarOperador(operador As String) As String
        If operador = "x" OrElse operador = "X" Then
            Return "*"
        End If

        Return operador
    End Function
End Class
