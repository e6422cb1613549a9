' Holds one packaging row for a company as a mutable record: code, description, a type code, an
' active flag, a free-text status, a sequence number, the branch it came from and an update time.
' Properties copy values straight through, and Initialize resets all nine fields to empty or zero,
' except that it marks the row as active.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegEmpaque

    Private _Emp_Id As Integer
    Private _Codigo As String
    Private _Descripcion As String
    ''' <summary>
    ''' Tipo is an integer code whose meaning is not defined in this class. Any value is accepted.
    ''' </summary>
    Private _Tipo As Integer
    Private _Activo As Boolean
    ''' <summary>
    ''' Estado is free text kept apart from the Activo flag. Nothing here keeps the two consistent
    ''' with each other.
    ''' </summary>
    Private _Estado As String
    Private _Consecutivo As Integer
    ''' <summary>
    ''' Suc_Id_Origen holds a branch id; after Initialize it is 0, which is a number like any other
    ''' to this class.
    ''' </summary>
    Private _Suc_Id_Origen As Integer
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property

    Public Property Suc_Id_Origen As Integer
        Get
            Return _Suc_Id_Origen
        End Get
        Set(value As Integer)
            _Suc_Id_Origen = value
        End Set
    End Property

    Public Property Consecutivo As Integer
        Get
            Return _Consecutivo
        End Get
        Set(value As Integer)
            _Consecutivo = value
        End Set
    End Property

    Public Property Codigo() As String
        Get
            Return _Codigo
        End Get
        Set(ByVal Value As String)
            _Codigo = Value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal Value As String)
            _Descripcion = Value
        End Set
    End Property

    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(ByVal Value As Integer)
            _Tipo = Value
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

    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal Value As String)
            _Estado = Value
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

    ''' <summary>
    ''' Resets the record for reuse, using String.Empty for the three text fields; that is the same
    ''' value as the "" used in the other records.
    ''' </summary>
    Public Sub Initialize()

        _Emp_Id = 0
        _Codigo = String.Empty
        _Descripcion = String.Empty
        _Tipo = 0
        ' The packaging row starts active. Before Initialize runs, Activo reads False.
        _Activo = True
        _Estado = String.Empty
        _Consecutivo = 0
        _Suc_Id_Origen = 0
        ' The literal becomes 1 January 1900 on assignment, not the DateTime default.
        _Fec_Actualizacion = "1900/01/01"
    End Sub

End Class
End Namespace
