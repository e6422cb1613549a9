' Holds one repair job as a flat record: company, workshop, job, customer, user and technician
' ids, the article with its serial and model, warranty and sale flags, a status code, a chain of
' stage dates, money amounts, three position numbers, branch, register and invoice ids, and three
' DataSets for comments, defects and a log. Each property only reads or writes its own private
' field. Initialize is the one place that gives every field a defined starting value, so callers
' should run it after New. Until then strings are Nothing and dates hold Date.MinValue (1 January
' of year 1), not the 1900 value that Initialize uses for a stage not yet reached.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Repair job header. The money fields, dates and status are plain values set by callers, and no
''' property here computes or checks another.
''' </summary>
Public Class TRegTallerReparacion
    Private _Emp_Id As Integer
    ''' <summary>
    ''' No property here checks that these ids are positive or that they match each other.
    ''' Initialize sets all three to 0, so 0 is what an unfilled record carries.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Taller_Id As Integer
    Public Property Taller_Id() As Integer
        Get
            Return Me._Taller_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Taller_Id = Value
        End Set
    End Property

    Private _Reparacion_Id As Long
    ''' <summary>
    ''' Reparacion_Id is a Long while Emp_Id and Taller_Id are Integer. Converting it to Integer,
    ''' for example with CInt, throws OverflowException for any value above 2,147,483,647, such as
    ''' 3,000,000,000.
    ''' </summary>
    Public Property Reparacion_Id() As Long
        Get
            Return Me._Reparacion_Id
        End Get
        Set(ByVal Value As Long)
            Me._Reparacion_Id = Value
        End Set
    End Property

    Private _Cliente_Id As Long
    ''' <summary>
    ''' Cliente_Id is a Long, the same width as Reparacion_Id and Factura_Id, so copying it into an
    ''' Integer has the same overflow limit.
    ''' </summary>
    Public Property Cliente_Id() As Long
        Get
            Return Me._Cliente_Id
        End Get
        Set(ByVal Value As Long)
            Me._Cliente_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Cliente_Nombre and Articulo_Nombre are stored alongside their ids and are not derived from
    ''' them, so they can drift if only the id changes.
    ''' </summary>
    Private _Cliente_Nombre As String
    Public Property Cliente_Nombre() As String
        Get
            Return Me._Cliente_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Cliente_Nombre = Value
        End Set
    End Property

    Private _Usuario_Id As Integer
    ''' <summary>
    ''' Usuario_Id and Tecnico_Id are stored separately with no link between them, so the same
    ''' number may appear in both.
    ''' </summary>
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    Private _Tecnico_Id As Integer
    Public Property Tecnico_Id() As Integer
        Get
            Return Me._Tecnico_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Tecnico_Id = Value
        End Set
    End Property

    Private _Articulo_Id As String
    ''' <summary>
    ''' Unlike the numeric ids, Articulo_Id is a String. Initialize resets it to an empty string
    ''' rather than 0, while an instance that never ran Initialize holds Nothing here.
    ''' </summary>
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property

    Private _Articulo_Nombre As String
    Public Property Articulo_Nombre() As String
        Get
            Return Me._Articulo_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Nombre = Value
        End Set
    End Property


    Private _Serie As String
    ''' <summary>
    ''' Serie and Modelo are stored exactly as given, with no trimming or case change, so any
    ''' comparison against them must normalise on the caller's side.
    ''' </summary>
    Public Property Serie() As String
        Get
            Return Me._Serie
        End Get
        Set(ByVal Value As String)
            Me._Serie = Value
        End Set
    End Property

    Private _Modelo As String
    Public Property Modelo() As String
        Get
            Return Me._Modelo
        End Get
        Set(ByVal Value As String)
            Me._Modelo = Value
        End Set
    End Property

    ''' <summary>
    ''' Garantia, Vendido and En_Catalogo are independent flags. Nothing here ties Garantia to
    ''' Fecha_FinGarantia or Vendido to Fecha_Venta.
    ''' </summary>
    Private _Garantia As Boolean
    Public Property Garantia() As Boolean
        Get
            Return Me._Garantia
        End Get
        Set(ByVal Value As Boolean)
            Me._Garantia = Value
        End Set
    End Property

    Private _Vendido As Boolean
    Public Property Vendido() As Boolean
        Get
            Return Me._Vendido
        End Get
        Set(ByVal Value As Boolean)
            Me._Vendido = Value
        End Set
    End Property

    ''' <summary>
    ''' The backing field is _Catalogo, not _En_Catalogo, and Initialize resets it under that name.
    ''' </summary>
    Private _Catalogo As Boolean
    Public Property En_Catalogo() As Boolean
        Get
            Return Me._Catalogo
        End Get
        Set(ByVal Value As Boolean)
            Me._Catalogo = Value
        End Set
    End Property

    Private _Fecha_Venta As Date
    ''' <summary>
    ''' Nothing here orders Fecha_Venta and Fecha_FinGarantia, so a warranty end earlier than the
    ''' sale date is accepted as is.
    ''' </summary>
    Public Property Fecha_Venta() As Date
        Get
            Return Me._Fecha_Venta
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Venta = Value
        End Set
    End Property

    Private _Fecha_FinGarantia As Date
    Public Property Fecha_FinGarantia() As Date
        Get
            Return Me._Fecha_FinGarantia
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_FinGarantia = Value
        End Set
    End Property


    Private _Estado As Integer
    ''' <summary>
    ''' Estado is a bare Integer with no enumeration or range check. Any value is stored, and
    ''' Initialize puts it back to 0.
    ''' </summary>
    Public Property Estado() As Integer
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As Integer)
            Me._Estado = Value
        End Set
    End Property

    Private _Fecha As Date
    ''' <summary>
    ''' From Fecha through Fecha_Entrega, each stage date has its own setter and none compares
    ''' itself with another. For example, Fecha_Entrega can be set earlier than Fecha_Reparado
    ''' without any error.
    ''' </summary>
    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Value As Date)
            Me._Fecha = Value
        End Set
    End Property

    Private _Fecha_Aplicado As Date
    Public Property Fecha_Aplicado() As Date
        Get
            Return Me._Fecha_Aplicado
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Aplicado = Value
        End Set
    End Property

    Private _Fecha_Inicio As Date
    Public Property Fecha_Inicio() As Date
        Get
            Return Me._Fecha_Inicio
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Inicio = Value
        End Set
    End Property

    Private _Fecha_Reparado As Date
    Public Property Fecha_Reparado() As Date
        Get
            Return Me._Fecha_Reparado
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Reparado = Value
        End Set
    End Property

    Private _Fecha_Contacto As Date
    Public Property Fecha_Contacto() As Date
        Get
            Return Me._Fecha_Contacto
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Contacto = Value
        End Set
    End Property

    Private _Fecha_Despacho As Date
    Public Property Fecha_Despacho() As Date
        Get
            Return Me._Fecha_Despacho
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Despacho = Value
        End Set
    End Property

    Private _Fecha_Entrega As Date
    Public Property Fecha_Entrega() As Date
        Get
            Return Me._Fecha_Entrega
        End Get
        Set(ByVal Value As Date)
            Me._Fecha_Entrega = Value
        End Set
    End Property

    ''' <summary>
    ''' Amounts are Double, so sums of subtotals, tax and service can carry binary rounding. Compare
    ''' totals with a tolerance rather than with exact equality.
    ''' </summary>
    Private _Costo As Double
    Public Property Costo() As Double
        Get
            Return Me._Costo
        End Get
        Set(ByVal Value As Double)
            Me._Costo = Value
        End Set
    End Property

    Private _Subtotal_Exento As Double
    Public Property Subtotal_Exento() As Double
        Get
            Return Me._Subtotal_Exento
        End Get
        Set(ByVal Value As Double)
            Me._Subtotal_Exento = Value
        End Set
    End Property

    Private _Subtotal_Gravado As Double
    Public Property Subtotal_Gravado() As Double
        Get
            Return Me._Subtotal_Gravado
        End Get
        Set(ByVal Value As Double)
            Me._Subtotal_Gravado = Value
        End Set
    End Property

    Private _Descuento As Double
    ''' <summary>
    ''' No sign is enforced, so a caller decides whether a discount of 10 is stored as 10 or -10.
    ''' The record never applies it to any other amount.
    ''' </summary>
    Public Property Descuento() As Double
        Get
            Return Me._Descuento
        End Get
        Set(ByVal Value As Double)
            Me._Descuento = Value
        End Set
    End Property

    Private _Impuesto As Double
    Public Property Impuesto() As Double
        Get
            Return Me._Impuesto
        End Get
        Set(ByVal Value As Double)
            Me._Impuesto = Value
        End Set
    End Property

    Private _Servicio As Double
    Public Property Servicio() As Double
        Get
            Return Me._Servicio
        End Get
        Set(ByVal Value As Double)
            Me._Servicio = Value
        End Set
    End Property

    Private _Total As Double
    ''' <summary>
    ''' Total is never derived. After Initialize, setting Subtotal_Gravado to 200 and Impuesto to 26
    ''' still leaves Total at 0 until a caller assigns it, so whoever writes the parts must also
    ''' write Total.
    ''' </summary>
    Public Property Total() As Double
        Get
            Return Me._Total
        End Get
        Set(ByVal Value As Double)
            Me._Total = Value
        End Set
    End Property

    Private _PosicionX As Integer
    ''' <summary>
    ''' The property names carry an underscore (Posicion_X) but the fields do not (_PosicionX). Code
    ''' inside the class, such as Initialize, must use the field names.
    ''' </summary>
    Public Property Posicion_X() As Integer
        Get
            Return Me._PosicionX
        End Get
        Set(ByVal Value As Integer)
            Me._PosicionX = Value
        End Set
    End Property

    Private _PosicionY As Integer
    Public Property Posicion_Y() As Integer
        Get
            Return Me._PosicionY
        End Get
        Set(ByVal Value As Integer)
            Me._PosicionY = Value
        End Set
    End Property

    Private _PosicionZ As Integer
    Public Property Posicion_Z() As Integer
        Get
            Return Me._PosicionZ
        End Get
        Set(ByVal Value As Integer)
            Me._PosicionZ = Value
        End Set
    End Property

    Private _Suc_Id As Integer
    ''' <summary>
    ''' Suc_Id and Caja_Id are Integer while Factura_Id is a Long, and none of the three is checked
    ''' against the others.
    ''' </summary>
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property

    Private _Caja_Id As Integer
    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Caja_Id = Value
        End Set
    End Property

    Private _Factura_Id As Long
    Public Property Factura_Id() As Long
        Get
            Return Me._Factura_Id
        End Get
        Set(ByVal Value As Long)
            Me._Factura_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' This flag is set independently of Fecha_Aplicado. A reset clears it and puts that date back
    ''' to 1 January 1900.
    ''' </summary>
    Private _Repuestos_Aplicados As Boolean
    Public Property Repuestos_Aplicados() As Boolean
        Get
            Return Me._Repuestos_Aplicados
        End Get
        Set(ByVal Value As Boolean)
            Me._Repuestos_Aplicados = Value
        End Set
    End Property

    ''' <summary>
    ''' DataSet is a reference type. The getter hands out the stored instance, so changes a caller
    ''' makes show up in this record.
    ''' </summary>
    Private _Comentarios As DataSet
    Public Property Comentarios() As DataSet
        Get
            Return Me._Comentarios
        End Get
        Set(ByVal Value As DataSet)
            Me._Comentarios = Value
        End Set
    End Property

    Private _Desperfectos As DataSet
    ''' <summary>
    ''' Desperfectos and Bitacora behave like Comentarios: the setter accepts Nothing or any
    ''' instance without a check, and the getter returns whatever was last stored.
    ''' </summary>
    Public Property Desperfectos() As DataSet
        Get
            Return Me._Desperfectos
        End Get
        Set(ByVal Value As DataSet)
            Me._Desperfectos = Value
        End Set
    End Property

    Private _Bitacora As DataSet
    Public Property Bitacora() As DataSet
        Get
            Return Me._Bitacora
        End Get
        Set(ByVal Value As DataSet)
            Me._Bitacora = Value
        End Set
    End Property

    Private _Fec_Actualizacion As DateTime
    ''' <summary>
    ''' Fec_Actualizacion is declared DateTime while the stage dates use Date. In Visual Basic both
    ''' name System.DateTime, so any time part is kept in either. The string assignment that
    ''' Initialize uses for it compiles only with Option Strict Off.
    ''' </summary>
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the job. Every stage date becomes 1 January 1900, and a Date can never be Nothing, so
    ''' code testing whether a stage such as repair or delivery happened must compare with that
    ''' value.
    ''' </summary>
    Public Sub Initialize()
        ' Fields are assigned directly rather than through the properties. The result is the same,
        ' since each setter only stores its value, and the order of these assignments does not
        ' affect the outcome.
        _Emp_Id = 0
        _Taller_Id = 0
        _Reparacion_Id = 0
        _Cliente_Id = 0
        ' Strings reset to an empty string rather than Nothing, so after Initialize a caller can
        ' read members such as Length without a null check. An instance that never ran Initialize
        ' still holds Nothing in each string field.
        _Cliente_Nombre = ""
        _Usuario_Id = 0
        _Tecnico_Id = 0
        _Articulo_Id = ""
        _Articulo_Nombre = ""
        _Serie = ""
        _Modelo = ""
        _Garantia = False
        _Vendido = False
        _Catalogo = False
        ' A #...# literal is always read as month/day/year, whatever the machine's culture, so
        ' #1/1/1900# is 1 January 1900 on every system.
        _Fecha_Venta = #1/1/1900#
        _Fecha_FinGarantia = #1/1/1900#
        _Estado = 0
        _Fecha = #1/1/1900#
        _Fecha_Aplicado = #1/1/1900#
        _Fecha_Inicio = #1/1/1900#
        _Fecha_Reparado = #1/1/1900#
        _Fecha_Contacto = #1/1/1900#
        _Fecha_Despacho = #1/1/1900#
        _Fecha_Entrega = #1/1/1900#
        ' All seven amounts return to exactly 0, so any sum taken right after a reset carries no
        ' rounding error.
        _Costo = 0
        _Subtotal_Exento = 0
        _Subtotal_Gravado = 0
        _Descuento = 0
        _Impuesto = 0
        _Servicio = 0
        _Total = 0
        ' The positions go back to 0 along with the ids, so a reset record reports position 0, 0,
        ' 0.
        _PosicionX = 0
        _PosicionY = 0
        _PosicionZ = 0
        _Suc_Id = 0
        _Caja_Id = 0
        _Factura_Id = 0
        _Repuestos_Aplicados = False
        ' The three DataSets become Nothing, not empty sets, so callers must check for Nothing
        ' before reading tables. Any other holder of the old instances keeps them.
        _Comentarios = Nothing
        _Desperfectos = Nothing
        _Bitacora = Nothing
        ' This string is converted to Date at run time, unlike the compile-time literals above.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
