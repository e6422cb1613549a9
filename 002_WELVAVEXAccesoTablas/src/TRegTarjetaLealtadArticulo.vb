' Holds two Double values for a loyalty card on an article, a percentage and a discount, both
' starting at 0 through their field initializers. Unlike the other records here, it has no
' Initialize method, so resetting it means assigning both properties.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegTarjetaLealtadArticulo
#Region "Variables Locales"

    Private _Tarjeta_Porcentaje As Double = 0
    Private _Tarjeta_Descuento As Double = 0
#End Region

#Region "Propiedades"


    Property Tarjeta_Porcentaje() As Double
        Get
            Return _Tarjeta_Porcentaje
        End Get
        Set(ByVal value As Double)
            _Tarjeta_Porcentaje = value
        End Set
    End Property

    Property Tarjeta_Descuento() As Double
        Get
            Return _Tarjeta_Descuento
        End Get
        Set(ByVal value As Double)
            _Tarjeta_Descuento = value
        End Set
    End Property

#End Region

End Class
End Namespace
