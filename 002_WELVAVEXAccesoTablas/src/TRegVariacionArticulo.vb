' Holds one variation entry for an article: an attribute id and name, a detail id and name, a Base
' flag value, ArtAttrDetId, a RepresentaImagen value and a Valor text. All properties pass values
' straight through. Initialize sets numbers to 0 and the names to "".
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegVariacionArticulo
    Private _Atributo_Id As Integer
    Private _Atributo_Detalle_Id As Integer
    Private _Atributo_Nombre As String
    Private _Atributo_Detalle_Nombre As String
    Private _Base As Integer
    ''' <summary>
    ''' ArtAttrDetId is a separate integer from Atributo_Detalle_Id; the class does not relate the
    ''' two.
    ''' </summary>
    Private _ArtAttrDetId As Integer
    Private _RepresentaImagen As Integer
    Private _Valor As String

    Public Property Atributo_Id() As Integer
        Get
            Return _Atributo_Id
        End Get
        Set(ByVal value As Integer)
            _Atributo_Id = value
        End Set
    End Property

    Public Property Atributo_Detalle_Id() As Integer
        Get
            Return _Atributo_Detalle_Id
        End Get
        Set(ByVal value As Integer)
            _Atributo_Detalle_Id = value
        End Set
    End Property

    Public Property Atributo_Nombre() As String
        Get
            Return _Atributo_Nombre
        End Get
        Set(ByVal value As String)
            _Atributo_Nombre = value
        End Set
    End Property

    Public Property Atributo_Detalle_Nombre() As String
        Get
            Return _Atributo_Detalle_Nombre
        End Get
        Set(ByVal value As String)
            _Atributo_Detalle_Nombre = value
        End Set
    End Property

    Public Property Base() As Integer
        Get
            Return _Base
        End Get
        Set(ByVal value As Integer)
            _Base = value
        End Set
    End Property

    Public Property ArtAttrDetId() As Integer
        Get
            Return _ArtAttrDetId
        End Get
        Set(ByVal value As Integer)
            _ArtAttrDetId = value
        End Set
    End Property

    Public Property RepresentaImagen() As Integer
        Get
            Return _RepresentaImagen
        End Get
        Set(ByVal value As Integer)
            _RepresentaImagen = value
        End Set
    End Property

    Public Property Valor() As String
        Get
            Return _Valor
        End Get
        Set(ByVal value As String)
            _Valor = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes every integer and empties both names. The integer 0 assigned to _Valor becomes the
    ''' text "0", so a reset entry has Valor "0" rather than "".
    ''' </summary>
    Public Sub Initialize()
        _Atributo_Id = 0
        _Atributo_Detalle_Id = 0
        _Atributo_Nombre = ""
        _Atributo_Detalle_Nombre = ""
        _Base = 0
        _ArtAttrDetId = 0
        _RepresentaImagen = 0
        _Valor = 0
    End Sub
End Class
End Namespace
