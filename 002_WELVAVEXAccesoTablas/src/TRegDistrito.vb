' Holds a record keyed by three integer ids, IdProvincia, IdCanton and IdDistrito, plus a
' description and an update date. Its keys are the first three of TRegBarrio and add one level to
' TRegCanton. Properties store any value unchecked, and defaults come only from an explicit
' Initialize call.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegDistrito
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

        Private _IdDistrito As Integer
        Public Property IdDistrito() As Integer
            Get
                Return _IdDistrito
            End Get
            Set(value As Integer)
                _IdDistrito = value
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
        ''' Every id becomes 1 here; a new instance that skips this call has all three ids at 0
        ''' instead.
        ''' </summary>
        Public Sub Initialize()
            _IdProvincia = 1
            _IdCanton = 1
            _IdDistrito = 1
            _Descripcion = ""
            ' This line relies on implicit String-to-Date conversion, so turning Option Strict On
            ' would stop it from compiling.
            _FechaActualizacion = "1900-01-01"

        End Sub
    End Class
End Namespace
