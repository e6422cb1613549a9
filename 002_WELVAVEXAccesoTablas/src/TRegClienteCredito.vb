' Declares plain data-holder classes for dashboards and the online catalogue: four dashboard row
' shapes keyed by company and generation timestamp, a zone record, an article record with prices,
' images and variations, and an article-active record. Each class keeps its values in private
' fields or auto-properties behind read-write properties that store exactly what they are given,
' with no validation, trimming or change notification. Three classes offer Initialize to reset
' fields to blanks, zeros and a 1900-01-01 date. The others keep the .NET defaults: strings
' Nothing, numbers 0, dates Date.MinValue. The only link between types is the article's list of
' TRegVariacionArticulo, so a new or changed column must be added by hand to every class that
' needs it.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Row combining the shared grouping columns (company, period, zone, branch type, branch, three
''' level names) with sales amounts, total, average ticket, day counts and client count. There is no
''' Initialize, so a new instance keeps strings as Nothing, numbers as 0 and FechaGeneracion as
''' Date.MinValue until each property is set.
''' </summary>
Public Class TRegTicketPromedioDashboard
    Private _Emp_Id As Integer
    Private _Periodo As String
    Private _Zona_Id As Integer
    Private _Zona_Nombre As String
    Private _Tipo_Sucursal_Id As Integer
    Private _Tipo_Sucursal_Nombre As String
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    Private _Suc_Direccion As String
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Nivel3_Nombre As String
    ''' <summary>
    ''' The amount fields are Double, which is binary floating point. Adding many currency values
    ''' can leave tiny fractional differences, so any rounding for display or comparison is left to
    ''' the code that reads them.
    ''' </summary>
    Private _Exento As Double
    Private _Gravado As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    ''' <summary>
    ''' Monto and TicketProm are two separate stored values. Nothing here derives one from the other
    ''' or from CantidadClientes, so a caller that changes the total must also set the average
    ''' itself.
    ''' </summary>
    Private _Monto As Double
    Private _TicketProm As Double
    ''' <summary>
    ''' The day counts accept any Integer, including negatives. Nothing checks that
    ''' Dias_Transacurridos stays within Dias_Habiles, so a ratio built from them needs its own
    ''' range and zero checks.
    ''' </summary>
    Private _Dias_Habiles As Integer
    Private _Dias_Transacurridos As Integer
    ''' <summary>
    ''' If a caller divides Monto by this count, VB's / operator works in Double and does not throw
    ''' on zero. For example, 1500 / 0 gives Infinity, and 0 / 0 gives NaN, so guard zero before
    ''' dividing.
    ''' </summary>
    Private _CantidadClientes As Integer
    ''' <summary>
    ''' Date is a value type, so an unset generation time reads as Date.MinValue rather than
    ''' Nothing. Checks for "not generated" must compare against that value.
    ''' </summary>
    Private _FechaGeneracion As Date

    ''' <summary>
    ''' Every property in this class, and in the dashboard classes below, is a direct pass-through:
    ''' the setter stores the value unchanged and the getter returns it.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    ''' <summary>
    ''' The period is free text with no enforced format. Sorting or grouping rows by period
    ''' therefore depends entirely on the text that the filling code supplies.
    ''' </summary>
    Public Property Periodo() As String
        Get
            Return Me._Periodo
        End Get
        Set(ByVal value As String)
            Me._Periodo = value
        End Set
    End Property
    Public Property Zona_Id() As Integer
        Get
            Return Me._Zona_Id
        End Get
        Set(ByVal value As Integer)
            Me._Zona_Id = value
        End Set
    End Property
    Public Property Zona_Nombre() As String
        Get
            Return Me._Zona_Nombre
        End Get
        Set(ByVal value As String)
            Me._Zona_Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' Zone, branch type and branch each carry both an id and a name. The ids are the dependable
    ''' keys for grouping, since the names are plain strings that are never checked for uniqueness.
    ''' </summary>
    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return Me._Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tipo_Sucursal_Id = value
        End Set
    End Property
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return Me._Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            Me._Tipo_Sucursal_Nombre = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property
    Public Property Suc_Nombre() As String
        Get
            Return Me._Suc_Nombre
        End Get
        Set(ByVal value As String)
            Me._Suc_Nombre = value
        End Set
    End Property
    Public Property Suc_Direccion() As String
        Get
            Return Me._Suc_Direccion
        End Get
        Set(ByVal value As String)
            Me._Suc_Direccion = value
        End Set
    End Property
    ''' <summary>
    ''' The three level columns carry only names, with no ids. Rows can be told apart at these
    ''' levels only by comparing strings, so spelling or case differences split them into separate
    ''' groups.
    ''' </summary>
    Public Property Nivel1_Nombre() As String
        Get
            Return Me._Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel1_Nombre = value
        End Set
    End Property
    Public Property Nivel2_Nombre() As String
        Get
            Return Me._Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel2_Nombre = value
        End Set
    End Property
    Public Property Nivel3_Nombre() As String
        Get
            Return Me._Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel3_Nombre = value
        End Set
    End Property

    Public Property Exento() As Double
        Get
            Return Me._Exento
        End Get
        Set(ByVal value As Double)
            Me._Exento = value
        End Set
    End Property

    Public Property Gravado() As Double
        Get
            Return Me._Gravado
        End Get
        Set(ByVal value As Double)
            Me._Gravado = value
        End Set
    End Property

    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal value As Double)
            Me._Descuento = value
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal value As Double)
            Me._Impuesto = value
        End Set
    End Property

    Public Property Monto() As Double
        Get
            Return Me._Monto
        End Get
        Set(ByVal value As Double)
            Me._Monto = value
        End Set
    End Property

    ''' <summary>
    ''' TicketProm is only stored here. For example, with Monto 1200 and CantidadClientes 4 it stays
    ''' at 0 unless a caller sets 300.
    ''' </summary>
    Public Property TicketProm() As Double
        Get
            Return Me._TicketProm
        End Get
        Set(ByVal value As Double)
            Me._TicketProm = value
        End Set
    End Property
    Public Property Dias_Habiles() As Integer
        Get
            Return Me._Dias_Habiles
        End Get
        Set(ByVal value As Integer)
            Me._Dias_Habiles = value
        End Set
    End Property
    Public Property Dias_Transacurridos() As Integer
        Get
            Return Me._Dias_Transacurridos
        End Get
        Set(ByVal value As Integer)
            Me._Dias_Transacurridos = value
        End Set
    End Property
    Public Property CantidadClientes() As Integer
        Get
            Return Me._CantidadClientes
        End Get
        Set(ByVal value As Integer)
            Me._CantidadClientes = value
        End Set
    End Property

    Public Property FechaGeneracion() As Date
        Get
            Return Me._FechaGeneracion
        End Get
        Set(ByVal value As Date)
            Me._FechaGeneracion = value
        End Set
    End Property
