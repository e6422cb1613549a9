' Holds one document-type record, made up of company and type keys, a name, a note, three flags
' and an update timestamp. Each property reads or writes its field directly with no checks.
' Initialize resets every field and sets the timestamp to 1 January 1900.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipoDocumento
    Private _Emp_Id As Integer
    Private _Tipo_Id As Integer
    Private _Nombre As String
    Private _Nota As String
    Private _Cliente_Frecuente As Boolean
    ''' <summary>
    ''' Backing field for the TipoDefault property, so the field name and property name differ.
    ''' </summary>
    Private _Default As Boolean
    Private _Permiso As Boolean
    ''' <summary>
    ''' _Fec_Actualizacion does not change when other properties are set, so callers must set it
    ''' themselves.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property


    Public Property Tipo_Id As Integer
        Get
            Return _Tipo_Id
        End Get
        Set(ByVal Value As Integer)
            _Tipo_Id = Value
        End Set
    End Property


    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property


    Public Property Nota As String
        Get
            Return _Nota
        End Get
        Set(ByVal Value As String)
            _Nota = Value
        End Set
    End Property


    Public Property Cliente_Frecuente As Boolean
        Get
            Return _Cliente_Frecuente
        End Get
        Set(ByVal Value As Boolean)
            _Cliente_Frecuente = Value
        End Set
    End Property


    ''' <summary>
    ''' Nothing here keeps only one type marked as the default. Several records can have TipoDefault
    ''' set to True at the same time.
    ''' </summary>
    Public Property TipoDefault As Boolean
        Get
            Return _Default
        End Get
        Set(ByVal Value As Boolean)
            _Default = Value
        End Set
    End Property


    Public Property Permiso As Boolean
        Get
            Return _Permiso
        End Get
        Set(ByVal Value As Boolean)
            _Permiso = Value
        End Set
    End Property


    Public Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets all eight fields so the instance can be reused. Strings become empty rather than
    ''' Nothing, and the flags become False.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Tipo_Id = 0
        _Nombre = ""
        _Nota = ""
        _Cliente_Frecuente = False
        _Default = False
        _Permiso = False
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub

End Class
End Namespace
