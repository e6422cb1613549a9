' Holds one category-level discount row. It has company and discount ids, a category id with four
' subcategory levels, an update timestamp, a sequence number and two percentages. The two
' percentages sit in separate fields, each behind its own property. All properties are unchecked
' get/set wrappers. Initialize zeroes the numeric fields and sets the timestamp from a string
' literal.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDescuentoVentaCategoria
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    Private _Categoria_Id As Integer
    ''' <summary>
    ''' The four subcategory ids are independent integers. Nothing here requires a deeper level to
    ''' be zero when a shallower one is, or the reverse.
    ''' </summary>
    Private _SubCategoria_Id As Integer
    Private _SubCategoria2_Id As Integer
    Private _SubCategoria3_Id As Integer
    Private _SubCategoria4_Id As Integer
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer
    ''' <summary>
    ''' There is no property named Porcentaje_Contado. This field is read and written only through
    ''' the property called Porcentaje.
    ''' </summary>
    Private _Porcentaje_Contado As Double
    Private _Porcentaje_Credito As Double

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Descuento_Id As Integer
        Get
            Return _Descuento_Id
        End Get
        Set(value As Integer)
            _Descuento_Id = value
        End Set
    End Property

    Public Property Categoria_Id As Integer
        Get
            Return _Categoria_Id
        End Get
        Set(value As Integer)
            _Categoria_Id = value
        End Set
    End Property

    Public Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property


    Public Property SubCategoria_Id As Integer
        Get
            Return _SubCategoria_Id
        End Get
        Set(value As Integer)
            _SubCategoria_Id = value
        End Set
    End Property

    Public Property SubCategoria2_Id As Integer
        Get
            Return _SubCategoria2_Id
        End Get
        Set(value As Integer)
            _SubCategoria2_Id = value
        End Set
    End Property

    Public Property SubCategoria3_Id As Integer
        Get
            Return _SubCategoria3_Id
        End Get
        Set(value As Integer)
            _SubCategoria3_Id = value
        End Set
    End Property

    Public Property SubCategoria4_Id As Integer
        Get
            Return _SubCategoria4_Id
        End Get
        Set(value As Integer)
            _SubCategoria4_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _Porcentaje_Contado. Setting Porcentaje therefore changes the contado value, and
    ''' Porcentaje_Credito is left unchanged.
    ''' </summary>
    Public Property Porcentaje As Double
        Get
            Return _Porcentaje_Contado
        End Get
        Set(value As Double)
            _Porcentaje_Contado = value
        End Set
    End Property

    Public Property Porcentaje_Credito As Double
        Get
            Return _Porcentaje_Credito
        End Get
        Set(value As Double)
            _Porcentaje_Credito = value
        End Set
    End Property

    Public Property Consecutivo As Integer
        Get
            Return _Consecutivo
        End Get
        Set(value As Integer)
            _Consecutivo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all eleven fields. The timestamp is assigned last from a string literal converted
    ''' implicitly to DateTime, which needs Option Strict off.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Descuento_Id = 0
        _Categoria_Id = 0
        _SubCategoria_Id = 0
        _SubCategoria2_Id = 0
        _SubCategoria3_Id = 0
        _SubCategoria4_Id = 0
        _Porcentaje_Contado = 0
        _Porcentaje_Credito = 0

        _Consecutivo = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
