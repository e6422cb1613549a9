' Stores one GLN record of a company: a string identifier, three integer level identifiers and a
' description, each behind a property that stores the value as given. Initialize clears them to
' zeros and empty strings and sets the update date to a fixed 1900 value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegGLN
    Private _Emp_Id As Integer
    Private _GLN_Id As String
    Private _Nivel1_Id As Integer
    Private _Nivel2_Id As Integer
    Private _Nivel3_Id As Integer
    Private _Descripcion As String
    Private _Fec_Actualizacion As Date


    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' GLN_Id is a String, so identifiers keep any leading zeros and are compared as text rather
    ''' than as numbers.
    ''' </summary>
    Public Property GLN_Id() As String
        Get
            Return Me._GLN_Id
        End Get
        Set(ByVal Value As String)
            Me._GLN_Id = Value
        End Set
    End Property

    Public Property Nivel1_Id() As Integer
        Get
            Return Me._Nivel1_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nivel1_Id = Value
        End Set
    End Property

    Public Property Nivel2_Id() As Integer
        Get
            Return Me._Nivel2_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nivel2_Id = Value
        End Set
    End Property

    Public Property Nivel3_Id() As Integer
        Get
            Return Me._Nivel3_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Nivel3_Id = Value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal Value As String)
            Me._Descripcion = Value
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


    Public Sub Initialize()
        _Emp_Id = 0
        _GLN_Id = ""
        _Nivel1_Id = 0
        _Nivel2_Id = 0
        _Nivel3_Id = 0
        _Descripcion = ""
        ' The literal string becomes a Date through implicit conversion at run time, which
        ' compiles only with Option Strict Off.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
