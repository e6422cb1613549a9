' Two plain records sharing Emp_Id, Suc_Id, TipoGasto_Id and a Double MontoMaximo.
' TRegTipoGastoXSucursal adds TipoGasto_Nombre. TRegTipoGastoXSucursalAcumulado adds a Periodo
' text, a MontoAcumulado and a Fec_Actualizacion. Neither class computes or compares amounts;
' callers fill the properties and read them back unchanged. Neither declares a constructor, so
' fields hold language defaults (Nothing strings, Date.MinValue) until Initialize is called, which
' swaps in zeros, empty strings and 1 January 1900.
Imports WELVAVEX.AccesoDatos


Namespace WELVAVEX.AccesoTablas

    ''' <summary>
    ''' Properties pass values straight to their fields with no validation, so a negative or zero
    ''' maximum is stored as given.
    ''' </summary>
    Public Class TRegTipoGastoXSucursal
        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Suc_Id() As Integer
            Get
                Return _Suc_Id
            End Get
            Set(ByVal value As Integer)
                _Suc_Id = value
            End Set
        End Property
        Public Property TipoGasto_Id() As Integer
            Get
                Return _TipoGasto_Id
            End Get
            Set(ByVal value As Integer)
                _TipoGasto_Id = value
            End Set
        End Property
        ''' <summary>
        ''' MontoMaximo is a Double, so amounts are binary floating point and a value such as 0.1 is
        ''' held approximately.
        ''' </summary>
        Public Property MontoMaximo() As Double
            Get
                Return _MontoMaximo
            End Get
            Set(ByVal value As Double)
                _MontoMaximo = value
            End Set
        End Property
        Public Property TipoGasto_Nombre() As String
            Get
                Return _TipoGasto_Nombre
            End Get
            Set(ByVal value As String)
                _TipoGasto_Nombre = value
            End Set
        End Property

        Private _Emp_Id As Integer
        Private _Suc_Id As Integer
        Private _TipoGasto_Id As Integer
        Private _TipoGasto_Nombre As String
        Private _MontoMaximo As Double

        ''' <summary>
        ''' Resets every field, including TipoGasto_Nombre to an empty string rather than Nothing,
        ''' so code that concatenates or measures the name after Initialize does not meet a null
        ''' reference.
        ''' </summary>
        Public Sub Initialize()
            _Emp_Id = 0
            _Suc_Id = 0
            _TipoGasto_Id = 0
            _MontoMaximo = 0
            _TipoGasto_Nombre = ""
        End Sub

    End Class

    ''' <summary>
    ''' A separate class rather than a subclass of TRegTipoGastoXSucursal, so the shared fields are
    ''' declared twice and must be copied one by one; it has no TipoGasto_Nombre.
    ''' </summary>
    Public Class TRegTipoGastoXSucursalAcumulado
        Public Property Emp_id() As Integer
            Get
                Return _Emp_id
            End Get
            Set(ByVal value As Integer)
                _Emp_id = value
            End Set
        End Property
        Public Property TipoGasto_Id() As Integer
            Get
                Return _TipoGasto_Id
            End Get
            Set(ByVal value As Integer)
                _TipoGasto_Id = value
            End Set
        End Property
        Public Property Suc_Id() As Integer
            Get
                Return _Suc_Id
            End Get
            Set(ByVal value As Integer)
                _Suc_Id = value
            End Set
        End Property
        ''' <summary>
        ''' Periodo is free text; nothing here checks its format, and after Initialize it is an
        ''' empty string.
        ''' </summary>
        Public Property Periodo() As String
            Get
                Return _Periodo
            End Get
            Set(ByVal value As String)
                _Periodo = value
            End Set
        End Property
        Public Property MontoMaximo() As Double
            Get
                Return _MontoMaximo
            End Get
            Set(ByVal value As Double)
                _MontoMaximo = value
            End Set
        End Property
        ''' <summary>
        ''' MontoAcumulado and MontoMaximo are independent values; no code here keeps the
        ''' accumulated amount at or below the maximum.
        ''' </summary>
        Public Property MontoAcumulado() As Double
            Get
                Return _MontoAcumulado
            End Get
            Set(ByVal value As Double)
                _MontoAcumulado = value
            End Set
        End Property
        Public Property Fec_Actualizacion() As Date
            Get
                Return _Fec_Actualizacion
            End Get
            Set(ByVal value As Date)
                _Fec_Actualizacion = value
            End Set
        End Property

        Private _Emp_id As Integer
        Private _TipoGasto_Id As Integer
        Private _Suc_Id As Integer
        Private _Periodo As String
        Private _MontoMaximo As Double
        Private _MontoAcumulado As Double
        Private _Fec_Actualizacion As Date

        Public Sub Initialize()
            _Emp_id = 0
            _TipoGasto_Id = 0
            _Suc_Id = 0
            _Periodo = ""
            _MontoMaximo = 0
            _MontoAcumulado = 0
            ' Example: a fresh instance reads Fec_Actualizacion as 1 January 0001; after
            ' Initialize it reads 1 January 1900, so code testing for an unset date must know
            ' which of the two it will see.
            _Fec_Actualizacion = CDate("1900/01/01")
        End Sub

    End Class

End Namespace