End Class

''' <summary>
''' Same grouping columns and four amount fields as the ticket row, but without total, average
''' ticket, day counts or client count. It shares no base class with the other rows, so the shared
''' columns are repeated in each class.
''' </summary>
Public Class TRegDiarioDashboard
    Private _Emp_Id As Integer
    Private _Periodo As String
    Private _Zona_Id As Integer
    Private _Zona_Nombre As String
    Private _Tipo_Sucursal_Id As Integer
    Private _Tipo_Sucursal_Nombre As String
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    Private _Suc_Direccion As String
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Nivel3_Nombre As String
    ''' <summary>
    ''' Exento, Gravado, Descuento and Impuesto are independent Doubles. No net or gross figure is
    ''' computed from them in this class.
    ''' </summary>
    Private _Exento As Double
    Private _Gravado As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    ''' <summary>
    ''' Holds Date.MinValue until assigned, because there is no Initialize in this class.
    ''' </summary>
    Private _FechaGeneracion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Periodo() As String
        Get
            Return Me._Periodo
        End Get
        Set(ByVal value As String)
            Me._Periodo = value
        End Set
    End Property
    Public Property Zona_Id() As Integer
        Get
            Return Me._Zona_Id
        End Get
        Set(ByVal value As Integer)
            Me._Zona_Id = value
        End Set
    End Property
    Public Property Zona_Nombre() As String
        Get
            Return Me._Zona_Nombre
        End Get
        Set(ByVal value As String)
            Me._Zona_Nombre = value
        End Set
    End Property

    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return Me._Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tipo_Sucursal_Id = value
        End Set
    End Property
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return Me._Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            Me._Tipo_Sucursal_Nombre = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property
    Public Property Suc_Nombre() As String
        Get
            Return Me._Suc_Nombre
        End Get
        Set(ByVal value As String)
            Me._Suc_Nombre = value
        End Set
    End Property
    Public Property Suc_Direccion() As String
        Get
            Return Me._Suc_Direccion
        End Get
        Set(ByVal value As String)
            Me._Suc_Direccion = value
        End Set
    End Property
    Public Property Nivel1_Nombre() As String
        Get
            Return Me._Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel1_Nombre = value
        End Set
    End Property
    Public Property Nivel2_Nombre() As String
        Get
            Return Me._Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel2_Nombre = value
        End Set
    End Property
    Public Property Nivel3_Nombre() As String
        Get
            Return Me._Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel3_Nombre = value
        End Set
    End Property

    Public Property Exento() As Double
        Get
            Return Me._Exento
        End Get
        Set(ByVal value As Double)
            Me._Exento = value
        End Set
    End Property

    Public Property Gravado() As Double
        Get
            Return Me._Gravado
        End Get
        Set(ByVal value As Double)
            Me._Gravado = value
        End Set
    End Property

    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal value As Double)
            Me._Descuento = value
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal value As Double)
            Me._Impuesto = value
        End Set
    End Property

    Public Property FechaGeneracion() As Date
        Get
            Return Me._FechaGeneracion
        End Get
        Set(ByVal value As Date)
            Me._FechaGeneracion = value
        End Set
    End Property
