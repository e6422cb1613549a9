' Holds one detail line of a prefactura as a mutable record, with keys, article, quantities, unit
' cost and price, discount and tax amounts and percentages, a six-slot price array, stock,
' attached discount, promotion and DataSet objects, and set and loose article ids and names. Its
' Prefactura_Id is a Long like the header's, which is what ties a line to a TRegPrefactura.
' Properties are direct pass-throughs to private fields with no validation. Initialize resets the
' record, and its reference members are Nothing until it runs or they are assigned.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPrefacturaDetalle

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Prefactura_Id As Long
    Private _Detalle_Id As Integer
    Private _Articulo_Id As String
    Private _Articulo_Nombre As String
    Private _Cantidad As Double
    Private _Cantidad_Comprometida As Double
    Private _Costo_Unitario As Double
    Private _Precio_Unitario As Double
    Private _Descuento_Monto As Double
    Private _Descuento_Porc As Double
    Private _Impuesto_Monto As Double
    Private _Impuesto_Porc As Double
    Private _Total As Double
    Private _Sugerido As String
    Private _PermisoDeVenta As Boolean
    ''' <summary>
    ''' The declared upper bound of 5 gives six price slots, indices 0 through 5, created with the
    ''' instance itself.
    ''' </summary>
    Private _Precio(5) As Double
    Private _Existencia As Double
    ''' <summary>
    ''' The discount object is kept apart from the numeric discount fields _Descuento_Monto and
    ''' _Descuento_Porc. The object is exposed as Descuentos, and _Promocion is exposed as
    ''' Promociones.
    ''' </summary>
    Private _Descuento As TRegFacturaDescuento
    Private _Datos As DataSet
    Private _Promocion As TRegFacturaPromocion
    Private _Art_id_Conjunto As String
    Private _Art_Nombre_Conjunto As String
    Private _Art_id_Suelto As String
    Private _Art_Nombre_Suelto As String
    Private _Costo_Unitario_Dolar As Double
    Private _Tipo_Cambio As Double
    Private _Tipo_Linea As Integer
    Private _Articulo_Principal As String

    Public Property Emp_Id() As Integer

        Get

            ' Assigning to Emp_Id inside its own Get sets the value returned. Every getter here
            ' uses this form and returns the field unchanged.
            Emp_Id = _Emp_Id

        End Get

        Set(value As Integer)

            _Emp_Id = value

        End Set

    End Property


    Public Property Suc_Id() As Integer

        Get

            Suc_Id = _Suc_Id

        End Get

        Set(value As Integer)

            _Suc_Id = value

        End Set

    End Property

    Public Property Prefactura_Id() As Long

        Get

            Prefactura_Id = _Prefactura_Id

        End Get

        Set(value As Long)

            _Prefactura_Id = value

        End Set

    End Property

    Public Property Detalle_Id() As Integer

        Get

            Detalle_Id = _Detalle_Id

        End Get

        Set(value As Integer)

            _Detalle_Id = value

        End Set

    End Property

    Public Property Articulo_Id() As String

        Get

            Articulo_Id = _Articulo_Id

        End Get

        Set(value As String)

            _Articulo_Id = value

        End Set

    End Property

    Public Property Articulo_Nombre() As String

        Get

            Articulo_Nombre = _Articulo_Nombre

        End Get

        Set(value As String)

            _Articulo_Nombre = value

        End Set

    End Property

    Public Property Cantidad() As Double

        Get

            Cantidad = _Cantidad

        End Get

        Set(value As Double)

            _Cantidad = value

        End Set

    End Property

    Public Property Cantidad_Comprometida() As Double

        Get

            Cantidad_Comprometida = _Cantidad_Comprometida

        End Get

        Set(value As Double)

            _Cantidad_Comprometida = value

        End Set

    End Property

    Public Property Costo_Unitario() As Double

        Get

            Costo_Unitario = _Costo_Unitario

        End Get

        Set(value As Double)

            _Costo_Unitario = value

        End Set

    End Property

    Public Property Precio_Unitario() As Double

        Get

            Precio_Unitario = _Precio_Unitario

        End Get

        Set(value As Double)

            _Precio_Unitario = value

        End Set

    End Property

    Public Property Descuento_Monto() As Double

        Get

            Descuento_Monto = _Descuento_Monto

        End Get

        Set(value As Double)

            _Descuento_Monto = value

        End Set

    End Property

    Public Property Descuento_Porc() As Double

        Get

            Descuento_Porc = _Descuento_Porc

        End Get

        Set(value As Double)

            _Descuento_Porc = value

        End Set

    End Property

    Public Property Impuesto_Monto() As Double

        Get

            Impuesto_Monto = _Impuesto_Monto

        End Get

        Set(value As Double)

            _Impuesto_Monto = value

        End Set

    End Property

    Public Property Impuesto_Porc() As Double

        Get

            Impuesto_Porc = _Impuesto_Porc

        End Get

        Set(value As Double)

            _Impuesto_Porc = value

        End Set

    End Property

    Public Property Total() As Double

        Get

            Total = _Total

        End Get

        Set(value As Double)

            _Total = value

        End Set

    End Property

    ''' <summary>
    ''' Sugerencias reads and writes _Sugerido, so the public name and the field name differ.
    ''' </summary>
    Public Property Sugerencias() As String

        Get

            Sugerencias = _Sugerido

        End Get

        Set(value As String)

            _Sugerido = value

        End Set

    End Property

    Public Property PermisoDeVenta() As Boolean

        Get

            PermisoDeVenta = _PermisoDeVenta

        End Get

        Set(value As Boolean)

            _PermisoDeVenta = value

        End Set

    End Property

    Public Property Precio() As Double()

        Get

            ' The array reference is returned rather than a copy. Assigning to an element through
            ' Precio therefore changes the price stored in this record.
            Precio = _Precio

        End Get

        Set(value As Double())

            ' Set keeps the caller's array as given, of any length or even Nothing. Initialize
            ' later writes indices 0 to 5 into whatever array is held.
            _Precio = value

        End Set

    End Property

    Public Property Existencia() As Double

        Get

            Existencia = _Existencia

        End Get

        Set(value As Double)

            _Existencia = value

        End Set

    End Property

    Public Property Descuentos() As TRegFacturaDescuento

        Get

            ' After Initialize this returns Nothing until a discount object is assigned, so
            ' callers test it before using its members.
            Descuentos = _Descuento

        End Get

        Set(value As TRegFacturaDescuento)

            _Descuento = value

        End Set

    End Property

    Public Property Datos() As DataSet

        Get

            Datos = _Datos

        End Get

        Set(value As DataSet)

            _Datos = value

        End Set

    End Property

    Public Property Promociones() As TRegFacturaPromocion

        Get

            ' Like Descuentos, Promociones is Nothing after Initialize until a promotion object is
            ' set.
            Promociones = _Promocion

        End Get

        Set(value As TRegFacturaPromocion)

            _Promocion = value

        End Set

    End Property

    Public Property Art_Id_Conjunto() As String

        Get

            Art_Id_Conjunto = _Art_id_Conjunto

        End Get

        Set(value As String)

            _Art_id_Conjunto = value

        End Set

    End Property

    Public Property Art_Nombre_Conjunto() As String

        Get

            Art_Nombre_Conjunto = _Art_Nombre_Conjunto

        End Get

        Set(value As String)

            _Art_Nombre_Conjunto = value

        End Set

    End Property

    Public Property Art_Id_Suelto() As String

        Get

            Art_Id_Suelto = _Art_id_Suelto

        End Get

        Set(value As String)

            _Art_id_Suelto = value

        End Set

    End Property

    Public Property Art_Nombre_Suelto() As String

        Get

            Art_Nombre_Suelto = _Art_Nombre_Suelto

        End Get

        Set(value As String)

            _Art_Nombre_Suelto = value

        End Set

    End Property

    Public Property Costo_Unitario_Dolar() As Double

        Get

            Costo_Unitario_Dolar = _Costo_Unitario_Dolar

        End Get

        Set(value As Double)

            _Costo_Unitario_Dolar = value

        End Set

    End Property

    Public Property Tipo_Cambio() As Double

        Get

            Tipo_Cambio = _Tipo_Cambio

        End Get

        Set(value As Double)

            _Tipo_Cambio = value

        End Set

    End Property

    Public Property Tipo_Linea() As Integer

        Get

            Tipo_Linea = _Tipo_Linea

        End Get

        Set(value As Integer)

            _Tipo_Linea = value

        End Set

    End Property

    Public Property Articulo_Principal() As String

        Get

            Articulo_Principal = _Articulo_Principal

        End Get

        Set(value As String)

            _Articulo_Principal = value

        End Set

    End Property

    ''' <summary>
    ''' Initialize overwrites all 30 fields, so an instance can be reused for another line. Strings
    ''' become empty instead of Nothing, and the attached objects are dropped or replaced.
    ''' </summary>
    Public Sub Initialize()


        _Emp_Id = 0
        _Suc_Id = 0
        _Prefactura_Id = 0
        _Detalle_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Cantidad = 0
        _Cantidad_Comprometida = 0
        _Costo_Unitario = 0
        _Precio_Unitario = 0
        _Descuento_Monto = 0
        _Descuento_Porc = 0
        _Impuesto_Monto = 0
        _Impuesto_Porc = 0
        _Total = 0
        _Sugerido = ""
        _PermisoDeVenta = False
        ' The slots are cleared one by one in the existing array. An array supplied through the
        ' setter must have at least six elements, otherwise these lines throw
        ' IndexOutOfRangeException.
        _Precio(0) = 0
        _Precio(1) = 0
        _Precio(2) = 0
        _Precio(3) = 0
        _Precio(4) = 0
        _Precio(5) = 0
        _Existencia = 0
        ' Setting _Descuento and _Promocion to Nothing detaches those objects from the line but
        ' leaves the objects themselves unchanged for any other holder.
        _Descuento = Nothing
        ' Each call creates a fresh empty DataSet, so tables filled into the previous one are no
        ' longer reachable through Datos.
        _Datos = New DataSet
        _Promocion = Nothing
        _Art_id_Conjunto = ""
        _Art_Nombre_Conjunto = ""
        _Art_id_Suelto = ""
        _Art_Nombre_Suelto = ""
        _Costo_Unitario_Dolar = 0
        _Tipo_Cambio = 0
        _Tipo_Linea = 0
        ' _Articulo_Principal ends empty like the set and loose article fields above, so after
        ' Initialize every article link on the line is blank.
        _Articulo_Principal = ""
    End Sub


End Class
End Namespace
