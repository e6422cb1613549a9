' Holds the settings of one agreement as a mutable record: a copay percentage and formula code,
' printing and prompting flags, a start and end date, a minimum amount, a maximum number of
' installments, and several behaviour flags. Every property passes its value straight through with
' no range or consistency checks. Initialize sets a known starting state: an active agreement with
' formula code 1 and every other flag off or zero.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegConvenio

    Private _Id As Integer
    Private _Emp_Id As Integer
    Private _Nombre As String
    Private _Activo As Boolean
    Private _Usuario_Id As Integer
    Private _GrupoObs_Id As Integer
    ''' <summary>
    ''' Porcentaje_Copago is a Double with no range check. Nothing here fixes whether it is on a
    ''' 0–100 or a 0–1 scale, so it keeps whatever scale the caller stores.
    ''' </summary>
    Private _Porcentaje_Copago As Double
    Private _ImprimeTicket As Boolean
    Private _SolicitaCopagoPV As Boolean
    Private _SolicitaAfiliado As Boolean
    ''' <summary>
    ''' Fecha_Inicia and Fecha_Finaliza are set independently. Nothing here keeps the start on or
    ''' before the end.
    ''' </summary>
    Private _Fecha_Inicia As Date
    Private _Fecha_Finaliza As Date
    Private _SolicitaCuotas As Boolean
    ''' <summary>
    ''' MontoMinimo and CantidadMaximaCuotas have no bound checks, so negative values are stored as
    ''' given.
    ''' </summary>
    Private _MontoMinimo As Double
    Private _CantidadMaximaCuotas As Integer
    Private _ValidaMaximoAfiliado As Boolean
    Private _PermiteExcederMontoMaximo As Boolean
    Private _RequiereArticulo As Boolean
    ''' <summary>
    ''' Fec_Actualizacion is declared DateTime while the range dates are Date. In VB these are the
    ''' same type, so all three are reset the same way below.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Private _Copago_Desc_Financiero As Boolean
    Private _Acumula_Monedero As Boolean
    ''' <summary>
    ''' Formula_Copago is an integer selector whose meaning lies outside this class. It is the one
    ''' numeric field that Initialize does not set to zero.
    ''' </summary>
    Private _Formula_Copago As Integer


    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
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
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property
    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property

    Public Property GrupoObs_Id() As Integer
        Get
            Return _GrupoObs_Id
        End Get
        Set(ByVal Value As Integer)
            _GrupoObs_Id = Value
        End Set
    End Property

    Public Property Porcentaje_Copago() As Double
        Get
            Return _Porcentaje_Copago
        End Get
        Set(ByVal Value As Double)
            _Porcentaje_Copago = Value
        End Set
    End Property

    Public Property ImprimeTicket() As Boolean
        Get
            Return _ImprimeTicket
        End Get
        Set(ByVal Value As Boolean)
            _ImprimeTicket = Value
        End Set
    End Property

    Public Property SolicitaCopagoPV() As Boolean
        Get
            Return _SolicitaCopagoPV
        End Get
        Set(ByVal Value As Boolean)
            _SolicitaCopagoPV = Value
        End Set
    End Property

    Public Property SolicitaAfiliado() As Boolean
        Get
            Return _SolicitaAfiliado
        End Get
        Set(ByVal Value As Boolean)
            _SolicitaAfiliado = Value
        End Set
    End Property

    Public Property Fecha_Inicia() As Date
        Get
            Return _Fecha_Inicia
        End Get
        Set(ByVal Value As Date)
            _Fecha_Inicia = Value
        End Set
    End Property

    Public Property Fecha_Finaliza() As Date
        Get
            Return _Fecha_Finaliza
        End Get
        Set(ByVal Value As Date)
            _Fecha_Finaliza = Value
        End Set
    End Property

    Public Property SolicitaCuotas() As Boolean
        Get
            Return _SolicitaCuotas
        End Get
        Set(ByVal Value As Boolean)
            _SolicitaCuotas = Value
        End Set
    End Property

    Public Property MontoMinimo() As Double
        Get
            Return _MontoMinimo
        End Get
        Set(ByVal Value As Double)
            _MontoMinimo = Value
        End Set
    End Property

    Public Property CantidadMaximaCuotas() As Integer
        Get
            Return _CantidadMaximaCuotas
        End Get
        Set(ByVal Value As Integer)
            _CantidadMaximaCuotas = Value
        End Set
    End Property

    Public Property ValidaMaximoAfiliado() As Boolean
        Get
            Return _ValidaMaximoAfiliado
        End Get
        Set(ByVal Value As Boolean)
            _ValidaMaximoAfiliado = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Property PermiteExcederMontoMaximo() As Boolean
        Get
            Return _PermiteExcederMontoMaximo
        End Get
        Set(ByVal Value As Boolean)
            _PermiteExcederMontoMaximo = Value
        End Set
    End Property

    Public Property RequiereArticulo() As Boolean
        Get
            Return _RequiereArticulo
        End Get
        Set(ByVal Value As Boolean)
            _RequiereArticulo = Value
        End Set
    End Property

    Public Property Copago_Desc_Financiero As Boolean
        Get
            Return _Copago_Desc_Financiero
        End Get
        Set(ByVal Value As Boolean)
            _Copago_Desc_Financiero = Value
        End Set
    End Property

    Public Property Acumula_Monedero As Boolean
        Get
            Return _Acumula_Monedero
        End Get
        Set(ByVal Value As Boolean)
            _Acumula_Monedero = Value
        End Set
    End Property

    Public Property Formula_Copago As Integer
        Get
            Return _Formula_Copago
        End Get
        Set(ByVal Value As Integer)
            _Formula_Copago = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the record so the instance can be reused. Afterwards Activo is the only Boolean set
    ''' to True, and Formula_Copago is the only non-zero number.
    ''' </summary>
    Public Sub Initialize()

        _Id = 0
        _Emp_Id = 0
        _Nombre = ""
        ' Activo starts True, so a reset agreement counts as active. An instance that was never
        ' initialized reads False here.
        _Activo = True
        _Usuario_Id = 0
        _GrupoObs_Id = 0
        _Porcentaje_Copago = 0
        _ImprimeTicket = False
        _SolicitaCopagoPV = False
        _SolicitaAfiliado = False
        _SolicitaCuotas = False
        _MontoMinimo = 0
        _CantidadMaximaCuotas = 0
        _ValidaMaximoAfiliado = False
        ' All three dates become 1 January 1900 through string conversion, which leaves the start
        ' and end dates equal after a reset.
        _Fecha_Inicia = "1900/01/01"
        _Fecha_Finaliza = "1900/01/01"
        _Fec_Actualizacion = "1900/01/01"
        _PermiteExcederMontoMaximo = False
        _RequiereArticulo = False
        _Copago_Desc_Financiero = False
        _Acumula_Monedero = False
        ' The formula code resets to 1, not 0. Code that treats 0 as "not chosen" will see a reset
        ' record as having a formula selected.
        _Formula_Copago = 1

    End Sub

End Class

End Namespace
