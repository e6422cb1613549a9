' Holds the header of a stock count. It carries the company, branch and warehouse keys, two
' Integer type flags, start and count dates, status text, the applying user and date, and the
' entry and exit movement ids. It also carries a DataSet with the detail lines. Properties are
' plain pass-throughs, and Initialize returns every field to its empty value, including dropping
' the DataSet reference.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegConteoProducto

    'Declaraciones Locales
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Bodega_id As Integer
    Private _Tipo As Integer 'Se utiliza para diferenciar si es un conteo de producto en existencia o producto faltante y sobrante
    Private _Conteo_id As Integer
    Private _Fecha_Inicio As Date
    Private _Fecha As Date
    Private _Estado As String
    Private _Fecha_Aplica As Date
    Private _Usuario_Aplica As Integer
    ''' <summary>
    ''' _Mov_Id_Entrada and _Mov_Id_Salida are separate Integer ids, and 0 after Initialize is the
    ''' only empty marker the class gives them.
    ''' </summary>
    Private _Mov_Id_Entrada As Integer
    Private _Mov_Id_Salida As Integer
    ''' <summary>
    ''' _Detalle holds a reference to a DataSet. The setter stores that same object without copying
    ''' it, so changes made through Detalle are seen by every holder of the reference.
    ''' </summary>
    Private _Detalle As System.Data.DataSet
    Private _Tipo_TF As Integer  'Se utiliza para diferenciar si es un conteo de producto total o fraccionado
    'T= Total F= Fraccionado


    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property
    Public Property Suc_id() As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property
    Public Property Bodega_id() As Integer
        Get
            Return _Bodega_id
        End Get
        Set(value As Integer)
            _Bodega_id = value
        End Set
    End Property
    Public Property Tipo() As Integer
        Get
            Return _Tipo
        End Get
        Set(value As Integer)
            _Tipo = value
        End Set
    End Property
    Public Property Conteo_id() As Integer
        Get
            Return _Conteo_id
        End Get
        Set(value As Integer)
            _Conteo_id = value
        End Set
    End Property
    Public Property Fecha_Inicio() As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set(value As Date)
            _Fecha_Inicio = value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(value As String)
            _Estado = value
        End Set
    End Property
    Public Property Fecha_Aplica() As Date
        Get
            Return _Fecha_Aplica
        End Get
        Set(value As Date)
            _Fecha_Aplica = value
        End Set
    End Property
    Public Property Usuario_Aplica() As Integer
        Get
            Return _Usuario_Aplica
        End Get
        Set(value As Integer)
            _Usuario_Aplica = value
        End Set
    End Property
    Public Property Mov_Id_Entrada() As Integer
        Get
            Return _Mov_Id_Entrada
        End Get
        Set(value As Integer)
            _Mov_Id_Entrada = value
        End Set
    End Property
    Public Property Mov_Id_Salida() As Integer
        Get
            Return _Mov_Id_Salida
        End Get
        Set(value As Integer)
            _Mov_Id_Salida = value
        End Set
    End Property
    Public Property Detalle() As DataSet
        Get
            Return _Detalle
        End Get
        Set(value As DataSet)
            _Detalle = value
        End Set
    End Property
    Public Property Tipo_TF() As Integer
        Get
            Return _Tipo_TF
        End Get
        Set(value As Integer)
            _Tipo_TF = value
        End Set
    End Property
    ''' <summary>
    ''' Resets the keys and both type flags to 0, _Estado to an empty string, and the three dates to
    ''' 1 January 1900.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = Nothing
        _Suc_id = Nothing
        _Bodega_id = Nothing
        _Tipo = Nothing
        _Conteo_id = Nothing
        _Fecha_Inicio = CDate("1900/01/01")
        _Fecha = CDate("1900/01/01")
        _Estado = ""
        _Fecha_Aplica = CDate("1900/01/01")
        _Usuario_Aplica = Nothing
        _Mov_Id_Entrada = Nothing
        _Mov_Id_Salida = Nothing
        ' Setting _Detalle to Nothing only drops this record's reference. It does not clear or
        ' dispose the DataSet, which other holders may still use.
        _Detalle = Nothing
        _Tipo_TF = Nothing
    End Sub
End Class
End Namespace
