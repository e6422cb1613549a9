' Holds one record of four integer identifiers (Emp_id and three level ids), a name and three
' title strings. Each property reads and writes its backing field directly, with no checks.
' Initialize returns all eight fields to zero or empty text, so a caller reusing an instance can
' call it before filling the record again.
Namespace WELVAVEX.AccesoTablas

Public Class TRegNivel3Dash
    Private _Emp_id As Integer
    Private _Nivel1_id As Integer
    Private _Nivel2_id As Integer
    Private _Nivel3_id As Integer
    Private _Nombre As String
    Private _Titulo_Nivel1 As String
    Private _Titulo_Nivel2 As String
    Private _Titulo_Nivel3 As String

    Property Emp_id As Integer
        Get
            Return _Emp_id
        End Get
        Set
            _Emp_id = Value
        End Set
    End Property

    Property Nivel1_id As Integer
        Get
            Return _Nivel1_id
        End Get
        Set
            _Nivel1_id = Value
        End Set
    End Property

    Property Nivel2_id As Integer
        Get
            Return _Nivel2_id
        End Get
        Set
            _Nivel2_id = Value
        End Set
    End Property

    Property Nivel3_id As Integer
        Get
            Return _Nivel3_id
        End Get
        Set
            _Nivel3_id = Value
        End Set
    End Property

    Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set
            _Nombre = Value
        End Set
    End Property

    Property Titulo_Nivel1 As String
        Get
            Return _Titulo_Nivel1
        End Get
        Set
            _Titulo_Nivel1 = Value
        End Set
    End Property

    Property Titulo_Nivel2 As String
        Get
            Return _Titulo_Nivel2
        End Get
        Set
            _Titulo_Nivel2 = Value
        End Set
    End Property

    Property Titulo_Nivel3 As String
        Get
            Return _Titulo_Nivel3
        End Get
        Set
            _Titulo_Nivel3 = Value
        End Set
    End Property

    ''' <summary>
    ''' The class declares no constructor, so a new instance holds Nothing in its four string
    ''' fields. This call sets them to "", after which the string properties never return Nothing
    ''' until a caller assigns it.
    ''' </summary>
    Sub Initialize()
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
