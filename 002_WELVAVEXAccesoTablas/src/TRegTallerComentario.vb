' Represents one comment attached to a workshop repair. It is keyed by company, workshop, repair
' and comment numbers, and carries the branch, user and technician involved, a state, a date, the
' text and an importance level. Every property wraps its private field directly with no checks.
' Initialize zeroes the numbers, empties the text and gives both dates a fixed 1900 value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTallerComentario

    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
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

    ''' <summary>
    ''' Reparacion_Id is Long while the other identifiers here are Integer. Copying it into an
    ''' Integer elsewhere overflows for values above 2,147,483,647.
    ''' </summary>
    Private _Reparacion_Id As Long
    Public Property Reparacion_Id() As Long
        Get
            Return Me._Reparacion_Id
        End Get
        Set(ByVal Value As Long)
            Me._Reparacion_Id = Value
        End Set
    End Property

    Private _Comentario_Id As Integer
    Public Property Comentario_Id() As Integer
        Get
            Return Me._Comentario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Comentario_Id = Value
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

    Private _Usuario_Id As Integer
    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Usuario_Id = Value
        End Set
    End Property

    Private _Tecnico_Id As Integer
    Public Property Tecnico_Id() As Integer
        Get
            Return Me._Tecnico_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Tecnico_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' Estado and Importancia are bare Integers with no range enforced, so any value, including a
    ''' negative one, is accepted.
    ''' </summary>
    Private _Estado As Integer
    Public Property Estado() As Integer
        Get
            Return Me._Estado
        End Get
        Set(ByVal Value As Integer)
            Me._Estado = Value
        End Set
    End Property

    Private _Fecha As DateTime
    Public Property Fecha() As DateTime
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Value As DateTime)
            Me._Fecha = Value
        End Set
    End Property

    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal Value As String)
            Me._Descripcion = Value
        End Set
    End Property

    Private _Importancia As Integer
    Public Property Importancia() As Integer
        Get
            Return Me._Importancia
        End Get
        Set(ByVal Value As Integer)
            Me._Importancia = Value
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

    ''' <summary>
    ''' Initialize assigns every field, so calling it on a used instance fully resets it.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Taller_Id = 0
        _Reparacion_Id = 0
        _Comentario_Id = 0
        _Suc_Id = 0
        _Usuario_Id = 0
        _Tecnico_Id = 0
        _Estado = 0
        ' The date literal #1/1/1900# is fixed at compile time. It is always read as
        ' month/day/year, whatever the machine's culture.
        _Fecha = #1/1/1900#
        _Descripcion = ""
        _Importancia = 0
        ' Here the date comes from a string converted at run time instead of a literal, which
        ' needs Option Strict Off.
        _Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
