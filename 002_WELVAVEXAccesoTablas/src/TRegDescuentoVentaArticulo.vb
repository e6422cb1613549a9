' Carries one article-level discount row. It holds company and discount ids, the article id as
' text, an update timestamp, a sequence number and a Double percentage. The properties are direct
' field wrappers with no range checks, so Porcentaje accepts any Double, negatives included.
' Initialize resets the field-backed members to zero, empty or a fixed timestamp.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDescuentoVentaArticulo
    Private _Emp_Id As Integer
    Private _Descuento_Id As Integer
    ''' <summary>
    ''' Kept as a String, so an id with leading zeros keeps them.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Fec_Actualizacion As DateTime
    Private _Consecutivo As Integer
    Private _Porcentaje As Double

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

    Public Property Porcentaje As Double
        Get
            Return _Porcentaje
        End Get
        Set(value As Double)
            _Porcentaje = value
        End Set
    End Property

    ''' <summary>
    ''' Articulo_Nombre is auto-implemented and is not assigned here, so it keeps its previous value
    ''' across a call.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Descuento_Id = 0
        _Articulo_Id = ""
        ' The string literal is converted to DateTime implicitly at run time, which compiles only
        ' with Option Strict off. Several sibling record classes reset their timestamp with the
        ' same literal.
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
        _Porcentaje = 0
    End Sub

    ' Members part 011 (TDescuentoVentaArticulo) reads and writes.
    Public Property Articulo_Nombre As String
End Class
End Namespace
