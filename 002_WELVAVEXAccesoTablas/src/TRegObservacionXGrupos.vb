' Holds one link between an observation and an observation group for a company, with an update
' date and a 64-bit sequence number.
Namespace WELVAVEX.AccesoTablas
Public Class TRegObservacionXGrupos
    Private _Emp_Id As Integer
    Private _GrupoObs_Id As Integer
    Private _Observ_Id As Integer
    Private _Fec_Actualizacion As Date
    ''' <summary>
    ''' Long matches the Consecutivo type in the observation-group record, so the two sequence
    ''' values compare without conversion.
    ''' </summary>
    Private _Consecutivo As Long
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property GrupoObs_Id() As Integer
        Get
            Return _GrupoObs_Id
        End Get
        Set(ByVal value As Integer)
            _GrupoObs_Id = value
        End Set
    End Property
    Public Property Observ_Id() As Integer
        Get
            Return _Observ_Id
        End Get
        Set(ByVal value As Integer)
            _Observ_Id = value
        End Set
    End Property  
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    Public Property Consecutivo() As Long
        Get
            Return _Consecutivo
        End Get
        Set(ByVal value As Long)
            _Consecutivo = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes both ids and the sequence, and sets the date through implicit string-to-Date
    ''' conversion.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _GrupoObs_Id = 0
        _Observ_Id = 0
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
    End Sub
End Class
End Namespace
