' Holds a printer assigned to a branch of a company, with the printer's id, name and update time,
' as pass-through properties. Initialize resets all five fields.
Namespace WELVAVEX.AccesoTablas
Public Class TRegImpresor_PickinList

    Dim _Emp_Id As Integer                                 'Número de empresa al que pertenece este grupo
    Dim _Suc_Id As Integer
    Dim _Impresor_Id As Integer                            'Codigo del Impresor
    Dim _Nombre As String                                  'Nombre del Impresor
    Dim _Fec_Actualizacion As DateTime


    Public Property Emp_Id As Integer
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal Value As Integer)
            _Emp_Id = Value
        End Set
    End Property
    Public Property Suc_Id As Integer
        Get
            Suc_Id = _Suc_Id
        End Get
        Set(ByVal Value As Integer)
            _Suc_Id = Value
        End Set
    End Property
    Public Property Impresor_Id As Integer
        Get
            Impresor_Id = _Impresor_Id
        End Get
        Set(ByVal Value As Integer)
            _Impresor_Id = Value
        End Set
    End Property
    Public Property Nombre As String
        Get
            Nombre = _Nombre
        End Get
        Set(ByVal Value As String)
            _Nombre = Value
        End Set
    End Property
    Public Property Fec_Actualizacion As DateTime
        Get
            Fec_Actualizacion = _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' The update time is set from a String literal that converts to midnight on 1 January 1900,
    ''' the same empty date the other records here use.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Impresor_Id = 0
        _Nombre = ""
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
