' Holds a TRegSucursalFE record: its Id, the Emisor integer, the Origen text, the origin branch
' number as text, Descripcion, the NumSucursalHacienda integer and the update date. Initialize
' blanks the text and zeroes the numbers.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalFE
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _Emisor As Integer
    Public Property Emisor() As Integer
        Get
            Return _Emisor
        End Get
        Set(ByVal value As Integer)
            _Emisor = value
        End Set
    End Property

    Private _Origen As String
    Public Property Origen() As String
        Get
            Return _Origen
        End Get
        Set(ByVal value As String)
            _Origen = value
        End Set
    End Property

    ''' <summary>
    ''' This is a String, while NumSucursalHacienda is an Integer. Mapping one to the other needs a
    ''' conversion, and only the String keeps leading zeros.
    ''' </summary>
    Private _NumSucursalOrigen As String
    Public Property NumSucursalOrigen() As String
        Get
            Return _NumSucursalOrigen
        End Get
        Set(ByVal value As String)
            _NumSucursalOrigen = value
        End Set
    End Property

    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Private _NumSucursalHacienda As Integer
    Public Property NumSucursalHacienda() As Integer
        Get
            Return _NumSucursalHacienda
        End Get
        Set(ByVal value As Integer)
            _NumSucursalHacienda = value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Sub Initialize()
        _Id = 0
        _Emisor = 0
        _Origen = ""
        _NumSucursalOrigen = ""
        _Descripcion = ""
        _NumSucursalHacienda = 0
        ' Assigning Nothing to a Date gives Date.MinValue, midnight on January 1 of year 1, not
        ' the 1900 date that other records in this namespace use.
        _Fec_Actualizacion = Nothing
    End Sub
End Class
End Namespace
