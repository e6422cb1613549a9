' Holds one record with company, branch and warehouse keys, a 64-bit Devolucion_Id, Proveedor_Id
' and Boleta_Id, user ids with their timestamps, two text fields, ten Double amounts and three
' DataSets (Detalle, Impuestos, Lotes). Every member is a Private field behind a read/write
' property, and all but Boleta_Id pass values through unchanged. Nothing computes or checks the
' amounts, so the caller must fill them consistently. Initialize resets every member to 0, "", a
' CDate placeholder date or Nothing, so the instance starts from a known state.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
Public Class TRegDevolucionProveedor
#Region " Campos "

    Private _Emp_Id As Int32

    Private _Suc_Id As Int32

    Private _Bodega_Id As Int32

    Private _Devolucion_Id As Int64

    Private _Proveedor_Id As Int32

    Private _Boleta_Id As Int64

    Private _Usuario_Id As Int32

    Private _Fecha As DateTime

    Private _Usuario_Aplica As Int32

    Private _Fecha_Aplica As DateTime

    Private _Observacion As String

    Private _Estado As String

    ''' <summary>
    ''' The Exento and Gravado subtotals, their _Proveedor counterparts and the two Desc values are
    ''' stored side by side. The class never sums them into Total or Impuesto.
    ''' </summary>
    Private _Subtotal_Exento As Double

    Private _Subtotal_Gravado As Double

    Private _Subtotal_Exento_Proveedor As Double

    Private _Subtotal_Gravado_Proveedor As Double

    Private _Desc_Exento As Double

    Private _Desc_Gravado As Double

    Private _Impuesto As Double

    Private _Total As Double

    ''' <summary>
    ''' Total_Dolar is not derived from Total and Tipo_Cambio here. For example, changing
    ''' Tipo_Cambio afterwards leaves Total_Dolar at whatever the caller last assigned.
    ''' </summary>
    Private _Total_Dolar As Double

    Private _Tipo_Cambio As Double

    ''' <summary>
    ''' The three DataSets are stored by reference, so the caller and this record share the same
    ''' tables. After Initialize each one is Nothing and must be checked before use.
    ''' </summary>
    Private _Detalle As DataSet

    Private _Impuestos As DataSet

    Private _Lotes As DataSet


#End Region

