' Plain data records: six classes, each built from private backing fields exposed through get/set
' properties that store and return values with no validation, plus an Initialize method that
' writes a default into every field. None of the classes computes anything or calls other code, so
' whatever fills a record decides what its values mean and how they relate. No class declares a
' constructor, so a new instance holds the .NET defaults (Nothing for strings and the DataSet, 0
' for numbers, Date.MinValue for dates) until Initialize runs. Calling Initialize is what gives
' empty strings and a 1 January 1900 date. Several classes share member names but declare them
' with different numeric widths, which matters when values are copied from one record type to
' another.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Holds eight values: three Int32 ids, a String Articulo_id, a date, a Double Cantidad, and a
''' document type with an Int64 id. Its members match the first eight members of TRegColaTransito in
''' name and type, so values can be copied between the two member by member without conversion.
''' </summary>
Public Class TRegColaComprometido
    Private _Emp_id As Int32
    Private _Suc_id As Int32
    Private _Bodega_id As Int32
    Private _Articulo_id As String
    ''' <summary>
    ''' Until Initialize runs this is Date.MinValue (1 January 0001), not the 1900 default, so code
    ''' that tests for the 1900 value only works on initialized instances.
    ''' </summary>
    Private _Fecha As Date
    ''' <summary>
    ''' Stored as Double, so fractional quantities are kept as given; nothing in this class rounds
    ''' or checks the sign.
    ''' </summary>
    Private _Cantidad As Double
    Private _Documento_Tipo As String
    ''' <summary>
    ''' Int64 here and in TRegColaTransito, but Int32 in TRegColaExistenciasLote, so copying this
    ''' value into that class narrows it.
    ''' </summary>
    Private _Documento_Id As Int64

    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property
    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property
    Public Property Bodega_id() As Int32
        Get
            Return _Bodega_id
        End Get
        Set(value As Int32)
            _Bodega_id = value
        End Set
    End Property
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(value As String)
            _Articulo_id = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(value As Double)
            _Cantidad = value
        End Set
    End Property
    Public Property Documento_Tipo() As String
        Get
            Return _Documento_Tipo
        End Get
        Set(value As String)
            _Documento_Tipo = value
        End Set
    End Property
    Public Property Documento_Id() As Int64
        Get
            Return _Documento_Id
        End Get
        Set(value As Int64)
            _Documento_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all eight fields, so one instance can be reused for the next record without carrying
    ''' values over; a field added to the class keeps its old value across reuse unless it is also
    ''' reset here.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Bodega_id = 0
        ' An empty string rather than Nothing, so string methods called on Articulo_id after
        ' Initialize don't meet a null reference.
        _Articulo_id = ""
        ' The string literal becomes a Date through Visual Basic's implicit String-to-Date
        ' conversion (the same rules as CDate), which compiles only with Option Strict Off; the
        ' stored value is midnight, 1 January 1900.
        _Fecha = "1900/01/01"
        _Cantidad = 0
        _Documento_Tipo = ""
        _Documento_Id = 0
    End Sub
End Class


''' <summary>
''' Holds the values for six parallel price levels, numbered 1 to 6, each level made of the same
''' nine members, alongside one shared tax percentage, one unit cost and three groups of six
''' Precio_Ext values. No formula appears in the class, so the relation between a level's members is
''' set entirely by the code that writes them.
''' </summary>
Public Class TRegCalculoPreciosLocal
    Private _Emp_id As Int32
    Private _Suc_id As Int32
    ''' <summary>
    ''' Boleta_id and Detalle_id are both Int32, unlike the Int64 ids used by the picking records
    ''' later in this file.
    ''' </summary>
    Private _Boleta_id As Int32
    Private _Detalle_id As Int32
    Private _Articulo_id As String
    ''' <summary>
    ''' One percentage for the whole record, shared by all six levels; there is no per-level tax
    ''' rate.
    ''' </summary>
    Private _Impuesto_Porc As Double
    ''' <summary>
    ''' Same Date.MinValue starting value as every other Fecha in the file until Initialize sets
    ''' 1900-01-01.
    ''' </summary>
    Private _Fecha As Date
    ''' <summary>
    ''' Level 1 members; the trailing digit ties Margen1, Precio_Bruto1, Impuesto1, Precio_Neto1,
    ''' Redondeo1, Precio_Red1, Impuesto_Final1, Precio_Final1 and Margen_Final1 together as one
    ''' level.
    ''' </summary>
    Private _Margen1 As Double
    Private _Precio_Bruto1 As Double
    Private _Impuesto1 As Double
    Private _Precio_Neto1 As Double
    ''' <summary>
    ''' Redondeo is Int32 while every other per-level member is Double. Under Option Strict Off a
    ''' Double assigned to it is rounded half to even, so 2.5 is stored as 2 and 3.5 as 4.
    ''' </summary>
    Private _Redondeo1 As Int32
    Private _Precio_Red1 As Double
    Private _Impuesto_Final1 As Double
    Private _Precio_Final1 As Double
    Private _Margen_Final1 As Double

    ''' <summary>
    ''' Level 2 repeats the nine level 1 members one for one with the suffix 2; a change to one
    ''' level's member types has to be made in all six levels to keep them matching.
    ''' </summary>
    Private _Margen2 As Double
    Private _Precio_Bruto2 As Double
    Private _Impuesto2 As Double
    Private _Precio_Neto2 As Double
    Private _Redondeo2 As Int32
    Private _Precio_Red2 As Double
    Private _Impuesto_Final2 As Double
    Private _Precio_Final2 As Double
    Private _Margen_Final2 As Double

    ''' <summary>
    ''' Level 3, same nine members and types as level 1.
    ''' </summary>
    Private _Margen3 As Double
    Private _Precio_Bruto3 As Double
    Private _Impuesto3 As Double
    Private _Precio_Neto3 As Double
    Private _Redondeo3 As Int32
    Private _Precio_Red3 As Double
    Private _Impuesto_Final3 As Double
    Private _Precio_Final3 As Double
    Private _Margen_Final3 As Double

    ''' <summary>
    ''' Level 4, same nine members and types as level 1.
    ''' </summary>
    Private _Margen4 As Double
    Private _Precio_Bruto4 As Double
    Private _Impuesto4 As Double
    Private _Precio_Neto4 As Double
    Private _Redondeo4 As Int32
    Private _Precio_Red4 As Double
    Private _Impuesto_Final4 As Double
    Private _Precio_Final4 As Double
    Private _Margen_Final4 As Double

    ''' <summary>
    ''' Level 5, same nine members and types as level 1.
    ''' </summary>
    Private _Margen5 As Double
    Private _Precio_Bruto5 As Double
    Private _Impuesto5 As Double
    Private _Precio_Neto5 As Double
    Private _Redondeo5 As Int32
    Private _Precio_Red5 As Double
    Private _Impuesto_Final5 As Double
    Private _Precio_Final5 As Double
    Private _Margen_Final5 As Double

    ''' <summary>
    ''' Level 6, the last level; the class defines no level beyond 6, so a caller iterating levels
    ''' stops at 6.
    ''' </summary>
    Private _Margen6 As Double
    Private _Precio_Bruto6 As Double
    Private _Impuesto6 As Double
    Private _Precio_Neto6 As Double
    Private _Redondeo6 As Int32
    Private _Precio_Red6 As Double
    Private _Impuesto_Final6 As Double
    Private _Precio_Final6 As Double
    Private _Margen_Final6 As Double

    ''' <summary>
    ''' A single unit cost for the record, shared by all six levels rather than kept per level.
    ''' </summary>
    Private _Costo_Unitario As Double

    ''' <summary>
    ''' Three groups of six Doubles (Prop, Actual, Nuevo), each numbered 1 to 6 so that the same
    ''' digit lines up with the matching price level.
    ''' </summary>
    Private _Precio_Ext_Prop1 As Double
    Private _Precio_Ext_Prop2 As Double
    Private _Precio_Ext_Prop3 As Double
    Private _Precio_Ext_Prop4 As Double
    Private _Precio_Ext_Prop5 As Double
    Private _Precio_Ext_Prop6 As Double

    Private _Precio_Ext_Actual1 As Double
    Private _Precio_Ext_Actual2 As Double
    Private _Precio_Ext_Actual3 As Double
    Private _Precio_Ext_Actual4 As Double
    Private _Precio_Ext_Actual5 As Double
    Private _Precio_Ext_Actual6 As Double

    Private _Precio_Ext_Nuevo1 As Double
    Private _Precio_Ext_Nuevo2 As Double
    Private _Precio_Ext_Nuevo3 As Double
    Private _Precio_Ext_Nuevo4 As Double
    Private _Precio_Ext_Nuevo5 As Double
    Private _Precio_Ext_Nuevo6 As Double

    ''' <summary>
    ''' Every property in this class is a direct pass-through to its field; negative values, zero
    ''' and NaN are stored unchanged.
    ''' </summary>
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property
    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property

    ''' <summary>
    ''' Boleta_id together with Detalle_id is an Int32 pair; values above 2,147,483,647 can't be
    ''' stored.
    ''' </summary>
    Public Property Boleta_id() As Int32
        Get
            Return _Boleta_id
        End Get
        Set(value As Int32)
            _Boleta_id = value
        End Set
    End Property
    Public Property Detalle_id() As Int32
        Get
            Return _Detalle_id
        End Get
        Set(value As Int32)
            _Detalle_id = value
        End Set
    End Property

    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(value As String)
            _Articulo_id = value
        End Set
    End Property

    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    ''' <summary>
    ''' Level 1 property block; the same nine-property pattern repeats for levels 2 to 6 below.
    ''' </summary>
    Public Property Margen1() As Double
        Get
            Return _Margen1
        End Get
        Set(value As Double)
            _Margen1 = value
        End Set
    End Property
    Public Property Precio_Bruto1() As Double
        Get
            Return _Precio_Bruto1
        End Get
        Set(value As Double)
            _Precio_Bruto1 = value
        End Set
    End Property
    Public Property Impuesto1() As Double
        Get
            Return _Impuesto1
        End Get
        Set(value As Double)
            _Impuesto1 = value
        End Set
    End Property
    Public Property Precio_Neto1() As Double
        Get
            Return _Precio_Neto1
        End Get
        Set(value As Double)
            _Precio_Neto1 = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts only Int32, so callers holding a Double for this value pass through the implicit
    ''' rounding described at the field.
    ''' </summary>
    Public Property Redondeo1() As Int32
        Get
            Return _Redondeo1
        End Get
        Set(value As Int32)
            _Redondeo1 = value
        End Set
    End Property
    Public Property Precio_Red1() As Double
        Get
            Return _Precio_Red1
        End Get
        Set(value As Double)
            _Precio_Red1 = value
        End Set
    End Property
    Public Property Impuesto_Final1() As Double
        Get
            Return _Impuesto_Final1
        End Get
        Set(value As Double)
            _Impuesto_Final1 = value
        End Set
    End Property
    Public Property Precio_Final1() As Double
        Get
            Return _Precio_Final1
        End Get
        Set(value As Double)
            _Precio_Final1 = value
        End Set
    End Property
    Public Property Margen_Final1() As Double
        Get
            Return _Margen_Final1
        End Get
        Set(value As Double)
            _Margen_Final1 = value
        End Set
    End Property

    ''' <summary>
    ''' Level 2 property block, mirroring level 1.
    ''' </summary>
    Public Property Margen2() As Double
        Get
            Return _Margen2
        End Get
        Set(value As Double)
            _Margen2 = value
        End Set
    End Property
    Public Property Precio_Bruto2() As Double
        Get
            Return _Precio_Bruto2
        End Get
        Set(value As Double)
            _Precio_Bruto2 = value
        End Set
    End Property
    Public Property Impuesto2() As Double
        Get
            Return _Impuesto2
        End Get
        Set(value As Double)
            _Impuesto2 = value
        End Set
    End Property
    Public Property Precio_Neto2() As Double
        Get
            Return _Precio_Neto2
        End Get
        Set(value As Double)
            _Precio_Neto2 = value
        End Set
    End Property
    ''' <summary>
    ''' Same Int32 rounding rule as Redondeo1.
    ''' </summary>
    Public Property Redondeo2() As Int32
        Get
            Return _Redondeo2
        End Get
        Set(value As Int32)
            _Redondeo2 = value
        End Set
    End Property
    Public Property Precio_Red2() As Double
        Get
            Return _Precio_Red2
        End Get
        Set(value As Double)
            _Precio_Red2 = value
        End Set
    End Property
    Public Property Impuesto_Final2() As Double
        Get
            Return _Impuesto_Final2
        End Get
        Set(value As Double)
            _Impuesto_Final2 = value
        End Set
    End Property
    Public Property Precio_Final2() As Double
        Get
            Return _Precio_Final2
        End Get
        Set(value As Double)
            _Precio_Final2 = value
        End Set
    End Property
    Public Property Margen_Final2() As Double
        Get
            Return _Margen_Final2
        End Get
        Set(value As Double)
            _Margen_Final2 = value
        End Set
    End Property

    ''' <summary>
    ''' Level 3 property block, mirroring level 1.
    ''' </summary>
    Public Property Margen3() As Double
        Get
            Return _Margen3
        End Get
        Set(value As Double)
            _Margen3 = value
        End Set
    End Property
    Public Property Precio_Bruto3() As Double
        Get
            Return _Precio_Bruto3
        End Get
        Set(value As Double)
            _Precio_Bruto3 = value
        End Set
    End Property
    Public Property Impuesto3() As Double
        Get
            Return _Impuesto3
        End Get
        Set(value As Double)
            _Impuesto3 = value
        End Set
    End Property
    Public Property Precio_Neto3() As Double
        Get
            Return _Precio_Neto3
        End Get
        Set(value As Double)
            _Precio_Neto3 = value
        End Set
    End Property
    ''' <summary>
    ''' Same Int32 rounding rule as Redondeo1.
    ''' </summary>
    Public Property Redondeo3() As Int32
        Get
            Return _Redondeo3
        End Get
        Set(value As Int32)
            _Redondeo3 = value
        End Set
    End Property
    Public Property Precio_Red3() As Double
        Get
            Return _Precio_Red3
        End Get
        Set(value As Double)
            _Precio_Red3 = value
        End Set
    End Property
    Public Property Impuesto_Final3() As Double
        Get
            Return _Impuesto_Final3
        End Get
        Set(value As Double)
            _Impuesto_Final3 = value
        End Set
    End Property
    Public Property Precio_Final3() As Double
        Get
            Return _Precio_Final3
        End Get
        Set(value As Double)
            _Precio_Final3 = value
        End Set
    End Property
    Public Property Margen_Final3() As Double
        Get
            Return _Margen_Final3
        End Get
        Set(value As Double)
            _Margen_Final3 = value
        End Set
    End Property

    ''' <summary>
    ''' Level 4 property block, mirroring level 1.
    ''' </summary>
    Public Property Margen4() As Double
        Get
            Return _Margen4
        End Get
        Set(value As Double)
            _Margen4 = value
        End Set
    End Property
    Public Property Precio_Bruto4() As Double
        Get
            Return _Precio_Bruto4
        End Get
        Set(value As Double)
            _Precio_Bruto4 = value
        End Set
    End Property
    Public Property Impuesto4() As Double
        Get
            Return _Impuesto4
        End Get
        Set(value As Double)
            _Impuesto4 = value
        End Set
    End Property
    Public Property Precio_Neto4() As Double
        Get
            Return _Precio_Neto4
        End Get
        Set(value As Double)
            _Precio_Neto4 = value
        End Set
    End Property
    ''' <summary>
    ''' Same Int32 rounding rule as Redondeo1.
    ''' </summary>
    Public Property Redondeo4() As Int32
        Get
            Return _Redondeo4
        End Get
        Set(value As Int32)
            _Redondeo4 = value
        End Set
    End Property
    Public Property Precio_Red4() As Double
        Get
            Return _Precio_Red4
        End Get
        Set(value As Double)
            _Precio_Red4 = value
        End Set
    End Property
    Public Property Impuesto_Final4() As Double
        Get
            Return _Impuesto_Final4
        End Get
        Set(value As Double)
            _Impuesto_Final4 = value
        End Set
    End Property
    Public Property Precio_Final4() As Double
        Get
            Return _Precio_Final4
        End Get
        Set(value As Double)
            _Precio_Final4 = value
        End Set
    End Property
    Public Property Margen_Final4() As Double
        Get
            Return _Margen_Final4
        End Get
        Set(value As Double)
            _Margen_Final4 = value
        End Set
    End Property

    ''' <summary>
    ''' Level 5 property block, mirroring level 1.
    ''' </summary>
    Public Property Margen5() As Double
        Get
            Return _Margen5
        End Get
        Set(value As Double)
            _Margen5 = value
        End Set
    End Property
    Public Property Precio_Bruto5() As Double
        Get
            Return _Precio_Bruto5
        End Get
        Set(value As Double)
            _Precio_Bruto5 = value
        End Set
    End Property
    Public Property Impuesto5() As Double
        Get
            Return _Impuesto5
        End Get
        Set(value As Double)
            _Impuesto5 = value
        End Set
    End Property
    Public Property Precio_Neto5() As Double
        Get
            Return _Precio_Neto5
        End Get
        Set(value As Double)
            _Precio_Neto5 = value
        End Set
    End Property
    ''' <summary>
    ''' Same Int32 rounding rule as Redondeo1.
    ''' </summary>
    Public Property Redondeo5() As Int32
        Get
            Return _Redondeo5
        End Get
        Set(value As Int32)
            _Redondeo5 = value
        End Set
    End Property
    Public Property Precio_Red5() As Double
        Get
            Return _Precio_Red5
        End Get
        Set(value As Double)
            _Precio_Red5 = value
        End Set
    End Property
    Public Property Impuesto_Final5() As Double
        Get
            Return _Impuesto_Final5
        End Get
        Set(value As Double)
            _Impuesto_Final5 = value
        End Set
    End Property
    Public Property Precio_Final5() As Double
        Get
            Return _Precio_Final5
        End Get
        Set(value As Double)
            _Precio_Final5 = value
        End Set
    End Property
    Public Property Margen_Final5() As Double
        Get
            Return _Margen_Final5
        End Get
        Set(value As Double)
            _Margen_Final5 = value
        End Set
    End Property

    ''' <summary>
    ''' Level 6 property block, mirroring level 1.
    ''' </summary>
    Public Property Margen6() As Double
        Get
            Return _Margen6
        End Get
        Set(value As Double)
            _Margen6 = value
        End Set
    End Property
    Public Property Precio_Bruto6() As Double
        Get
            Return _Precio_Bruto6
        End Get
        Set(value As Double)
            _Precio_Bruto6 = value
        End Set
    End Property
    Public Property Impuesto6() As Double
        Get
            Return _Impuesto6
        End Get
        Set(value As Double)
            _Impuesto6 = value
        End Set
    End Property
    Public Property Precio_Neto6() As Double
        Get
            Return _Precio_Neto6
        End Get
        Set(value As Double)
            _Precio_Neto6 = value
        End Set
    End Property
    ''' <summary>
    ''' Same Int32 rounding rule as Redondeo1.
    ''' </summary>
    Public Property Redondeo6() As Int32
        Get
            Return _Redondeo6
        End Get
        Set(value As Int32)
            _Redondeo6 = value
        End Set
    End Property
    Public Property Precio_Red6() As Double
        Get
            Return _Precio_Red6
        End Get
        Set(value As Double)
            _Precio_Red6 = value
        End Set
    End Property
    Public Property Impuesto_Final6() As Double
        Get
            Return _Impuesto_Final6
        End Get
        Set(value As Double)
            _Impuesto_Final6 = value
        End Set
    End Property
    Public Property Precio_Final6() As Double
        Get
            Return _Precio_Final6
        End Get
        Set(value As Double)
            _Precio_Final6 = value
        End Set
    End Property
    Public Property Margen_Final6() As Double
        Get
            Return _Margen_Final6
        End Get
        Set(value As Double)
            _Margen_Final6 = value
        End Set
    End Property

    ''' <summary>
    ''' Declared among the header fields but exposed after the level properties; declaration order
    ''' has no effect on behaviour.
    ''' </summary>
    Public Property Impuesto_Porc() As Double
        Get
            Return _Impuesto_Porc
        End Get
        Set(value As Double)
            _Impuesto_Porc = value
        End Set
    End Property

    Public Property Costo_Unitario() As Double
        Get
            Return _Costo_Unitario
        End Get
        Set(value As Double)
            _Costo_Unitario = value
        End Set
    End Property

    ''' <summary>
    ''' Prop group; each property stores its Double unchanged, and the digit matches the price level
    ''' of the same number.
    ''' </summary>
    Public Property Precio_Ext_Prop1() As Double
        Get
            Return _Precio_Ext_Prop1
        End Get
        Set(value As Double)
            _Precio_Ext_Prop1 = value
        End Set
    End Property
    Public Property Precio_Ext_Prop2() As Double
        Get
            Return _Precio_Ext_Prop2
        End Get
        Set(value As Double)
            _Precio_Ext_Prop2 = value
        End Set
    End Property
    Public Property Precio_Ext_Prop3() As Double
        Get
            Return _Precio_Ext_Prop3
        End Get
        Set(value As Double)
            _Precio_Ext_Prop3 = value
        End Set
    End Property
    Public Property Precio_Ext_Prop4() As Double
        Get
            Return _Precio_Ext_Prop4
        End Get
        Set(value As Double)
            _Precio_Ext_Prop4 = value
        End Set
    End Property
    Public Property Precio_Ext_Prop5() As Double
        Get
            Return _Precio_Ext_Prop5
        End Get
        Set(value As Double)
            _Precio_Ext_Prop5 = value
        End Set
    End Property
    Public Property Precio_Ext_Prop6() As Double
        Get
            Return _Precio_Ext_Prop6
        End Get
        Set(value As Double)
            _Precio_Ext_Prop6 = value
        End Set
    End Property

    ''' <summary>
    ''' Actual group, six Doubles numbered like the Prop group.
    ''' </summary>
    Public Property Precio_Ext_Actual1() As Double
        Get
            Return _Precio_Ext_Actual1
        End Get
        Set(value As Double)
            _Precio_Ext_Actual1 = value
        End Set
    End Property
    Public Property Precio_Ext_Actual2() As Double
        Get
            Return _Precio_Ext_Actual2
        End Get
        Set(value As Double)
            _Precio_Ext_Actual2 = value
        End Set
    End Property
    Public Property Precio_Ext_Actual3() As Double
        Get
            Return _Precio_Ext_Actual3
        End Get
        Set(value As Double)
            _Precio_Ext_Actual3 = value
        End Set
    End Property
    Public Property Precio_Ext_Actual4() As Double
        Get
            Return _Precio_Ext_Actual4
        End Get
        Set(value As Double)
            _Precio_Ext_Actual4 = value
        End Set
    End Property
    Public Property Precio_Ext_Actual5() As Double
        Get
            Return _Precio_Ext_Actual5
        End Get
        Set(value As Double)
            _Precio_Ext_Actual5 = value
        End Set
    End Property
    Public Property Precio_Ext_Actual6() As Double
        Get
            Return _Precio_Ext_Actual6
        End Get
        Set(value As Double)
            _Precio_Ext_Actual6 = value
        End Set
    End Property

    ''' <summary>
    ''' Nuevo group, six Doubles numbered like the Prop and Actual groups.
    ''' </summary>
    Public Property Precio_Ext_Nuevo1() As Double
        Get
            Return _Precio_Ext_Nuevo1
        End Get
        Set(value As Double)
            _Precio_Ext_Nuevo1 = value
        End Set
    End Property
    Public Property Precio_Ext_Nuevo2() As Double
        Get
            Return _Precio_Ext_Nuevo2
        End Get
        Set(value As Double)
            _Precio_Ext_Nuevo2 = value
        End Set
    End Property
    Public Property Precio_Ext_Nuevo3() As Double
        Get
            Return _Precio_Ext_Nuevo3
        End Get
        Set(value As Double)
            _Precio_Ext_Nuevo3 = value
        End Set
    End Property
    Public Property Precio_Ext_Nuevo4() As Double
        Get
            Return _Precio_Ext_Nuevo4
        End Get
        Set(value As Double)
            _Precio_Ext_Nuevo4 = value
        End Set
    End Property
    Public Property Precio_Ext_Nuevo5() As Double
        Get
            Return _Precio_Ext_Nuevo5
        End Get
        Set(value As Double)
            _Precio_Ext_Nuevo5 = value
        End Set
    End Property
    Public Property Precio_Ext_Nuevo6() As Double
        Get
            Return _Precio_Ext_Nuevo6
        End Get
        Set(value As Double)
            _Precio_Ext_Nuevo6 = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroes all 54 per-level members, both shared values and all 18 Precio_Ext members, and
    ''' blanks the ids, Articulo_id and Fecha, so a reused instance carries nothing from the
    ''' previous row. A member added to the class must also be reset here or it keeps its old value
    ''' across reuse.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Boleta_id = 0
        _Detalle_id = 0
        _Articulo_id = ""
        ' Same String-to-Date conversion as the other Initialize methods, giving midnight on 1
        ' January 1900.
        _Fecha = "1900/01/01"

        _Margen1 = 0
        _Precio_Bruto1 = 0
        _Impuesto1 = 0
        _Precio_Neto1 = 0
        _Redondeo1 = 0
        _Precio_Red1 = 0
        _Impuesto_Final1 = 0
        _Precio_Final1 = 0
        _Margen_Final1 = 0

        _Margen2 = 0
        _Precio_Bruto2 = 0
        _Impuesto2 = 0
        _Precio_Neto2 = 0
        _Redondeo2 = 0
        _Precio_Red2 = 0
        _Impuesto_Final2 = 0
        _Precio_Final2 = 0
        _Margen_Final2 = 0

        _Margen3 = 0
        _Precio_Bruto3 = 0
        _Impuesto3 = 0
        _Precio_Neto3 = 0
        _Redondeo3 = 0
        _Precio_Red3 = 0
        _Impuesto_Final3 = 0
        _Precio_Final3 = 0
        _Margen_Final3 = 0

        _Margen4 = 0
        _Precio_Bruto4 = 0
        _Impuesto4 = 0
        _Precio_Neto4 = 0
        _Redondeo4 = 0
        _Precio_Red4 = 0
        _Impuesto_Final4 = 0
        _Precio_Final4 = 0
        _Margen_Final4 = 0

        _Margen5 = 0
        _Precio_Bruto5 = 0
        _Impuesto5 = 0
        _Precio_Neto5 = 0
        _Redondeo5 = 0
        _Precio_Red5 = 0
        _Impuesto_Final5 = 0
        _Precio_Final5 = 0
        _Margen_Final5 = 0

        _Margen6 = 0
        _Precio_Bruto6 = 0
        _Impuesto6 = 0
        _Precio_Neto6 = 0
        _Redondeo6 = 0
        _Precio_Red6 = 0
        _Impuesto_Final6 = 0
        _Precio_Final6 = 0
        _Margen_Final6 = 0

        ' The shared tax percentage and unit cost are reset with the level values, so no level can
        ' inherit a previous row's rate or cost.
        _Impuesto_Porc = 0
        _Costo_Unitario = 0


        ' All three Precio_Ext groups reset to 0, so after Initialize a zero can't be told apart
        ' from a value that was never set.
        _Precio_Ext_Prop1 = 0
        _Precio_Ext_Prop2 = 0
        _Precio_Ext_Prop3 = 0
        _Precio_Ext_Prop4 = 0
        _Precio_Ext_Prop5 = 0
        _Precio_Ext_Prop6 = 0

        _Precio_Ext_Actual1 = 0
        _Precio_Ext_Actual2 = 0
        _Precio_Ext_Actual3 = 0
        _Precio_Ext_Actual4 = 0
        _Precio_Ext_Actual5 = 0
        _Precio_Ext_Actual6 = 0

        _Precio_Ext_Nuevo1 = 0
        _Precio_Ext_Nuevo2 = 0
        _Precio_Ext_Nuevo3 = 0
        _Precio_Ext_Nuevo4 = 0
        _Precio_Ext_Nuevo5 = 0
        _Precio_Ext_Nuevo6 = 0

    End Sub
