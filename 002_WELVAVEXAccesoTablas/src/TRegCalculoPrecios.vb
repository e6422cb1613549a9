' Holds the inputs and results of one article's price calculation as plain properties: four Int32
' keys, an article key, a date, two FOB values, a tax percentage and six levels of nine values
' each. No member computes anything. Each value is whatever a caller last assigned, so any
' relation between margin, gross, tax, net, rounded and final values has to be kept by the code
' that fills the record. A caller either sets properties on a new instance or calls Initialize
' first, which puts all 63 fields at a known 0, "" or 1900-01-01 value so the instance can be
' reused.
Imports WELVAVEX.AccesoDatos

Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Flat record for one article's price calculation: a FOB pair, the tax percentage and six parallel
''' rounding levels. Each level has the same nine fields, suffixed 1 to 6. A field added to one
''' level has to be added to the other five as well, and reset in Initialize.
''' </summary>
Public Class TRegCalculoPrecios

#Region " Variables Privadas "
    ''' <summary>
    ''' Fields declared with Dim at class level are Private. The properties below have no access
    ''' modifier, so they are Public.
    ''' </summary>
    Dim _Emp_id As Int32
    ''' <summary>
    ''' Together with _Emp_id, the four Int32 keys start at 0 on a new instance and accept any
    ''' value, negatives included. Nothing here checks that a Detalle_id goes with the Calculo_id
    ''' stored beside it.
    ''' </summary>
    Dim _Suc_id As Int32
    Dim _Calculo_id As Int32
    Dim _Detalle_id As Int32
    ''' <summary>
    ''' _Articulo_id is the only String key. On a new instance that skips Initialize it is Nothing,
    ''' and after Initialize it is "", so a test for a missing article has to accept both, for
    ''' example with String.IsNullOrEmpty.
    ''' </summary>
    Dim _Articulo_id As String
    ''' <summary>
    ''' Impuesto_Porc is declared here, but its property comes after the six rounding regions and it
    ''' is reset last in Initialize.
    ''' </summary>
    Dim _Impuesto_Porc As Double
    ''' <summary>
    ''' A new instance that never went through Initialize holds DateTime.MinValue here, not the
    ''' 1900-01-01 marker. Records built both ways can therefore carry two different unset dates.
    ''' </summary>
    Dim _Fecha As DateTime

    ''' <summary>
    ''' Fob and Fob_Local are two independent values. Nothing in this class keeps them in step, so
    ''' any conversion between them is up to the caller.
    ''' </summary>
    Dim _Fob As Double
    Dim _Fob_Local As Double

    ''' <summary>
    ''' The prices of each level are Double, so a decimal amount such as 0.10 is held as a binary
    ''' approximation. Comparing two stored prices with = tests exact bits, and a value computed as
    ''' 0.1 + 0.2 is not equal to one assigned as 0.3.
    ''' </summary>
    Dim _Margen1 As Double
    Dim _Precio_Bruto1 As Double
    Dim _Impuesto1 As Double
    Dim _Precio_Neto1 As Double
    ''' <summary>
    ''' Redondeo1 is Int32 while the other eight fields of the level are Double, so it cannot hold a
    ''' fractional value. The same applies to Redondeo2 to Redondeo6.
    ''' </summary>
    Dim _Redondeo1 As Int32
    ''' <summary>
    ''' _Precio_Red1 is a Double next to the Int32 _Redondeo1, so it can hold decimals even though
    ''' _Redondeo1 holds only whole numbers.
    ''' </summary>
    Dim _Precio_Red1 As Double
    Dim _Impuesto_Final1 As Double
    Dim _Precio_Final1 As Double
    Dim _Margen_Final1 As Double

    ''' <summary>
    ''' Level 2 uses its own nine fields. Nothing copies or derives its values from level 1.
    ''' </summary>
    Dim _Margen2 As Double
    Dim _Precio_Bruto2 As Double
    Dim _Impuesto2 As Double
    Dim _Precio_Neto2 As Double
    Dim _Redondeo2 As Int32
    Dim _Precio_Red2 As Double
    Dim _Impuesto_Final2 As Double
    Dim _Precio_Final2 As Double
    Dim _Margen_Final2 As Double

    Dim _Margen3 As Double
    Dim _Precio_Bruto3 As Double
    Dim _Impuesto3 As Double
    Dim _Precio_Neto3 As Double
    Dim _Redondeo3 As Int32
    Dim _Precio_Red3 As Double
    Dim _Impuesto_Final3 As Double
    Dim _Precio_Final3 As Double
    Dim _Margen_Final3 As Double

    Dim _Margen4 As Double
    Dim _Precio_Bruto4 As Double
    Dim _Impuesto4 As Double
    Dim _Precio_Neto4 As Double
    Dim _Redondeo4 As Int32
    Dim _Precio_Red4 As Double
    Dim _Impuesto_Final4 As Double
    Dim _Precio_Final4 As Double
    Dim _Margen_Final4 As Double

    Dim _Margen5 As Double
    Dim _Precio_Bruto5 As Double
    Dim _Impuesto5 As Double
    Dim _Precio_Neto5 As Double
    Dim _Redondeo5 As Int32
    Dim _Precio_Red5 As Double
    Dim _Impuesto_Final5 As Double
    Dim _Precio_Final5 As Double
    Dim _Margen_Final5 As Double

    Dim _Margen6 As Double
    Dim _Precio_Bruto6 As Double
    Dim _Impuesto6 As Double
    Dim _Precio_Neto6 As Double
    Dim _Redondeo6 As Int32
    Dim _Precio_Red6 As Double
    Dim _Impuesto_Final6 As Double
    Dim _Precio_Final6 As Double
    Dim _Margen_Final6 As Double
#End Region

#Region " Propiedades "
    ''' <summary>
    ''' Every property in this class is a plain pass-through: the getter returns the field and the
    ''' setter stores the value unchanged. There is no range check, no rounding and no change
    ''' notification.
    ''' </summary>
    Property Emp_id() As Int32
        Get
            Return _Emp_id
        End Get
        Set(ByVal value As Int32)
            _Emp_id = value
        End Set
    End Property
    Property Suc_id() As Int32
        Get
            Return _Suc_id
        End Get
        Set(ByVal value As Int32)
            _Suc_id = value
        End Set
    End Property
    Property Calculo_id() As Int32
        Get
            Return _Calculo_id
        End Get
        Set(ByVal value As Int32)
            _Calculo_id = value
        End Set
    End Property
    Property Detalle_id() As Int32
        Get
            Return _Detalle_id
        End Get
        Set(ByVal value As Int32)
            _Detalle_id = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts Nothing, "" and strings of any length. Nothing here limits the length or format of
    ''' the article key.
    ''' </summary>
    Property Articulo_id() As String
        Get
            Return _Articulo_id
        End Get
        Set(ByVal value As String)
            _Articulo_id = value
        End Set
    End Property
    ''' <summary>
    ''' The DateTime is stored as given, with its Kind and time of day. No time-zone conversion or
    ''' truncation to the date is done.
    ''' </summary>
    Property Fecha() As DateTime
        Get
            Return _Fecha
        End Get
        Set(ByVal value As DateTime)
            _Fecha = value
        End Set
    End Property
    ''' <summary>
    ''' Fob accepts negative values, zero, NaN and infinities alike. A NaN stored here turns any
    ''' arithmetic a caller does with it into NaN.
    ''' </summary>
    Property Fob() As Double
        Get
            Return _Fob
        End Get
        Set(ByVal value As Double)
            _Fob = value
        End Set
    End Property
    Property Fob_Local() As Double
        Get
            Return _Fob_Local
        End Get
        Set(ByVal value As Double)
            _Fob_Local = value
        End Set
    End Property


