' Holds one article row for an order monitor: article id, name, quantity, image path, and the
' branch id and name, exposed as Sucursal_Id and Sucursal_Nombre. Values are passed through
' unchanged.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegExp_Orden_Monitor_Articulo
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Cantidad As Integer
    Private _Imagen_Path As String
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String

    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal value As String)
            _Articulo_Nombre = value
        End Set
    End Property

    Public Property Cantidad() As Integer
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Integer)
            _Cantidad = value
        End Set
    End Property

    Public Property Imagen_Path() As String
        Get
            Return _Imagen_Path
        End Get
        Set(ByVal value As String)
            _Imagen_Path = value
        End Set
    End Property

    Public Property Sucursal_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Sucursal_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property


    ''' <summary>
    ''' Only the four string fields are reset to "". Cantidad and Sucursal_Id keep whatever value
    ''' they had, which is 0 only on a new instance, so a reused object carries its old numbers.
    ''' </summary>
    Public Sub Initialize()
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Imagen_Path = ""
        _Suc_Nombre = ""
    End Sub
    
End Class
End Namespace
