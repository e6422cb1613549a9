' Stores one general promotion row: identifiers, a name, a whole-number price, a date range, a
' start and end time, and seven day flags. Each property passes its value straight to or from its
' field with no validation, so nothing here stops an end date before a start date or all seven
' flags being False. Initialize resets every field, giving all four Date fields the same
' 1900-01-01 value.
Namespace WELVAVEX.AccesoTablas
Public Class TRegPromocionGeneral
    Private _Emp_Id As Integer
    Private _Promocion_Id As Integer
    Private _Nombre As String
    ''' <summary>
    ''' An Integer holds whole values only. With Option Strict Off, a fractional source is rounded
    ''' on assignment using banker's rounding: 12.5 becomes 12 and 13.5 becomes 14.
    ''' </summary>
    Private _Precio As Integer
    Private _Fecha_Inicio As Date
    Private _Fecha_Final As Date
    ''' <summary>
    ''' Stored as a full Date, so a date part travels with the time, and code that needs only the
    ''' time of day must ignore it. After Initialize, both times are midnight of 1900-01-01.
    ''' </summary>
    Private _Hora_Inicio As Date
    Private _Hora_Final As Date
    ''' <summary>
    ''' Seven independent flags; nothing in this class links them to each other or to the
    ''' Fecha_Inicio to Fecha_Final range.
    ''' </summary>
    Private _Dia1 As Boolean
    Private _Dia2 As Boolean
    Private _Dia3 As Boolean
    Private _Dia4 As Boolean
    Private _Dia5 As Boolean
    Private _Dia6 As Boolean
    Private _Dia7 As Boolean

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Promocion_Id As Integer
        Get
            Return _Promocion_Id
        End Get
        Set(value As Integer)
            _Promocion_Id = value
        End Set
    End Property

    Public Property Nombre As String
        Get
            Return _Nombre
        End Get
        Set(value As String)
            _Nombre = value
        End Set
    End Property

    Public Property Precio As Integer
        Get
            Return _Precio
        End Get
        Set(value As Integer)
            _Precio = value
        End Set
    End Property

    Public Property Fecha_Inicio As Date
        Get
            Return _Fecha_Inicio
        End Get
        Set(value As Date)
            _Fecha_Inicio = value
        End Set
    End Property

    Public Property Fecha_Final As Date
        Get
            Return _Fecha_Final
        End Get
        Set(value As Date)
            _Fecha_Final = value
        End Set
    End Property

    Public Property Hora_Inicio As Date
        Get
            Return _Hora_Inicio
        End Get
        Set(value As Date)
            _Hora_Inicio = value
        End Set
    End Property

    Public Property Hora_Final As Date
        Get
            Return _Hora_Final
        End Get
        Set(value As Date)
            _Hora_Final = value
        End Set
    End Property

    Public Property Dia1 As Boolean
        Get
            Return _Dia1
        End Get
        Set(value As Boolean)
            _Dia1 = value
        End Set
    End Property

    Public Property Dia2 As Boolean
        Get
            Return _Dia2
        End Get
        Set(value As Boolean)
            _Dia2 = value
        End Set
    End Property

    Public Property Dia3 As Boolean
        Get
            Return _Dia3
        End Get
        Set(value As Boolean)
            _Dia3 = value
        End Set
    End Property

    Public Property Dia4 As Boolean
        Get
            Return _Dia4
        End Get
        Set(value As Boolean)
            _Dia4 = value
        End Set
    End Property

    Public Property Dia5 As Boolean
        Get
            Return _Dia5
        End Get
        Set(value As Boolean)
            _Dia5 = value
        End Set
    End Property

    Public Property Dia6 As Boolean
        Get
            Return _Dia6
        End Get
        Set(value As Boolean)
            _Dia6 = value
        End Set
    End Property

    Public Property Dia7 As Boolean
        Get
            Return _Dia7
        End Get
        Set(value As Boolean)
            _Dia7 = value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Promocion_Id = 0
        Me._Nombre = ""
        Me._Precio = 0
        ' All four Date fields get the same value through implicit String-to-Date conversion
        ' (Option Strict Off) rather than the #1/1/0001# default. Code that tests for a reset
        ' record therefore compares with 1900-01-01.
        Me._Fecha_Inicio = "1900/01/01"
        Me._Fecha_Final = "1900/01/01"
        Me._Hora_Inicio = "1900/01/01"
        Me._Hora_Final = "1900/01/01"
        Me._Dia1 = False
        Me._Dia2 = False
        Me._Dia3 = False
        Me._Dia4 = False
        Me._Dia5 = False
        Me._Dia6 = False
        Me._Dia7 = False
    End Sub
End Class
End Namespace
