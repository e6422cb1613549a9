' Groups five independent lists of TRegFiltro entries so a caller can pass several filter sets in
' one object. The lists start as Nothing and exist only after Initialize runs, so Initialize must
' come before any Add or loop over a list.
Namespace WELVAVEX.AccesoTablas
Public Class TRegListaFiltro
    Private _Filtro1 As List(Of TRegFiltro)
    Private _Filtro2 As List(Of TRegFiltro)
    Private _Filtro3 As List(Of TRegFiltro)
    Private _Filtro4 As List(Of TRegFiltro)
    Private _Filtro5 As List(Of TRegFiltro)
    ''' <summary>
    ''' The getter and setter hand out the list reference itself. Adding to the returned list
    ''' changes this object's contents, and a list assigned here stays shared with the caller.
    ''' </summary>
    Public Property Filtro1() As List(Of TRegFiltro)
        Get
            Return _Filtro1
        End Get
        Set(ByVal Value As List(Of TRegFiltro))
            _Filtro1 = Value
        End Set
    End Property
    Public Property Filtro2() As List(Of TRegFiltro)
        Get
            Return _Filtro2
        End Get
        Set(ByVal Value As List(Of TRegFiltro))
            _Filtro2 = Value
        End Set
    End Property
    Public Property Filtro3() As List(Of TRegFiltro)
        Get
            Return _Filtro3
        End Get
        Set(ByVal Value As List(Of TRegFiltro))
            _Filtro3 = Value
        End Set
    End Property
    Public Property Filtro4() As List(Of TRegFiltro)
        Get
            Return _Filtro4
        End Get
        Set(ByVal Value As List(Of TRegFiltro))
            _Filtro4 = Value
        End Set
    End Property
    Public Property Filtro5() As List(Of TRegFiltro)
        Get
            Return _Filtro5
        End Get
        Set(ByVal Value As List(Of TRegFiltro))
            _Filtro5 = Value
        End Set
    End Property
    ''' <summary>
    ''' Each call builds five new empty lists. References a caller took earlier keep pointing at the
    ''' old lists and no longer affect this object.
    ''' </summary>
    Public Sub Initialize()
        _Filtro1 = New List(Of TRegFiltro)
        _Filtro2 = New List(Of TRegFiltro)
        _Filtro3 = New List(Of TRegFiltro)
        _Filtro4 = New List(Of TRegFiltro)
        _Filtro5 = New List(Of TRegFiltro)
    End Sub
End Class
End Namespace
