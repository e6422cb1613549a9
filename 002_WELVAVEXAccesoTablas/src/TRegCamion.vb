' Holds one record of three integer keys, a name, two Double measures and a timestamp, all exposed
' through pass-through properties with no checks. Initialize puts each field back to zero, "" or
' 1900-01-01 so the instance can be reused.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCamion
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property
    Private _Camion_Id As Integer
    Public Property Camion_Id() As Integer
        Get
            Return Me._Camion_Id
        End Get
        Set(ByVal value As Integer)
            Me._Camion_Id = value
        End Set
    End Property
    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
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
    ''' Peso_Maximo and Volumen take any Double, including zero or negative values; nothing here
    ''' compares a load against them.
    ''' </summary>
    Private _Peso_Maximo As Double
    Public Property Peso_Maximo() As Double
        Get
            Return Me._Peso_Maximo
        End Get
        Set(ByVal value As Double)
            Me._Peso_Maximo = value
        End Set
    End Property
    Private _Volumen As Double
    Public Property Volumen() As Double
        Get
            Return Me._Volumen
        End Get
        Set(ByVal value As Double)
            Me._Volumen = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at 0001-01-01 until Initialize sets it to 1900-01-01; the setter stores whatever
    ''' DateTime it is given.
    ''' </summary>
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
    ''' Must be called to get "" for Nombre; a new instance holds Nothing there until then.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Camion_Id = 0
        Me._Suc_Id = 0
        Me._Nombre = ""
        Me._Peso_Maximo = 0
        Me._Volumen = 0
        ' The String becomes a DateTime by implicit conversion, which needs Option Strict off; the
        ' value is midnight 1900-01-01.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
