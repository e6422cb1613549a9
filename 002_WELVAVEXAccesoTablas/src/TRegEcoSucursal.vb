' Holds one branch record: Emp_Id and Suc_Id, three level ids, contact data, social-network
' handles, flags for sales and delivery options, a menu type, a branch label and a schedule.
' Properties only read and write their backing fields, so nothing ties the flags together.
' Initialize resets all 23 fields, giving zeros, empty strings and False, except TipoMenu, which
' starts at 1.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoSucursal

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' Nivel1_id, Nivel2_id and Nivel3_id are three independent integers; nothing here checks that
    ''' they form a consistent chain.
    ''' </summary>
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nivel3_id As Integer
    Private _Nombre As String
    Private _Direccion As String
    Private _Email As String
    Private _Fax As String
    Private _Telefono As String
    ''' <summary>
    ''' Activo is False after Initialize, so a reset branch reads as inactive until it is set.
    ''' </summary>
    Private _Activo As Boolean
    Private _Facebook As String
    Private _Twitter As String
    Private _Instagram As String
    Private _Pinterest As String
    Private _Youtube As String
    ''' <summary>
    ''' Ecommerce, VentaMultiple_Suc, EntregaDomicilio and RecogerTienda are separate Booleans. The
    ''' class does not stop, for example, both delivery options being False while Ecommerce is True.
    ''' </summary>
    Private _Ecommerce As Boolean
    Private _VentaMultiple_Suc As Boolean
    Private _EntregaDomicilio As Boolean
    Private _RecogerTienda As Boolean
    ''' <summary>
    ''' TipoMenu is a Short, so it accepts only values from -32768 to 32767.
    ''' </summary>
    Private _TipoMenu As Short
    Private _EtiquetaSucursal As String
    Private _Horario As String

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return _Nivel1_id
        End Get
        Set(ByVal value As Integer)
            _Nivel1_id = value
        End Set
    End Property
    Public Property Nivel2_id() As Integer
        Get
            Return _Nivel2_id
        End Get
        Set(ByVal value As Integer)
            _Nivel2_id = value
        End Set
    End Property
    Public Property Nivel3_id() As Integer
        Get
            Return _Nivel3_id
        End Get
        Set(ByVal value As Integer)
            _Nivel3_id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal value As String)
            _Direccion = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return _Fax
        End Get
        Set(ByVal value As String)
            _Fax = value
        End Set
    End Property

    Public Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal value As String)
            _Telefono = value
        End Set
    End Property
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal value As Boolean)
            _Activo = value
        End Set
    End Property
    Public Property Facebook() As String
        Get
            Return _Facebook
        End Get
        Set(ByVal value As String)
            _Facebook = value
        End Set
    End Property
    Public Property Twitter() As String
        Get
            Return _Twitter
        End Get
        Set(ByVal value As String)
            _Twitter = value
        End Set
    End Property
    Public Property Instagram() As String
        Get
            Return _Instagram
        End Get
        Set(ByVal value As String)
            _Instagram = value
        End Set
    End Property
    Public Property Pinterest() As String
        Get
            Return _Pinterest
        End Get
        Set(ByVal value As String)
            _Pinterest = value
        End Set
    End Property
    Public Property Youtube() As String
        Get
            Return _Youtube
        End Get
        Set(ByVal value As String)
            _Youtube = value
        End Set
    End Property

    Public Property Ecommerce() As Boolean
        Get
            Return _Ecommerce
        End Get
        Set(ByVal value As Boolean)
            _Ecommerce = value
        End Set
    End Property

    Public Property VentaMultiple_Suc() As Boolean
        Get
            Return _VentaMultiple_Suc
        End Get
        Set(ByVal value As Boolean)
            _VentaMultiple_Suc = value
        End Set
    End Property
    Public Property EntregaDomicilio() As Boolean
        Get
            Return _EntregaDomicilio
        End Get
        Set(ByVal value As Boolean)
            _EntregaDomicilio = value
        End Set
    End Property
    Public Property RecogerTienda() As Boolean
        Get
            Return _RecogerTienda
        End Get
        Set(ByVal value As Boolean)
            _RecogerTienda = value
        End Set
    End Property

    Public Property TipoMenu() As Short
        Get
            Return _TipoMenu
        End Get
        Set(ByVal value As Short)
            _TipoMenu = value
        End Set
    End Property

    Public Property EtiquetaSucursal() As String
        Get
            Return _EtiquetaSucursal
        End Get
        Set(ByVal value As String)
            _EtiquetaSucursal = value
        End Set
    End Property

    ''' <summary>
    ''' Runs through every field, including _Horario, whose property is declared after this method,
    ''' so a reset leaves no field at its language default.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Nivel1_id = 0
        _Nivel2_id = 0
        _Nivel3_id = 0
        _Nombre = ""
        _Direccion = ""
        _Email = ""
        _Fax = ""
        _Telefono = ""
        _Activo = False
        _Facebook = ""
        _Twitter = ""
        _Instagram = ""
        _Pinterest = ""
        _Youtube = ""
        _Ecommerce = False
        _VentaMultiple_Suc = False
        _EntregaDomicilio = False
        _RecogerTienda = False
        ' The one non-zero default: a reset branch has TipoMenu 1 rather than 0.
        _TipoMenu = 1
        _EtiquetaSucursal = ""
        _Horario = ""
    End Sub

    ''' <summary>
    ''' The schedule is free text; Initialize sets it to "".
    ''' </summary>
    Public Property Horario() As String
        Get
            Return _Horario
        End Get
        Set(ByVal value As String)
            _Horario = value
        End Set
    End Property

End Class
End Namespace