End Class

''' <summary>
''' Smallest dashboard shape: only the company id and the generation timestamp, with no grouping or
''' amount columns.
''' </summary>
Public Class TRegGeneralDashboard
    Private _Emp_Id As Integer
    Private _FechaGeneracion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property FechaGeneracion() As Date
        Get
            Return Me._FechaGeneracion
        End Get
        Set(ByVal value As Date)
            Me._FechaGeneracion = value
        End Set
    End Property
End Class

''' <summary>
''' Field-for-field identical to TRegDiarioDashboard but a separate type. An instance of one cannot
''' be assigned to a variable of the other, so moving data between them means copying each property.
''' </summary>
Public Class TRegVentasDashboard
    Private _Emp_Id As Integer
    Private _Periodo As String
    Private _Zona_Id As Integer
    Private _Zona_Nombre As String
    Private _Tipo_Sucursal_Id As Integer
    Private _Tipo_Sucursal_Nombre As String
    Private _Suc_Id As Integer
    Private _Suc_Nombre As String
    Private _Suc_Direccion As String
    Private _Nivel1_Nombre As String
    Private _Nivel2_Nombre As String
    Private _Nivel3_Nombre As String
    ''' <summary>
    ''' Same Double amount columns as the other rows. The same rounding caution applies when summing
    ''' them.
    ''' </summary>
    Private _Exento As Double
    Private _Gravado As Double
    Private _Descuento As Double
    Private _Impuesto As Double
    Private _FechaGeneracion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Periodo() As String
        Get
            Return Me._Periodo
        End Get
        Set(ByVal value As String)
            Me._Periodo = value
        End Set
    End Property
    Public Property Zona_Id() As Integer
        Get
            Return Me._Zona_Id
        End Get
        Set(ByVal value As Integer)
            Me._Zona_Id = value
        End Set
    End Property
    Public Property Zona_Nombre() As String
        Get
            Return Me._Zona_Nombre
        End Get
        Set(ByVal value As String)
            Me._Zona_Nombre = value
        End Set
    End Property

    Public Property Tipo_Sucursal_Id() As Integer
        Get
            Return Me._Tipo_Sucursal_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tipo_Sucursal_Id = value
        End Set
    End Property
    Public Property Tipo_Sucursal_Nombre() As String
        Get
            Return Me._Tipo_Sucursal_Nombre
        End Get
        Set(ByVal value As String)
            Me._Tipo_Sucursal_Nombre = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property
    Public Property Suc_Nombre() As String
        Get
            Return Me._Suc_Nombre
        End Get
        Set(ByVal value As String)
            Me._Suc_Nombre = value
        End Set
    End Property
    Public Property Suc_Direccion() As String
        Get
            Return Me._Suc_Direccion
        End Get
        Set(ByVal value As String)
            Me._Suc_Direccion = value
        End Set
    End Property
    Public Property Nivel1_Nombre() As String
        Get
            Return Me._Nivel1_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel1_Nombre = value
        End Set
    End Property
    Public Property Nivel2_Nombre() As String
        Get
            Return Me._Nivel2_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel2_Nombre = value
        End Set
    End Property
    Public Property Nivel3_Nombre() As String
        Get
            Return Me._Nivel3_Nombre
        End Get
        Set(ByVal value As String)
            Me._Nivel3_Nombre = value
        End Set
    End Property

    Public Property Exento() As Double
        Get
            Return Me._Exento
        End Get
        Set(ByVal value As Double)
            Me._Exento = value
        End Set
    End Property

    Public Property Gravado() As Double
        Get
            Return Me._Gravado
        End Get
        Set(ByVal value As Double)
            Me._Gravado = value
        End Set
    End Property

    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal value As Double)
            Me._Descuento = value
        End Set
    End Property

    Public Property Impuesto() As Double
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal value As Double)
            Me._Impuesto = value
        End Set
    End Property

    Public Property FechaGeneracion() As Date
        Get
            Return Me._FechaGeneracion
        End Get
        Set(ByVal value As Date)
            Me._FechaGeneracion = value
        End Set
    End Property
