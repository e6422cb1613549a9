' Holds one article-level entry of a Monedero plan: the company and plan ids, an article id kept
' as text, a percentage, an update date and an Articulo_Nombre value. Properties map one to one
' onto private fields, and Initialize resets every field except Articulo_Nombre.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegMonederoPlanArticulo
    '============================================
    ' ======================================================================
    Private _Empresa_Id As Integer
    Private _Monedero_Id As Integer
    Private _Articulo_Id As String

    Private _Porcentaje As Double
    Private _Fecha_Actualizacion As DateTime

    Public Property Empresa_Id() As Integer
        Get
            Return _Empresa_Id
        End Get
        Set(Value As Integer)
            _Empresa_Id = Value
        End Set
    End Property
    Public Property Monedero_Id() As Integer
        Get
            Return _Monedero_Id
        End Get
        Set(Value As Integer)
            _Monedero_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(Value As String)
            _Articulo_Id = Value
        End Set
    End Property
    
    Public Property Fecha_Actualizacion() As DateTime
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fecha_Actualizacion = Value
        End Set
    End Property
    Public Property Porcentaje() As Double
        Get
            Return _Porcentaje
        End Get
        Set(Value As Double)
            _Porcentaje = Value
        End Set
    End Property
    ''' <summary>
    ''' Fecha_Actualizacion is assigned the text "1900/01/01", which Visual Basic converts to a
    ''' DateTime at run time, giving 1 January 1900 instead of the current time. Articulo_Nombre is
    ''' an auto-property that this method does not touch, so it keeps its earlier value or stays
    ''' Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Empresa_Id = 0
        _Monedero_Id = 0
        _Porcentaje = 0
        _Articulo_Id = ""
        _Fecha_Actualizacion = "1900/01/01"

    End Sub

    ' Members part 011 (TMonederoPlanArticulo) reads and writes.
    Public Property Articulo_Nombre As String
End Class
End Namespace
