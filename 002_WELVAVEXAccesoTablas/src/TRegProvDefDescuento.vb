' Holds one supplier discount definition for a company: an Integer id, a name, two Boolean flags
' and an update date. Each property stores and returns its field directly. As a result, the two
' flags can be set in any combination, including both True or both False. Initialize puts the
' record back into a known state.
Namespace WELVAVEX.AccesoTablas
''' <summary>
''' Supplier discount definition with two flags, Aplica_Fecha and Aplica_Precio.
''' </summary>
Public Class TRegProvDefDescuento
    Private _Emp_Id As Integer
    Private _DefDesc_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' Set apart from Aplica_Precio; no code here keeps the two flags in step.
    ''' </summary>
    Private _Aplica_Fecha As Boolean
    ''' <summary>
    ''' False both on a new instance and after Initialize.
    ''' </summary>
    Private _Aplica_Precio As Boolean
    ''' <summary>
    ''' DateTime.MinValue on a new instance, which differs from the 1900-01-01 written by
    ''' Initialize.
    ''' </summary>
    Private _Fec_Actualizacion As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property DefDesc_Id() As Integer
        Get
            Return Me._DefDesc_Id
        End Get
        Set(ByVal value As Integer)
            Me._DefDesc_Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property

    Public Property Aplica_Fecha() As Boolean
        Get
            Return Me._Aplica_Fecha
        End Get
        Set(ByVal value As Boolean)
            Me._Aplica_Fecha = value
        End Set
    End Property

    Public Property Aplica_Precio() As Boolean
        Get
            Return Me._Aplica_Precio
        End Get
        Set(ByVal value As Boolean)
            Me._Aplica_Precio = value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualizacion = value
        End Set
    End Property

    ''' <summary>
    ''' Both flags reset to False and the update date to 1900-01-01; a new instance keeps Nombre as
    ''' Nothing until this runs.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._DefDesc_Id = 0
        Me._Nombre = ""
        Me._Aplica_Fecha = False
        Me._Aplica_Precio = False
        ' The text is converted to DateTime at run time, yielding 1900-01-01 00:00.
        Me._Fec_Actualizacion = "1900/01/01"
    End Sub
End Class
End Namespace
