Namespace WELVAVEX.AccesoTablas
Public Class TRegCompraDirigida

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    ''' <summary>
    ''' CDirigida_Id and Prov_Id are Long while the other ids are Integer. Keep the Long width when
    ''' copying them to or from other records.
    ''' </summary>
    Private _CDirigida_Id As Long
    Private _Bodega_Id As Integer
    Private _Prov_Id As Long
    Private _Agencia_Id As Integer
    ''' <summary>
    ''' Nothing in this class ties _Descuento_Global to _Descuento; whatever fills the record
    ''' decides how one relates to the other.
    ''' </summary>
    Private _Descuento_Global As Double
    Private _Observacion As String
    Private _Costo_Bruto As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    ''' <summary>
    ''' _Gasto is a Double amount here, whereas TRegCalculoFactura_Locales uses Gasto as a Boolean
    ''' flag, so the two cannot be copied across directly.
    ''' </summary>
    Private _Gasto As Double
    Private _Bonificacion_Monto As Double
    ''' <summary>
    ''' _Estado is free text; no property here limits which values it may take.
    ''' </summary>
    Private _Estado As String
    ''' <summary>
    ''' Each stage pairs a date with a user id (Crea, Aplica, Anula). Nothing here keeps a pair
    ''' consistent, so set both members together.
    ''' </summary>
    Private _Fecha_Crea As Date
    Private _Usuario_Crea As Integer
    Private _Fecha_Aplica As Date
    Private _Usuario_Aplica As Integer
    Private _Fecha_Anula As Date
    Private _Usuario_Anula As Integer
    Private _Fecha_Entrada_Estimada As Date
    ''' <summary>
    ''' _Detalle stores a reference to the caller's DataSet, not a copy of it.
    ''' </summary>
    Private _Detalle As DataSet

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property

    Public Property CDirigida_Id() As Long
        Get
            Return Me._CDirigida_Id
        End Get
        Set(ByVal Value As Long)
            Me._CDirigida_Id = Value
        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Bodega_Id = Value
        End Set
    End Property

    Public Property Prov_Id() As Long
        Get
            Return Me._Prov_Id
        End Get
        Set(ByVal Value As Long)
            Me._Prov_Id = Value
        End Set
    End Property

    Public Property Agencia_Id() As Integer
        Get
            Return Me._Agencia_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Agencia_Id = Value
        End Set
    End Property
    Public Property Descuento_Global() As Double
        Get
            Return Me._Descuento_Global
        End Get
        Set(ByVal Value As Double)
            Me._Descuento_Global = Value
        End Set
    End Property
    Public Property Observacion() As String
        Get
            Return Me._Observacion
        End Get
        Set(ByVal Value As String)
            Me._Observacion = Value
        End Set
    End Property

    Public Property Costo_Bruto() As Double
        Get
            Return Me._Costo_Bruto
        End Get
        Set(ByVal Value As Double)
            Me._Costo_Bruto = Value
        End Set
    End Property
    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal Value As Double)
            Me._Descuento = Value
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal Value As Double)
            Me._Impuesto = Value
        End Set
    End Property

    Public Property Gasto() As Double
        Get
            Return Me._Gasto
        End Get
        Set(ByVal Value As Double)
            Me._Gasto = Value
        End Set
    End Property
    Public Property Bonificacion_Monto() As Double
        Get
            Return Me._Bonificacion_Monto
        End Get
        Set(ByVal Value As Double)
            Me._Bonificacion_Monto = Value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As String)
            Me._Estado = Value
        End Set
    End Property

    Public Property Fecha_Crea() As Date
        Get
            Return Me._Fecha_Crea
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Crea = Value
        End Set
    End Property

    Public Property Usuario_Crea() As Integer
        Get
            Return Me._Usuario_Crea
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Crea = Value
        End Set
    End Property

    Public Property Fecha_Aplica() As Date
        Get
            Return Me._Fecha_Aplica
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Aplica = Value
        End Set
    End Property
    Public Property Usuario_Aplica() As Integer
        Get
            Return Me._Usuario_Aplica
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Aplica = Value
        End Set
    End Property
    Public Property Fecha_Anula() As Date
        Get
            Return Me._Fecha_Anula
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Anula = Value
        End Set
    End Property

    Public Property Usuario_Anula() As Integer
        Get
            Return Me._Usuario_Anula
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Anula = Value
        End Set
    End Property
    Public Property Fecha_Entrada_Estimada() As Date
        Get
            Return Me._Fecha_Entrada_Estimada
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Entrada_Estimada = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored DataSet instance itself, so table changes made by any holder
    ''' of it show through this record as well.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return Me._Detalle
        End Get
        Set(ByVal Value As DataSet)
            Me._Detalle = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize resets the header fields in place. Call it before refilling a reused instance so
    ''' values from a previous purchase do not linger.
    ''' </summary>
    Public Sub Initialize()

        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._CDirigida_Id = 0
        Me._Bodega_Id = 0
        Me._Prov_Id = 0
        Me._Agencia_Id = 0
        Me._Descuento_Global = 0
        Me._Observacion = ""
        Me._Costo_Bruto = 0
        Me._Descuento = 0
        Me._Impuesto = 0
        Me._Gasto = 0
        Me._Bonificacion_Monto = 0
        Me._Estado = ""
        ' Each date literal is converted from string at run time into 1 January 1900, the same
        ' baseline the other records use.
        Me._Fecha_Crea = "1900/01/01"
        Me._Usuario_Crea = 0
        Me._Fecha_Aplica = "1900/01/01"
        Me._Usuario_Aplica = 0
        Me._Fecha_Anula = "1900/01/01"
        Me._Usuario_Anula = 0
        Me._Fecha_Entrada_Estimada = "1900/01/01"
        ' After Initialize, Detalle is Nothing, so readers must test for Nothing before touching
        ' its tables. TRegCompraDirigidaDetalle instead starts its DataSets as new, empty
        ' instances.
        Me._Detalle = Nothing

    End Sub

End Class
End Namespace