#Region " Redondeo 1 "

    ''' <summary>
    ''' Levels 2 to 6 below repeat this set of properties with the same types and order; only the
    ''' numeric suffix changes.
    ''' </summary>
    Property Margen1() As Double
        Get
            Return _Margen1
        End Get
        Set(ByVal value As Double)
            _Margen1 = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Precio_Bruto1 leaves Margen1, Impuesto1 and the rest of level 1 untouched. A caller
    ''' that changes one value of a level must recompute and assign the related ones itself.
    ''' </summary>
    Property Precio_Bruto1() As Double
        Get
            Return _Precio_Bruto1
        End Get
        Set(ByVal value As Double)
            _Precio_Bruto1 = value
        End Set
    End Property

    Property Impuesto1() As Double
        Get
            Return _Impuesto1
        End Get
        Set(ByVal value As Double)
            _Impuesto1 = value
        End Set
    End Property

    Property Precio_Neto1() As Double
        Get
            Return _Precio_Neto1
        End Get
        Set(ByVal value As Double)
            _Precio_Neto1 = value
        End Set
    End Property

    ''' <summary>
    ''' Because the property is Int32, a Double assigned to it needs a conversion. CInt rounds
    ''' halves to the nearest even number, so 2.5 is stored as 2 and 3.5 as 4, and a value beyond
    ''' 2,147,483,647 throws OverflowException.
    ''' </summary>
    Property Redondeo1() As Int32
        Get
            Return _Redondeo1
        End Get
        Set(ByVal value As Int32)
            _Redondeo1 = value
        End Set
    End Property

    ''' <summary>
    ''' No member links Precio_Red1 to Redondeo1 or Precio_Neto1. Setting any one of them leaves the
    ''' other two as they were.
    ''' </summary>
    Property Precio_Red1() As Double
        Get
            Return _Precio_Red1
        End Get
        Set(ByVal value As Double)
            _Precio_Red1 = value
        End Set
    End Property

    Property Impuesto_Final1() As Double
        Get
            Return _Impuesto_Final1
        End Get
        Set(ByVal value As Double)
            _Impuesto_Final1 = value
        End Set
    End Property

    Property Precio_Final1() As Double
        Get
            Return _Precio_Final1
        End Get
        Set(ByVal value As Double)
            _Precio_Final1 = value
        End Set
    End Property

    ''' <summary>
    ''' Margen_Final1 is independent of Margen1. The class never compares or copies one into the
    ''' other.
    ''' </summary>
    Property Margen_Final1() As Double
        Get
            Return _Margen_Final1
        End Get
        Set(ByVal value As Double)
            _Margen_Final1 = value
        End Set
    End Property
#End Region


#Region " Redondeo 2 "

    ''' <summary>
    ''' A level that a caller never fills reads 0 on every Double, both on a new instance and after
    ''' Initialize. A zero here cannot by itself tell an unused level from a computed zero.
    ''' </summary>
    Property Margen2() As Double
        Get
            Return _Margen2
        End Get
        Set(ByVal value As Double)
            _Margen2 = value
        End Set
    End Property

    Property Precio_Bruto2() As Double
        Get
            Return _Precio_Bruto2
        End Get
        Set(ByVal value As Double)
            _Precio_Bruto2 = value
        End Set
    End Property

    Property Impuesto2() As Double
        Get
            Return _Impuesto2
        End Get
        Set(ByVal value As Double)
            _Impuesto2 = value
        End Set
    End Property

    Property Precio_Neto2() As Double
        Get
            Return _Precio_Neto2
        End Get
        Set(ByVal value As Double)
            _Precio_Neto2 = value
        End Set
    End Property

    ''' <summary>
    ''' The whole-number conversion rule described for Redondeo1 applies here too.
    ''' </summary>
    Property Redondeo2() As Int32
        Get
            Return _Redondeo2
        End Get
        Set(ByVal value As Int32)
            _Redondeo2 = value
        End Set
    End Property

    Property Precio_Red2() As Double
        Get
            Return _Precio_Red2
        End Get
        Set(ByVal value As Double)
            _Precio_Red2 = value
        End Set
    End Property

    Property Impuesto_Final2() As Double
        Get
            Return _Impuesto_Final2
        End Get
        Set(ByVal value As Double)
            _Impuesto_Final2 = value
        End Set
    End Property

    Property Precio_Final2() As Double
        Get
            Return _Precio_Final2
        End Get
        Set(ByVal value As Double)
            _Precio_Final2 = value
        End Set
    End Property

    Property Margen_Final2() As Double
        Get
            Return _Margen_Final2
        End Get
        Set(ByVal value As Double)
            _Margen_Final2 = value
        End Set
    End Property
