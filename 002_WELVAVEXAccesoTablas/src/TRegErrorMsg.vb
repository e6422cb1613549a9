' Carries a message record made of a Long id, the message text, a date, and several Integer and
' String fields. Pass-through properties store each value as given. Initialize puts every field
' back to a known baseline, so an instance can be filled again with nothing left over from an
' earlier message.
Namespace WELVAVEX.AccesoTablas
Public Class TRegErrorMsg
    ''' <summary>
    ''' Long gives a 64-bit range, unlike the Integer fields below.
    ''' </summary>
    Private _Error_id As Long
    Private _MSG As String
    Private _Fecha As Date
    Private _Tipo As String
    Private _Modulo_id As Integer
    Private _Emp_id As Integer
    Private _Suc_id As Integer
    Private _Caja_id As Integer
    Private _Maquina As String

    Public Property Error_id As Long
        Get
            Return _Error_id
        End Get
        Set(value As Long)
            _Error_id = value
        End Set
    End Property

    ''' <summary>
    ''' No length limit is applied here; whatever text is assigned is kept whole.
    ''' </summary>
    Public Property MSG As String
        Get
            Return _MSG
        End Get
        Set(value As String)
            _MSG = value
        End Set
    End Property

    Public Property Fecha As Date
        Get
            Return _Fecha
        End Get
        Set(value As Date)
            _Fecha = value
        End Set
    End Property

    Public Property Tipo As String
        Get
            Return _Tipo
        End Get
        Set(value As String)
            _Tipo = value
        End Set
    End Property

    Public Property Modulo_id As Integer
        Get
            Return _Modulo_id
        End Get
        Set(value As Integer)
            _Modulo_id = value
        End Set
    End Property

    Public Property Emp_id As Integer
        Get
            Return _Emp_id
        End Get
        Set(value As Integer)
            _Emp_id = value
        End Set
    End Property

    Public Property Suc_id As Integer
        Get
            Return _Suc_id
        End Get
        Set(value As Integer)
            _Suc_id = value
        End Set
    End Property

    Public Property Caja_id As Integer
        Get
            Return _Caja_id
        End Get
        Set(value As Integer)
            _Caja_id = value
        End Set
    End Property

    Public Property Maquina As String
        Get
            Return _Maquina
        End Get
        Set(value As String)
            _Maquina = value
        End Set
    End Property

    ''' <summary>
    ''' Each of the nine fields is reset: numbers to 0, strings to empty text, and Fecha to 1
    ''' January 1900, which CDate parses from text.
    ''' </summary>
    Sub Initialize()
        _Error_id = 0
        _MSG = ""
        _Fecha = CDate("1900/01/01")
        _Tipo = ""
        _Modulo_id = 0
        _Emp_id = 0
        _Suc_id = 0
        _Caja_id = 0
        _Maquina = ""
    End Sub
End Class
End Namespace
