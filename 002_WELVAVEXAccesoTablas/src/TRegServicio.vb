' Holds one service definition as private fields behind properties, keyed by Emp_Id and a text
' Servicio_Id, with flags for express use, point-of-sale use and VAT return. Express and
' Punto_Venta are second names over the same two backing fields as Tipo_Express and
' Tipo_Punto_Venta, so both names in each pair always agree. Donacion is an auto-property with its
' own storage.
Namespace WELVAVEX.AccesoTablas
Public Class TRegServicio
    Private _Emp_Id As Integer
    Private _Servicio_Id As String
    Private _Nombre As String
    Private _Tipo_Express As Boolean
    Private _Tipo_Punto_Venta As Boolean
    Private _Fec_Actualizacion As Date
    Private _Devuelve_IVA As Boolean

    Public Property Emp_Id As Integer
        Set(value As Integer)
            _Emp_Id = value
        End Set

        Get
            Return _Emp_Id
        End Get
    End Property
    Public Property Servicio_Id As String
        Set(value As String)
            _Servicio_Id = value
        End Set

        Get
            Return _Servicio_Id
        End Get
    End Property
    Public Property Nombre As String
        Set(value As String)
            _Nombre = value
        End Set

        Get
            Return _Nombre
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set

        Get
            Return _Fec_Actualizacion
        End Get
    End Property

    Public Property Tipo_Express As Boolean
        Set(value As Boolean)
            _Tipo_Express = value
        End Set

        Get
            Return _Tipo_Express
        End Get
    End Property

    Public Property Tipo_Punto_Venta As Boolean
        Set(value As Boolean)
            _Tipo_Punto_Venta = value
        End Set

        Get
            Return _Tipo_Punto_Venta
        End Get
    End Property
    Public Property Devuelve_IVA As Boolean
        Set(value As Boolean)
            _Devuelve_IVA = value
        End Set

        Get
            Return _Devuelve_IVA
        End Get
    End Property
    Public Sub Initialize()
        _Emp_Id = 0
        ' Servicio_Id resets to the text "0", not an empty string, so a check for an unset id
        ' after Initialize must compare against "0".
        _Servicio_Id = "0"
        _Nombre = ""
        _Fec_Actualizacion = CDate("1900/01/01")
        _Tipo_Express = False
        _Tipo_Punto_Venta = False
        ' Donacion is not reset here. After Initialize it keeps its last value, and on a new
        ' instance it starts as False.
        _Devuelve_IVA = False
    End Sub

    ' Members part 011 (TServicio) reads and writes.
    Public Property Donacion As Boolean
    ''' <summary>
    ''' Writing Express sets _Tipo_Express, so a following read of Tipo_Express returns the same
    ''' value. For example, after Express = True, Tipo_Express gives True.
    ''' </summary>
    Public Property Express As Boolean
        Get
            Return _Tipo_Express
        End Get
        Set(value As Boolean)
            _Tipo_Express = value
        End Set
    End Property
    Public Property Punto_Venta As Boolean
        Get
            Return _Tipo_Punto_Venta
        End Get
        Set(value As Boolean)
            _Tipo_Punto_Venta = value
        End Set
    End Property
End Class
End Namespace
