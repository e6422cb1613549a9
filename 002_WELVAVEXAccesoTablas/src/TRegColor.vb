' Holds one color record as two integer ids, a name and an update Date; each property reads or
' writes its backing field directly, with no checks.
Namespace WELVAVEX.AccesoTablas
Public Class TRegColor
    Private _Emp_Id As Integer
    Private _Color_Id As Integer
    Private _Nombre As String
    Private _Fec_Actualizacion As Date

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    Public Property Color_Id() As Integer
        Get
            Return Me._Color_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Color_Id = Value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal Value As String)
            Me._Nombre = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As Date
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As Date)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    ''' <summary>
    ''' Resets the ids to 0, the name to an empty string and the date to 1 January 1900 rather than
    ''' the Date default of 1 January 0001. Until this runs on a new instance, Nombre returns
    ''' Nothing.
    ''' </summary>
    Sub Initialize()
        Me._Emp_Id = 0
        Me._Color_Id = 0
        Me._Nombre = ""
        Me._Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
