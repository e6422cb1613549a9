' Describes one table to synchronize: its name, a position in Orden, a Filtros text and a
' Fecha_Sincronizar date, each as a pass-through property.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSincroniza_Tablas
    Private _Nombre As String
    Private _Orden As Integer
    Private _Filtros As String
    Private _Fecha_Sincronizar As Date

    Public Property Nombre As String
        Set(value As String)
            _Nombre = value
        End Set

        Get
            Return _Nombre
        End Get
    End Property

    Public Property Orden As Integer
        Set(value As Integer)
            _Orden = value
        End Set

        Get
            Return _Orden
        End Get
    End Property

    Public Property Filtros As String
        Set(value As String)
            _Filtros = value
        End Set

        Get
            Return _Filtros
        End Get
    End Property
    Public Property Fecha_Sincronizar As Date
        Set(value As Date)
            _Fecha_Sincronizar = value
        End Set
        Get
            Return _Fecha_Sincronizar
        End Get
    End Property

    ''' <summary>
    ''' Only the name, order and filters are reset. Fecha_Sincronizar keeps its previous value,
    ''' which on a new instance is Date's default of 1 January 0001.
    ''' </summary>
    Public Sub Initialize()
        _Nombre = ""
        _Orden = 0
        _Filtros = ""
    End Sub
End Class
End Namespace