#Region " Propiedades "

    Property Emp_Id() As Int32
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Int32)
            _Emp_Id = value
        End Set
    End Property

    Property Suc_Id() As Int32
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Int32)
            _Suc_Id = value
        End Set
    End Property

    Property Bodega_Id() As Int32
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Int32)
            _Bodega_Id = value
        End Set
    End Property

    Property Devolucion_Id() As Int64
        Get
            Return _Devolucion_Id
        End Get
        Set(ByVal value As Int64)
            _Devolucion_Id = value
        End Set
    End Property

    Property Proveedor_Id() As Int32
        Get
            Return _Proveedor_Id
        End Get
        Set(ByVal value As Int32)
            _Proveedor_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The Int32 property sits over an Int64 field. The setter widens the value into the field and
    ''' the getter narrows it back with CInt. Because the field is Private and written only by this
    ''' setter, every stored value fits in Int32: for example, 123456 is kept as 123456L and
    ''' returned as 123456 without overflow.
    ''' </summary>
    Property Boleta_Id() As Int32
        Get
            Return CInt(_Boleta_Id)
        End Get
        Set(ByVal value As Int32)
            _Boleta_Id = value
        End Set
    End Property

    Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal value As Int32)
            _Usuario_Id = value
        End Set
    End Property

    Property Fecha() As DateTime
        Get
            Return _Fecha
        End Get
        Set(ByVal value As DateTime)
            _Fecha = value
        End Set
    End Property

    Property Usuario_Aplica() As Int32
        Get
            Return _Usuario_Aplica
        End Get
        Set(ByVal value As Int32)
            _Usuario_Aplica = value
        End Set
    End Property

    Property Fecha_Aplica() As DateTime
        Get
            Return _Fecha_Aplica
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Aplica = value
        End Set
    End Property

    Property Observacion() As String
        Get
            Return _Observacion
        End Get
        Set(ByVal value As String)
            _Observacion = value
        End Set
    End Property

    Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Property Subtotal_Exento() As Double
        Get
            Return _Subtotal_Exento
        End Get
        Set(ByVal value As Double)
            _Subtotal_Exento = value
        End Set
    End Property

    Property Subtotal_Gravado() As Double
        Get
            Return _Subtotal_Gravado
        End Get
        Set(ByVal value As Double)
            _Subtotal_Gravado = value
        End Set
    End Property

    Property Subtotal_Exento_Proveedor() As Double
        Get
            Return _Subtotal_Exento_Proveedor
        End Get
        Set(ByVal value As Double)
            _Subtotal_Exento_Proveedor = value
        End Set
    End Property

    Property Subtotal_Gravado_Proveedor() As Double
        Get
            Return _Subtotal_Gravado_Proveedor
        End Get
        Set(ByVal value As Double)
            _Subtotal_Gravado_Proveedor = value
        End Set
    End Property

    Property Desc_Exento() As Double
        Get
            Return _Desc_Exento
        End Get
        Set(ByVal value As Double)
            _Desc_Exento = value
        End Set
    End Property

    Property Desc_Gravado() As Double
        Get
            Return _Desc_Gravado
        End Get
        Set(ByVal value As Double)
            _Desc_Gravado = value
        End Set
    End Property

    Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property

    Property Total() As Double
        Get
            Return _Total
        End Get
        Set(ByVal value As Double)
            _Total = value
        End Set
    End Property

    Property Total_Dolar() As Double
        Get
            Return _Total_Dolar
        End Get
        Set(ByVal value As Double)
            _Total_Dolar = value
        End Set
    End Property

    Property Tipo_Cambio() As Double
        Get
            Return _Tipo_Cambio
        End Get
        Set(ByVal value As Double)
            _Tipo_Cambio = value
        End Set
    End Property

    Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(ByVal value As DataSet)
            _Detalle = value
        End Set
    End Property

    Property Impuestos() As DataSet
        Get
            Return _Impuestos
        End Get
        Set(ByVal value As DataSet)
            _Impuestos = value
        End Set
    End Property

    Property Lotes() As DataSet
        Get
            Return _Lotes
        End Get
        Set(ByVal value As DataSet)
            _Lotes = value
        End Set
    End Property

#End Region

#Region "Initialize"

    Public Sub Initialize()

        Emp_Id = 0

        Suc_Id = 0

        Bodega_Id = 0

        Devolucion_Id = 0

        Proveedor_Id = 0

        ' Goes through the Int32 setter, so the Int64 field becomes 0L.
        Boleta_Id = 0

        Usuario_Id = 0

        ' Fecha and Fecha_Aplica get a fixed CDate literal rather than DateTime.MinValue, which an
        ' instance holds before Initialize. Checks for "no date" must therefore match the state
        ' the record is actually in.
        Fecha = CDate("1900/01/01")

        Usuario_Aplica = 0

        Fecha_Aplica = CDate("1900/01/01")

        Observacion = ""

        Estado = ""

        Subtotal_Exento = 0

        Subtotal_Gravado = 0

        Subtotal_Exento_Proveedor = 0

        Subtotal_Gravado_Proveedor = 0

        Desc_Exento = 0

        Desc_Gravado = 0

        Impuesto = 0

        Total = 0

        Total_Dolar = 0

        Tipo_Cambio = 0

        ' Clearing the DataSets only drops this record's references. The tables themselves are not
        ' disposed or emptied here.
        Detalle = Nothing

        Impuestos = Nothing

        Lotes = Nothing

    End Sub

#End Region

End Class
End Namespace
