' Pairs integer ids with several names and a text id, each behind a plain property; Initialize
' clears them to 0 or empty text.
Namespace WELVAVEX.AccesoTablas
Public Class TRegVariacion
    ''' <summary>
    ''' Int32 and Integer name the same type, so fields declared Int32 match properties declared
    ''' Integer with no conversion.
    ''' </summary>
    Private _Variacion As Int32
    Private _Atributo_Id As Int32
    Private _Articulo_Nombre As String
    ''' <summary>
    ''' The field and the property both keep the spelling Artributo_Detalle_Id, so code that binds
    ''' by name must use it exactly.
    ''' </summary>
    Private _Artributo_Detalle_Id As Integer
    Private _Atributo_Nombre As String
    Private _Atributo_Detalle_Nombre As String
    ''' <summary>
    ''' The field _ArticuloId backs the property Articulo_Id; the underscores differ, so searching
    ''' by the field name will not find the property.
    ''' </summary>
    Private _ArticuloId As String
    Public Property Variacion() As Int32
        Get
            Return _Variacion
        End Get
        Set(value As Int32)
            _Variacion = value
        End Set
    End Property

    Public Property Atributo_Id() As Integer
        Get
            Return _Atributo_Id
        End Get
        Set(value As Integer)
            _Atributo_Id = value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(value As String)
            _Articulo_Nombre = value
        End Set
    End Property

    Public Property Artributo_Detalle_Id() As Integer
        Get
            Return _Artributo_Detalle_Id
        End Get
        Set(value As Integer)
            _Artributo_Detalle_Id = value
        End Set
    End Property

    Public Property Atributo_Nombre() As String
        Get
            Return _Atributo_Nombre
        End Get
        Set(value As String)
            _Atributo_Nombre = value
        End Set
    End Property

    Public Property Atributo_Detalle_Nombre() As String
        Get
            Return _Atributo_Detalle_Nombre
        End Get
        Set(value As String)
            _Atributo_Detalle_Nombre = value
        End Set
    End Property

    Public Property Articulo_Id As String
        Get
            Return _ArticuloId
        End Get
        Set(value As String)
            _ArticuloId = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the seven fields in a different order from their declaration; all of them are
    ''' covered, and this record has no date field.
    ''' </summary>
    Sub Initialize()
        _Variacion = 0
        _ArticuloId = ""
        _Atributo_Id = 0
        _Atributo_Nombre = ""
        _Articulo_Nombre = ""
        _Artributo_Detalle_Id = 0
        _Atributo_Detalle_Nombre = ""


    End Sub
End Class
End Namespace
