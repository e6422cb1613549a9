' Holds article data as plain in-memory records: future-price batches with their per-article price
' rows, suggested substitutes, per-warehouse stock and location data, purchase-planning figures,
' supplier terms and supplier bonus quantities. Every class has the same shape: private backing
' fields behind read/write properties that do no validation, plus an Initialize method that writes
' fixed defaults into the fields. No class defines a constructor, so a new instance holds the
' language defaults (Nothing strings, zero numbers, False flags, Date.MinValue dates) until
' Initialize runs. After Initialize, strings are empty and dates are 1 January 1900. The only link
' between classes is the future-price header, which holds lists of detail rows and branch rows,
' and no code here keeps their key fields in step.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' One article's row inside a future-price batch: company, branch and batch keys, the article code
''' and six price values. The three integer keys repeat those on TRegArticuloPrecioFuturoEncabezado,
''' but nothing here checks that a row's Emp_Id, Suc_Id and PF_Id match the header whose Detalle
''' list holds it.
''' </summary>
Public Class TRegArticuloPrecioFuturoDetalle
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' PF_Id is the batch key shared with the header; the row carries its own copy, so a batch
    ''' renumbered on the header must also be renumbered on every row.
    ''' </summary>
    Private _PF_Id As Integer
    Public Property PF_Id() As Integer
        Get
            Return _PF_Id
        End Get
        Set(ByVal Value As Integer)
            _PF_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' The article code is text, so codes with letters or leading zeros keep their exact form; it
    ''' stays Nothing on a new instance and only becomes "" after Initialize.
    ''' </summary>
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' The six price slots are independent Doubles with no ordering or relation enforced between
    ''' them. Double stores the nearest binary value, so an amount such as 10.10 is not held
    ''' exactly, and equality tests between computed prices can fail by tiny differences.
    ''' </summary>
    Private _Precio_1 As Double
    Public Property Precio_1() As Double
        Get
            Return _Precio_1
        End Get
        Set(ByVal Value As Double)
            _Precio_1 = Value
        End Set
    End Property
    Private _Precio_2 As Double
    Public Property Precio_2() As Double
        Get
            Return _Precio_2
        End Get
        Set(ByVal Value As Double)
            _Precio_2 = Value
        End Set
    End Property

    Private _Precio_3 As Double
    Public Property Precio_3() As Double
        Get
            Return _Precio_3
        End Get
        Set(ByVal Value As Double)
            _Precio_3 = Value
        End Set
    End Property


    Private _Precio_4 As Double
    Public Property Precio_4() As Double
        Get
            Return _Precio_4
        End Get
        Set(ByVal Value As Double)
            _Precio_4 = Value
        End Set
    End Property

    Private _Precio_5 As Double
    Public Property Precio_5() As Double
        Get
            Return _Precio_5
        End Get
        Set(ByVal Value As Double)
            _Precio_5 = Value
        End Set
    End Property

    Private _Precio_6 As Double
    Public Property Precio_6() As Double
        Get
            Return _Precio_6
        End Get
        Set(ByVal Value As Double)
            _Precio_6 = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field of the row, so one instance can be reused for the next article without
    ''' leftovers. Prices become 0, which makes a reset row look the same as one whose prices really
    ''' are zero.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _PF_Id = 0
        _Articulo_Id = ""
        _Precio_1 = 0
        _Precio_2 = 0
        _Precio_3 = 0
        _Precio_4 = 0
        _Precio_5 = 0
        _Precio_6 = 0
    End Sub

End Class

''' <summary>
''' Header of a future-price batch: keys, description, application date, status text, user number
''' and two child collections. A caller building a batch fills these fields and attaches the article
''' price rows and the branch rows through Detalle and Sucursal.
''' </summary>
Public Class TRegArticuloPrecioFuturoEncabezado
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property

    Private _PF_Id As Integer
    Public Property PF_Id() As Integer
        Get
            Return _PF_Id
        End Get
        Set(ByVal Value As Integer)
            _PF_Id = Value
        End Set
    End Property
    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal Value As String)
            _Descripcion = Value
        End Set
    End Property
    ''' <summary>
    ''' After Initialize this is 1900-01-01, but on an instance that was never initialized it is
    ''' Date.MinValue. Code that treats either value as "no date" must check for the one that
    ''' matches how the object was prepared.
    ''' </summary>
    Private _Fecha_Aplicacion As Date
    Public Property Fecha_Aplicacion() As Date
        Get
            Return Me._Fecha_Aplicacion
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Aplicacion = Value

        End Set
    End Property

    ''' <summary>
    ''' The status is free text; no allowed values are defined or checked in this class.
    ''' </summary>
    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal Value As String)
            _Estado = Value
        End Set
    End Property

    ''' <summary>
    ''' The user is stored as an Integer, not as a name.
    ''' </summary>
    Private _Usuario As Integer
    Public Property Usuario() As Integer
        Get
            Return _Usuario
        End Get
        Set(ByVal Value As Integer)
            _Usuario = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored list itself and the setter stores the caller's list, so both
    ''' sides share one instance. Rows added through Detalle go straight into this header, and later
    ''' changes to the assigned list also show up here.
    ''' </summary>
    Private _Detalle As List(Of TRegArticuloPrecioFuturoDetalle)
    Public Property Detalle() As List(Of TRegArticuloPrecioFuturoDetalle)
        Get
            Return _Detalle
        End Get
        Set(ByVal Value As List(Of TRegArticuloPrecioFuturoDetalle))
            _Detalle = Value
        End Set
    End Property

    ''' <summary>
    ''' Shares its list with callers in the same way as Detalle.
    ''' </summary>
    Private _Sucursal As List(Of TRegArticuloPrecioFuturoSucursal)
    Public Property Sucursal() As List(Of TRegArticuloPrecioFuturoSucursal)
        Get
            Return _Sucursal
        End Get
        Set(ByVal Value As List(Of TRegArticuloPrecioFuturoSucursal))
            _Sucursal = Value
        End Set
    End Property

    ''' <summary>
    ''' Both lists become Nothing, not empty lists. After a reset, header.Detalle.Add(row) or a For
    ''' Each over Sucursal throws NullReferenceException until the caller assigns New List(Of ...)
    ''' instances. Rows that were in the old lists stay reachable through any other reference to
    ''' those lists.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _PF_Id = 0
        _Descripcion = ""
        ' CDate parses the string at run time into 1 January 1900; every Initialize in this file
        ' uses that date as its reset value for Date fields.
        _Fecha_Aplicacion = CDate("1900/01/01")
        _Estado = ""
        _Usuario = 0
        _Detalle = Nothing
        _Sucursal = Nothing
    End Sub
