' Holds one observation group for a company: its id, name, type text, a pre-sale flag, an update
' date and a 64-bit sequence number. The properties pass straight through to private fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegObservacionGrupo
    Private _Emp_Id As Integer
    Private _GrupoObs_Id As Integer
    Private _Nombre As String
    Private _Tipo As String
    Private _Preventa As Boolean
    Private _Fec_Actualizacion As Date
    ''' <summary>
    ''' Long is 64-bit, so this sequence can exceed the range of the Integer Consecutivo used by
    ''' several other record classes here.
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
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property
    Public Property Preventa() As Boolean
        Get
            Return _Preventa
        End Get
        Set(ByVal value As Boolean)
            _Preventa = value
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
    ''' Brings every field to a known empty state. The date string becomes midnight of January 1,
    ''' 1900 through implicit conversion.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _GrupoObs_Id = 0
        _Nombre = ""
        _Tipo = ""
        _Preventa = False
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
    End Sub
End Class
End Namespace
