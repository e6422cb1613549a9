' Carries one row of billing dashboard figures for a company and period. The row is broken down by
' zone, branch type, branch and three named levels. It holds exempt, taxed, discount and tax
' amounts, goal figures, an inventory adjustment, an average ticket, a client count and the time
' the row was generated. Unlike the other records here it has no Initialize method, so a new
' instance starts with Nothing in every String, zero in every number and DateTime.MinValue in
' FechaGeneracion. Every value, percentages and averages included, is stored as given, and none is
' derived from another.
Namespace WELVAVEX.AccesoTablas
Public Class TRegDashboardFacturacion
    Private _Emp_Id As Integer
    ''' <summary>
    ''' The period is free text with no format check. Sorting or grouping rows by it is therefore a
    ''' string comparison.
    ''' </summary>
    Private _Periodo As String
    ''' <summary>
    ''' Zona, Tipo_Sucursal and Suc each come as an id plus a name. Nothing keeps a name consistent
    ''' with its id.
    ''' </summary>
    Private _Zona_Id As Integer
    Private _Zona_Nombre As String
    Private _Tipo_Sucursal_Id As Integer
    Private _Tipo_Sucursal_Nombre As String
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    ''' <summary>
    ''' The branch address is free text, and like every String here it is Nothing until assigned.
    ''' </summary>
    Private _Suc_Direccion As String
    ''' <summary>
    ''' The three level names have no ids. Their meaning comes only from the code that fills them.
    ''' </summary>
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Nivel3_Nombre As String
    ''' <summary>
    ''' Exento, Gravado, Descuento and Impuesto are separate Doubles, and no total is derived from
    ''' them. For example, with Gravado 1000, Descuento 100 and Impuesto 117, any combined figure
    ''' has to be computed by the caller.
    ''' </summary>
    Private _Exento As Double
    Private _Gravado As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    ''' <summary>
    ''' Meta_Porc is not recomputed when Meta_Monto or the day counts change. For example, setting
    ''' Meta_Monto to 5000 leaves Meta_Porc at whatever value was last assigned.
    ''' </summary>
    Private _Meta_Monto As Double
    ''' <summary>
    ''' The two day counts are Integer values stored independently, and no check keeps the elapsed
    ''' days at or below the working days.
    ''' </summary>
    Private _Meta_Dias_Transacurridos As Integer
    Private _Meta_Dias_Habiles As Integer
    ''' <summary>
    ''' The inventory adjustment is a separate Double and is not folded into any of the amounts
    ''' above.
    ''' </summary>
    Private _Ajuste_Inv As Double
    Private _Meta_Porc As Double
    ''' <summary>
    ''' TicketProm and CantidadClientes are independent of each other and of the amounts. Changing
    ''' CantidadClientes from 10 to 20 leaves TicketProm unchanged.
    ''' </summary>
    Private _TicketProm As Double
    Private _CantidadClientes As Integer
    ''' <summary>
    ''' This date stays DateTime.MinValue (year 1) until set, because no reset method assigns the
    ''' 1900 sentinel used by the other records.
    ''' </summary>
    Private _FechaGeneracion As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Periodo() As String
        Get
            Return _Periodo
        End Get
        Set(ByVal value As String)
            _Periodo = value
        End Set
    End Property
    Public Property Zona_Id() As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal value As Integer)
            _Zona_Id = value
        End Set
    End Property
    Public Property Zona_Nombre() As String
        Get
            Return _Zona_Nombre
        End Get
        Set(ByVal value As String)
            _Zona_Nombre = value
        End Set
    End Property
    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return _Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Sucursal_Id = value
        End Set
    End Property
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return _Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            _Tipo_Sucursal_Nombre = value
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
    Public Property Suc_Nombre() As String
        Get
            Return _Suc_Nombre
        End Get
        Set(ByVal value As String)
            _Suc_Nombre = value
        End Set
    End Property
    Public Property Suc_Direccion() As String
        Get
            Return _Suc_Direccion
        End Get
        Set(ByVal value As String)
            _Suc_Direccion = value
        End Set
    End Property
    Public Property Nivel1_Nombre() As String
        Get
            Return _Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel1_Nombre = value
        End Set
    End Property
    Public Property Nivel2_Nombre() As String
        Get
            Return _Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel2_Nombre = value
        End Set
    End Property
    Public Property Nivel3_Nombre() As String
        Get
            Return _Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            _Nivel3_Nombre = value
        End Set
    End Property
    Public Property Exento() As Double
        Get
            Return _Exento
        End Get
        Set(ByVal value As Double)
            _Exento = value
        End Set
    End Property
    Public Property Gravado() As Double
        Get
            Return _Gravado
        End Get
        Set(ByVal value As Double)
            _Gravado = value
        End Set
    End Property
    Public Property Descuento() As Double
        Get
            Return _Descuento
        End Get
        Set(ByVal value As Double)
            _Descuento = value
        End Set
    End Property
    Public Property Impuesto() As Double
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As Double)
            _Impuesto = value
        End Set
    End Property
    Public Property Meta_Monto() As Double
        Get
            Return _Meta_Monto
        End Get
        Set(ByVal value As Double)
            _Meta_Monto = value
        End Set
    End Property
    Public Property Meta_Dias_Transacurridos() As Integer
        Get
            Return _Meta_Dias_Transacurridos
        End Get
        Set(ByVal value As Integer)
            _Meta_Dias_Transacurridos = value
        End Set
    End Property
    Public Property Meta_Dias_Habiles() As Integer
        Get
            Return _Meta_Dias_Habiles
        End Get
        Set(ByVal value As Integer)
            _Meta_Dias_Habiles = value
        End Set
    End Property
    Public Property Ajuste_Inv() As Double
        Get
            Return _Ajuste_Inv
        End Get
        Set(ByVal value As Double)
            _Ajuste_Inv = value
        End Set
    End Property
    Public Property Meta_Porc() As Double
        Get
            Return _Meta_Porc
        End Get
        Set(ByVal value As Double)
            _Meta_Porc = value
        End Set
    End Property
    Public Property TicketProm() As Double
        Get
            Return _TicketProm
        End Get
        Set(ByVal value As Double)
            _TicketProm = value
        End Set
    End Property
    Public Property CantidadClientes() As Integer
        Get
            Return _CantidadClientes
        End Get
        Set(ByVal value As Integer)
            _CantidadClientes = value
        End Set
    End Property
    Public Property FechaGeneracion() As DateTime
        Get
            Return _FechaGeneracion
        End Get
        Set(ByVal value As DateTime)
            _FechaGeneracion = value
        End Set
    End Property
End Class
End Namespace
