' Holds one record of three integer keys, a name, an integer Tipo and a timestamp, each behind a
' pass-through property. Initialize resets them all to 0, "" or 1900-01-01 for reuse.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCampoCustom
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
    Private _Nombre As String
    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property
    ''' <summary>
    ''' Tipo is a bare Integer with no enumeration or range check, so any number is stored as given.
    ''' </summary>
    Private _Tipo As Integer
    Public Property Tipo() As Integer
        Get
            Return Me._Tipo
        End Get
        Set(ByVal value As Integer)
            Me._Tipo = value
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
    ''' Resets all six fields; a new instance has Nothing in Nombre and 0001-01-01 in
    ''' Fec_Actualizacion until this runs.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Tabla_Id = 0
        Me._Campo_Id = 0
        Me._Nombre = ""
        Me._Tipo = 0
        ' Implicit String-to-DateTime conversion, valid only with Option Strict off; the result is
        ' midnight 1900-01-01.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
