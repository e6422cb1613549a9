' Holds branch-level minimum and maximum settings keyed by Emp_Id and Suc_Id, using private fields
' behind pass-through properties. It mirrors TRegEmpresaMinMax but has no Dias field and stores
' Rotacion_Dias as Boolean. Initialize resets all eight fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSucursalMinMax
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _PV_Min As Double
    Private _PV_Max As Double
    ''' <summary>
    ''' As a Boolean, Rotacion_Dias can only be True or False. Copying the text version from the
    ''' company record needs a conversion, and text other than "True" or "False" makes that
    ''' conversion throw.
    ''' </summary>
    Private _Rotacion_Dias As Boolean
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
    Public Property Suc_Id As Integer
        Set(value As Integer)
            _Suc_Id = value
        End Set

        Get
            Return _Suc_Id
        End Get
    End Property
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
    Public Property Rotacion_Dias As Boolean
        Set(value As Boolean)
            _Rotacion_Dias = value
        End Set

        Get
            Return _Rotacion_Dias
        End Get
    End Property
    ''' <summary>
    ''' Nothing keeps Minimo at or below Maximo, or PV_Min at or below PV_Max. A pair such as 10 and
    ''' 5 is stored as given.
    ''' </summary>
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
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _PV_Min = 0
        _PV_Max = 0
        _Rotacion_Dias = False
        _Minimo = 0
        _Maximo = 0
        _Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
