' Holds one bank deposit account row as a mutable record. It has three integer identifiers, seven
' text fields, an active flag and an update timestamp. Each property reads and writes its private
' field directly, with no checks and no side effects. Callers fill the record one property at a
' time. Initialize returns every field to a fixed blank state, so one instance can be reused from
' row to row.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBancoCuentaDeposito

    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: CNTB071 ( CUENTAS DE DEPOSITO DE BANCO )           ***
    '*************************************************************************************************

    '*************************************************************************************************
    '*** DEFINICION DE ATRIBUTOS                                                                     ***.
    '*************************************************************************************************

    Private _Emp_Id As Integer
    ''' <summary>
    ''' Emp_Id, Banco_Id and Cuenta_Id are stored as given. Nothing here checks that they are
    ''' positive or that their combination is unique. After Initialize all three read as 0.
    ''' </summary>
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Banco_Id As Integer
    Public Property Banco_Id() As Integer
        Get
            Return Me._Banco_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Banco_Id = Value
        End Set
    End Property

    Private _Cuenta_Id As Integer
    Public Property Cuenta_Id() As Integer
        Get
            Return Me._Cuenta_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Cuenta_Id = Value
        End Set
    End Property

    Private _Cuenta_Nombre As String
    Public Property Cuenta_Nombre() As String
        Get
            Return Me._Cuenta_Nombre
        End Get
        Set(ByVal Value As String)
            Me._Cuenta_Nombre = Value
        End Set
    End Property

    Private _Cuenta_Nombre_Comercial As String
    Public Property Cuenta_Nombre_Comercial() As String
        Get
            Return Me._Cuenta_Nombre_Comercial
        End Get
        Set(ByVal Value As String)
            Me._Cuenta_Nombre_Comercial = Value
        End Set
    End Property

    Private _Cuenta_Cedula_Juridica As String
    ''' <summary>
    ''' Cuenta_Cedula_Juridica and the account number fields are text. Leading zeros, dashes and
    ''' spaces are kept exactly as assigned.
    ''' </summary>
    Public Property Cuenta_Cedula_Juridica() As String
        Get
            Return Me._Cuenta_Cedula_Juridica
        End Get
        Set(ByVal Value As String)
            Me._Cuenta_Cedula_Juridica = Value
        End Set
    End Property

    Private _Cuenta_Numero As String
    Public Property Cuenta_Numero() As String
        Get
            Return Me._Cuenta_Numero
        End Get
        Set(ByVal Value As String)
            Me._Cuenta_Numero = Value
        End Set
    End Property

    Private _Cuenta_Numero_Cuenta_Cliente As String
    Public Property Cuenta_Numero_Cuenta_Cliente() As String
        Get
            Return Me._Cuenta_Numero_Cuenta_Cliente
        End Get
        Set(ByVal Value As String)
            Me._Cuenta_Numero_Cuenta_Cliente = Value
        End Set
    End Property

    Private _Cuenta_Numero_IBAN As String
    ''' <summary>
    ''' The IBAN text is neither validated nor normalised here. Check digits and spacing are
    ''' whatever the caller supplies.
    ''' </summary>
    Public Property Cuenta_Numero_IBAN() As String
        Get
            Return Me._Cuenta_Numero_IBAN
        End Get
        Set(ByVal Value As String)
            Me._Cuenta_Numero_IBAN = Value
        End Set
    End Property

    Private _Codigo_Interfaz As String
    Public Property Codigo_Interfaz() As String
        Get
            Return Me._Codigo_Interfaz
        End Get
        Set(ByVal Value As String)
            Me._Codigo_Interfaz = Value
        End Set
    End Property

    Private _Cuenta_Activa As Boolean
    ''' <summary>
    ''' On a new instance and after Initialize this reads False. An account counts as active only
    ''' once a caller sets it to True.
    ''' </summary>
    Public Property Cuenta_Activa() As Boolean
        Get
            Return Me._Cuenta_Activa
        End Get
        Set(ByVal Value As Boolean)
            Me._Cuenta_Activa = Value
        End Set
    End Property

    Private _Cuenta_Fec_Actualizacion As DateTime
    ''' <summary>
    ''' On an instance that has not been through Initialize, this holds DateTime.MinValue (year 1)
    ''' rather than the 1900 blank date.
    ''' </summary>
    Public Property Cuenta_Fec_Actualizacion() As DateTime
        Get
            Return Me._Cuenta_Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Cuenta_Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Until this runs, the String fields are Nothing rather than empty. Code that reads a fresh
    ''' instance without calling Initialize therefore sees different blanks from a reset one.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Banco_Id = 0
        _Cuenta_Id = 0
        _Cuenta_Nombre = String.Empty
        _Cuenta_Nombre_Comercial = String.Empty
        _Cuenta_Cedula_Juridica = String.Empty
        _Cuenta_Numero = String.Empty
        _Cuenta_Numero_Cuenta_Cliente = String.Empty
        _Cuenta_Numero_IBAN = String.Empty
        _Codigo_Interfaz = String.Empty
        _Cuenta_Activa = False
        ' The string literal is converted to a DateTime at run time. A reset record therefore
        ' reads 1 January 1900 here.
        _Cuenta_Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
