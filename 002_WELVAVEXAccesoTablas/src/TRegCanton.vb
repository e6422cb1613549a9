' Holds a record identified by the pair IdProvincia and IdCanton, with a description and an update
' date, behind properties that store whatever they are given. Its Initialize must be called
' explicitly to get the defaults that the district and barrio records use.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegCanton
        Private _IdProvincia As Integer
        Public Property IdProvincia() As Integer
            Get
                Return _IdProvincia
            End Get
            Set(value As Integer)
                _IdProvincia = value
            End Set
        End Property

        Private _IdCanton As Integer
        Public Property IdCanton() As Integer
            Get
                Return _IdCanton
            End Get
            Set(value As Integer)
                _IdCanton = value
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

        Private _FechaActualizacion As Date
        Public Property FechaActualizacion() As Date
            Get
                Return _FechaActualizacion
            End Get
            Set(value As Date)
                _FechaActualizacion = value
            End Set
        End Property

        ''' <summary>
        ''' Sets both ids to 1, Descripcion to an empty string and FechaActualizacion to 1 January
        ''' 1900, the same values TRegDistrito and TRegBarrio give their matching fields.
        ''' </summary>
        Public Sub Initialize()
            _IdProvincia = 1
            _IdCanton = 1
            _Descripcion = ""
            _FechaActualizacion = "1900-01-01"

        End Sub
    End Class
End Namespace
