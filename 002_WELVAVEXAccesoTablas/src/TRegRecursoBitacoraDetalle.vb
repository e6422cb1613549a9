' Holds one detail line of a resource log entry: entry and detail ids, company, resource, state,
' user, an observation, a text and a date. Its fields and types are identical to
' TRegBitacoraObservacion. As there, the constructor is empty, so Initialize is needed to get
' empty strings and the 1900 placeholder date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegRecursoBitacoraDetalle
    ''' <summary>
    ''' Consecutivo_id has the same Long type as TRegRecursoBitacora.Consecutivo_id, so the two can
    ''' be compared without conversion.
    ''' </summary>
    Dim _Consecutivo_id As Long
    Dim _Detalle_id As Integer
    Dim _Emp_id As Integer
    ''' <summary>
    ''' Recurso_id is an Integer here although TRegRecursoBitacora stores it as Long, so assigning
    ''' from there narrows and overflows above Integer.MaxValue.
    ''' </summary>
    Dim _Recurso_id As Integer
    ''' <summary>
    ''' Estado is an Integer with no range check, the same type as Estado in TRegRecursoBitacora.
    ''' </summary>
    Dim _Estado As Integer
    Dim _Usuario_id As Integer
    Dim _Observacion As String
    Dim _Texto As String
    Dim _Fecha As Date


#Region "Propiedades"

    Public Property Consecutivo_id() As Long
        Get
            Return _Consecutivo_id
        End Get
        Set(value As Long)
            _Consecutivo_id = value
        End Set
    End Property

    Public Property Detalle_id() As Integer
        Get
            Return _Detalle_id
        End Get
        Set(value As Integer)
            _Detalle_id = value
        End Set
    End Property

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Recurso_id() As Integer
        Get
            Return _Recurso_id
        End Get
        Set(value As Integer)
            _Recurso_id = value
        End Set
    End Property

    Public Property Estado() As Integer
        Get
            Return _Estado
        End Get
        Set(value As Integer)
            _Estado = value
        End Set
    End Property

    Public Property Usuario_id() As Integer
        Get
            Return _Usuario_id
        End Get
        Set(value As Integer)
            _Usuario_id = value
        End Set
    End Property

    Public Property Observacion() As String
        Get
            Return _Observacion
        End Get
        Set(value As String)
            _Observacion = value
        End Set
    End Property

    Public Property Texto() As String
        Get
            Return _Texto
        End Get
        Set(value As String)
            _Texto = value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property

#End Region

    Public Sub New()
    End Sub

    Public Sub Initialize()
        _Consecutivo_id = 0
        _Detalle_id = 0
        _Emp_id = 0
        _Recurso_id = 0
        _Estado = 0
        _Usuario_id = 0
        _Observacion = ""
        _Texto = ""
        _Fecha = New Date(1900, 1, 1)
    End Sub

End Class
End Namespace
