' Holds one link from a volume promotion to a customer type: Emp_Id, the promotion key, an Integer
' customer type, an update stamp, a Consecutivo number and an Activo flag. The properties store
' values without checks, and Initialize resets all six fields.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Links a volume promotion to one customer type, with an Activo flag.
''' </summary>
Public Class TRegPromocionVolumenTipoCliente
   
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Private _Promocion_Id As Integer
    Public Property Promocion_Id() As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(ByVal Value As Integer)
            _Promocion_Id = Value
        End Set
    End Property

    Private _Tipo_Cliente As Integer
    Public Property Tipo_Cliente() As Integer
        Get
            Return _Tipo_Cliente
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Cliente = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Private _Consecutivo As Integer
    ''' <summary>
    ''' A plain Integer; nothing here assigns or increments it, so it stays 0 after Initialize until
    ''' a caller sets it.
    ''' </summary>
    Public Property Consecutivo() As Integer
        Get
            Return _Consecutivo
        End Get
        Set(ByVal Value As Integer)
            _Consecutivo = Value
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
    ''' Reset leaves Activo False, so the link is inactive until Activo is set.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Promocion_Id = 0
        _Tipo_Cliente = 0
        ' Assigns a String to a Date field, so this relies on VB's implicit String-to-Date
        ' conversion, which compiles only with Option Strict Off; the result is 1900-01-01
        ' midnight, as CDate("1900/01/01") gives in the other record classes.
        _Fec_Actualizacion = "1900/01/01"
        _Consecutivo = 0
        _Activo = False

    End Sub
End Class
End Namespace
