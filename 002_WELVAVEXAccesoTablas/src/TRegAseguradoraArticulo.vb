' Holds one row that links an insurer to an article and carries a discount value. The properties
' pass values straight to and from private fields. Initialize replaces the language defaults
' (Nothing for the article id, DateTime.MinValue for the date) with an empty string and
' 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAseguradoraArticulo
    Private _Id As Int32
    Private _Aseguradora_Id As Int32
    ''' <summary>
    ''' Kept as a String, while both ids above it are Int32.
    ''' </summary>
    Private _Articulo_Id As String
    Private _Articulo_Descuento As Double
    Private _Fec_Actualizacion As DateTime

    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal Value As Int32)
            _Id = Value
        End Set
    End Property
    Public Property Aseguradora_Id() As Int32
        Get
            Return _Aseguradora_Id
        End Get
        Set(ByVal Value As Int32)
            _Aseguradora_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    Public Property Articulo_Descuento() As Double
        Get
            Return _Articulo_Descuento
        End Get
        Set(ByVal Value As Double)
            _Articulo_Descuento = Value
        End Set
    End Property

    Public Sub Initialize()
        Me._Id = 0
        Me._Aseguradora_Id = 0
        Me._Articulo_Id = ""
        ' The discount starts at 0. The setter enforces no range, sign or unit.
        Me._Articulo_Descuento = 0
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub 

End Class
End Namespace
