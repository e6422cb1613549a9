' Holds a shopping cart header: company, branch, customer, type, date, delivery choice, address
' reference and pickup branch. Several public names differ from their fields: Empresa, Sucursal,
' Carrito and Socio read and write _Emp_Id, _Suc_Id, _Carrito_Id and _Socio_Id. Any code that maps
' columns by field name needs this mapping. Values are stored without validation.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoCarrito
    Private _Carrito_Id As Integer
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' The customer key is a Long, wider than the Integer used for the cart and branch keys.
    ''' </summary>
    Private _Socio_Id As Long
    Private _Fecha As Date
    Private _Tipo As Integer
    Private _Venta_Tipo_Entrega As Integer
    Private _Ubicacion_Direccion As Integer
    ''' <summary>
    ''' The pickup branch is kept in its own field, separate from the cart's branch _Suc_Id, so the
    ''' two may differ.
    ''' </summary>
    Private _Suc_Id_Recoger As Integer
    Public Property Empresa() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Public Property Sucursal() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property
    Public Property Carrito() As Integer
        Get
            Return Me._Carrito_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Carrito_Id = Value
        End Set
    End Property

    Public Property Socio() As Long
        Get
            Return Me._Socio_Id
        End Get
        Set(ByVal Value As Long)
            Me._Socio_Id = Value
        End Set
    End Property
    Public Property Tipo() As Integer
        Get
            Return Me._Tipo
        End Get
        Set(ByVal Value As Integer)
            Me._Tipo = Value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Value As Date)
            Me._Fecha = Value
        End Set
    End Property

    Public Property Venta_TipoEntrega() As Integer
        Get
            Return Me._Venta_Tipo_Entrega
        End Get
        Set(ByVal Value As Integer)
            Me._Venta_Tipo_Entrega = Value
        End Set
    End Property
    Public Property Ubicacion_Direccion() As Integer
        Get
            Return Me._Ubicacion_Direccion
        End Get
        Set(ByVal Value As Integer)
            Me._Ubicacion_Direccion = Value
        End Set
    End Property
    Public Property Sucursal_Recoger() As Integer
        Get
            Return Me._Suc_Id_Recoger
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id_Recoger = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets every integer key and code to zero, and sets the date to 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Carrito_Id = 0
        Me._Socio_Id = 0
        Me._Tipo = 0
        ' The literal "1900/1/1" converts to the same date as the "1900/01/01" literals used
        ' elsewhere.
        Me._Fecha = "1900/1/1"
        Me._Venta_Tipo_Entrega = 0
        Me._Ubicacion_Direccion = 0
        Me._Suc_Id_Recoger = 0
    End Sub

End Class
End Namespace
