' Keeps one row of an item listed against a discount as a mutable record, in which each property
' reads or writes its backing field directly. Unlike TRegDataMatrix it has no constructor that
' sets defaults, so Articulo_Id is Nothing until Initialize is called.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Item listed against a discount. It has the same key fields as TRegDescuentoVentaArticulo but no
''' percentage.
''' </summary>
Public Class TRegDescuentoVentaArticuloExcluido
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    Private _Articulo_Id As String
    ''' <summary>
    ''' Before Initialize runs, this holds DateTime.MinValue, the type's zero value, and not the
    ''' 1900 reset date.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer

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

    Public Property Articulo_Id As String
        Get
            Return _Articulo_Id
        End Get
        Set(value As String)
            _Articulo_Id = value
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

    Public Property Consecutivo As Integer
        Get
            Return _Consecutivo
        End Get
        Set(value As Integer)
            _Consecutivo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to zero, empty text or the reset date. Call it on a new instance before
    ''' relying on Articulo_Id being empty text, and call it again to reuse an instance.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Descuento_Id = 0
        _Articulo_Id = ""
        ' Reset date is 1900-01-01, converted from text on assignment.
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
    End Sub
End Class
End Namespace
