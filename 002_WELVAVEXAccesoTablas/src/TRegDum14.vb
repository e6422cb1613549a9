' Holds one row pairing an item id with a Dum_Id code, an Integer quantity and an update date.
' Properties store and return their fields unchanged, and Initialize resets them.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegDum14

    'Declaraciones tabla tbDum14
    Private _Emp_Id As Integer
    Private _Articulo_Id As String
    Private _Dum_Id As String
    ''' <summary>
    ''' _Cantidad is an Integer here, unlike the Double quantity in TRegComposicion, so this record
    ''' holds whole numbers only.
    ''' </summary>
    Private _Cantidad As Integer
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return (_Emp_Id)
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return (_Articulo_Id)
        End Get
        Set(value As String)
            _Articulo_Id = value
        End Set
    End Property
    Public Property Dum_Id() As String
        Get
            Return (_Dum_Id)
        End Get
        Set(value As String)
            _Dum_Id = value
        End Set
    End Property
    Public Property Cantidad() As Integer
        Get
            Return (_Cantidad)
        End Get
        Set(value As Integer)
            _Cantidad = value
        End Set
    End Property
    Public Property Fec_Actualizacion() As Date
        Get
            Return (_Fec_Actualizacion)
        End Get
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike TRegComposicion, which stamps Now on reset, this reset uses the fixed 1 January 1900
    ''' marker for _Fec_Actualizacion.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = Nothing
        _Articulo_Id = ""
        _Dum_Id = ""
        _Cantidad = Nothing
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
