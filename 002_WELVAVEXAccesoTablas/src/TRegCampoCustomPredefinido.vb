' Holds one record of four integer keys, a name and a timestamp, with pass-through properties that
' check nothing. Initialize resets each field to 0, "" or 1900-01-01 so the object can be reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCampoCustomPredefinido
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Private _Tabla_Id As Integer
    Public Property Tabla_Id() As Integer
        Get
            Return Me._Tabla_Id
        End Get
        Set(ByVal value As Integer)
            Me._Tabla_Id = value
        End Set
    End Property
    Private _Campo_Id As Integer
    Public Property Campo_Id() As Integer
        Get
            Return Me._Campo_Id
        End Get
        Set(ByVal value As Integer)
            Me._Campo_Id = value
        End Set
    End Property
    ''' <summary>
    ''' Sits beside Emp_Id, Tabla_Id and Campo_Id as a fourth integer key; nothing in this class
    ''' ties it to the other three.
    ''' </summary>
    Private _Predefinido_Id As Integer
    Public Property Predefinido_Id() As Integer
        Get
            Return Me._Predefinido_Id
        End Get
        Set(ByVal value As Integer)
            Me._Predefinido_Id = value
        End Set
    End Property
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    
    Private _Fec_Actualizacion As DateTime
    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property
    ''' <summary>
    ''' Resets all six fields; before it runs, Nombre is Nothing and Fec_Actualizacion is
    ''' 0001-01-01.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Tabla_Id = 0
        Me._Campo_Id = 0
        Me._Predefinido_Id = 0
        Me._Nombre = ""
        ' The String is converted to a DateTime implicitly, so Option Strict must stay off; the
        ' value is midnight 1900-01-01.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
