' Holds a record that classifies a customer's observation. It carries company and customer ids, an
' observation group id and name, a type id and name, and a string field for the observation type.
' Properties pass values through unchanged. Initialize resets the ids and the type string but
' leaves both names alone.
Namespace WELVAVEX.AccesoTablas
Public Class TRegClienteTipoObservacion

    Dim _Emp_Id As Integer                                 'Número de empresa al que pertenece este grupo
    Dim _Cliente_Id As Integer                             'Código del cliente
    Dim _GrupoObs_Id As Integer                            'Código del grupo de observaciones
    Dim _Tipo_Id As Integer
    Dim _Tipo_Nombre As String
    Dim _GrupoObs_Nombre As String
    Dim _Cliente_Tipo_Obser_Tipo As String                 'Consecutivo de la observacion

    Public Property GrupoObs_Nombre() As String
        Get
            GrupoObs_Nombre = _GrupoObs_Nombre
        End Get
        Set(ByVal Value As String)
            _GrupoObs_Nombre = Value
        End Set
    End Property
    Public Property Tipo_Nombre() As String
        Get
            Tipo_Nombre = _Tipo_Nombre
        End Get
        Set(ByVal Value As String)
            _Tipo_Nombre = Value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Cliente_Id() As Integer
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property
    Public Property GrupoObs_Id() As Integer
        Get
            GrupoObs_Id = _GrupoObs_Id
        End Get
        Set(ByVal Value As Integer)
            _GrupoObs_Id = Value
        End Set
    End Property
    Public Property Cliente_Tipo_Obser_Tipo() As String
        Get
            Cliente_Tipo_Obser_Tipo = _Cliente_Tipo_Obser_Tipo
        End Get
        Set(ByVal Value As String)
            _Cliente_Tipo_Obser_Tipo = Value
        End Set
    End Property

    Public Property Tipo_Id() As Integer
        Get
            Tipo_Id = _Tipo_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' GrupoObs_Nombre and Tipo_Nombre are not touched here. A reused instance still shows the
    ''' previous record's names until a caller reassigns them.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Cliente_Id = 0
        _GrupoObs_Id = 0
        _Cliente_Tipo_Obser_Tipo = ""
        _Tipo_Id = 0
    End Sub
End Class
End Namespace