#End Region


#Region " Redondeo 3 "

    ''' <summary>
    ''' Each level is a separate set of named properties, not an array. Code that handles all six
    ''' levels has to name each property, as Initialize does, and cannot loop over an index.
    ''' </summary>
    Property Margen3() As Double
        Get
            Return _Margen3
        End Get
        Set(ByVal value As Double)
            _Margen3 = value
        End Set
    End Property

    Property Precio_Bruto3() As Double
        Get
            Return _Precio_Bruto3
        End Get
        Set(ByVal value As Double)
            _Precio_Bruto3 = value
        End Set
    End Property

    Property Impuesto3() As Double
        Get
            Return _Impuesto3
        End Get
        Set(ByVal value As Double)
            _Impuesto3 = value
        End Set
    End Property

    Property Precio_Neto3() As Double
        Get
            Return _Precio_Neto3
        End Get
        Set(ByVal value As Double)
            _Precio_Neto3 = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning an Int32 value from another level's Redondeo property copies it exactly, with no
    ''' conversion.
    ''' </summary>
    Property Redondeo3() As Int32
        Get
            Return _Redondeo3
        End Get
        Set(ByVal value As Int32)
            _Redondeo3 = value
        End Set
    End Property

    Property Precio_Red3() As Double
        Get
            Return _Precio_Red3
        End Get
        Set(ByVal value As Double)
            _Precio_Red3 = value
        End Set
    End Property

    Property Impuesto_Final3() As Double
        Get
            Return _Impuesto_Final3
        End Get
        Set(ByVal value As Double)
            _Impuesto_Final3 = value
        End Set
    End Property

    Property Precio_Final3() As Double
        Get
            Return _Precio_Final3
        End Get
        Set(ByVal value As Double)
            _Precio_Final3 = value
        End Set
    End Property

    Property Margen_Final3() As Double
        Get
            Return _Margen_Final3
        End Get
        Set(ByVal value As Double)
            _Margen_Final3 = value
        End Set
    End Property
