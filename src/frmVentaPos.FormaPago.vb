' Gives the nested FormaPagoPos class a Decimal Porcentaje and MontoFijo, and makes its text form
' equal to Nombre.
Option Strict Off
Imports System.Data.SQLite

Partial Public Class frmVentaPos
    Inherits Form

    Partial Private Class FormaPagoPos
        Private _Porcentaje As Decimal
        Private _MontoFijo As Decimal

        ''' <summary>
        ''' The setter stores any Decimal as given, including zero or negative values.
        ''' </summary>
        Public Property Porcentaje As Decimal
            Get
                Return _Porcentaje
            End Get
            Set(value As Decimal)
                _Porcentaje = value
            End Set
        End Property

        Public Property MontoFijo As Decimal
            Get
                Return _MontoFijo
            End Get
            Set(value As Decimal)
                _MontoFijo = value
            End Set
        End Property

        ''' <summary>
        ''' String conversions of a FormaPagoPos instance yield its Nombre.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

End Class
