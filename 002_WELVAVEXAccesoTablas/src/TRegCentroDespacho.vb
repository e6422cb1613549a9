' Holds one dispatch-centre row: company, branch, centre number, name, responsible person text and
' update date. All are pass-through properties. Initialize clears them and sets the date to 1
' January 1900.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCentroDespacho

    '*************************************************************************************************
    '*** DATOS GENERADOS PARA LA TABLA: GLBL014 ( CENTRO DE DESPACHO) ***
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

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Suc_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Centro_Id is a 64-bit Long here while TRegBitacoraImpresionMovil.Centro_Id is an Integer. A
    ''' value above 2147483647 fits this record but not that one.
    ''' </summary>
    Private _Centro_Id As Long
    Public Property Centro_Id() As Long
        Get
            Return Me._Centro_Id
        End Get
        Set(ByVal Value As Long)
            Me._Centro_Id = Value
        End Set
    End Property

    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    ''' <summary>
    ''' Responsable is free text, not a user number. Nothing links it to a user record.
    ''' </summary>
    Private _Responsable As String
    Public Property Responsable() As String
        Get
            Return Me._Responsable
        End Get
        Set(ByVal Value As String)
            Me._Responsable = Value
        End Set
    End Property

    Private _Fec_Actualizacion As Date
    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Centro_Id = 0
        _Nombre = ""
        _Responsable = ""
        ' CDate parses the literal at run time, so a reset record reads 1 January 1900.
        _Fec_Actualizacion = CDate("1900/01/01")

    End Sub

End Class
End Namespace
