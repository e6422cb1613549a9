' Holds one company record as private fields behind pass-through properties, so each getter
' returns exactly what its setter last stored. No property checks its input: negative ids, Nothing
' and empty strings are all kept as given. Initialize resets the sixteen backing fields, but the
' five auto-implemented properties at the end of the class lie outside that reset and keep
' whatever values they hold. A caller that reuses a record must set those five itself.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' Company record. On construction every field keeps its type default: the three integer ids
    ''' are 0 and every string is Nothing.
    ''' </summary>
    Public Class TRegEmpresa

        ''' <summary>
        ''' Emp_Id, Calendario_Id and Rol_Id are the record's three integer fields; each holds the
        ''' last number assigned, and 0 is both the construction default and the value Initialize
        ''' writes.
        ''' </summary>
        Private _Emp_Id As Integer
        Private _Calendario_Id As Integer
        ''' <summary>
        ''' These thirteen string fields have no length or format limit; whatever text a caller
        ''' assigns, Nothing included, is stored unchanged.
        ''' </summary>
        Private _Nombre As String
        Private _Cedula As String
        Private _Direccion As String
        Private _Email As String
        Private _Fax As String
        Private _Telefono As String
        Private _Site As String
        Private _Mision As String
        Private _Razon_Social As String
        Private _Nombre_Comercial As String
        Private _IVA_DL As String
        Private _Giro As String
        Private _Registro As String
        Private _Rol_Id As Integer

        ''' <summary>
        ''' Does not call Initialize. Code that expects "" rather than Nothing in the string
        ''' properties must call Initialize after New.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The setter stores Value directly, so an explicit 0 cannot be told apart from a field
        ''' that was never set or was reset by Initialize.
        ''' </summary>
        Property Emp_Id As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal Value As Integer)
                _Emp_Id = Value
            End Set
        End Property

        Property Calendario_Id As Integer
            Get
                Return _Calendario_Id
            End Get
            Set(ByVal Value As Integer)
                _Calendario_Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Like every string property here, this getter returns Nothing on a new record and ""
        ''' after Initialize, so a caller comparing with "" should allow for both.
        ''' </summary>
        Property Nombre As String
            Get
                Return _Nombre
            End Get
            Set(ByVal Value As String)
                _Nombre = Value
            End Set
        End Property

        Property Cedula As String
            Get
                Return _Cedula
            End Get
            Set(ByVal Value As String)
                _Cedula = Value
            End Set
        End Property

        Property Direccion As String
            Get
                Return _Direccion
            End Get
            Set(ByVal Value As String)
                _Direccion = Value
            End Set
        End Property

        Property Email As String
            Get
                Return _Email
            End Get
            Set(ByVal Value As String)
                _Email = Value
            End Set
        End Property

        Property Fax As String
            Get
                Return _Fax
            End Get
            Set(ByVal Value As String)
                _Fax = Value
            End Set
        End Property

        Property Telefono As String
            Get
                Return _Telefono
            End Get
            Set(ByVal Value As String)
                _Telefono = Value
            End Set
        End Property

        Property Site As String
            Get
                Return _Site
            End Get
            Set(ByVal Value As String)
                _Site = Value
            End Set
        End Property

        Property Mision As String
            Get
                Return _Mision
            End Get
            Set(ByVal Value As String)
                _Mision = Value
            End Set
        End Property

        Property Razon_Social As String
            Get
                Return _Razon_Social
            End Get
            Set(ByVal Value As String)
                _Razon_Social = Value
            End Set
        End Property

        Property Nombre_Comercial As String
            Get
                Return _Nombre_Comercial
            End Get
            Set(ByVal Value As String)
                _Nombre_Comercial = Value
            End Set
        End Property

        Property IVA_DL As String
            Get
                Return _IVA_DL
            End Get
            Set(ByVal Value As String)
                _IVA_DL = Value
            End Set
        End Property

        Property Giro As String
            Get
                Return _Giro
            End Get
            Set(ByVal Value As String)
                _Giro = Value
            End Set
        End Property

        Property Registro As String
            Get
                Return _Registro
            End Get
            Set(ByVal Value As String)
                _Registro = Value
            End Set
        End Property

        Property Rol_Id As Integer
            Get
                Return _Rol_Id
            End Get
            Set(ByVal Value As Integer)
                _Rol_Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Sets all sixteen fields: Emp_Id, Calendario_Id and Rol_Id to 0, and every string to "".
        ''' A reset record and a newly built one differ only in the strings, "" versus Nothing. That
        ''' matters to any check that tests for Nothing.
        ''' </summary>
        Public Sub Initialize()
            ' The method only writes fields and reads none, so it can be called at any time, and
            ' calling it repeatedly gives the same result.
            _Emp_Id = 0
            _Calendario_Id = 0
            _Nombre = ""
            _Cedula = ""
            _Direccion = ""
            _Email = ""
            _Fax = ""
            _Telefono = ""
            _Site = ""
            _Mision = ""
            _Razon_Social = ""
            _Nombre_Comercial = ""
            ' Registro is assigned before IVA_DL, unlike the declaration order; because each field
            ' gets a constant exactly once, the order has no effect.
            _Registro = ""
            _IVA_DL = ""
            _Giro = ""
            _Rol_Id = 0

        End Sub
    ' Members part 011 (TEmpresa) reads and writes.
    Public Property Emp_Actividad_Economica As String
    ''' <summary>
    ''' Initialize does not touch these five auto-implemented properties. On a new record the two
    ''' strings are Nothing and the three integers are 0, while after Initialize they keep their
    ''' earlier values: a record with Nivel1_Id = 4 still reports 4 once Initialize returns.
    ''' </summary>
    Public Property Emp_Codigo_Establecimiento_MH As String
    Public Property Emp_Tipo_Establecimiento As Integer
    Public Property Nivel1_Id As Integer
    Public Property Nivel2_Id As Integer
    End Class

End Namespace
