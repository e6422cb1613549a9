' Stores two Integer values, a Long id, a description, a Boolean flag and three dates, each behind
' a plain property with no checks. Initialize sets its defaults with New Date(1900, 1, 1), which
' builds the date from numbers rather than parsing it from text.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNoticias

    Private _Emp_id As Integer
    Private _Suc_Id As Integer
    Private _Noticias_id As Long
    Private _Descripcion As String
    Private _Activo As Boolean
    ''' <summary>
    ''' Nothing here keeps Fecha_Inicial on or before Fecha_Final; any pair of dates is stored as
    ''' set.
    ''' </summary>
    Private _Fecha_Inicial As Date
    Private _Fecha_Final As Date
    Private _Ult_Actualizacion As Date
    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(ByVal Value As Integer)
            _Emp_id = Value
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

    Public Property Noticias_id() As Long
        Get
            Return _Noticias_id
        End Get
        Set(ByVal Value As Long)
            _Noticias_id = Value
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
    ''' <summary>
    ''' Activo is a plain flag; nothing in this class compares it with the three dates.
    ''' </summary>
    Public Property Activo() As Boolean
        Get
            Return _Activo
        End Get
        Set(ByVal Value As Boolean)
            _Activo = Value
        End Set
    End Property

    Public Property Fecha_Inicial() As Date
        Get
            Return _Fecha_Inicial
        End Get
        Set(ByVal Value As Date)
            _Fecha_Inicial = Value
        End Set
    End Property
    Public Property Fecha_Final() As Date
        Get
            Return _Fecha_Final
        End Get
        Set(ByVal Value As Date)
            _Fecha_Final = Value
        End Set
    End Property

    Public Property Ult_Actualizacion() As Date
        Get
            Return _Ult_Actualizacion
        End Get
        Set(ByVal Value As Date)
            _Ult_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses New Date(1900, 1, 1) for all three dates, which is the same day other records reach
    ''' through CDate. Activo is set to False, so a reset record has the flag off.
    ''' </summary>
    Sub Initialize()
        _Emp_id = 0
        _Noticias_id = 0
        _Descripcion = ""
        _Activo = False
        _Fecha_Inicial = New Date(1900, 1, 1)
        _Fecha_Final = New Date(1900, 1, 1)
        _Ult_Actualizacion = New Date(1900, 1, 1)
    End Sub
End Class
End Namespace
