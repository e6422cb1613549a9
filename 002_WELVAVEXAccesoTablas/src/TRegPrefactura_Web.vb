' Carries one line of data: Emp_Id, Suc_Id, Usuario_Id and Cliente_Id, a string Articulo_Id, a
' Double Cantidad and a Fecha_Inicio date. Properties only store and return their fields.
' Initialize resets them and is needed because the class has no constructor.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegPrefactura_Web
#Region "Variables Locales para las Propiedades"
    Private _Emp_Id As Int32
    Private _Suc_Id As Int32
    Private _Usuario_Id As Int32
    Private _Cliente_Id As Int32
    Private _Articulo_Id As String
    ''' <summary>
    ''' Cantidad is Double, so fractional quantities are kept; nothing here rejects zero or negative
    ''' values.
    ''' </summary>
    Private _Cantidad As Double
    Private _Fecha_Inicio As Date
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' These two setters omit ByVal, which is the default passing mode in Visual Basic, so they
    ''' behave like the others.
    ''' </summary>
    Property Fecha_Inicio() As Date
        Get
            Fecha_Inicio = _Fecha_Inicio
        End Get
        Set(value As Date)
            _Fecha_Inicio = value
        End Set
    End Property
    Property Cliente_Id() As Int32
        Get
            Cliente_Id = _Cliente_Id
        End Get
        Set(value As Int32)
            _Cliente_Id = value
        End Set
    End Property

    Property Emp_Id() As Int32
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Property Suc_Id() As Int32
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Int32)
            _Suc_Id = value
        End Set
    End Property

    Property Usuario_Id() As Int32
        Get
            Usuario_Id = _Usuario_Id
        End Get
        Set(ByVal value As Int32)
            _Usuario_Id = value
        End Set
    End Property

    Property Articulo_Id() As String
        Get
            Articulo_Id = _Articulo_Id
        End Get
        Set(ByVal value As String)
            _Articulo_Id = value
        End Set
    End Property

    Property Cantidad() As Double
        Get
            Cantidad = _Cantidad
        End Get
        Set(ByVal value As Double)
            _Cantidad = value
        End Set
    End Property
#End Region

#Region "Funciones Generales"
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Usuario_Id = 0
        Me._Articulo_Id = ""
        Me._Cantidad = 0
        Me._Cliente_Id = 0
        ' Fecha_Inicio gets the culture-parsed placeholder literal. Cliente_Id above is reset to
        ' 0, unlike TRegMonederoTarjeta, which uses -1.
        Me._Fecha_Inicio = "1900/01/01"
    End Sub
#End Region
End Class
End Namespace
