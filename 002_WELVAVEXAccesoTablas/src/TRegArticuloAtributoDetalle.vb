' Holds one detail value of an article attribute: its own id, the ids of the attribute link and
' the attribute detail, the value text, the attribute name and a base flag. TRegArticuloAtributo
' keeps instances of this type in its AtributosDetalle list.
Namespace WELVAVEX.AccesoTablas
Public Class TRegArticuloAtributoDetalle
    Private _Id As Integer
    Private _Articulo_Atributo_Id As Integer
    Private _Atributo_Detalle_Id As Integer
    Private _Valor As String
    Private _Atributo_Nombre As String
    Private _Base As Boolean

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' This is a plain integer. Nothing in this class ties it to a particular TRegArticuloAtributo
    ''' object, so the code that fills both must keep them consistent.
    ''' </summary>
    Public Property Articulo_Atributo_Id() As Integer
        Get
            Return _Articulo_Atributo_Id
        End Get
        Set(value As Integer)
            _Articulo_Atributo_Id = value
        End Set
    End Property

    Public Property Atributo_Detalle_Id() As Integer
        Get
            Return _Atributo_Detalle_Id
        End Get
        Set(value As Integer)
            _Atributo_Detalle_Id = value
        End Set
    End Property

    Public Property Valor() As String
        Get
            Return _Valor
        End Get
        Set(value As String)
            _Valor = value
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
    Public Property Base() As Boolean
        Get
            Return _Base
        End Get
        Set(value As Boolean)
            _Base = value
        End Set
    End Property

    Public Sub Initialize()
        _Id = 0
        _Atributo_Detalle_Id = 0
        _Articulo_Atributo_Id = 0
        _Valor = ""
        _Atributo_Nombre = ""
        _Base = False
    End Sub
End Class
End Namespace