End Class

''' <summary>
''' Holds twenty values for one entry: its own Cola_id, the location ids (Emp_id, Suc_id, Bodega_id,
''' Caja_id), Lote_Numero and Articulo_id, a date, an Operacion of type TTipo_Operacion, a Double
''' Cantidad, four counterpart ids, a document description, two *_Relacion ids and
''' Usuario_Id_Aplica.
''' </summary>
Public Class TRegColaExistenciasLote
    Private _Cola_id As Int32
    Private _Emp_id As Int32
    Private _Suc_id As Int32
    Private _Bodega_id As Int32
    Private _Caja_id As Int32
    Private _Lote_Numero As String
    Private _Articulo_id As String
    Private _Fecha As Date
    ''' <summary>
    ''' Typed by the TTipo_Operacion enum; before Initialize it holds that enum's zero value, and
    ''' Initialize sets SoloExistencias instead.
    ''' </summary>
    Private _Operacion As TTipo_Operacion
    Private _Cantidad As Double
    Private _Prov_id As Int32
    ''' <summary>
    ''' Int32 here, while TRegCola_Picking_Impresor and TRegCola_Picking declare Cliente_id as
    ''' Int64; copying from those classes narrows the value.
    ''' </summary>
    Private _Cliente_Id As Int32
    Private _Agencia_id As Int32
    Private _Afiliado_id As Int32
    ''' <summary>
    ''' The document is described by three members: a String Documento_Tipo, an Int32
    ''' TipoDocumento_Id and an Int32 Documento_Id.
    ''' </summary>
    Private _Documento_Tipo As String
    Private _TipoDocumento_Id As Int32
    ''' <summary>
    ''' Int32 here, not Int64 as in TRegColaComprometido and TRegColaTransito. Assigning an Int64
    ''' above 2,147,483,647 to it throws OverflowException.
    ''' </summary>
    Private _Documento_Id As Int32
    ''' <summary>
    ''' Suc_Id_Relacion and Bodega_Id_Relacion are a second location pair kept separate from Suc_id
    ''' and Bodega_id.
    ''' </summary>
    Private _Suc_Id_Relacion As Int32
    Private _Bodega_Id_Relacion As Int32
    Private _Usuario_Id_Aplica As Int32

    ''' <summary>
    ''' Properties here are declared in a different order from the fields; order has no effect, and
    ''' each one stores and returns its field unchanged.
    ''' </summary>
    Public Property Cola_id() As Int32
        Get
            Return _Cola_id
        End Get
        Set(value As Int32)
            _Cola_id = value
        End Set
    End Property

    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property

    Public Property Bodega_id() As Int32
        Get
            Return _Bodega_id
        End Get
        Set(value As Int32)
            _Bodega_id = value
        End Set
    End Property

    Public Property Caja_id() As Int32
        Get
            Return _Caja_id
        End Get
        Set(value As Int32)
            _Caja_id = value
        End Set
    End Property

    Public Property Cliente_Id() As Int32
        Get
            Return _Cliente_Id
        End Get
        Set(value As Int32)
            _Cliente_Id = value
        End Set
    End Property

    Public Property Usuario_Id_Aplica() As Int32
        Get
            Return _Usuario_Id_Aplica
        End Get
        Set(value As Int32)
            _Usuario_Id_Aplica = value
        End Set
    End Property

    Public Property Lote_Numero() As String
        Get
            Return _Lote_Numero
        End Get
        Set(value As String)
            _Lote_Numero = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(value As String)
            _Articulo_id = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts any TTipo_Operacion value, including an integer cast to the enum that matches no
    ''' named member.
    ''' </summary>
    Public Property Operacion() As TTipo_Operacion
        Get
            Return _Operacion
        End Get
        Set(value As TTipo_Operacion)
            _Operacion = value
        End Set
    End Property
    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(value As Double)
            _Cantidad = value
        End Set
    End Property

    Public Property Prov_id() As Int32
        Get
            Return _Prov_id
        End Get
        Set(value As Int32)
            _Prov_id = value
        End Set
    End Property

    Public Property Agencia_id() As Int32
        Get
            Return _Agencia_id
        End Get
        Set(value As Int32)
            _Agencia_id = value
        End Set
    End Property

    Public Property Afiliado_id() As Int32
        Get
            Return _Afiliado_id
        End Get
        Set(value As Int32)
            _Afiliado_id = value
        End Set
    End Property

    Public Property TipoDocumento_Id() As Int32
        Get
            Return _TipoDocumento_Id
        End Get
        Set(value As Int32)
            _TipoDocumento_Id = value
        End Set
    End Property
    Public Property Documento_Tipo() As String
        Get
            Return _Documento_Tipo
        End Get
        Set(value As String)
            _Documento_Tipo = value
        End Set
    End Property
    ''' <summary>
    ''' Spelled Documento_id while the field and the other classes use Documento_Id; Visual Basic
    ''' treats the two as the same identifier, but name lookups that compare case-sensitively see
    ''' the lowercase spelling.
    ''' </summary>
    Public Property Documento_id() As Int32
        Get
            Return _Documento_Id
        End Get
        Set(value As Int32)
            _Documento_Id = value
        End Set
    End Property
    Public Property Suc_Id_Relacion() As Int32
        Get
            Return _Suc_Id_Relacion
        End Get
        Set(value As Int32)
            _Suc_Id_Relacion = value
        End Set
    End Property
    Public Property Bodega_Id_Relacion() As Int32
        Get
            Return _Bodega_Id_Relacion
        End Get
        Set(value As Int32)
            _Bodega_Id_Relacion = value
        End Set
    End Property
    ''' <summary>
    ''' Gives every one of the twenty fields a default, with SoloExistencias for Operacion.
    ''' _Documento_Id, _Suc_Id_Relacion and _Bodega_Id_Relacion are each assigned twice; the later
    ''' assignment is the one that remains, so a changed default has to be written in both places.
    ''' </summary>
    Public Sub Initialize()
        _Cola_id = 0
        _Emp_id = 0
        _Suc_id = 0
        _Bodega_id = 0
        _Caja_id = 0
        _Prov_id = 0
        _Lote_Numero = ""
        _Articulo_id = ""
        ' Same String-to-Date conversion as the other Initialize methods, giving midnight on 1
        ' January 1900.
        _Fecha = "1900/01/01"
        ' Operacion is the one field in this class whose default isn't zero or empty: Initialize
        ' sets it to SoloExistencias.
        _Operacion = TTipo_Operacion.SoloExistencias
        _Cantidad = 0
        _Documento_Id = 0
        _Suc_Id_Relacion = 0
        _Bodega_Id_Relacion = 0
        _Cliente_Id = 0
        _Agencia_id = 0
        _Afiliado_id = 0
        _Documento_Tipo = ""
        ' Second write of _Documento_Id; it repeats the zero stored above, so the value after
        ' Initialize is 0 either way.
        _Documento_Id = 0
        _TipoDocumento_Id = 0
        _Suc_Id_Relacion = 0
        _Usuario_Id_Aplica = 0
        _Bodega_Id_Relacion = 0
    End Sub
End Class

''' <summary>
''' Holds the same eight members as TRegColaComprometido, with matching types, plus a String Tipo.
''' </summary>
Public Class TRegColaTransito
    Private _Emp_id As Int32
    Private _Suc_id As Int32
    Private _Bodega_id As Int32
    Private _Articulo_id As String
    Private _Fecha As Date
    Private _Cantidad As Double
    Private _Documento_Tipo As String
    Private _Documento_Id As Int64
    ''' <summary>
    ''' The only field in this class whose Initialize default isn't zero, an empty string or the
    ''' 1900 date.
    ''' </summary>
    Private _Tipo As String
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property
    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property
    Public Property Bodega_id() As Int32
        Get
            Return _Bodega_id
        End Get
        Set(value As Int32)
            _Bodega_id = value
        End Set
    End Property
    Public Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(value As String)
            _Articulo_id = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Cantidad() As Double
        Get
            Return _Cantidad
        End Get
        Set(value As Double)
            _Cantidad = value
        End Set
    End Property
    Public Property Documento_Tipo() As String
        Get
            Return _Documento_Tipo
        End Get
        Set(value As String)
            _Documento_Tipo = value
        End Set
    End Property
    ''' <summary>
    ''' Int64, the same width as in TRegColaComprometido, so values copy between those two classes
    ''' unchanged.
    ''' </summary>
    Public Property Documento_Id() As Int64
        Get
            Return _Documento_Id
        End Get
        Set(value As Int64)
            _Documento_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Stores any string unchanged, Nothing included; Initialize replaces it with "GU".
    ''' </summary>
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(value As String)
            _Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all nine fields so the instance can be reused; _Tipo is written twice, and the later
    ''' value is the one that stays.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Suc_id = 0
        _Bodega_id = 0
        _Articulo_id = ""
        ' Same String-to-Date conversion as the other Initialize methods, giving midnight on 1
        ' January 1900.
        _Fecha = "1900/01/01"
        _Cantidad = 0
        _Documento_Tipo = ""
        _Tipo = ""
        _Documento_Id = 0
        ' This later assignment replaces the empty string written above, so after Initialize Tipo
        ' is "GU", while Articulo_id and Documento_Tipo end up empty.
        _Tipo = "GU"
    End Sub
End Class

''' <summary>
''' Holds sixteen values: an Int64 Consecutivo, location ids, Int32 codes (TipoDoc, Origen, Tipo,
''' Estado), Int64 order, prefactura and client ids, an insertion date and a DataSet Detalle. It has
''' every member of TRegCola_Picking with the same types, plus SubPedido_id, Impresor_id and
''' Detalle.
''' </summary>
Public Class TRegCola_Picking_Impresor

    ''' <summary>
    ''' Int64, like the order, prefactura and client ids in this class, while the location ids stay
    ''' Int32.
    ''' </summary>
    Private _Consecutivo As Int64
    Private _Emp_id As Int32
    Private _Cedi_id As Int32
    Private _Suc_id As Int32
    Private _Caja_id As Int32
    Private _TipoDoc As Int32
    Private _Origen As Int32
    ''' <summary>
    ''' Pedido_id and SubPedido_id are both Int64, so a value can be copied between them, or to
    ''' TRegCola_Picking.Pedido_id, without narrowing.
    ''' </summary>
    Private _Pedido_id As Int64
    Private _SubPedido_id As Int64
    Private _Impresor_id As Int32
    ''' <summary>
    ''' Date.MinValue until Initialize sets the 1900 value; nothing here sets the current time, so
    ''' the caller has to fill it.
    ''' </summary>
    Private _Fec_Inserta As Date
    Private _Tipo As Int32
    Private _PreFactura_id As Int64
    Private _Cliente_id As Int64
    Private _Estado As Int32
    ''' <summary>
    ''' The only field in the file that holds a mutable reference type other than String. The setter
    ''' stores the caller's DataSet reference, not a copy, so changes made through either reference
    ''' are seen by both.
    ''' </summary>
    Private _Detalle As DataSet

    Public Property Consecutivo() As Int64
        Get
            Return _Consecutivo
        End Get
        Set(value As Int64)
            _Consecutivo = value
        End Set
    End Property
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property

    Public Property Cedi_id() As Int32
        Get
            Return _Cedi_id
        End Get
        Set(value As Int32)
            _Cedi_id = value
        End Set
    End Property

    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property

    Public Property Caja_id() As Int32
        Get
            Return _Caja_id
        End Get
        Set(value As Int32)
            _Caja_id = value
        End Set
    End Property

    Public Property TipoDoc() As Int32
        Get
            Return _TipoDoc
        End Get
        Set(value As Int32)
            _TipoDoc = value
        End Set
    End Property

    Public Property Origen() As Int32
        Get
            Return _Origen
        End Get
        Set(value As Int32)
            _Origen = value
        End Set
    End Property

    Public Property Pedido_id() As Int64
        Get
            Return _Pedido_id
        End Get
        Set(value As Int64)
            _Pedido_id = value
        End Set
    End Property

    Public Property SubPedido_id() As Int64
        Get
            Return _SubPedido_id
        End Get
        Set(value As Int64)
            _SubPedido_id = value
        End Set
    End Property

    Public Property Impresor_id() As Int32
        Get
            Return _Impresor_id
        End Get
        Set(value As Int32)
            _Impresor_id = value
        End Set
    End Property

    Public Property Fec_Inserta() As Date
        Get
            Return _Fec_Inserta
        End Get
        Set(value As Date)
            _Fec_Inserta = value
        End Set
    End Property

    Public Property Tipo() As Int32
        Get
            Return _Tipo
        End Get
        Set(value As Int32)
            _Tipo = value
        End Set
    End Property

    Public Property PreFactura_id() As Int64
        Get
            Return _PreFactura_id
        End Get
        Set(value As Int64)
            _PreFactura_id = value
        End Set
    End Property

    Public Property Cliente_id() As Int64
        Get
            Return _Cliente_id
        End Get
        Set(value As Int64)
            _Cliente_id = value
        End Set
    End Property

    Public Property Estado() As Int32
        Get
            Return _Estado
        End Get
        Set(value As Int32)
            _Estado = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored reference itself, so a caller that changes the returned DataSet changes
    ''' the one held by this record.
    ''' </summary>
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all sixteen fields; numbers go to 0, Fec_Inserta to 1 January 1900 and Detalle to
    ''' Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_id = 0
        _Cedi_id = 0
        _Suc_id = 0
        _Caja_id = 0
        _TipoDoc = 0
        _Origen = 0
        _Pedido_id = 0
        _SubPedido_id = 0
        _Impresor_id = 0
        ' Same String-to-Date conversion as the other Initialize methods, giving midnight on 1
        ' January 1900.
        _Fec_Inserta = "1900/01/01"
        _Tipo = 0
        _PreFactura_id = 0
        _Cliente_id = 0
        _Estado = 0
        ' Only drops this record's reference and does not dispose the DataSet; any other holder of
        ' that DataSet keeps using it, and code reading Detalle after Initialize has to handle
        ' Nothing.
        _Detalle = Nothing
    End Sub
End Class

''' <summary>
''' The same record as TRegCola_Picking_Impresor without SubPedido_id, Impresor_id and Detalle, so
''' every member here has a same-named, same-typed counterpart in that class.
''' </summary>
Public Class TRegCola_Picking

    Private _Consecutivo As Int64
    Private _Emp_id As Int32
    Private _Cedi_id As Int32
    Private _Suc_id As Int32
    Private _Caja_id As Int32
    Private _TipoDoc As Int32
    Private _Origen As Int32
    Private _Pedido_id As Int64
    Private _Fec_Inserta As Date
    Private _Tipo As Int32
    Private _PreFactura_id As Int64
    ''' <summary>
    ''' Int64 here and in TRegCola_Picking_Impresor, but Int32 as Cliente_Id in
    ''' TRegColaExistenciasLote.
    ''' </summary>
    Private _Cliente_id As Int64
    ''' <summary>
    ''' Estado is a bare Int32 with no enum in this class, so the meaning of each number is set
    ''' outside it.
    ''' </summary>
    Private _Estado As Int32

    Public Property Consecutivo() As Int64
        Get
            Return _Consecutivo
        End Get
        Set(value As Int64)
            _Consecutivo = value
        End Set
    End Property
    Public Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(value As Int32)
            _Emp_id = value
        End Set
    End Property

    Public Property Cedi_id() As Int32
        Get
            Return _Cedi_id
        End Get
        Set(value As Int32)
            _Cedi_id = value
        End Set
    End Property

    Public Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(value As Int32)
            _Suc_id = value
        End Set
    End Property

    Public Property Caja_id() As Int32
        Get
            Return _Caja_id
        End Get
        Set(value As Int32)
            _Caja_id = value
        End Set
    End Property

    Public Property TipoDoc() As Int32
        Get
            Return _TipoDoc
        End Get
        Set(value As Int32)
            _TipoDoc = value
        End Set
    End Property

    Public Property Origen() As Int32
        Get
            Return _Origen
        End Get
        Set(value As Int32)
            _Origen = value
        End Set
    End Property

    Public Property Pedido_id() As Int64
        Get
            Return _Pedido_id
        End Get
        Set(value As Int64)
            _Pedido_id = value
        End Set
    End Property

    Public Property Fec_Inserta() As Date
        Get
            Return _Fec_Inserta
        End Get
        Set(value As Date)
            _Fec_Inserta = value
        End Set
    End Property

    Public Property Tipo() As Int32
        Get
            Return _Tipo
        End Get
        Set(value As Int32)
            _Tipo = value
        End Set
    End Property

    Public Property PreFactura_id() As Int64
        Get
            Return _PreFactura_id
        End Get
        Set(value As Int64)
            _PreFactura_id = value
        End Set
    End Property

    Public Property Cliente_id() As Int64
        Get
            Return _Cliente_id
        End Get
        Set(value As Int64)
            _Cliente_id = value
        End Set
    End Property

    Public Property Estado() As Int32
        Get
            Return _Estado
        End Get
        Set(value As Int32)
            _Estado = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all thirteen fields; nothing is derived, so values a caller wants kept must be set
    ''' again after this call.
    ''' </summary>
    Public Sub Initialize()
        _Consecutivo = 0
        _Emp_id = 0
        _Cedi_id = 0
        _Suc_id = 0
        _Caja_id = 0
        _TipoDoc = 0
        _Origen = 0
        _Pedido_id = 0
        ' Same String-to-Date conversion as the other Initialize methods, giving midnight on 1
        ' January 1900.
        _Fec_Inserta = "1900/01/01"
        _Tipo = 0
        _PreFactura_id = 0
        _Cliente_id = 0
        _Estado = 0
    End Sub
End Class
End Namespace