#End Region


#Region " Redondeo 4 "

    ''' <summary>
    ''' To reach a level chosen at run time, a caller has to branch on the level number or build the
    ''' property name, such as "Precio_Final" &amp; 4, and read it through CallByName or reflection.
    ''' </summary>
    Property Margen4() As Double
        Get
            Return _Margen4
        End Get
        Set(ByVal value As Double)
            _Margen4 = value
        End Set
    End Property

    Property Precio_Bruto4() As Double
        Get
            Return _Precio_Bruto4
        End Get
        Set(ByVal value As Double)
            _Precio_Bruto4 = value
        End Set
    End Property

    Property Impuesto4() As Double
        Get
            Return _Impuesto4
        End Get
        Set(ByVal value As Double)
            _Impuesto4 = value
        End Set
    End Property

    Property Precio_Neto4() As Double
        Get
            Return _Precio_Neto4
        End Get
        Set(ByVal value As Double)
            _Precio_Neto4 = value
        End Set
    End Property

    ''' <summary>
    ''' A Double assigned here goes through the same CInt half-to-even rounding, so 4.5 is stored as
    ''' 4.
    ''' </summary>
    Property Redondeo4() As Int32
        Get
            Return _Redondeo4
        End Get
        Set(ByVal value As Int32)
            _Redondeo4 = value
        End Set
    End Property

    Property Precio_Red4() As Double
        Get
            Return _Precio_Red4
        End Get
        Set(ByVal value As Double)
            _Precio_Red4 = value
        End Set
    End Property

    Property Impuesto_Final4() As Double
        Get
            Return _Impuesto_Final4
        End Get
        Set(ByVal value As Double)
            _Impuesto_Final4 = value
        End Set
    End Property

    Property Precio_Final4() As Double
        Get
            Return _Precio_Final4
        End Get
        Set(ByVal value As Double)
            _Precio_Final4 = value
        End Set
    End Property

    Property Margen_Final4() As Double
        Get
            Return _Margen_Final4
        End Get
        Set(ByVal value As Double)
            _Margen_Final4 = value
        End Set
    End Property
