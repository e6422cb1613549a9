' Extends the shape of TRegNivel2 with a third id and a third title, giving Emp_id, three level
' ids, a name and one title per level. Every property is a direct store and return with no checks.
' This class does not link the three levels to each other or to TRegNivel1 and TRegNivel2 objects,
' so the caller must keep matching ids and titles in step.
Namespace WELVAVEX.AccesoTablas
Public Class TRegNivel3
    ''' <summary>
    ''' The four ids are independent Integers. A value of 0 is both the language default and the
    ''' reset value, so a 0 in any level reads the same whether it was never set or was reset.
    ''' </summary>
    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nivel3_id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' The title of each level is stored here alongside Nombre, so one object carries every label
    ''' it needs without looking anything up.
    ''' </summary>
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String
    Private _Titulo_Nivel3 As String

    Public Property Emp_id() As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Nivel1_id() As Integer
        Get
            Return _Nivel1_id
        End Get
        Set(value As Integer)
            _Nivel1_id = value
        End Set
    End Property
    Public Property Nivel2_id() As Integer
        Get
            Return _Nivel2_id
        End Get
        Set(value As Integer)
            _Nivel2_id = value
        End Set
    End Property
    Public Property Nivel3_id() As Integer
        Get
            Return _Nivel3_id
        End Get
        Set(value As Integer)
            _Nivel3_id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Titulo_Nivel1() As String
        Get
            Return _Titulo_Nivel1
        End Get
        Set(value As String)
            _Titulo_Nivel1 = value
        End Set
    End Property

    Public Property Titulo_Nivel2() As String
        Get
            Return _Titulo_Nivel2
        End Get
        Set(value As String)
            _Titulo_Nivel2 = value
        End Set
    End Property

    Public Property Titulo_Nivel3() As String
        Get
            Return _Titulo_Nivel3
        End Get
        Set(value As String)
            _Titulo_Nivel3 = value
        End Set
    End Property

    ''' <summary>
    ''' Clears all eight fields, numbers to 0 and strings to "". Before this call the four strings
    ''' are Nothing, so code that calls string methods on them should run it first.
    ''' </summary>
    Public Sub Initialize()
        _Emp_id = 0
        _Nivel1_id = 0
        _Nivel2_id = 0
        _Nivel3_id = 0
        _Nombre = ""
        _Titulo_Nivel1 = ""
        _Titulo_Nivel2 = ""
        _Titulo_Nivel3 = ""
    End Sub
End Class
End Namespace
