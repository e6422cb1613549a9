' Combines four Integer ids with a name, a text value and a date, exposed through plain
' properties; Initialize clears them to 0, empty text and 1 January 1900.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedorAgenciaXSucursal

    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Prov_Id As Integer
    Private _Agencia_Id As Integer
    ''' <summary>
    ''' Stored beside Agencia_Id, but nothing here keeps the two in step; setting one leaves the
    ''' other untouched.
    ''' </summary>
    Private _Agencia_Nombre As String
    ''' <summary>
    ''' Dias_Compra is free text, and this class imposes no format on it, so splitting or parsing it
    ''' is left to the code that reads it.
    ''' </summary>
    Private _Dias_Compra As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Public Property Prov_Id() As Integer
        Get
            Return _Prov_Id
        End Get
        Set(ByVal Value As Integer)
            _Prov_Id = Value
        End Set
    End Property
    Public Property Agencia_Id() As Integer
        Get
            Return _Agencia_Id
        End Get
        Set(ByVal Value As Integer)
            _Agencia_Id = Value
        End Set
    End Property

    Public Property Agencia_Nombre() As String
        Get
            Return _Agencia_Nombre
        End Get
        Set(ByVal Value As String)
            _Agencia_Nombre = Value
        End Set
    End Property

    Public Property Dias_Compra() As String
        Get
            Return _Dias_Compra
        End Get
        Set(ByVal Value As String)
            _Dias_Compra = Value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all seven fields, including Agencia_Nombre, so nothing from an earlier record
    ''' remains.
    ''' </summary>
    Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Prov_Id = 0
        _Agencia_Id = 0
        _Agencia_Nombre = ""
        _Dias_Compra = ""
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