End Class

''' <summary>
''' Pairs an article with a substitute article code and the article's name, scoped to a company and
''' branch. Both codes are strings, and nothing here checks that they differ.
''' </summary>
Public Class TRegArticuloSugerido

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property

    Private _Sustituto_Id As String
    Public Property Sustituto_Id() As String
        Get
            Return _Sustituto_Id
        End Get
        Set(ByVal Value As String)
            _Sustituto_Id = Value
        End Set
    End Property

    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets all five fields; before this call, the three string fields are Nothing rather than
    ''' "".
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Articulo_Id = ""
        _Sustituto_Id = ""
        _Articulo_Nombre = ""
    End Sub
End Class

''' <summary>
''' Per-warehouse state of one article: company, branch, warehouse and article key, committed and
''' on-hand quantities, two groups of six location slots, average consumption figures, an active
''' flag, last-update date, a decimals flag and the name. Quantities are Doubles, and no relation
''' between Existencia, Existencia_Consignacion, Existencia_Firme and Comprometido is computed or
''' enforced here, so a caller that needs available stock must derive it.
''' </summary>
Public Class TRegArticuloXBodega
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Private _Bodega_Id As Integer
    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Id = Value
        End Set
    End Property
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' The committed quantity is stored on its own and is not subtracted from any stock field by
    ''' this class.
    ''' </summary>
    Private _Comprometido As Double
    Public Property Comprometido() As Double
        Get
            Return _Comprometido
        End Get
        Set(ByVal Value As Double)
            _Comprometido = Value
        End Set
    End Property

    Private _Existencia As Double
    Public Property Existencia() As Double
        Get
            Return _Existencia
        End Get
        Set(ByVal Value As Double)
            _Existencia = Value
        End Set
    End Property

    Private _Existencia_Consignacion As Double
    Public Property Existencia_Consignacion() As Double
        Get
            Return _Existencia_Consignacion
        End Get
        Set(ByVal Value As Double)
            _Existencia_Consignacion = Value
        End Set
    End Property
    Private _Existencia_Firme As Double
    Public Property Existencia_Firme() As Double
        Get
            Return _Existencia_Firme
        End Get
        Set(ByVal Value As Double)
            _Existencia_Firme = Value
        End Set
    End Property


    ''' <summary>
    ''' Posicion_A1 to Posicion_B3 are six free-text location slots, in groups A and B of three
    ''' each, and are not linked to the AxB_ fields below.
    ''' </summary>
    Private _Posicion_A1 As String
    Public Property Posicion_A1() As String
        Get
            Return _Posicion_A1
        End Get
        Set(ByVal Value As String)
            _Posicion_A1 = Value
        End Set
    End Property
    Private _Posicion_A2 As String
    Public Property Posicion_A2() As String
        Get
            Return _Posicion_A2
        End Get
        Set(ByVal Value As String)
            _Posicion_A2 = Value
        End Set
    End Property
    Private _Posicion_A3 As String
    Public Property Posicion_A3() As String
        Get
            Return _Posicion_A3
        End Get
        Set(ByVal Value As String)
            _Posicion_A3 = Value
        End Set
    End Property
    Private _Posicion_B1 As String
    Public Property Posicion_B1() As String
        Get
            Return _Posicion_B1
        End Get
        Set(ByVal Value As String)
            _Posicion_B1 = Value
        End Set
    End Property
    Private _Posicion_B2 As String
    Public Property Posicion_B2() As String
        Get
            Return _Posicion_B2
        End Get
        Set(ByVal Value As String)
            _Posicion_B2 = Value
        End Set
    End Property
    Private _Posicion_B3 As String
    Public Property Posicion_B3() As String
        Get
            Return _Posicion_B3
        End Get
        Set(ByVal Value As String)
            _Posicion_B3 = Value
        End Set
    End Property
    ''' <summary>
    ''' The AxB_ group repeats the six slots as an integer id plus a text value per slot, for
    ''' example AxB_Posicion_A1_id with AxB_Posicion_A1. The class does not keep an id and its text
    ''' consistent, so changing one means changing the other. These property names end in lowercase
    ''' "_id" while the fields end in "_Id"; VB ignores the difference, but lookups by name that
    ''' match case exactly see "_id".
    ''' </summary>
    Private _AxB_Posicion_A1_Id As Integer
    Public Property AxB_Posicion_A1_id() As Integer
        Get
            Return _AxB_Posicion_A1_Id
        End Get
        Set(ByVal Value As Integer)
            _AxB_Posicion_A1_Id = Value
        End Set
    End Property
    Private _AxB_Posicion_A2_Id As Integer
    Public Property AxB_Posicion_A2_id() As Integer
        Get
            Return _AxB_Posicion_A2_Id
        End Get
        Set(ByVal Value As Integer)
            _AxB_Posicion_A2_Id = Value
        End Set
    End Property
    Private _AxB_Posicion_A3_Id As Integer
    Public Property AxB_Posicion_A3_id() As Integer
        Get
            Return _AxB_Posicion_A3_Id
        End Get
        Set(ByVal Value As Integer)
            _AxB_Posicion_A3_Id = Value
        End Set
    End Property
    Private _AxB_Posicion_B1_Id As Integer
    Public Property AxB_Posicion_B1_id() As Integer
        Get
            Return _AxB_Posicion_B1_Id
        End Get
        Set(ByVal Value As Integer)
            _AxB_Posicion_B1_Id = Value
        End Set
    End Property
    Private _AxB_Posicion_B2_Id As Integer
    Public Property AxB_Posicion_B2_id() As Integer
        Get
            Return _AxB_Posicion_B2_Id
        End Get
        Set(ByVal Value As Integer)
            _AxB_Posicion_B2_Id = Value
        End Set
    End Property
    Private _AxB_Posicion_B3_Id As Integer
    Public Property AxB_Posicion_B3_id() As Integer
        Get
            Return _AxB_Posicion_B3_Id
        End Get
        Set(ByVal Value As Integer)
            _AxB_Posicion_B3_Id = Value
        End Set
    End Property
    Private _AxB_Posicion_A1 As String
    Public Property AxB_Posicion_A1() As String
        Get
            Return _AxB_Posicion_A1
        End Get
        Set(ByVal Value As String)
            _AxB_Posicion_A1 = Value
        End Set
    End Property
    Private _AxB_Posicion_A2 As String
    Public Property AxB_Posicion_A2() As String
        Get
            Return _AxB_Posicion_A2
        End Get
        Set(ByVal Value As String)
            _AxB_Posicion_A2 = Value
        End Set
    End Property
    Private _AxB_Posicion_A3 As String
    Public Property AxB_Posicion_A3() As String
        Get
            Return _AxB_Posicion_A3
        End Get
        Set(ByVal Value As String)
            _AxB_Posicion_A3 = Value
        End Set
    End Property
    Private _AxB_Posicion_B1 As String
    Public Property AxB_Posicion_B1() As String
        Get
            Return _AxB_Posicion_B1
        End Get
        Set(ByVal Value As String)
            _AxB_Posicion_B1 = Value
        End Set
    End Property
    Private _AxB_Posicion_B2 As String
    Public Property AxB_Posicion_B2() As String
        Get
            Return _AxB_Posicion_B2
        End Get
        Set(ByVal Value As String)
            _AxB_Posicion_B2 = Value
        End Set
    End Property
    Private _AxB_Posicion_B3 As String
    Public Property AxB_Posicion_B3() As String
        Get
            Return _AxB_Posicion_B3
        End Get
        Set(ByVal Value As String)
            _AxB_Posicion_B3 = Value
        End Set
    End Property

    ''' <summary>
    ''' Both averages are stored values, not computed here, and the class does not record the period
    ''' they cover.
    ''' </summary>
    Private _Promedio_Diario As Double
    Public Property Promedio_Diario() As Double
        Get
            Return _Promedio_Diario
        End Get
        Set(ByVal Value As Double)
            _Promedio_Diario = Value
        End Set
    End Property

    Private _Promedio_Estacion As Double
    Public Property Promedio_Estacion() As Double
        Get
            Return _Promedio_Estacion
        End Get
        Set(ByVal Value As Double)
            _Promedio_Estacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Initialize sets this to False, so a reset record counts as inactive until a caller sets it.
    ''' </summary>
    Private _Activo As Boolean
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Fec_Actualizacion = Value

        End Set
    End Property
    ''' <summary>
    ''' A Boolean flag that is False after Initialize.
    ''' </summary>
    Private _Articulo_Decimales As Boolean
    Public Property Articulo_Decimales() As Boolean
        Get
            Return _Articulo_Decimales
        End Get
        Set(ByVal Value As Boolean)
            _Articulo_Decimales = Value
        End Set
    End Property
    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets each of the 32 fields, including all twelve location strings and six location ids.
    ''' Strings become "", so after this call code can test them with = "" without first checking
    ''' for Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Articulo_Id = ""
        _Comprometido = 0
        _Existencia = 0
        _Existencia_Consignacion = 0
        _Existencia_Firme = 0
        _Posicion_A1 = ""
        _Posicion_A2 = ""
        _Posicion_A3 = ""
        _Posicion_B1 = ""
        _Posicion_B2 = ""
        _Posicion_B3 = ""
        _AxB_Posicion_A1_Id = 0
        _AxB_Posicion_A2_Id = 0
        _AxB_Posicion_A3_Id = 0
        _AxB_Posicion_B1_Id = 0
        _AxB_Posicion_B2_Id = 0
        _AxB_Posicion_B3_Id = 0
        _AxB_Posicion_A1 = ""
        _AxB_Posicion_A2 = ""
        _AxB_Posicion_A3 = ""
        _AxB_Posicion_B1 = ""
        _AxB_Posicion_B2 = ""
        _AxB_Posicion_B3 = ""
        _Promedio_Diario = 0
        _Promedio_Estacion = 0
        _Activo = False
        _Fec_Actualizacion = CDate("1900/01/01")
        _Articulo_Decimales = False
        _Articulo_Nombre = ""
    End Sub
End Class

''' <summary>
''' Purchase-planning figures for an article in one warehouse: total stock, in-transit quantity,
''' daily demand averages over several windows, a seasonal average, average daily profit, ABC class,
''' rotation settings, minimum quantity, last purchase quantity and date, and three CEDI amounts.
''' Every value is plain storage, and none is computed from another inside the class.
''' </summary>
Public Class TRegArticuloXCompra
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Private _Bodega_Id As Integer
    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal Value As Integer)
            _Bodega_Id = Value
        End Set
    End Property
    Private _Bodega_Nombre As String
    Public Property Bodega_Nombre() As String
        Get
            Return _Bodega_Nombre
        End Get
        Set(ByVal Value As String)
            _Bodega_Nombre = Value
        End Set
    End Property
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property

    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property


    ''' <summary>
    ''' Existencia_Total and Transito are separate values; the class does not add in-transit
    ''' quantity to stock.
    ''' </summary>
    Private _Existencia_Total As Double
    Public Property Existencia_Total() As Double
        Get
            Return _Existencia_Total
        End Get
        Set(ByVal Value As Double)
            _Existencia_Total = Value
        End Set
    End Property


    Private _Transito As Double
    Public Property Transito() As Double
        Get
            Return _Transito
        End Get
        Set(ByVal Value As Double)
            _Transito = Value
        End Set
    End Property


    ''' <summary>
    ''' Promedio_Diario, Promedio_Diario_60 and Promedio_Diario_90 are three separately stored
    ''' averages. The class neither computes nor compares them.
    ''' </summary>
    Private _Promedio_Diario As Double
    Public Property Promedio_Diario() As Double
        Get
            Return _Promedio_Diario
        End Get
        Set(ByVal Value As Double)
            _Promedio_Diario = Value
        End Set
    End Property

    Private _Promedio_Diario_60 As Double
    Public Property Promedio_Diario_60() As Double
        Get
            Return _Promedio_Diario_60
        End Get
        Set(ByVal Value As Double)
            _Promedio_Diario_60 = Value
        End Set
    End Property
    Private _Promedio_Diario_90 As Double
    Public Property Promedio_Diario_90() As Double
        Get
            Return _Promedio_Diario_90
        End Get
        Set(ByVal Value As Double)
            _Promedio_Diario_90 = Value
        End Set
    End Property


    Private _Promedio_Estacion As Double
    Public Property Promedio_Estacion() As Double
        Get
            Return _Promedio_Estacion
        End Get
        Set(ByVal Value As Double)
            _Promedio_Estacion = Value
        End Set
    End Property


    ''' <summary>
    ''' Average daily profit is kept beside the demand averages but is not derived from them or from
    ''' any price here.
    ''' </summary>
    Private _Promedio_Utilidad_Diario As Double
    Public Property Promedio_Utilidad_Diario() As Double
        Get
            Return _Promedio_Utilidad_Diario
        End Get
        Set(ByVal Value As Double)
            _Promedio_Utilidad_Diario = Value
        End Set
    End Property

    ''' <summary>
    ''' ABC holds the class as text with no allowed values checked. ABC_Auto is a separate flag that
    ''' the class does not tie to ABC's contents.
    ''' </summary>
    Private _ABC As String
    Public Property ABC() As String
        Get
            Return _ABC
        End Get
        Set(ByVal Value As String)
            _ABC = Value
        End Set
    End Property

    Private _ABC_Auto As Boolean
    Public Property ABC_Auto() As Boolean
        Get
            Return _ABC_Auto
        End Get
        Set(ByVal Value As Boolean)
            _ABC_Auto = Value
        End Set
    End Property


    Private _Activo As Boolean
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

    ''' <summary>
    ''' Rotacion_Dias is a Boolean, unlike Rotacion_Maximo and Rotacion_Minimo, which are Doubles.
    ''' No rule here checks that the minimum does not exceed the maximum.
    ''' </summary>
    Private _Rotacion_Dias As Boolean
    Public Property Rotacion_Dias() As Boolean
        Get
            Return _Rotacion_Dias
        End Get
        Set(ByVal Value As Boolean)
            _Rotacion_Dias = Value
        End Set
    End Property

    Private _Rotacion_Maximo As Double
    Public Property Rotacion_Maximo() As Double
        Get
            Return _Rotacion_Maximo
        End Get
        Set(ByVal Value As Double)
            _Rotacion_Maximo = Value
        End Set
    End Property


    Private _Rotacion_Minimo As Double
    Public Property Rotacion_Minimo() As Double
        Get
            Return _Rotacion_Minimo
        End Get
        Set(ByVal Value As Double)
            _Rotacion_Minimo = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Fec_Actualizacion = Value

        End Set
    End Property


    ''' <summary>
    ''' The minimum quantity and last purchase quantity are Doubles, so fractional quantities are
    ''' accepted without rounding.
    ''' </summary>
    Private _Cantidad_Minima As Double
    Public Property Cantidad_Minima() As Double
        Get
            Return _Cantidad_Minima
        End Get
        Set(ByVal Value As Double)
            _Cantidad_Minima = Value
        End Set
    End Property
    Private _Cantidad_Ult_Compra As Double
    Public Property Cantidad_Ult_Compra() As Double
        Get
            Return _Cantidad_Ult_Compra
        End Get
        Set(ByVal Value As Double)
            _Cantidad_Ult_Compra = Value
        End Set
    End Property
    ''' <summary>
    ''' Fecha_Ult_Compra and Fec_Actualizacion both reset to 1900-01-01, so a reset record reports a
    ''' last purchase on that date. Code testing for "never purchased" must compare against that
    ''' value, or against Date.MinValue for an instance that was never initialized.
    ''' </summary>
    Private _Fecha_Ult_Compra As Date

    Public Property Fecha_Ult_Compra() As Date
        Get
            Return Me._Fecha_Ult_Compra
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Ult_Compra = Value

        End Set
    End Property
    ''' <summary>
    ''' Resets every explicit backing field but not the three auto-implemented CEDI properties
    ''' declared after it. An instance reused after Initialize keeps its previous Exceso_CEDI,
    ''' Existencia_CEDI and MaximoExceso_CEDI values until a caller overwrites them; on a new
    ''' instance those three start at 0.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Bodega_Nombre = ""
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Existencia_Total = 0
        _Transito = 0
        _Promedio_Diario = 0
        _Promedio_Diario_60 = 0
        _Promedio_Diario_90 = 0
        _Promedio_Estacion = 0
        _Promedio_Utilidad_Diario = 0
        _ABC = ""
        _ABC_Auto = False
        _Activo = False
        _Rotacion_Dias = False
        _Rotacion_Maximo = 0
        _Rotacion_Minimo = 0
        _Fec_Actualizacion = CDate("1900/01/01")
        _Cantidad_Minima = 0
        _Cantidad_Ult_Compra = 0
        _Fecha_Ult_Compra = CDate("1900/01/01")
    End Sub
    ' Members part 011 (TArticuloXCompra) reads and writes.
    Public Property Exceso_CEDI As Double
    Public Property Existencia_CEDI As Double
    Public Property MaximoExceso_CEDI As Double
End Class

''' <summary>
''' Terms for one article from one supplier: supplier part code, whether this supplier is principal,
''' cost, financial and commercial discounts, availability, pack factor, specific tax, stowage and
''' bonus amounts, maximum price and last update. Nothing here limits how many suppliers of an
''' article may be marked Principal.
''' </summary>
Public Class TRegArticuloXProveedor

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Private _Articulo_Id As String
    Public Property Articulo_Id() As String
        Get
            Return _Articulo_Id
        End Get
        Set(ByVal Value As String)
            _Articulo_Id = Value
        End Set
    End Property
    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return _Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            _Articulo_Nombre = Value
        End Set
    End Property

    Private _Prov_Id As Integer
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal Value As Integer)
            _Prov_Id = Value
        End Set
    End Property

    Private _Parte As String
    Public Property Parte() As String
        Get
            Return _Parte
        End Get
        Set(ByVal Value As String)
            _Parte = Value
        End Set
    End Property

    Private _Principal As Boolean
    Public Property Principal() As Boolean
        Get
            Return _Principal
        End Get
        Set(ByVal Value As Boolean)
            _Principal = Value
        End Set
    End Property
    ''' <summary>
    ''' Cost and discounts are stored as given. The class does not apply the discounts to costo or
    ''' say whether they are percentages or amounts.
    ''' </summary>
    Private _costo As Double
    Public Property costo() As Double
        Get
            Return _costo
        End Get
        Set(ByVal Value As Double)
            _costo = Value
        End Set
    End Property


    Private _Desc_Financiero As Double
    Public Property Desc_Financiero() As Double
        Get
            Return _Desc_Financiero
        End Get
        Set(ByVal Value As Double)
            _Desc_Financiero = Value
        End Set
    End Property

    Private _Desc_Comercial As Double
    Public Property Desc_Comercial() As Double
        Get
            Return _Desc_Comercial
        End Get
        Set(ByVal Value As Double)
            _Desc_Comercial = Value
        End Set
    End Property

    ''' <summary>
    ''' Disponible is one of the two fields whose reset value is not the type's zero value; see
    ''' Initialize.
    ''' </summary>
    Private _Disponible As Boolean
    Public Property Disponible() As Boolean
        Get
            Return _Disponible
        End Get
        Set(ByVal Value As Boolean)
            _Disponible = Value
        End Set
    End Property

    ''' <summary>
    ''' After Initialize the pack factor is 1, so multiplying by it leaves a quantity unchanged: 12
    ''' times 1 stays 12. On an instance never initialized it is 0, and dividing a Double by 0 gives
    ''' Infinity, or NaN for 0/0, instead of throwing.
    ''' </summary>
    Private _Factor_Empaque As Double
    Public Property Factor_Empaque() As Double
        Get
            Return _Factor_Empaque
        End Get
        Set(ByVal Value As Double)
            _Factor_Empaque = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is named Impuesto_Especifico while its field is _Imp_Especifico, so searches
    ''' for one name will not find the other.
    ''' </summary>
    Private _Imp_Especifico As Double
    Public Property Impuesto_Especifico() As Double
        Get
            Return _Imp_Especifico
        End Get
        Set(ByVal Value As Double)
            _Imp_Especifico = Value
        End Set
    End Property

    Private _Monto_Estiba As Double
    Public Property Monto_Estiba() As Double
        Get
            Return _Monto_Estiba
        End Get
        Set(ByVal Value As Double)
            _Monto_Estiba = Value
        End Set
    End Property


    ''' <summary>
    ''' Precio_Maximo is Decimal while every other amount in this class is Double, so arithmetic
    ''' that mixes it with costo converts between the two types. Decimal holds fractions such as
    ''' 0.10 exactly, and Double does not.
    ''' </summary>
    Private _Precio_Maximo As Decimal
    Public Property Precio_Maximo() As Decimal
        Get
            Return _Precio_Maximo
        End Get
        Set(ByVal Value As Decimal)
            _Precio_Maximo = Value
        End Set
    End Property

    Private _Monto_Bonificacion As Double
    Public Property Monto_Bonificacion() As Double
        Get
            Return _Monto_Bonificacion
        End Get
        Set(ByVal Value As Double)
            _Monto_Bonificacion = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Fec_Actualizacion = Value

        End Set
    End Property

    ''' <summary>
    ''' Not everything is zeroed: Disponible becomes True and Factor_Empaque becomes 1. A reset
    ''' record therefore reads as available with a neutral pack factor, while one never initialized
    ''' reads as unavailable with factor 0. Call Initialize before filling a new record if those
    ''' defaults matter.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Prov_Id = 0
        _Parte = ""
        _Principal = False
        _costo = 0
        _Desc_Financiero = 0
        _Desc_Comercial = 0
        _Disponible = True
        _Factor_Empaque = 1
        _Imp_Especifico = 0
        _Monto_Estiba = 0
        _Monto_Bonificacion = 0
        _Precio_Maximo = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub


