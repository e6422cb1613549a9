' Holds one TRegRutaCliente row linking Ruta_id and Cliente_id under Emp_id, together with an
' Orden position, an update date and a Ruta_Default flag. Each property stores its value
' unchecked, so nothing here keeps Orden unique within a route or limits a client to one default
' route.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRutaCliente
    Dim _Emp_id As Integer
    Dim _Ruta_id As Integer
    Dim _Cliente_id As Long
    Dim _Orden As Long
    Dim _Fec_Actualizacion As Date
    Dim _Ruta_Default As Boolean
    Public Property Emp_id As Integer
        Get
            Emp_id = _Emp_id
        End Get
        Set(ByVal value As Integer)
            _Emp_id = value
        End Set
    End Property
    Public Property Ruta_id As Integer
        Get
            Ruta_id = _Ruta_id
        End Get
        Set(ByVal value As Integer)
            _Ruta_id = value
        End Set
    End Property
    Public Property Cliente_id As Long
        Get
            Cliente_id = _Cliente_id
        End Get
        Set(ByVal value As Long)
            _Cliente_id = value
        End Set
    End Property
    Public Property Orden As Long
        Get
            Orden = _Orden
        End Get
        Set(ByVal value As Long)
            _Orden = value
        End Set
    End Property
    Public Property Fec_Actualizacion As Date
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Property Ruta_Default As Boolean
        Get
            Ruta_Default = _Ruta_Default
        End Get
        Set(ByVal value As Boolean)
            _Ruta_Default = value
        End Set
    End Property
    Sub Initialize()
        _Emp_id = 0
        _Ruta_id = 0
        _Cliente_id = 0
        _Orden = 0
        _Fec_Actualizacion = "1900/01/01"
        ' Assigning Nothing to a Boolean yields False, so Ruta_Default reads False after
        ' Initialize, the same value a new instance holds; the update date becomes 1 January 1900.
        _Ruta_Default = Nothing
    End Sub
End Class
End Namespace
