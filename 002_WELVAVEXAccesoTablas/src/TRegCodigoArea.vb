' Holds one area-code row as a mutable record: company, code number, country name, default and
' active flags, and the time and user of the last change. Each property passes its value straight
' through to its field.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCodigoArea

    Private _Emp_Id As Integer
    Private _Codigo_Id As Integer
    Private _Codigo_Nombre_Pais As String
    Private _Codigo_Defecto As Boolean
    Private _Codigo_Activo As Boolean
    ''' <summary>
    ''' DateTime here is the same type as VB's Date, which the other records in this folder use.
    ''' </summary>
    Private _Codigo_Fecha_Actualizacion As DateTime
    Private _Codigo_Usuario_Modifica As Integer

    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Codigo_Id() As Integer
        Get
            Return _Codigo_Id
        End Get
        Set(ByVal Value As Integer)
            _Codigo_Id = Value
        End Set
    End Property

    Public Property Codigo_Nombre_Pais() As String
        Get
            Return _Codigo_Nombre_Pais
        End Get
        Set(ByVal Value As String)
            _Codigo_Nombre_Pais = Value
        End Set
    End Property

    ''' <summary>
    ''' Codigo_Defecto is stored per row. Nothing in this record keeps only one code marked as
    ''' default for a company.
    ''' </summary>
    Public Property Codigo_Defecto() As Boolean
        Get
            Return _Codigo_Defecto
        End Get
        Set(ByVal Value As Boolean)
            _Codigo_Defecto = Value
        End Set
    End Property

    Public Property Codigo_Activo() As Boolean
        Get
            Return _Codigo_Activo
        End Get
        Set(ByVal Value As Boolean)
            _Codigo_Activo = Value
        End Set
    End Property

    Public Property Codigo_Fecha_Actualizacion() As DateTime
        Get
            Return _Codigo_Fecha_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Codigo_Fecha_Actualizacion = Value
        End Set
    End Property

    Public Property Codigo_Usuario_Modifica() As Integer
        Get
            Return _Codigo_Usuario_Modifica
        End Get
        Set(ByVal Value As Integer)
            _Codigo_Usuario_Modifica = Value
        End Set
    End Property


    ''' <summary>
    ''' Resets the record for reuse. Until this method is called, the fields keep the language
    ''' defaults, including Nothing for the country name.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Codigo_Id = 0
        _Codigo_Nombre_Pais = String.Empty
        _Codigo_Defecto = False
        _Codigo_Activo = False
        ' Unlike the records that reset their dates to 1900/01/01, this one stores the current
        ' local time. Two resets therefore give different values, and a record reads as freshly
        ' updated right after Initialize.
        _Codigo_Fecha_Actualizacion = DateTime.Now()
        _Codigo_Usuario_Modifica = 0
    End Sub

End Class
End Namespace
