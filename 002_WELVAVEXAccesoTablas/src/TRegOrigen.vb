' Holds a record with a string Id, a description and an update date, each kept in a private field
' behind a plain property.
Namespace WELVAVEX.AccesoTablas
Public Class TRegOrigen
    Private _Id As String
    Public Property Id() As String
        Get
            Return _Id
        End Get
        Set(value As String)
            _Id = value
        End Set
    End Property
    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(value As String)
            _Descripcion = value
        End Set
    End Property
    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Spelled Inicialize, not Initialize, so callers must use this exact name. Assigning Nothing
    ''' to the Date leaves it at #1/1/0001#, not 1900.
    ''' </summary>
    Public Sub Inicialize()
        _Id = ""
        _Descripcion = ""
        _Fec_Actualizacion = Nothing
    End Sub
End Class

End Namespace
