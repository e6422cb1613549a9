' Models one branch row as a flat record: company and branch identifiers, three level ids with
' their titles, contact data, three percentage values, size and staffing figures, a branch type, a
' second set of Regimen_ name and contact data, a GLN, delivery and store flags, and Horario,
' Latitud and Longitud as text. Every explicit property is a pass-through to a private field with
' no validation. Initialize puts those fields into a defined starting state. The only non-zero,
' non-empty defaults it sets are for the three percentages, the branch type and the opening date.
' The three auto-implemented properties at the end fall outside that reset.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursal
    Private _Emp_Id As Integer
    ''' <summary>
    ''' The name is stored next to Emp_Id rather than looked up, so nothing here keeps the two in
    ''' step.
    ''' </summary>
    Private _Emp_Nombre As String
    Private _Suc_Id As Integer
    Private _Cadena_Id As Integer
    Private _Calendario_Id As Integer
    ''' <summary>
    ''' The three level ids match Titulo_Nivel1 to Titulo_Nivel3 by number only. No code here links
    ''' an id to its title or checks that the levels nest.
    ''' </summary>
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nivel3_id As Integer
    Private _Zona_Id As Integer
    Private _Nombre As String
    Private _Direccion As String
    Private _Email As String
    Private _Fax As String
    Private _Telefono As String
    ''' <summary>
    ''' Plain Doubles stored as given. The defaults use whole-number style values such as 85.0
    ''' rather than 0.85, and no range or total is checked here.
    ''' </summary>
    Private _Porcentaje_A As Double
    Private _Porcentaje_B As Double
    Private _Porcentaje_C As Double
    Private _Cedi As Boolean
    Private _administrador As String
    ''' <summary>
    ''' Doubles, so fractional values such as 2.5 are kept exactly; no rounding or range check
    ''' happens in this class.
    ''' </summary>
    Private _Mts2 As Double
    Private _Cantidad_Personal As Double
    ''' <summary>
    ''' Tipo uses the TTipo_Suc type while Tipo_Sucursal is a separate Integer. The two are stored
    ''' independently, and neither property updates the other.
    ''' </summary>
    Private _Tipo As TTipo_Suc
    Private _Proforma As Integer

    ''' <summary>
    ''' A Date with a time part. After Initialize, an unset opening date reads as midnight of
    ''' 1900-01-01, not as #1/1/0001#.
    ''' </summary>
    Private _Fec_Apertura As Date

    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String
    Private _Titulo_Nivel3 As String

    ''' <summary>
    ''' The Regimen_ fields form a second set of name and contact data beside Nombre, Telefono, Fax
    ''' and Email. They are separate fields, and neither set is ever copied into the other.
    ''' </summary>
    Private _Regimen_Nombre As String
    Private _Regimen_Telefono As String
    Private _Regimen_Fax As String
    Private _Regimen_email As String
    Private _Regimen_Cedula_Juridica As String
    Private _Regimen_Razon_Social As String
    Private _Regimen_Direccion As String

    ''' <summary>
    ''' Free text: no length or check-digit validation happens here, and leading zeros are preserved
    ''' because the value is a string.
    ''' </summary>
    Private _GLN As String

    Private _Suc_Express_Reparto As Boolean
    Private _Suc_Express_Factura_Domicilio As Boolean

    Private _Tipo_Sucursal As Integer
    Private _Activo As Boolean
    ''' <summary>
    ''' The Suc_Ecommerce and Eco_ flags are independent Booleans. Nothing here requires
    ''' Suc_Ecommerce to be True before the Eco_ options are set, so any combination can be stored.
    ''' </summary>
    Private _Suc_Ecommerce As Boolean
    Private _Eco_VentaMultiple_Suc As Boolean
    Private _Eco_EntregaDomicilio As Boolean
    Private _Eco_RecogerTienda As Boolean
    Private _Eco_Etiqueta As String
    Private _Horario As String
    ''' <summary>
    ''' Latitud and Longitud are text, so numeric use needs a parse. The empty string Initialize
    ''' leaves would make Double.Parse throw a FormatException.
    ''' </summary>
    Private _Latitud As String
    Private _Longitud As String
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Emp_Nombre() As String
        Get
            Return _Emp_Nombre
        End Get
        Set(ByVal Value As String)
            _Emp_Nombre = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Public Property Cadena_Id() As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(ByVal Value As Integer)
            _Cadena_Id = Value
        End Set
    End Property
    Public Property Calendario_Id() As Integer
        Get
            Return _Calendario_Id
        End Get
        Set(ByVal value As Integer)
            _Calendario_Id = value
        End Set
    End Property
    Public Property Zona_Id As Integer
        Get
            Return _Zona_Id
        End Get
        Set(ByVal value As Integer)
            _Zona_Id = value
        End Set
    End Property

    Public Property Nivel1_Id() As Integer
        Get
            Return _Nivel1_id
        End Get
        Set(ByVal Value As Integer)
            _Nivel1_id = Value
        End Set
    End Property
    Public Property Nivel2_Id() As Integer
        Get
            Return _Nivel2_id
        End Get
        Set(ByVal Value As Integer)
            _Nivel2_id = Value
        End Set
    End Property
    Public Property Nivel3_Id() As Integer
        Get
            Return _Nivel3_id
        End Get
        Set(ByVal Value As Integer)
            _Nivel3_id = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Direccion() As String
        Get
            Return _Direccion
        End Get
        Set(ByVal Value As String)
            _Direccion = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal Value As String)
            _Email = Value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return _Fax
        End Get
        Set(ByVal Value As String)
            _Fax = Value
        End Set
    End Property
    Public Property Telefono() As String
        Get
            Return _Telefono
        End Get
        Set(ByVal Value As String)
            _Telefono = Value
        End Set
    End Property
    Public Property Porcentaje_A() As Double
        Get
            Return _Porcentaje_A
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_A = Value
        End Set
    End Property
    Public Property Porcentaje_B() As Double
        Get
            Return _Porcentaje_B
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_B = Value
        End Set
    End Property
    Public Property Porcentaje_C() As Double
        Get
            Return _Porcentaje_C
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_C = Value
        End Set
    End Property
    Public Property Cedi() As Boolean
        Get
            Return _Cedi
        End Get
        Set(ByVal Value As Boolean)
            _Cedi = Value
        End Set
    End Property

    ''' <summary>
    ''' The lower-case name stands as declared. Visual Basic name lookup ignores case, so callers
    ''' may write Administrador and still reach this property.
    ''' </summary>
    Public Property administrador() As String
        Get
            Return _administrador
        End Get
        Set(ByVal Value As String)
            _administrador = Value
        End Set
    End Property
    Public Property Mts2() As Double
        Get
            Return _Mts2
        End Get
        Set(ByVal Value As Double)
            _Mts2 = Value
        End Set
    End Property
    Public Property Cantidad_Personal() As Double
        Get
            Return _Cantidad_Personal
        End Get
        Set(ByVal Value As Double)
            _Cantidad_Personal = Value
        End Set
    End Property

    Public Property Titulo_Nivel1 As String
        Get
            Return _Titulo_Nivel1
        End Get
        Set(value As String)
            _Titulo_Nivel1 = value
        End Set
    End Property

    Public Property Titulo_Nivel2 As String
        Get
            Return _Titulo_Nivel2
        End Get
        Set(value As String)
            _Titulo_Nivel2 = value
        End Set
    End Property

    Public Property Titulo_Nivel3 As String
        Get
            Return _Titulo_Nivel3
        End Get
        Set(value As String)
            _Titulo_Nivel3 = value
        End Set
    End Property



    Public Property Tipo() As TTipo_Suc
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As TTipo_Suc)
            _Tipo = Value
        End Set
    End Property

    Public Property Proforma() As Integer
        Get
            Return _Proforma
        End Get
        Set(ByVal Value As Integer)
            _Proforma = Value
        End Set
    End Property

    Public Property Fec_Apertura() As Date
        Get
            Return _Fec_Apertura
        End Get
        Set(value As Date)
            _Fec_Apertura = value
        End Set
    End Property



    Public Property Regimen_Nombre As String
        Get
            Return _Regimen_Nombre
        End Get
        Set(value As String)
            _Regimen_Nombre = value
        End Set
    End Property

    Public Property Regimen_Telefono As String
        Get
            Return _Regimen_Telefono
        End Get
        Set(value As String)
            _Regimen_Telefono = value
        End Set
    End Property

    Public Property Regimen_Fax As String
        Get
            Return _Regimen_Fax
        End Get
        Set(value As String)
            _Regimen_Fax = value
        End Set
    End Property

    Public Property Regimen_email As String
        Get
            Return _Regimen_email
        End Get
        Set(value As String)
            _Regimen_email = value
        End Set
    End Property

    Public Property Regimen_Cedula_Juridica As String
        Get
            Return _Regimen_Cedula_Juridica
        End Get
        Set(value As String)
            _Regimen_Cedula_Juridica = value
        End Set
    End Property

    Public Property Regimen_Razon_Social As String
        Get
            Return _Regimen_Razon_Social
        End Get
        Set(value As String)
            _Regimen_Razon_Social = value
        End Set
    End Property

    Public Property Regimen_Direccion As String
        Get
            Return _Regimen_Direccion
        End Get
        Set(value As String)
            _Regimen_Direccion = value
        End Set
    End Property

    Public Property GLN As String
        Get
            Return _GLN
        End Get
        Set(value As String)
            _GLN = value
        End Set
    End Property

    Public Property Suc_Express_Reparto As Boolean
        Get
            Return _Suc_Express_Reparto
        End Get
        Set(value As Boolean)
            _Suc_Express_Reparto = value
        End Set
    End Property

    Public Property Suc_Express_Factura_Domicilio As Boolean
        Get
            Return _Suc_Express_Factura_Domicilio
        End Get
        Set(value As Boolean)
            _Suc_Express_Factura_Domicilio = value
        End Set
    End Property

    Public Property Tipo_Sucursal As Integer
        Get
            Return _Tipo_Sucursal
        End Get
        Set(value As Integer)
            _Tipo_Sucursal = value
        End Set
    End Property


    Public Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    Public Property Suc_Ecommerce As Boolean
        Get
            Return _Suc_Ecommerce
        End Get
        Set(value As Boolean)
            _Suc_Ecommerce = value
        End Set
    End Property

    ' Esta sucursal proporcionará el servicio de venta multiple.
    Public Property Eco_VentaMultiple_Suc As Boolean
        Get
            Return _Eco_VentaMultiple_Suc
        End Get
        Set(value As Boolean)
            _Eco_VentaMultiple_Suc = value
        End Set
    End Property

    Public Property Eco_EntregaDomicilio As Boolean
        Get
            Return _Eco_EntregaDomicilio
        End Get
        Set(value As Boolean)
            _Eco_EntregaDomicilio = value
        End Set
    End Property

    Public Property Eco_RecogerTienda As Boolean
        Get
            Return _Eco_RecogerTienda
        End Get
        Set(value As Boolean)
            _Eco_RecogerTienda = value
        End Set
    End Property

    Public Property Eco_Etiqueta As String
        Get
            Return _Eco_Etiqueta
        End Get
        Set(value As String)
            _Eco_Etiqueta = value
        End Set
    End Property

    Public Property Horario As String
        Get
            Return _Horario
        End Get
        Set(value As String)
            _Horario = value
        End Set
    End Property

    Public Property Latitud As String
        Get
            Return _Latitud
        End Get
        Set(value As String)
            _Latitud = value
        End Set
    End Property

    Public Property Longitud As String
        Get
            Return _Longitud
        End Get
        Set(value As String)
            _Longitud = value
        End Set
    End Property


    ''' <summary>
    ''' Resets every private field to 0, False, an empty string, the 1900-01-01 date,
    ''' TTipo_Suc.Corporativa for Tipo, or 85.0, 15.0 and 5.0 for the percentages. Before that,
    ''' fields hold language defaults, including Nothing for strings. Direccion_FE, Eco_TipoMenu and
    ''' MsgError are not touched, so a reused instance keeps their earlier values.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Emp_Nombre = ""

        Me._Suc_Id = 0
        Me._Cadena_Id = 0
        Me._Calendario_Id = 0
        Me._Zona_Id = 0
        Me._Nivel1_id = 0
        Me._Nivel2_id = 0
        Me._Nivel3_id = 0
        Me._Nombre = ""
        Me._Direccion = ""
        Me._Email = ""
        Me._Fax = ""
        Me._Telefono = ""
        ' These three are the only numeric fields reset to non-zero values: after Initialize,
        ' Porcentaje_A reads 85.0 until a caller assigns something else.
        Me._Porcentaje_A = 85.0
        Me._Porcentaje_B = 15.0
        Me._Porcentaje_C = 5.0
        Me._Cedi = False
        Me._administrador = ""
        Me._Mts2 = 0.0
        Me._Cantidad_Personal = 0.0

        Me._Titulo_Nivel1 = ""
        Me._Titulo_Nivel2 = ""
        Me._Titulo_Nivel3 = ""

        ' Tipo gets a named member of TTipo_Suc, while Tipo_Sucursal, set further down, is reset
        ' to 0 on its own.
        Me._Tipo = TTipo_Suc.Corporativa
        Me._Proforma = 0
        ' Implicit String-to-Date conversion, which compiles only with Option Strict Off.
        Me._Fec_Apertura = "1900/01/01"

        Me._Regimen_Nombre = ""
        Me._Regimen_Telefono = ""
        Me._Regimen_Fax = ""
        Me._Regimen_email = ""
        Me._Regimen_Cedula_Juridica = ""
        Me._Regimen_Razon_Social = ""
        Me._Regimen_Direccion = ""

        Me._GLN = ""

        Me._Suc_Express_Reparto = False
        Me._Suc_Express_Factura_Domicilio = False

        Me._Tipo_Sucursal = 0

        ' A reset branch is inactive; a caller has to set Activo to True explicitly.
        Me._Activo = False

        Me._Suc_Ecommerce = False
        Me._Eco_VentaMultiple_Suc = False
        Me._Eco_EntregaDomicilio = False
        Me._Eco_RecogerTienda = False
        Me._Eco_Etiqueta = ""
        Me._Horario = ""
        Me._Latitud = ""
        Me._Longitud = ""
    End Sub
    ' Members part 011 (TSucursal) reads and writes.
    Public Property Direccion_FE As String
    ''' <summary>
    ''' Auto-implemented, so the compiler supplies the backing field. Initialize resets neither this
    ''' one, Direccion_FE nor MsgError, so all three keep whatever value they already had.
    ''' </summary>
    Public Property Eco_TipoMenu As Integer
    ' Reason of a failed lookup, read by part 014 (TOperacion).
    Public Property MsgError As String
End Class
End Namespace
