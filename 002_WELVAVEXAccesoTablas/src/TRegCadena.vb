' Holds the settings of one cadena as a plain record. Each private field has a read/write property
' that returns or stores the value unchanged, with no validation or conversion. Initialize sets
' every named backing field to a fixed default, so one instance can be cleared and then refilled
' for another record. The two auto-properties at the end are outside that reset and keep their own
' values.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCadena

#Region "Variables"
	''' <summary>
	''' The two Integer identifiers start at 0, both on a new instance and after Initialize; neither
	''' is derived from the other.
	''' </summary>
	Private _Emp_Id As Integer
	Private _Cadena_Id As Integer
	Private _Nombre As String
	Private _Gerente As String
	Private _Telefono As String
	Private _Email As String
	Private _Observaciones As String
	Private _Fax As String
	Private _Razon_Social As String
	Private _Cedula_Juridica As String
	Private _Nombre_Comercial As String
	Private _Direccion As String
    ''' <summary>
    ''' Date is a value type, so this field can never be Nothing: a new instance holds 1 January
    ''' 0001 until Initialize moves it to 1 January 1900.
    ''' </summary>
    Private _Fec_Actualizacion As Date

    ''' <summary>
    ''' From here on the text fields come in pairs, a code and its text: Cuenta_Conta_Red with
    ''' Cuenta_Conta_Nombre_Red, and each Tipo_Asiento_* with its _Descripcion_*. Initialize clears
    ''' both members of every pair to an empty string.
    ''' </summary>
    Private _Cuenta_Conta_Red As String
    Private _Cuenta_Conta_Nombre_Red As String

    Private _Tipo_Asiento_Ventas As String
    Private _Descripcion_Ventas As String

    Private _Tipo_Asiento_Apartados As String
    Private _Descripcion_Apartados As String

    Private _Tipo_Asiento_Movimientos As String
    Private _Descripcion_Movimientos As String

    ''' <summary>
    ''' False on a new instance and after Initialize; nothing in this class reads it.
    ''' </summary>
    Private _UtilizaCentroCosto As Boolean
    'Imagen que se utiliza para la pantala de login.
    Private _Imagen_Fondo_Path As String
    ''' <summary>
    ''' The 1366 variants are separate paths stored beside the base ones. Nothing here chooses
    ''' between the two, so the caller decides which of the pair to use.
    ''' </summary>
    Private _Imagen_Fondo_Path1366 As String

    'Imagen que se utiliza para la pantala de preventa.
    Private _Imagen_Fondo_Preventa_Path As String
    Private _Imagen_Fondo_Preventa_Path1366 As String

    'Imagen que se utiliza para la pantala del display.
    Private _Imagen_Fondo_Display_Path As String

    'Imagen de la resolucion que se utiliza para imprimir en  cocinas.
    Private _Imagen_Resolucion As String

    'Imagen que se utiliza para el logo de la cadena (Marca)
    Private _Imagen_Logo_Path As String

    ''' <summary>
    ''' _Cadena_FecResolucion is the second Date in the record and, like _Fec_Actualizacion, gets
    ''' the 1900 default from Initialize rather than staying at Date's minimum.
    ''' </summary>
    Private _Cadena_NumResolucion As String
    Private _Cadena_FecResolucion As Date
    Private _Cadena_IVA_DL As String
    Private _Cadena_Giro As String
    Private _Cadena_Registro As String
    Private _Cadena_Resguardo_Fact_Electronica As Boolean
