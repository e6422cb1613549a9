' Holds one workshop technician record: company, technician number, workshop, name, an integer
' status and an update date, all plain properties over private fields. Initialize zeroes the
' numbers, empties the name and sets the date to a fixed 1900 value converted from a string at run
' time.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTallerTecnico
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Tecnico_Id is Long here, while the technician fields in the comment and spare-part records
    ''' are Integer. Values above 2,147,483,647 would not fit there.
    ''' </summary>
    Private _Tecnico_Id As Long
    Public Property Tecnico_Id() As Long
        Get
            Return Me._Tecnico_Id
        End Get
        Set(ByVal Value As Long)
            Me._Tecnico_Id = Value
        End Set
    End Property

    Private _Taller_Id As Integer
    Public Property Taller_Id() As Integer
        Get
            Return Me._Taller_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Taller_Id = Value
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

    Private _Estado As Integer
    Public Property Estado() As Integer
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As Integer)
            Me._Estado = Value
        End Set
    End Property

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
        _Tecnico_Id = 0
        _Taller_Id = 0
        _Nombre = ""
        _Estado = 0
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
