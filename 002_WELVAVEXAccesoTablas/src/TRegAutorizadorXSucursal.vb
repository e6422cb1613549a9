' Holds a record that ties an authorizer to a branch within a company. It keeps the numeric branch
' id, a branch code as text, the authorizer's name and an active flag. The properties are direct
' pass-throughs, and Initialize clears all six fields to 0, empty text or False.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAutorizadorXSucursal

    Dim _Emp_Id As Integer                              'Número de empresa al que pertenece esta factura
    Dim _Autorizador_Id As Integer                      'Numero consecutivo de la transacción
    Dim _Suc_id As Integer
    ''' <summary>
    ''' The branch is held both as the Integer Suc_id and as this text code; nothing in this class
    ''' keeps the two consistent, so callers must set both.
    ''' </summary>
    Dim _AxS_Sucursal_Codigo As String
    Dim _Autorizador_Nombre As String
    Dim _Autorizador_Activo As Boolean

    Public Property Emp_Id() As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Autorizador_Activo() As Boolean
        Get
            Autorizador_Activo = _Autorizador_Activo
        End Get
        Set(ByVal Value As Boolean)
            _Autorizador_Activo = Value
        End Set
    End Property

    Public Property Autorizador_Id() As Integer
        Get
            Autorizador_Id = _Autorizador_Id
        End Get
        Set(ByVal Value As Integer)
            _Autorizador_Id = Value
        End Set
    End Property

    Public Property Suc_id() As Integer
        Get
            Suc_id = _Suc_id
        End Get
        Set(ByVal Value As Integer)
            _Suc_id = Value
        End Set
    End Property

    Public Property AxS_Sucursal_Codigo() As String
        Get
            AxS_Sucursal_Codigo = _AxS_Sucursal_Codigo
        End Get
        Set(ByVal Value As String)
            _AxS_Sucursal_Codigo = Value
        End Set
    End Property

    Public Property Autorizador_Nombre() As String
        Get
            Autorizador_Nombre = _Autorizador_Nombre
        End Get
        Set(ByVal Value As String)
            _Autorizador_Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' After this call Autorizador_Activo is False, so a reused instance counts as inactive until a
    ''' caller sets it again.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Autorizador_Id = 0
        _Suc_id = 0
        _AxS_Sucursal_Codigo = ""
        _Autorizador_Nombre = ""
        _Autorizador_Activo = False
    End Sub
End Class
End Namespace
