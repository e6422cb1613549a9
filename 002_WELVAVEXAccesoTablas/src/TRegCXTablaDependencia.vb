' Records one dependency of a table as data. It holds the database and table ids, the dependent
' table's name, key text and order, and a last-update timestamp. TRegCXTabla holds a list of these
' in Dependencias. Initialize clears every field, including BD_Id.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCXTablaDependencia
    Private _BD_Id As Integer
    Private _Tabla_Id As Integer
    Private _Tabla_Dep_Nombre As String
    Private _Tabla_Dep_LLave As String
    ''' <summary>
    ''' A plain integer. This class does not sort or renumber anything by it.
    ''' </summary>
    Private _Tabla_Dep_Orden As Integer
    Private _Fec_Ult_Actualizacion As DateTime
    Public Property BD_Id As Integer
        Get
            Return _BD_Id
        End Get
        Set(value As Integer)
            _BD_Id = value
        End Set
    End Property

    Public Property Tabla_Id As Integer
        Get
            Return _Tabla_Id
        End Get
        Set(value As Integer)
            _Tabla_Id = value
        End Set
    End Property

    Public Property Tabla_Dep_Nombre As String
        Get
            Return _Tabla_Dep_Nombre
        End Get
        Set(value As String)
            _Tabla_Dep_Nombre = value
        End Set
    End Property

    Public Property Tabla_Dep_LLave As String
        Get
            Return _Tabla_Dep_LLave
        End Get
        Set(value As String)
            _Tabla_Dep_LLave = value
        End Set
    End Property

    Public Property Tabla_Dep_Orden As Integer
        Get
            Return _Tabla_Dep_Orden
        End Get
        Set(value As Integer)
            _Tabla_Dep_Orden = value
        End Set
    End Property

    Public Property Fec_Ult_Actualizacion As DateTime
        Get
            Return _Fec_Ult_Actualizacion
        End Get
        Set(value As DateTime)
            _Fec_Ult_Actualizacion = value
        End Set
    End Property


    Public Sub Initialize()
        _BD_Id = 0
        _Tabla_Id = 0
        _Tabla_Dep_Nombre = ""
        _Tabla_Dep_LLave = ""
        _Tabla_Dep_Orden = 0
        ' Assigning Nothing to a DateTime gives the type's default, DateTime.MinValue, not a null.
        ' A reset record therefore reports DateTime.MinValue as its timestamp.
        _Fec_Ult_Actualizacion = Nothing
    End Sub

End Class
End Namespace
