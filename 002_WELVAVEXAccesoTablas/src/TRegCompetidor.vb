' Holds one competitor row: company, competitor number, name, active flag and update timestamp,
' each behind a property over its private field. Initialize resets the numbers to 0, the name to
' empty, the flag to False and the timestamp to 1 January 1900, so the instance can be reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCompetidor

    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GENC380 Competidor ***
    '*************************************************************************************************

    '*************************************************************************************************
    '*** DEFINICION DE ATRIBUTOS                                                                     ***.
    '*************************************************************************************************

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Private _Comp_Id As Integer
    Public Property Comp_Id() As Integer
        Get
            Return Me._Comp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Comp_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Nombre is Nothing on a new instance until Initialize or a caller assigns it.
    ''' </summary>
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    Private _Activo As Boolean
    Public Property Activo() As String
        Get
            Return Me._Activo
        End Get
        Set(ByVal Value As String)
            Me._Activo = Value
        End Set
    End Property

    ''' <summary>
    ''' Without Initialize this holds DateTime.MinValue (year 1), not the 1900 blank date.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            Me._Fec_Actualizacion = Value
        End Set
    End Property
    Public Sub Initialize()
        _Emp_Id = 0
        _Comp_Id = 0
        _Nombre = ""
        _Activo = False
        ' The string literal is converted to a DateTime at run time, giving 1 January 1900.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