#End Region


#Region " Redondeo 5 "

    ''' <summary>
    ''' Level 5 repeats the same nine properties and types. Writing to them never affects levels 1
    ''' to 4 or level 6.
    ''' </summary>
    Property Margen5() As Double
        Get
            Return _Margen5
        End Get
        Set(ByVal value As Double)
            _Margen5 = value
        End Set
    End Property

    Property Precio_Bruto5() As Double
        Get
            Return _Precio_Bruto5
        End Get
        Set(ByVal value As Double)
            _Precio_Bruto5 = value
        End Set
    End Property

    Property Impuesto5() As Double
        Get
            Return _Impuesto5
        End Get
        Set(ByVal value As Double)
            _Impuesto5 = value
        End Set
    End Property

    Property Precio_Neto5() As Double
        Get
            Return _Precio_Neto5
        End Get
        Set(ByVal value As Double)
            _Precio_Neto5 = value
        End Set
    End Property

    ''' <summary>
    ''' Same Int32 range as the other Redondeo properties: values beyond 2,147,483,647 cannot be
    ''' stored.
    ''' </summary>
    Property Redondeo5() As Int32
        Get
            Return _Redondeo5
        End Get
        Set(ByVal value As Int32)
            _Redondeo5 = value
        End Set
    End Property

    Property Precio_Red5() As Double
        Get
            Return _Precio_Red5
        End Get
        Set(ByVal value As Double)
            _Precio_Red5 = value
        End Set
    End Property

    Property Impuesto_Final5() As Double
        Get
            Return _Impuesto_Final5
        End Get
        Set(ByVal value As Double)
            _Impuesto_Final5 = value
        End Set
    End Property

    Property Precio_Final5() As Double
        Get
            Return _Precio_Final5
        End Get
        Set(ByVal value As Double)
            _Precio_Final5 = value
        End Set
    End Property

    Property Margen_Final5() As Double
        Get
            Return _Margen_Final5
        End Get
        Set(ByVal value As Double)
            _Margen_Final5 = value
        End Set
    End Property
#End Region


#Region " Redondeo 6 "

    ''' <summary>
    ''' Six is the fixed number of levels. The class has no seventh set of fields and no collection
    ''' for more.
    ''' </summary>
    Property Margen6() As Double
        Get
            Return _Margen6
        End Get
        Set(ByVal value As Double)
            _Margen6 = value
        End Set
    End Property

    Property Precio_Bruto6() As Double
        Get
            Return _Precio_Bruto6
        End Get
        Set(ByVal value As Double)
            _Precio_Bruto6 = value
        End Set
    End Property

    Property Impuesto6() As Double
        Get
            Return _Impuesto6
        End Get
        Set(ByVal value As Double)
            _Impuesto6 = value
        End Set
    End Property

    Property Precio_Neto6() As Double
        Get
            Return _Precio_Neto6
        End Get
        Set(ByVal value As Double)
            _Precio_Neto6 = value
        End Set
    End Property

    Property Redondeo6() As Int32
        Get
            Return _Redondeo6
        End Get
        Set(ByVal value As Int32)
            _Redondeo6 = value
        End Set
    End Property

    Property Precio_Red6() As Double
        Get
            Return _Precio_Red6
        End Get
        Set(ByVal value As Double)
            _Precio_Red6 = value
        End Set
    End Property

    Property Impuesto_Final6() As Double
        Get
            Return _Impuesto_Final6
        End Get
        Set(ByVal value As Double)
            _Impuesto_Final6 = value
        End Set
    End Property

    ''' <summary>
    ''' Precio_Final6 is the last price of the record. Like the others, it is stored as given and
    ''' never derived from the level's net, rounded or tax values.
    ''' </summary>
    Property Precio_Final6() As Double
        Get
            Return _Precio_Final6
        End Get
        Set(ByVal value As Double)
            _Precio_Final6 = value
        End Set
    End Property

    Property Margen_Final6() As Double
        Get
            Return _Margen_Final6
        End Get
        Set(ByVal value As Double)
            _Margen_Final6 = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' No ImpuestoN or Impuesto_FinalN value is derived from this property inside the class.
    ''' Changing Impuesto_Porc after the levels are filled leaves them unchanged.
    ''' </summary>
    Property Impuesto_Porc() As Double
        Get
            Return _Impuesto_Porc
        End Get
        Set(ByVal value As Double)
            _Impuesto_Porc = value
        End Set
    End Property
