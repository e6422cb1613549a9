' Holds a company's three percentage settings for costs and price review, all Decimal and keyed by
' Emp_Id. The properties store values as given, and Initialize zeroes all four fields.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrecioParametro

#Region "Variables Locales"

    Private _Emp_Id As Integer
    ''' <summary>
    ''' Stored with no range check, so a minimum above the maximum, or a negative percentage, is
    ''' accepted.
    ''' </summary>
    Private _Parametro_Porcentaje_Minimo_Costo As Decimal
    Private _Parametro_Porcentaje_Maximo_Costo As Decimal
    Private _Parametro_Porcentaje_Revision_Precio As Decimal

#End Region

#Region "Propiedades"
    Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Property Parametro_Porcentaje_Minimo_Costo() As Decimal
        Get
            Return _Parametro_Porcentaje_Minimo_Costo
        End Get
        Set(ByVal value As Decimal)
            _Parametro_Porcentaje_Minimo_Costo = value
        End Set
    End Property

    Property Parametro_Porcentaje_Maximo_Costo() As Decimal
        Get
            Return _Parametro_Porcentaje_Maximo_Costo
        End Get
        Set(ByVal value As Decimal)
            _Parametro_Porcentaje_Maximo_Costo = value
        End Set
    End Property

    Property Parametro_Porcentaje_Revision_Precio() As Decimal
        Get
            Return _Parametro_Porcentaje_Revision_Precio
        End Get
        Set(ByVal value As Decimal)
            _Parametro_Porcentaje_Revision_Precio = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Zeroes the company id and all three percentages. A reset record therefore reports 0 for each
    ''' percentage rather than an absent value.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Parametro_Porcentaje_Minimo_Costo = 0
        _Parametro_Porcentaje_Maximo_Costo = 0
        _Parametro_Porcentaje_Revision_Precio = 0
    End Sub

End Class
End Namespace
