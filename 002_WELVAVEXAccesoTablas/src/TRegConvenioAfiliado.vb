' Holds one affiliate of an agreement as a mutable record: the agreement it belongs to, name,
' identification, card number, a relationship code, an active flag, a maximum amount, a balance,
' and who changed it and when. Properties copy values straight to their fields, and Initialize
' resets all of them to an active, zero-limit entry.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegConvenioAfiliado

    Private _Id As Integer
    Private _Convenio_Id As Integer
    Private _Nombre As String
    Private _Identificacion As String
    ''' <summary>
    ''' NumeroCarne and Identificacion are Strings, so leading zeros and letters are kept exactly as
    ''' entered and are compared as text.
    ''' </summary>
    Private _NumeroCarne As String
    Private _ParentescoId As Integer
    Private _Activo As Boolean
    ''' <summary>
    ''' MontoMaximo and Saldo are separate Doubles. Nothing here keeps Saldo within zero and
    ''' MontoMaximo, or updates one when the other changes.
    ''' </summary>
    Private _MontoMaximo As Double
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As DateTime
    Private _Saldo As Double

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Convenio_Id() As Integer
        Get
            Return _Convenio_Id
        End Get
        Set(ByVal Value As Integer)
            _Convenio_Id = Value
        End Set
    End Property
    Public Property NumeroCarne() As String
        Get
            Return _NumeroCarne
        End Get
        Set(ByVal Value As String)
            _NumeroCarne = Value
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

    Public Property Identificacion() As String
        Get
            Return _Identificacion
        End Get
        Set(ByVal Value As String)
            _Identificacion = Value
        End Set
    End Property

    Public Property ParentescoId() As Integer
        Get
            Return _ParentescoId
        End Get
        Set(ByVal Value As Integer)
            _ParentescoId = Value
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

    Public Property MontoMaximo() As Double
        Get
            Return _MontoMaximo
        End Get
        Set(ByVal Value As Double)
            _MontoMaximo = Value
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

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    Public Property Saldo() As Double
        Get
            Return _Saldo
        End Get
        Set(ByVal Value As Double)
            _Saldo = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field so the instance can be reused for another affiliate.
    ''' </summary>
    Public Sub Initialize()

        _Id = 0
        _Convenio_Id = 0
        _Nombre = ""
        _Identificacion = ""
        _NumeroCarne = ""
        _ParentescoId = 0
        ' The affiliate starts active. An instance created without calling Initialize reads Activo
        ' as False instead.
        _Activo = True
        _MontoMaximo = 0
        _Usuario_Id = 0
        ' The literal is converted to the Date 1 January 1900, which differs from the type default
        ' of 1 January 0001.
        _Fec_Actualizacion = "1900/01/01"
        _Saldo = 0

    End Sub

End Class
End Namespace
