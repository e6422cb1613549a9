' Plain record combining branch, article, sale-date, warranty, client, invoice, quantity and price
' fields. It sits under the Reporte region and only stores values, without filtering, totalling or
' checking anything. Fecha_Venta_Del and Fecha_Venta_Al form a date pair beside single values such
' as Factura_Id, Cantidad and Precio. Initialize gives Casa_Id and Marca_Id the value 1, while
' every other numeric field goes to 0.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

#Region "Reporte"

    Public Class TRegTallerArticulo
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
        ''' <summary>
        ''' Suc_Nombre sits next to Suc_Id; the two are set independently and never checked against
        ''' each other.
        ''' </summary>
        Public Property Suc_Nombre() As String
            Get
                Return _Suc_Nombre
            End Get
            Set(ByVal value As String)
                _Suc_Nombre = value
            End Set
        End Property
        Public Property Casa_Id() As Integer
            Get
                Return _Casa_Id
            End Get
            Set(ByVal value As Integer)
                _Casa_Id = value
            End Set
        End Property
        Public Property Marca_Id() As Integer
            Get
                Return _Marca_Id
            End Get
            Set(ByVal value As Integer)
                _Marca_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Articulo_Id is a String, unlike the integer ids, so codes with leading zeros or letters
        ''' keep their exact text.
        ''' </summary>
        Public Property Articulo_Id() As String
            Get
                Return _Articulo_Id
            End Get
            Set(ByVal value As String)
                _Articulo_Id = value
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
        Public Property Serie() As String
            Get
                Return _Serie
            End Get
            Set(ByVal value As String)
                _Serie = value
            End Set
        End Property
        Public Property Modelo() As String
            Get
                Return _Modelo
            End Get
            Set(ByVal value As String)
                _Modelo = value
            End Set
        End Property
        ''' <summary>
        ''' The Del and Al dates are two independent values; nothing orders them, and Initialize
        ''' sets both to the same 1 January 1900.
        ''' </summary>
        Public Property Fecha_Venta_Del() As Date
            Get
                Return _Fecha_Venta_Del
            End Get
            Set(ByVal value As Date)
                _Fecha_Venta_Del = value
            End Set
        End Property
        Public Property Fecha_Venta_Al() As Date
            Get
                Return _Fecha_Venta_Al
            End Get
            Set(ByVal value As Date)
                _Fecha_Venta_Al = value
            End Set
        End Property
        ''' <summary>
        ''' Tiene_Garantia and Fecha_Vence_Garantia are not linked: setting the flag does not set a
        ''' date, and a date can be stored while the flag is False.
        ''' </summary>
        Public Property Tiene_Garantia() As Boolean
            Get
                Return _Tiene_Garantia
            End Get
            Set(ByVal value As Boolean)
                _Tiene_Garantia = value
            End Set
        End Property
        ''' <summary>
        ''' Held as Integer, while TRegTallerCliente and TRegArchivo keep Cliente_Id as Long, so a
        ''' value moved from those records must fit the Integer range.
        ''' </summary>
        Public Property Cliente_Id() As Integer
            Get
                Return _Cliente_Id
            End Get
            Set(ByVal value As Integer)
                _Cliente_Id = value
            End Set
        End Property
        Public Property Fecha_Vence_Garantia() As Date
            Get
                Return _Fecha_Vence_Garantia
            End Get
            Set(ByVal value As Date)
                _Fecha_Vence_Garantia = value
            End Set
        End Property
        Public Property Factura_Id() As Integer
            Get
                Return _Factura_Id
            End Get
            Set(ByVal value As Integer)
                _Factura_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Cantidad and Precio are stored apart and no total is derived here; a line amount such as
        ''' 3 × 25.5 = 76.5 has to be computed by the caller.
        ''' </summary>
        Public Property Cantidad() As Integer
            Get
                Return _Cantidad
            End Get
            Set(ByVal value As Integer)
                _Cantidad = value
            End Set
        End Property
        ''' <summary>
        ''' Precio is a Double, so decimal prices are approximated in binary floating point.
        ''' </summary>
        Public Property Precio() As Double
            Get
                Return _Precio
            End Get
            Set(ByVal value As Double)
                _Precio = value
            End Set
        End Property

        Private _Emp_Id As Integer
        Private _Suc_Id As Integer
        Private _Suc_Nombre As String
        Private _Casa_Id As Integer
        Private _Marca_Id As Integer
        Private _Articulo_Id As String
        Private _Nombre As String
        Private _Serie As String
        Private _Modelo As String
        Private _Fecha_Venta_Del As Date
        Private _Fecha_Venta_Al As Date
        Private _Tiene_Garantia As Boolean
        Private _Cliente_Id As Integer
        Private _Fecha_Vence_Garantia As Date
        Private _Factura_Id As Integer
        Private _Cantidad As Integer
        Private _Precio As Double

        Public Sub Initialize()
            _Emp_Id = 0
            _Suc_Id = 0
            _Suc_Nombre = ""
            ' Casa_Id and Marca_Id reset to 1 rather than 0, so a reset instance already names id
            ' 1 for both; code treating 0 as "not set" will not see these as empty.
            _Casa_Id = 1
            _Marca_Id = 1
            _Articulo_Id = ""
            _Nombre = ""
            _Serie = ""
            _Modelo = ""
            _Fecha_Venta_Del = CDate("1900/01/01")
            _Fecha_Venta_Al = CDate("1900/01/01")
            _Tiene_Garantia = False
            _Cliente_Id = 0
            _Fecha_Vence_Garantia = CDate("1900/01/01")
            _Factura_Id = 0
            _Cantidad = 0
            _Precio = 0
        End Sub

    End Class

#End Region

End Namespace
