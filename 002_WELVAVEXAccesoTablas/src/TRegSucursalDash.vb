' Holds one branch's data as a plain in-memory record. Each of the 39 private fields is read and
' written only through a matching pass-through property, and the nested TTipo_Suc enum types the
' Tipo field. Nothing is computed, validated or kept in sync between fields. The only logic is
' Initialize, which overwrites every field with a fixed default. Callers who need those defaults
' must call it after New, because the class has no constructor of its own and a fresh instance
' holds Nothing strings, zeros, False and Date.MinValue.
Namespace WELVAVEX.AccesoTablas

''' <summary>
''' Branch record. Alongside its own fields it carries Emp_Nombre, the three level titles and a set
''' of Regimen contact and legal fields, all settable independently.
''' </summary>
Public Class TRegSucursalDash
    ''' <summary>
    ''' Emp_Id and Emp_Nombre are stored separately. Changing the id leaves the name as it was, so a
    ''' caller that changes one must set the other itself.
    ''' </summary>
    Private _Emp_Id As Integer
    Private _Emp_Nombre As String
    Private _Suc_Id As Integer
    Private _Cadena_Id As Integer
    Private _Calendario_Id As Integer
    ''' <summary>
    ''' The three level ids and the three Titulo_Nivel strings sit side by side with no link in
    ''' code. Setting Nivel2_Id does not touch Titulo_Nivel2.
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
    ''' No rule ties the three percentages to each other or to a range. The Initialize defaults of
    ''' 85, 15 and 5 add up to 105, so code reading them cannot assume they total 100.
    ''' </summary>
    Private _Porcentaje_A As Double
    Private _Porcentaje_B As Double
    Private _Porcentaje_C As Double
    Private _Cedi As Boolean
    Private _administrador As String
    Private _Mts2 As Double
    ''' <summary>
    ''' Cantidad_Personal is a Double, so this class accepts fractional values and does not reject
    ''' negatives.
    ''' </summary>
    Private _Cantidad_Personal As Double
    ''' <summary>
    ''' Tipo uses the enum TTipo_Suc, while Tipo_Sucursal is a separate Integer. Setting one does
    ''' not change the other.
    ''' </summary>
    Private _Tipo As TTipo_Suc
    Private _Proforma As Integer
    ''' <summary>
    ''' There are two different empty dates. A fresh instance holds Date.MinValue (year 1), while
    ''' Initialize sets 1900-01-01. A test for a missing opening date has to know which of the two
    ''' paths the object took.
    ''' </summary>
    Private _Fec_Apertura As Date
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String
    Private _Titulo_Nivel3 As String
    ''' <summary>
    ''' The Regimen fields are a second set of contact and legal data beside the branch's own
    ''' Direccion, Email, Fax and Telefono. Nothing copies one set into the other.
    ''' </summary>
    Private _Regimen_Nombre As String
    Private _Regimen_Telefono As String
    Private _Regimen_Fax As String
    Private _Regimen_email As String
    Private _Regimen_Cedula_Juridica As String
    Private _Regimen_Razon_Social As String
    Private _Regimen_Direccion As String
    Private _GLN As String
    Private _Suc_Express_Reparto As Boolean
    Private _Tipo_Sucursal As Integer
    Private _Activo As Boolean
    Private _Suc_Ecommerce As Boolean

    ''' <summary>
    ''' Every property in the class has this same shape. The getter returns the backing field and
    ''' the setter stores Value unchanged, so Nothing, empty strings and out-of-range numbers are
    ''' all accepted.
    ''' </summary>
    Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set
            _Emp_Id = Value
        End Set
    End Property

    Property Emp_Nombre As String
        Get
            Return _Emp_Nombre
        End Get
        Set
            _Emp_Nombre = Value
        End Set
    End Property

    Property Suc_Id As Integer
        Get
            Return _Suc_Id
        End Get
        Set
            _Suc_Id = Value
        End Set
    End Property

    Property Cadena_Id As Integer
        Get
            Return _Cadena_Id
        End Get
        Set
            _Cadena_Id = Value
        End Set
    End Property

    Property Calendario_Id As Integer
        Get
            Return _Calendario_Id
        End Get
        Set
            _Calendario_Id = Value
        End Set
    End Property

    Property Zona_Id As Integer
        Get
            Return _Zona_Id
        End Get
        Set
            _Zona_Id = Value
        End Set
    End Property

    Property Nivel1_Id As Integer
        Get
            Return _Nivel1_id
        End Get
        Set
            _Nivel1_id = Value
        End Set
    End Property

    Property Nivel2_Id As Integer
        Get
            Return _Nivel2_id
        End Get
        Set
            _Nivel2_id = Value
        End Set
    End Property

    Property Nivel3_Id As Integer
        Get
            Return _Nivel3_id
        End Get
        Set
            _Nivel3_id = Value
        End Set
    End Property

    Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set
            _Nombre = Value
        End Set
    End Property

    Property Direccion As String
        Get
            Return _Direccion
        End Get
        Set
            _Direccion = Value
        End Set
    End Property

    Property Email As String
        Get
            Return _Email
        End Get
        Set
            _Email = Value
        End Set
    End Property

    Property Fax As String
        Get
            Return _Fax
        End Get
        Set
            _Fax = Value
        End Set
    End Property

    Property Telefono As String
        Get
            Return _Telefono
        End Get
        Set
            _Telefono = Value
        End Set
    End Property

    Property Porcentaje_A As Double
        Get
            Return _Porcentaje_A
        End Get
        Set
            _Porcentaje_A = Value
        End Set
    End Property

    Property Porcentaje_B As Double
        Get
            Return _Porcentaje_B
        End Get
        Set
            _Porcentaje_B = Value
        End Set
    End Property

    Property Porcentaje_C As Double
        Get
            Return _Porcentaje_C
        End Get
        Set
            _Porcentaje_C = Value
        End Set
    End Property

    Property Cedi As Boolean
        Get
            Return _Cedi
        End Get
        Set
            _Cedi = Value
        End Set
    End Property

    Property administrador As String
        Get
            Return _administrador
        End Get
        Set
            _administrador = Value
        End Set
    End Property

    Property Mts2 As Double
        Get
            Return _Mts2
        End Get
        Set
            _Mts2 = Value
        End Set
    End Property

    Property Cantidad_Personal As Double
        Get
            Return _Cantidad_Personal
        End Get
        Set
            _Cantidad_Personal = Value
        End Set
    End Property

    Property Titulo_Nivel1 As String
        Get
            Return _Titulo_Nivel1
        End Get
        Set
            _Titulo_Nivel1 = Value
        End Set
    End Property

    Property Titulo_Nivel2 As String
        Get
            Return _Titulo_Nivel2
        End Get
        Set
            _Titulo_Nivel2 = Value
        End Set
    End Property

    Property Titulo_Nivel3 As String
        Get
            Return _Titulo_Nivel3
        End Get
        Set
            _Titulo_Nivel3 = Value
        End Set
    End Property

    ''' <summary>
    ''' An enum field can hold an Integer that matches no member, for example CType(7, TTipo_Suc).
    ''' The setter stores such a value as given, so readers cannot rely on Tipo being one of the
    ''' three names.
    ''' </summary>
    Property Tipo As TTipo_Suc
        Get
            Return _Tipo
        End Get
        Set
            _Tipo = Value
        End Set
    End Property

    Property Proforma As Integer
        Get
            Return _Proforma
        End Get
        Set
            _Proforma = Value
        End Set
    End Property

    Property Fec_Apertura As Date
        Get
            Return _Fec_Apertura
        End Get
        Set
            _Fec_Apertura = Value
        End Set
    End Property

    Property Regimen_Nombre As String
        Get
            Return _Regimen_Nombre
        End Get
        Set
            _Regimen_Nombre = Value
        End Set
    End Property

    Property Regimen_Telefono As String
        Get
            Return _Regimen_Telefono
        End Get
        Set
            _Regimen_Telefono = Value
        End Set
    End Property

    Property Regimen_Fax As String
        Get
            Return _Regimen_Fax
        End Get
        Set
            _Regimen_Fax = Value
        End Set
    End Property

    Property Regimen_email As String
        Get
            Return _Regimen_email
        End Get
        Set
            _Regimen_email = Value
        End Set
    End Property

    Property Regimen_Cedula_Juridica As String
        Get
            Return _Regimen_Cedula_Juridica
        End Get
        Set
            _Regimen_Cedula_Juridica = Value
        End Set
    End Property

    Property Regimen_Razon_Social As String
        Get
            Return _Regimen_Razon_Social
        End Get
        Set
            _Regimen_Razon_Social = Value
        End Set
    End Property

    Property Regimen_Direccion As String
        Get
            Return _Regimen_Direccion
        End Get
        Set
            _Regimen_Direccion = Value
        End Set
    End Property

    ''' <summary>
    ''' GLN is kept as text, so leading zeros survive. No length or format test is applied.
    ''' </summary>
    Property GLN As String
        Get
            Return _GLN
        End Get
        Set
            _GLN = Value
        End Set
    End Property

    Property Suc_Express_Reparto As Boolean
        Get
            Return _Suc_Express_Reparto
        End Get
        Set
            _Suc_Express_Reparto = Value
        End Set
    End Property

    Property Tipo_Sucursal As Integer
        Get
            Return _Tipo_Sucursal
        End Get
        Set
            _Tipo_Sucursal = Value
        End Set
    End Property

    ''' <summary>
    ''' Activo is a plain flag. Nothing in this class filters out or blocks the use of an inactive
    ''' branch.
    ''' </summary>
    Property Activo As Boolean
        Get
            Return _Activo
        End Get
        Set
            _Activo = Value
        End Set
    End Property

    Property Suc_Ecommerce As Boolean
        Get
            Return _Suc_Ecommerce
        End Get
        Set
            _Suc_Ecommerce = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every string to "" and every id to 0. The percentages are the only numeric fields
    ''' that get non-zero defaults.
    ''' </summary>
    Sub Initialize()
        ' Each of the 39 fields is assigned here, so running Initialize on a filled instance wipes
        ' every earlier value, including Emp_Id and Suc_Id. Set the keys again afterwards if the
        ' object must keep its identity.
        _Emp_Id = 0
        _Emp_Nombre = ""
        _Suc_Id = 0
        _Cadena_Id = 0
        _Calendario_Id = 0
        _Zona_Id = 0
        _Nivel1_id = 0
        _Nivel2_id = 0
        _Nivel3_id = 0
        ' Strings become empty text rather than Nothing. After Initialize, calls such as
        ' Nombre.Length work, while on a bare New they would throw a NullReferenceException.
        _Nombre = ""
        _Direccion = ""
        _Email = ""
        _Fax = ""
        _Telefono = ""
        ' Defaults after a reset: Porcentaje_A 85, Porcentaje_B 15, Porcentaje_C 5. A bare New
        ' leaves all three at 0.
        _Porcentaje_A = 85
        _Porcentaje_B = 15
        _Porcentaje_C = 5
        ' The Boolean fields are reset through 0, which converts implicitly to False.
        _Cedi = 0
        _administrador = ""
        _Mts2 = 0
        _Cantidad_Personal = 0
        _Titulo_Nivel1 = ""
        _Titulo_Nivel2 = ""
        _Titulo_Nivel3 = ""
        ' 0 is TTipo_Suc.Corporativa, the first enum member.
        _Tipo = 0
        _Proforma = 0
        ' The string is converted to a Date at run time, which needs Option Strict Off.
        _Fec_Apertura = "1900/01/01"
        _Regimen_Nombre = ""
        _Regimen_Telefono = ""
        _Regimen_Fax = ""
        _Regimen_email = ""
        _Regimen_Cedula_Juridica = ""
        _Regimen_Razon_Social = ""
        _Regimen_Direccion = ""
        _GLN = ""
        _Suc_Express_Reparto = 0
        ' Tipo_Sucursal and Tipo both end at 0 here, so the two agree only right after a reset.
        _Tipo_Sucursal = 0
        _Activo = 0
        _Suc_Ecommerce = 0
    End Sub

    ''' <summary>
    ''' Members take the values 0, 1 and 2 in declaration order. Reordering them, or inserting one
    ''' before Simplificado, changes which member an existing 0, 1 or 2 maps to.
    ''' </summary>
    Public Enum TTipo_Suc
        ''' <summary>
        ''' Corporativa is 0, which is the default for any enum field, so a fresh instance already
        ''' reports Tipo as Corporativa without calling Initialize.
        ''' </summary>
        Corporativa
        Franquicia
        ''' <summary>
        ''' Simplificado is 2, the highest defined value. Any stored value above it names no member.
        ''' </summary>
        Simplificado
    End Enum

End Class

End Namespace
