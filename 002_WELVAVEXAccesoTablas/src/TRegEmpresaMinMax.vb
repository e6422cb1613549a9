' Holds company-wide minimum and maximum settings as private fields behind pass-through
' properties. Nothing checks that a minimum stays at or below its maximum. Initialize resets all
' eight fields, including Dias, which is declared after Fec_Actualizacion in the property list but
' reset with the other numbers.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEmpresaMinMax
    Private _Emp_Id As Integer
    Private _PV_Min As Double
    Private _PV_Max As Double
    Private _Dias As Integer
    ''' <summary>
    ''' Rotacion_Dias is text here, while TRegSucursalMinMax stores a field of the same name as
    ''' Boolean. Code that copies between the two records must convert between the types.
    ''' </summary>
    Private _Rotacion_Dias As String
    Private _Minimo As Double
    Private _Maximo As Double
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id As Integer
        Set(value As Integer)
            _Emp_Id = value
        End Set

        Get
            Return _Emp_Id
        End Get
    End Property
    ''' <summary>
    ''' PV_Min and PV_Max are separate from Minimo and Maximo, so setting one pair leaves the other
    ''' pair untouched.
    ''' </summary>
    Public Property PV_Min As Double
        Set(value As Double)
            _PV_Min = value
        End Set

        Get
            Return _PV_Min
        End Get
    End Property
    Public Property PV_Max As Double
        Set(value As Double)
            _PV_Max = value
        End Set

        Get
            Return _PV_Max
        End Get
    End Property
    Public Property Rotacion_Dias As String
        Set(value As String)
            _Rotacion_Dias = value
        End Set

        Get
            Return _Rotacion_Dias
        End Get
    End Property
    Public Property Minimo As Double
        Set(value As Double)
            _Minimo = value
        End Set

        Get
            Return _Minimo
        End Get
    End Property
    Public Property Maximo As Double
        Set(value As Double)
            _Maximo = value
        End Set

        Get
            Return _Maximo
        End Get
    End Property
    Public Property Fec_Actualizacion As Date
        Set(value As Date)
            _Fec_Actualizacion = value
        End Set

        Get
            Return _Fec_Actualizacion
        End Get
    End Property

    Public Property Dias As Integer
        Set(value As Integer)
            _Dias = value
        End Set

        Get
            Return _Dias
        End Get
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _PV_Min = 0
        _PV_Max = 0
        _Dias = 0
        _Rotacion_Dias = False
        _Minimo = 0
        _Maximo = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
