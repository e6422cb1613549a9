' Holds one TRegRuta record: integer ids, a Nombre, a Boolean Estado, a DataSet in Detalle and an
' update date. Properties store values as given. Detalle keeps a reference to the caller's DataSet
' object rather than a copy, so changes made through either reference are seen by both.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRuta
    Dim _Emp_id As Integer
    Dim _Ruta_id As Integer
    Dim _Nombre As String
    Dim _Estado As Boolean
    Dim _Detalle As DataSet
    Dim _Fec_Actualizacion As Date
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
    Public Property Nombre As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Estado As Boolean
        Get
            Estado = _Estado
        End Get
        Set(ByVal value As Boolean)
            _Estado = value
        End Set
    End Property
    Public Property Detalle As DataSet
        Get
            Detalle = _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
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
    ''' <summary>
    ''' Assigning Nothing to a Boolean yields False, so Estado ends False. Detalle ends Nothing, so
    ''' callers must check it before reading its tables. The date text becomes 1 January 1900.
    ''' </summary>
    Sub Initialize()
        _Emp_id = 0
        _Ruta_id = 0
        _Nombre = ""
        _Estado = Nothing
        _Detalle = Nothing
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
