Namespace WELVAVEX.AccesoTablas
Public Class TRegDemanda

    ''' <summary>
    ''' The demand id is Long, so it can exceed the Integer range used for the company and branch
    ''' ids.
    ''' </summary>
    Private _Demanda_Id As Long
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Articulo_Id As String
    Private _Cantidad As Double
    Private _Fecha As Date
    ''' <summary>
    ''' The user is kept as text here, whereas the other records store user ids as Integer.
    ''' </summary>
    Private _Usuario As String

    Public Property Demanda_Id() As Long
        Get
            Return Me._Demanda_Id
        End Get
        Set(ByVal value As Long)
            Me._Demanda_Id = value
        End Set
    End Property

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property
    Public Property Cantidad() As Double
        Get
            Return Me._Cantidad
        End Get
        Set(ByVal Value As Double)
            Me._Cantidad = Value
        End Set
    End Property
    Public Property Fecha() As Date
        Get
            Return Me._Fecha
        End Get
        Set(ByVal Value As Date)
            Me._Fecha = Value
        End Set
    End Property
    Public Property Usuario() As String
        Get
            Return Me._Usuario
        End Get
        Set(ByVal Value As String)
            Me._Usuario = Value
        End Set
    End Property
    Public Sub Initialize()

        Me._Demanda_Id = 0
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Articulo_Id = ""
        Me._Cantidad = 0.0
        ' The date is built from numeric year, month and day, so this baseline involves no string
        ' parsing.
        Me._Fecha = New Date(1900, 1, 1)
        Me._Usuario = ""

    End Sub

End Class
End Namespace