End Class

''' <summary>
''' Bonus terms for an article from a supplier: a quantity (Cantidad), a bonus amount (Bonificacion)
''' and the last update date. No rule here relates the two numbers.
''' </summary>
Public Class TRegArticuloBonificacion

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' This property is spelled Articulo_id, with a lowercase "id" unlike Articulo_Id in the other
    ''' classes; only case-exact lookups by name notice the difference.
    ''' </summary>
    Private _Articulo_id As String
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(ByVal Value As String)
            _Articulo_id = Value
        End Set
    End Property
    ''' <summary>
    ''' Prov_Id is Int64 here but Integer in TRegArticuloXProveedor. Copying it there is a narrowing
    ''' conversion: it needs an explicit CInt under Option Strict On, and it throws
    ''' OverflowException for values beyond Integer range, such as 3000000000.
    ''' </summary>
    Private _Prov_Id As Int64
    Public Property Prov_Id() As Int64
        Get
            Return _Prov_Id
        End Get
        Set(ByVal Value As Int64)
            _Prov_Id = Value
        End Set
    End Property
    ''' <summary>
    ''' Cantidad and Bonificacion are Doubles, so fractional quantities pass through unchanged.
    ''' </summary>
    Private _Cantidad As Double
    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(ByVal Value As Double)
            _Cantidad = Value
        End Set
    End Property
    Private _Bonificacion As Double
    Public Property Bonificacion() As Double
        Get
            Return _Bonificacion
        End Get
        Set(ByVal Value As Double)
            _Bonificacion = Value
        End Set
    End Property
    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Fec_Actualizacion = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets all six fields to zero, empty text or 1900-01-01; unlike the supplier record, no
    ''' field gets a non-zero default.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Articulo_id = ""
        _Prov_Id = 0
        _Cantidad = 0
        _Bonificacion = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