End Class

''' <summary>
''' Zone record holding company id, zone id, name, description and last-update date. Initialize
''' gives it known blank values.
''' </summary>
Public Class TRegZonaDash
    Private _Emp_Id As Integer
    Private _Zona_Id As Integer
    Private _Nombre As String
    Private _Descripcion As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Zona_Id() As Integer
        Get
            Return Me._Zona_Id
        End Get
        Set(ByVal value As Integer)
            Me._Zona_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal value As String)
            Me._Descripcion = value
        End Set
    End Property
    ''' <summary>
    ''' Date value type, so before Initialize it reads Date.MinValue, and after Initialize it reads
    ''' 1900-01-01.
    ''' </summary>
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all five fields. Strings become "" instead of Nothing, so string methods can be
    ''' called without a null check. The date becomes 1900-01-01, parsed from text by CDate on each
    ''' call, so "unset" tests must match whichever default the instance actually has.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Zona_Id = 0
        _Nombre = ""
        _Descripcion = ""
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class

''' <summary>
''' Catalogue article record with classification ids and names, names and codes, six prices, images,
''' promotion and top-sales flags, weight, maximum price, and a list of variations. Most members are
''' pass-through properties over private fields. Initialize resets every private field.
''' </summary>
Public Class TRegEcoArticulo
    Private _Emp_Id As Integer
    ''' <summary>
    ''' Consecutivo is Long, not Integer like the other ids, so it can hold values beyond
    ''' Integer.MaxValue.
    ''' </summary>
    Private _Consecutivo As Long
    Private _Articulo_Id As String
    Private _Categoria_Id As Integer
    Private _Categoria_Nombre As String
    Private _SubCategoria_Id As Integer
    Private _SubCategoria_Nombre As String
    Private _Marca_Id As Integer
    Private _Marca_Nombre As String
    Private _Depto_Id As Integer
    Private _Depto_Nombre As String
    Private _Casa_Id As Integer
    Private _Casa_Nombre As String
    Private _Nombre As String
    Private _Nombre_Corto As String
    Private _Codigo_Principal As String
    Private _Precio1 As Double
    Private _Precio2 As Double
    Private _Precio3 As Double
    Private _Precio4 As Double
    Private _Precio5 As Double
    Private _Precio6 As Double
    Private _Imagen As String
    ''' <summary>
    ''' Neither a constructor nor Initialize creates this list; Initialize sets it to Nothing.
    ''' Callers must assign a list before calling Add on Imagenes.
    ''' </summary>
    Private _Imagenes As List(Of String)
    Private _Sugerencia As String
    Private _Nuevo_Eco As Boolean
    Private _Nuevo_Eco_FecInicial As Date
    Private _Nuevo_Eco_FecFinal As Date
    Private _TopVentas As Integer
    Private _TopVentas_Mostrar As Boolean
    Private _Estado As String
    ''' <summary>
    ''' Peso is Decimal while the prices are Double, so weights keep exact decimal digits and prices
    ''' do not.
    ''' </summary>
    Private _Peso As Decimal
    Private _PrecioMaximo As Double
    ''' <summary>
    ''' EsPadre is an Integer rather than a Boolean and accepts any number. Code reading it must
    ''' agree on the values it uses.
    ''' </summary>
    Private _EsPadre As Integer
    ''' <summary>
    ''' Variations list, Nothing until assigned. Initialize also sets it back to Nothing, so iterate
    ''' only after a null check.
    ''' </summary>
    Private _Variacion As List(Of TRegVariacionArticulo)
    Private _Descripcion_Completa As String
    Private _Variable As Boolean
    Private _Visibilidad As String
    Private _AtributoDetalle_Id As Integer
    Private _Puntuacion As Integer
    Private _Calificacion As Integer
    Private _OcultoSinExistencia As Boolean
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Consecutivo() As Long
        Get
            Return Me._Consecutivo
        End Get
        Set(ByVal value As Long)
            Me._Consecutivo = value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property
    Public Property Categoria_Id() As Integer
        Get
            Return Me._Categoria_Id
        End Get
        Set(ByVal value As Integer)
            Me._Categoria_Id = value
        End Set
    End Property
    Public Property Categoria_Nombre() As String
        Get
            Return Me._Categoria_Nombre
        End Get
        Set(ByVal value As String)
            Me._Categoria_Nombre = value
        End Set
    End Property
    Public Property SubCategoria_Id() As Integer
        Get
            Return Me._SubCategoria_Id
        End Get
        Set(ByVal value As Integer)
            Me._SubCategoria_Id = value
        End Set
    End Property
    Public Property SubCategoria_Nombre() As String
        Get
            Return Me._SubCategoria_Nombre
        End Get
        Set(ByVal value As String)
            Me._SubCategoria_Nombre = value
        End Set
    End Property
    Public Property Marca_Id() As Integer
        Get
            Return Me._Marca_Id
        End Get
        Set(ByVal value As Integer)
            Me._Marca_Id = value
        End Set
    End Property
    Public Property Marca_Nombre() As String
        Get
            Return Me._Marca_Nombre
        End Get
        Set(ByVal value As String)
            Me._Marca_Nombre = value
        End Set
    End Property
    Public Property Casa_Id() As Integer
        Get
            Return Me._Casa_Id
        End Get
        Set(ByVal value As Integer)
            Me._Casa_Id = value
        End Set
    End Property
    Public Property Casa_Nombre() As String
        Get
            Return Me._Casa_Nombre
        End Get
        Set(ByVal value As String)
            Me._Casa_Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' The public name Departamento_Id differs from its field _Depto_Id, and Departamento_Nombre
    ''' likewise. Code that reads or maps members by name sees only the Departamento_ names.
    ''' </summary>
    Public Property Departamento_Id() As Integer
        Get
            Return Me._Depto_Id
        End Get
        Set(ByVal value As Integer)
            Me._Depto_Id = value
        End Set
    End Property
    Public Property Departamento_Nombre() As String
        Get
            Return Me._Depto_Nombre
        End Get
        Set(ByVal value As String)
            Me._Depto_Nombre = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    Public Property Nombre_Corto() As String
        Get
            Return Me._Nombre_Corto
        End Get
        Set(ByVal value As String)
            Me._Nombre_Corto = value
        End Set
    End Property
    Public Property Codigo_Principal() As String
        Get
            Return Me._Codigo_Principal
        End Get
        Set(ByVal value As String)
            Me._Codigo_Principal = value
        End Set
    End Property


    ''' <summary>
    ''' Six independent price tiers. None is derived from another, and PrecioMaximo is not computed
    ''' from them. With Precio1 10 and Precio2 12, PrecioMaximo still reads 0 after Initialize until
    ''' set.
    ''' </summary>
    Public Property Precio1() As Double
        Get
            Return Me._Precio1
        End Get
        Set(ByVal value As Double)
            Me._Precio1 = value
        End Set
    End Property
    Public Property Precio2() As Double
        Get
            Return Me._Precio2
        End Get
        Set(ByVal value As Double)
            Me._Precio2 = value
        End Set
    End Property
    Public Property Precio3() As Double
        Get
            Return Me._Precio3
        End Get
        Set(ByVal value As Double)
            Me._Precio3 = value
        End Set
    End Property
    Public Property Precio4() As Double
        Get
            Return Me._Precio4
        End Get
        Set(ByVal value As Double)
            Me._Precio4 = value
        End Set
    End Property
    Public Property Precio5() As Double
        Get
            Return Me._Precio5
        End Get
        Set(ByVal value As Double)
            Me._Precio5 = value
        End Set
    End Property
    Public Property Precio6() As Double
        Get
            Return Me._Precio6
        End Get
        Set(ByVal value As Double)
            Me._Precio6 = value
        End Set
    End Property

    Public Property Imagen() As String
        Get
            Return Me._Imagen
        End Get
        Set(ByVal value As String)
            Me._Imagen = value
        End Set
    End Property
    ''' <summary>
    ''' List(Of String) is a reference type. The setter keeps the caller's list itself, so later
    ''' additions through either reference appear in both.
    ''' </summary>
    Public Property Imagenes() As List(Of String)
        Get
            Return Me._Imagenes
        End Get
        Set(ByVal value As List(Of String))
            Me._Imagenes = value
        End Set
    End Property

    Public Property Sugerencia() As String
        Get
            Return Me._Sugerencia
        End Get
        Set(ByVal value As String)
            Me._Sugerencia = value
        End Set
    End Property

    Public Property Nuevo_Eco() As Boolean
        Get
            Return Me._Nuevo_Eco
        End Get
        Set(ByVal value As Boolean)
            Me._Nuevo_Eco = value
        End Set
    End Property
    ''' <summary>
    ''' The start and end dates of the new-item window are stored independently. Nothing checks that
    ''' FecInicial is on or before FecFinal.
    ''' </summary>
    Public Property Nuevo_Eco_FecInicial() As Date
        Get
            Return Me._Nuevo_Eco_FecInicial
        End Get
        Set(ByVal value As Date)
            Me._Nuevo_Eco_FecInicial = value
        End Set
    End Property
    Public Property Nuevo_Eco_FecFinal() As Date
        Get
            Return Me._Nuevo_Eco_FecFinal
        End Get
        Set(ByVal value As Date)
            Me._Nuevo_Eco_FecFinal = value
        End Set
    End Property
    Public Property TopVentas() As Integer
        Get
            Return Me._TopVentas
        End Get
        Set(ByVal value As Integer)
            Me._TopVentas = value
        End Set
    End Property
    ''' <summary>
    ''' TopVentas and TopVentas_Mostrar are separate values. Setting a rank does not turn the
    ''' display flag on.
    ''' </summary>
    Public Property TopVentas_Mostrar() As Boolean
        Get
            Return Me._TopVentas_Mostrar
        End Get
        Set(ByVal value As Boolean)
            Me._TopVentas_Mostrar = value
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._Estado
        End Get
        Set(ByVal value As String)
            Me._Estado = value
        End Set
    End Property
    Public Property Peso() As Decimal
        Get
            Return Me._Peso
        End Get
        Set(ByVal value As Decimal)
            Me._Peso = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given and not tied to the six price tiers. It can be lower than any of them.
    ''' </summary>
    Public Property PrecioMaximo() As Double
        Get
            Return Me._PrecioMaximo
        End Get
        Set(ByVal value As Double)
            Me._PrecioMaximo = value
        End Set
    End Property
    Public Property EsPadre() As Integer
        Get
            Return Me._EsPadre
        End Get
        Set(ByVal value As Integer)
            Me._EsPadre = value
        End Set
    End Property
    ''' <summary>
    ''' Setter stores the caller's list reference, so changes made to that list elsewhere show
    ''' through this property.
    ''' </summary>
    Public Property Variacion() As List(Of TRegVariacionArticulo)
        Get
            Return Me._Variacion
        End Get
        Set(ByVal value As List(Of TRegVariacionArticulo))
            Me._Variacion = value
        End Set
    End Property

    Public Property Descripcion_Completa() As String
        Get
            Return Me._Descripcion_Completa
        End Get
        Set(ByVal value As String)
            Me._Descripcion_Completa = value
        End Set
    End Property
    Public Property Variable() As Boolean
        Get
            Return Me._Variable
        End Get
        Set(ByVal value As Boolean)
            Me._Variable = value
        End Set
    End Property
    Public Property Visibilidad() As String
        Get
            Return Me._Visibilidad
        End Get
        Set(ByVal value As String)
            Me._Visibilidad = value
        End Set
    End Property
    ''' <summary>
    ''' The public name AtributoDetalleID differs from its field _AtributoDetalle_Id (capital ID, no
    ''' underscore). Name-based access must use AtributoDetalleID.
    ''' </summary>
    Public Property AtributoDetalleID() As Integer
        Get
            Return Me._AtributoDetalle_Id
        End Get
        Set(ByVal value As Integer)
            Me._AtributoDetalle_Id = value
        End Set
    End Property
    Public Property Puntuacion() As Integer
        Get
            Return Me._Puntuacion
        End Get
        Set(ByVal value As Integer)
            Me._Puntuacion = value
        End Set
    End Property
    Public Property Calificacion() As Integer
        Get
            Return Me._Calificacion
        End Get
        Set(ByVal value As Integer)
            Me._Calificacion = value
        End Set
    End Property
    Public Property OcultoSinExistencia() As Boolean
        Get
            Return Me._OcultoSinExistencia
        End Get
        Set(ByVal value As Boolean)
            Me._OcultoSinExistencia = value
        End Set
    End Property
    ''' <summary>
    ''' Sets each of the 42 private fields back to a default: "" for strings, 0 for numbers, False
    ''' for flags, Nothing for both lists and 1900-01-01 for both dates. A freshly constructed
    ''' instance differs: its strings are Nothing and its dates are Date.MinValue.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Consecutivo = 0
        _Articulo_Id = ""
        _Categoria_Id = 0
        _Categoria_Nombre = ""
        _SubCategoria_Id = 0
        _SubCategoria_Nombre = ""
        _Marca_Id = 0
        _Marca_Nombre = ""
        _Casa_Id = 0
        _Casa_Nombre = ""
        _Depto_Id = 0
        _Depto_Nombre = ""
        _Nombre = ""
        _Nombre_Corto = ""
        _Codigo_Principal = ""
        _Precio1 = 0
        _Precio2 = 0
        _Precio3 = 0
        _Precio4 = 0
        _Precio5 = 0
        _Precio6 = 0
        _Imagen = ""
        _Imagenes = Nothing
        _Sugerencia = ""
        _Nuevo_Eco = False
        ' The same 1900-01-01 default used by the zone record. Expiry checks against these dates
        ' treat an initialized article as having a window that ended long ago.
        _Nuevo_Eco_FecInicial = CDate("1900/01/01")
        _Nuevo_Eco_FecFinal = CDate("1900/01/01")
        _TopVentas = 0
        _TopVentas_Mostrar = False
        _Estado = ""
        _Peso = 0
        _PrecioMaximo = 0
        _EsPadre = 0
        _Variacion = Nothing
        _Descripcion_Completa = ""
        _Variable = False
        _Visibilidad = ""
        _AtributoDetalle_Id = 0
        _Puntuacion = 0
        _Calificacion = 0
        _OcultoSinExistencia = False
    End Sub

    ' Members part 018 (TEcoArticulo) sets for a variation's attribute value.
    Public Property Articulo_Atributo_Nombre As String
    ''' <summary>
    ''' Both auto-properties start as Nothing. Initialize does not reset them, so a reused instance
    ''' keeps the last attribute name and value until they are reassigned.
    ''' </summary>
    Public Property Articulo_Atributo_Valor_Nombre As String
End Class

''' <summary>
''' Pairs an article id with an active flag, plus two auto-properties for the article state and the
''' sale flag.
''' </summary>
Public Class TRegEcoArticuloActivo
    Private _Articulo_Id As String
    Private _Activo As Boolean
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property
    Public Property Activo() As Boolean
        Get
            Return Me._Activo
        End Get
        Set(ByVal value As Boolean)
            Me._Activo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets only the id and the Activo flag. Articulo_Estado and AXS_Activo_Venta keep their
    ''' previous values on a reused instance.
    ''' </summary>
    Public Sub Initialize()
        _Articulo_Id = ""
        _Activo = False
    End Sub


    ' Members part 018 (Verificar_Estado_Venta_Articulos) sets from the article and its branch row.
    Public Property Articulo_Estado As String
    ''' <summary>
    ''' A Boolean defaults to False, so an instance whose sale flag was never set reads the same as
    ''' one explicitly marked not active for sale.
    ''' </summary>
    Public Property AXS_Activo_Venta As Boolean
End Class
End Namespace