#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Like every property in this class, Get returns the backing field and Set assigns it
    ''' directly, so nothing stops a zero or negative identifier.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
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

	Public Property Nombre() As String
		Get
			Return _Nombre
		End Get
		Set(ByVal Value As String)
			_Nombre = Value
		End Set
	End Property

	Public Property Gerente() As String
		Get
			Return _Gerente
		End Get
		Set(ByVal Value As String)
			_Gerente = Value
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

	Public Property Email() As String
		Get
			Return _Email
		End Get
		Set(ByVal Value As String)
			_Email = Value
		End Set
	End Property

	Public Property Observaciones() As String
		Get
			Return _Observaciones
		End Get
		Set(ByVal Value As String)
			_Observaciones = Value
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

	Public Property Razon_Social() As String
		Get
			Return _Razon_Social
		End Get
		Set(ByVal Value As String)
			_Razon_Social = Value
		End Set
	End Property

	Public Property Cedula_Juridica() As String
		Get
			Return _Cedula_Juridica
		End Get
		Set(ByVal Value As String)
			_Cedula_Juridica = Value
		End Set
	End Property

	Public Property Nombre_Comercial() As String
		Get
			Return _Nombre_Comercial
		End Get
		Set(ByVal Value As String)
			_Nombre_Comercial = Value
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
    ''' <summary>
    ''' Because Date is a value type, a caller that needs an "empty" date has to agree on a value
    ''' such as the 1 January 1900 that Initialize stores.
    ''' </summary>
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Property Cuenta_Conta_Red() As String
        Get
            Return _Cuenta_Conta_Red
        End Get
        Set(ByVal Value As String)
            _Cuenta_Conta_Red = Value
        End Set
    End Property

    Public Property Cuenta_Conta_Nombre_Red() As String
        Get
            Return _Cuenta_Conta_Nombre_Red
        End Get
        Set(ByVal Value As String)
            _Cuenta_Conta_Nombre_Red = Value
        End Set
    End Property

    Public Property Tipo_Asiento_Ventas() As String
        Get
            Return _Tipo_Asiento_Ventas
        End Get
        Set(ByVal Value As String)
            _Tipo_Asiento_Ventas = value
        End Set
    End Property

    ''' <summary>
    ''' Decripcion_Ventas reads and writes _Descripcion_Ventas, and Decripcion_Apartados and
    ''' Decripcion_Movimientos follow the same pattern. Code that refers to these properties by name
    ''' must use the spelling written here.
    ''' </summary>
    Public Property Decripcion_Ventas() As String
        Get
            Return _Descripcion_Ventas
        End Get
        Set(ByVal Value As String)
            _Descripcion_Ventas = value
        End Set
    End Property

    Public Property Tipo_Asiento_Apartados() As String
        Get
            Return _Tipo_Asiento_Apartados
        End Get
        Set(ByVal Value As String)
            _Tipo_Asiento_Apartados = value
        End Set
    End Property

    Public Property Decripcion_Apartados() As String
        Get
            Return _Descripcion_Apartados
        End Get
        Set(ByVal Value As String)
            _Descripcion_Apartados = value
        End Set
    End Property

    Public Property Tipo_Asiento_Movimientos() As String
        Get
            Return _Tipo_Asiento_Movimientos
        End Get
        Set(ByVal Value As String)
            _Tipo_Asiento_Movimientos = value
        End Set
    End Property

    Public Property Decripcion_Movimientos() As String
        Get
            Return _Descripcion_Movimientos
        End Get
        Set(ByVal Value As String)
            _Descripcion_Movimientos = value
        End Set
    End Property
    Public Property UtilizaCentroCosto() As Boolean
        Get
            Return _UtilizaCentroCosto
        End Get
        Set(ByVal Value As Boolean)
            _UtilizaCentroCosto = Value
        End Set
    End Property

    ''' <summary>
    ''' The image properties store path strings only: nothing checks that a file exists there, and
    ''' after Initialize each one holds an empty string.
    ''' </summary>
    Public Property Imagen_Fondo_Path() As String
        Get
            Return _Imagen_Fondo_Path
        End Get
        Set(ByVal value As String)
            _Imagen_Fondo_Path = value
        End Set
    End Property

    Public Property Imagen_Fondo_Path1366() As String
        Get
            Return _Imagen_Fondo_Path1366
        End Get
        Set(ByVal value As String)
            _Imagen_Fondo_Path1366 = value
        End Set
    End Property

    Public Property Imagen_Fondo_Preventa_Path() As String
        Get
            Return _Imagen_Fondo_Preventa_Path
        End Get
        Set(ByVal value As String)
            _Imagen_Fondo_Preventa_Path = value
        End Set
    End Property

    Public Property Imagen_Fondo_Preventa_Path1366() As String
        Get
            Return _Imagen_Fondo_Preventa_Path1366
        End Get
        Set(ByVal value As String)
            _Imagen_Fondo_Preventa_Path1366 = value
        End Set
    End Property

    Public Property Imagen_Fondo_Display_Path() As String
        Get
            Return _Imagen_Fondo_Display_Path
        End Get
        Set(ByVal value As String)
            _Imagen_Fondo_Display_Path = value
        End Set
    End Property


    Public Property Imagen_Resolucion() As String
        Get
            Return _Imagen_Resolucion
        End Get
        Set(ByVal value As String)
            _Imagen_Resolucion = value
        End Set
    End Property


    Public Property Cadena_NumResolucion() As String
        Get
            Return _Cadena_NumResolucion
        End Get
        Set(ByVal value As String)
            _Cadena_NumResolucion = value
        End Set
    End Property

    Public Property Cadena_FecResolucion() As Date
        Get
            Return _Cadena_FecResolucion
        End Get
        Set(ByVal value As Date)
            _Cadena_FecResolucion = value
        End Set
    End Property

    Public Property Cadena_IVA_DL() As String
        Get
            Return _Cadena_IVA_DL
        End Get
        Set(ByVal value As String)
            _Cadena_IVA_DL = value
        End Set
    End Property

    Public Property Cadena_Giro() As String
        Get
            Return _Cadena_Giro
        End Get
        Set(ByVal value As String)
            _Cadena_Giro = value
        End Set
    End Property

    Public Property Cadena_Registro() As String
        Get
            Return _Cadena_Registro
        End Get
        Set(ByVal value As String)
            _Cadena_Registro = value
        End Set
    End Property


    Public Property Cadena_Resguardo_Fact_Electronica() As Boolean
        Get
            Return _Cadena_Resguardo_Fact_Electronica
        End Get
        Set(ByVal value As Boolean)
            _Cadena_Resguardo_Fact_Electronica = value
        End Set
    End Property


    Public Property Imagen_Logo_Path() As String
        Get
            Return _Imagen_Logo_Path
        End Get
        Set(ByVal value As String)
            _Imagen_Logo_Path = value
        End Set
    End Property
