' Holds one record as plain read/write properties over private fields, with no validation or
' cross-checks between keys. Initialize is the only method and resets every field, so one instance
' can be cleared and refilled for the next record.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Ties a discount to one branch of a company through Emp_ID, Descuento_ID and Suc_ID, with an
''' Activo flag.
''' </summary>
Public Class TRegDescVenta_Sucursal

    'Declaraciones Locales
    Private _Emp_ID As Integer
    Private _Descuento_ID As Integer
    Private _Suc_ID As Integer
    Private _Activo As Boolean

    Public Property Emp_ID() As Integer
        Get
            Return (_Emp_ID)
        End Get
        Set(value As Integer)
            _Emp_ID = value
        End Set
    End Property
    Public Property Descuento_ID() As Integer
        Get
            Return (_Descuento_ID)
        End Get
        Set(value As Integer)
            _Descuento_ID = value
        End Set
    End Property
    Public Property Suc_ID() As Integer
        Get
            Return (_Suc_ID)
        End Get
        Set(value As Integer)
            _Suc_ID = value
        End Set
    End Property

    Public Property Activo() As Boolean
        Get
            Return (_Activo)
        End Get
        Set(value As Boolean)
            _Activo = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to Integer and Boolean fields stores their defaults, so afterwards all
    ''' three ids are 0 and Activo is False. A cleared record therefore looks the same as one whose
    ''' real ids are 0.
    ''' </summary>
    Public Sub Initialize()
        _Emp_ID = Nothing
        _Descuento_ID = Nothing
        _Suc_ID = Nothing
        _Activo = Nothing
    End Sub
End Class
End Namespace
