' Carries one plan-list row that ties a Monedero_Id to a Liga id and name, with a percentage and a
' discount held as text, plus a list type and an update timestamp. TRegMonederoPlanLealtad keeps a
' List of these in Tipo_Lista_Monedero, so one plan record can carry several list entries.
' Properties pass values straight to private fields, and Initialize supplies the defaults.
Imports WELVAVEX.AccesoTablas

Namespace WELVAVEX.AccesoTablas
Public Class TRegListaPlan
    '============================================
    ' ======================================================================
    Private _Consecutivo As Integer
    Private _Emp_Id As Integer
    Private _Monedero_Id As Integer
    Private _Liga_Id As String
    Private _Liga_Nombre As String
    ''' <summary>
    ''' Monedero_Porcentaje and Monedero_Descuento are Strings, so any numeric parsing or formatting
    ''' happens in the code that fills or reads them.
    ''' </summary>
    Private _Monedero_Porcentaje As String
    Private _Monedero_Descuento As String
    Private _Fec_Actualizacion As DateTime
    Private _Tipo_Lista As String

    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(Value As Integer)
            _Consecutivo = Value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(Value As Integer)
            _Emp_Id = Value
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
    Public Property Liga_Id() As String
        Get
            Return _Liga_Id
        End Get
        Set(Value As String)
            _Liga_Id = Value
        End Set
    End Property
    Public Property Liga_Nombre() As String
        Get
            Return _Liga_Nombre
        End Get
        Set(Value As String)
            _Liga_Nombre = Value
        End Set
    End Property
    Public Property Monedero_Porcentaje() As String
        Get
            Return _Monedero_Porcentaje
        End Get
        Set(Value As String)
            _Monedero_Porcentaje = Value
        End Set
    End Property
    Public Property Monedero_Descuento() As String
        Get
            Return _Monedero_Descuento
        End Get
        Set(Value As String)
            _Monedero_Descuento = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Tipo_Lista() As String
        Get
            Return _Tipo_Lista
        End Get
        Set(Value As String)
            _Tipo_Lista = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets every string to empty, every number to zero and Fec_Actualizacion to Now. No
    ''' constructor in the class runs it, so a new instance has Nothing strings until this is
    ''' called.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_Id = 0
        _Monedero_Id = 0
        _Liga_Id = ""
        _Liga_Nombre = ""
        _Monedero_Porcentaje = ""
        _Monedero_Descuento = ""
        _Fec_Actualizacion = Now
        _Tipo_Lista = ""
    End Sub
End Class
End Namespace