#End Region

#Region "Metodos"
	''' <summary>
	''' Initialize overwrites every named private field with a default: 0 for identifiers, empty
	''' strings for text, False for flags and 1 January 1900 for both dates. Call it before
	''' refilling a reused instance, so that any field left unassigned holds its default and not the
	''' previous record's value.
	''' </summary>
	Public Sub Initialize
		_Emp_Id = 0
		_Cadena_Id = 0
        _Nombre = ""
        _Gerente = ""
        _Telefono = ""
        _Email = ""
        _Observaciones = ""
        _Fax = ""
        _Razon_Social = ""
        _Cedula_Juridica = ""
        _Nombre_Comercial = ""
        _Direccion = ""
        ' When the literal is assigned to the Date field, Visual Basic's implicit string
        ' conversion turns it into 1 January 1900, in place of Date's default of 1 January 0001.
        _Fec_Actualizacion = "1900/01/01"

        _Cuenta_Conta_Red = ""
        _Cuenta_Conta_Nombre_Red = ""

        _Tipo_Asiento_Ventas = ""
        _Descripcion_Ventas = ""

        _Tipo_Asiento_Apartados = ""
        _Descripcion_Apartados = ""

        _Tipo_Asiento_Movimientos = ""
        _Descripcion_Movimientos = ""

        _UtilizaCentroCosto = False
        _Imagen_Fondo_Path = ""
        _Imagen_Fondo_Path1366 = ""

        _Imagen_Fondo_Preventa_Path = ""
        _Imagen_Fondo_Preventa_Path1366 = ""

        _Imagen_Fondo_Display_Path = "" 'Imagen que se utiliza para la pantala del display.
        _Imagen_Resolucion = "" 'Imagen de la resolucion que se utiliza para imprimir en  cocinas.
        ' String.Empty and "" are the same value, so this field ends up equal to the other cleared
        ' strings.
        _Imagen_Logo_Path = String.Empty
        _Cadena_NumResolucion = ""
        _Cadena_FecResolucion = "1900/01/01"
        _Cadena_IVA_DL = ""
        _Cadena_Giro = ""
        _Cadena_Registro = ""
        _Cadena_Resguardo_Fact_Electronica = False
    End Sub
#End Region

    ' Members part 011 (TCadena) reads and writes.
    Public Property Es_Pie As Boolean
    ''' <summary>
    ''' Along with Es_Pie above, this auto-property has no named field and Initialize does not touch
    ''' it. On a new instance the two are False and Nothing; after Initialize they keep whatever was
    ''' set before.
    ''' </summary>
    Public Property Imagen_Logo_Pie_Path As String
End Class
End Namespace