#End Region

#Region "Initialize"
    ''' <summary>
    ''' Resets every field so one instance can be reused for another article without any of the six
    ''' levels keeping values from the previous one. Articulo_id becomes "" rather than Nothing, so
    ''' it is non-null after the call.
    ''' </summary>
    Public Sub Initialize()
        ' The reset assigns through the properties rather than the private fields. Since each
        ' setter only stores its value, the effect is the same as clearing the fields directly.
        Emp_id = 0
        Suc_id = 0
        Calculo_id = 0
        Detalle_id = 0
        Articulo_id = ""
        ' Resets to 1 January 1900, not to the DateTime default of year 1. Code that checks for an
        ' unset date must compare against this value.
        Fecha = CDate("1900/01/01")

        ' Both FOB values go to 0 together, so after a reset neither holds a figure from the
        ' previous article.
        Fob = 0
        Fob_Local = 0

        ' The six blocks below together must cover all 54 level fields (6 levels × 9 fields). A
        ' field without a line here would keep its last value across resets.
        Margen1 = 0
        Precio_Bruto1 = 0
        Impuesto1 = 0
        Precio_Neto1 = 0
        ' The Int32 rounding field of each level is reset to 0 along with the Double prices of
        ' that level.
        Redondeo1 = 0
        Precio_Red1 = 0
        Impuesto_Final1 = 0
        Precio_Final1 = 0
        Margen_Final1 = 0

        ' The literal 0 is an Integer. Assigning it to a Double property widens it without loss,
        ' and it needs no conversion for the Int32 Redondeo properties.
        Margen2 = 0
        Precio_Bruto2 = 0
        Impuesto2 = 0
        Precio_Neto2 = 0
        Redondeo2 = 0
        Precio_Red2 = 0
        Impuesto_Final2 = 0
        Precio_Final2 = 0
        Margen_Final2 = 0

        Margen3 = 0
        Precio_Bruto3 = 0
        Impuesto3 = 0
        Precio_Neto3 = 0
        Redondeo3 = 0
        Precio_Red3 = 0
        Impuesto_Final3 = 0
        Precio_Final3 = 0
        Margen_Final3 = 0

        ' Level 4 resets in the same order as its declarations, which makes a missing line easy to
        ' spot against the field list.
        Margen4 = 0
        Precio_Bruto4 = 0
        Impuesto4 = 0
        Precio_Neto4 = 0
        Redondeo4 = 0
        Precio_Red4 = 0
        Impuesto_Final4 = 0
        Precio_Final4 = 0
        Margen_Final4 = 0

        Margen5 = 0
        Precio_Bruto5 = 0
        Impuesto5 = 0
        Precio_Neto5 = 0
        Redondeo5 = 0
        Precio_Red5 = 0
        Impuesto_Final5 = 0
        Precio_Final5 = 0
        Margen_Final5 = 0

        ' The last level block. After it, only Impuesto_Porc is still to be reset.
        Margen6 = 0
        Precio_Bruto6 = 0
        Impuesto6 = 0
        Precio_Neto6 = 0
        Redondeo6 = 0
        Precio_Red6 = 0
        Impuesto_Final6 = 0
        Precio_Final6 = 0
        Margen_Final6 = 0

        ' Reset last, after the six levels. The order has no effect, since each setter writes only
        ' its own field.
        Impuesto_Porc = 0
    End Sub
#End Region

End Class

End Namespace
