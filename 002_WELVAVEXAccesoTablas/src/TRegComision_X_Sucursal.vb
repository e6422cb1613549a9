' Carries one record that ties a Comision to a Suc_Id with a Minimo–Maximo range and a Porcentaje.
' Every property stores its value unchanged. Initialize zeroes all numbers and sets the update
' date to 1 January 1900.
Imports System.Data.SqlClient
Namespace WELVAVEX.AccesoTablas
Public Class TRegComision_X_Sucursal

    Private _Emp_Id As Integer      ''int Not NULL,
    Private _Suc_Id As Integer      ''int Not NULL,
    Private _Comision_Id As Integer      ''int Not NULL,
    ''' <summary>
    ''' Minimo, Maximo and Porcentaje are Doubles stored as given. Nothing here requires Minimo not
    ''' to exceed Maximo or keeps Porcentaje within a range. Double values can carry binary
    ''' rounding: 0.1 + 0.2 gives 0.30000000000000004.
    ''' </summary>
    Private _Minimo As Double      ''float Not NULL,
    Private _Maximo As Double      ''float Not NULL,
    Private _Porcentaje As Double      ''float Not NULL,
    Private _Fec_Actualizacion As Date      ''datetime Not Null,

    Public Property Emp_Id() As Integer      'int
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer      'int
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Public Property Comision_Id() As Integer      'int
        Get
            Comision_Id = _Comision_Id
        End Get
        Set(ByVal value As Integer)
            _Comision_Id = value
        End Set
    End Property

    Public Property Minimo() As Double      'float
        Get
            Minimo = _Minimo
        End Get
        Set(ByVal value As Double)
            _Minimo = value
        End Set
    End Property
    Public Property Maximo() As Double      'float
        Get
            Maximo = _Maximo
        End Get
        Set(ByVal value As Double)
            _Maximo = value
        End Set
    End Property

    Public Property Porcentaje() As Double      'float
        Get
            Porcentaje = _Porcentaje
        End Get
        Set(ByVal value As Double)
            _Porcentaje = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date      'datetime
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves a zero-width range, with Minimo and Maximo both 0, and Porcentaje 0. A record that
    ''' has only been reset therefore holds no usable range.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Comision_Id = 0
        _Minimo = 0
        _Maximo = 0
        _Porcentaje = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
