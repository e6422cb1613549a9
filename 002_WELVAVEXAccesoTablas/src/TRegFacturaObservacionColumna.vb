' Holds a named column of an observation, identified by the observation id and a column id, with
' its last-update date. It carries no company id.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFacturaObservacionColumna

    Dim _Observ_Id As Integer                   'Código de la observacion
    Dim _Observ_Columna_Id As Integer           'Codigo de la columna
    Dim _Observ_Columna_Nombre As String        'Nombre de la columna
    Dim _Fec_Actualizacion As Date

    Public Property Observ_Id As Integer
        Get
            Observ_Id = _Observ_Id
        End Get
        Set(ByVal Value As Integer)
            _Observ_Id = Value
        End Set
    End Property

    Public Property Observ_Columna_Id As Integer
        Get
            Observ_Columna_Id = _Observ_Columna_Id
        End Get
        Set(ByVal Value As Integer)
            _Observ_Columna_Id = Value
        End Set
    End Property

    Public Property Observ_Columna_Nombre As String
        Get
            Observ_Columna_Nombre = _Observ_Columna_Nombre
        End Get
        Set(ByVal Value As String)
            _Observ_Columna_Nombre = Value
        End Set
    End Property

    Public Property Fec_Actualizacion As Date
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Observ_Columna_Id is not reset, so a reused instance keeps its previous column id. The date
    ''' becomes 1 January 1900 through String-to-Date conversion.
    ''' </summary>
    Public Sub Initialize()
        _Observ_Id = 0
        _Observ_Columna_Nombre = ""
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
