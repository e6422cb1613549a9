' Carries one video programme: ids and names for the programme and its video, a date range, a time
' window held in Date values, and seven Boolean day flags, Dia1 to Dia7. The properties only store
' values, so keeping the range, the window and the flags consistent is left to callers. Initialize
' sets ids to 0, names to empty, all four date and time values to 1 January 1900, and every flag
' to False.
Imports System.Data.SqlClient

Namespace WELVAVEX.AccesoTablas
Public Class TRegVideoPrograma

    Private _Emp_Id As Integer     ''int Not NULL,
    Private _Programa_Id As Integer     ''int Not NULL,
    Private _Programa_Nombre As String     ''varchar(50) Not NULL,
    ''' <summary>
    ''' _Video_Id is an Integer although the column note allows NULL, so a record with no video
    ''' still holds a number: 0 after Initialize.
    ''' </summary>
    Private _Video_Id As Integer     ''int NULL,
    Private _Video_Nombre As String     ''varchar(50) NULL,
    ''' <summary>
    ''' Nothing ties the two dates together, so a Fecha_Final earlier than Fecha_Inicio is stored as
    ''' given.
    ''' </summary>
    Private _Fecha_Inicio As Date     ''date Not NULL,
    Private _Fecha_Final As Date     ''date Not NULL,
    ''' <summary>
    ''' Hora_Inicio and Hora_Final are Dates, so each carries a date part as well. Comparing them as
    ''' whole Dates also compares that date part. For example, 08:00 on 1 January 1900 sorts before
    ''' 07:00 on 2 January 1900.
    ''' </summary>
    Private _Hora_Inicio As Date     ''time(7) Not NULL,
    Private _Hora_Final As Date     ''time(7) Not NULL,
    ''' <summary>
    ''' Dia1 to Dia7 are independent flags, and all False, as after Initialize, is accepted. Which
    ''' weekday each index maps to is not set in this class.
    ''' </summary>
    Private _Dia1 As Boolean     ''bit Not NULL,
    Private _Dia2 As Boolean     ''bit Not NULL,
    Private _Dia3 As Boolean     ''bit Not NULL,
    Private _Dia4 As Boolean     ''bit Not NULL,
    Private _Dia5 As Boolean     ''bit Not NULL,
    Private _Dia6 As Boolean     ''bit Not NULL,
    Private _Dia7 As Boolean     ''bit Not NULL,

    Public Property Emp_Id() As Integer     'int
        Get
            Emp_Id = _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Programa_Id() As Integer     'int
        Get
            Programa_Id = _Programa_Id
        End Get
        Set(ByVal value As Integer)
            _Programa_Id = value
        End Set
    End Property

    Public Property Programa_Nombre() As String     'varchar(50)
        Get
            Return _Programa_Nombre
        End Get
        Set(ByVal value As String)
            _Programa_Nombre = value
        End Set
    End Property
    Public Property Video_Id() As Integer     'int
        Get
            Return _Video_Id
        End Get
        Set(ByVal value As Integer)
            _Video_Id = value
        End Set
    End Property
    Public Property Video_Nombre() As String     'varchar(50)
        Get
            Return _Video_Nombre
        End Get
        Set(ByVal value As String)
            _Video_Nombre = value
        End Set
    End Property

    Public Property Fecha_Inicio() As Date     'date
        Get
            Return _Fecha_Inicio
        End Get
        Set(ByVal value As Date)
            _Fecha_Inicio = value
        End Set
    End Property

    Public Property Fecha_Final() As Date     'date
        Get
            Return _Fecha_Final
        End Get
        Set(ByVal value As Date)
            _Fecha_Final = value
        End Set
    End Property

    Public Property Hora_Inicio() As Date     'time(7)
        Get
            Return _Hora_Inicio
        End Get
        Set(ByVal value As Date)
            _Hora_Inicio = value
        End Set
    End Property

    Public Property Hora_Final() As Date     'time(7)
        Get
            Return _Hora_Final
        End Get
        Set(ByVal value As Date)
            _Hora_Final = value
        End Set
    End Property
    Public Property Dia1() As Boolean     'bit
        Get
            Return _Dia1
        End Get
        Set(ByVal value As Boolean)
            _Dia1 = value
        End Set
    End Property
    Public Property Dia2() As Boolean     'bit
        Get
            Return _Dia2
        End Get
        Set(ByVal value As Boolean)
            _Dia2 = value
        End Set
    End Property
    Public Property Dia3() As Boolean     'bit
        Get
            Return _Dia3
        End Get
        Set(ByVal value As Boolean)
            _Dia3 = value
        End Set
    End Property
    Public Property Dia4() As Boolean     'bit
        Get
            Return _Dia4
        End Get
        Set(ByVal value As Boolean)
            _Dia4 = value
        End Set
    End Property
    Public Property Dia5() As Boolean     'bit
        Get
            Return _Dia5
        End Get
        Set(ByVal value As Boolean)
            _Dia5 = value
        End Set
    End Property
    Public Property Dia6() As Boolean     'bit
        Get
            Return _Dia6
        End Get
        Set(ByVal value As Boolean)
            _Dia6 = value
        End Set
    End Property
    Public Property Dia7() As Boolean     'bit
        Get
            Return _Dia7
        End Get
        Set(ByVal value As Boolean)
            _Dia7 = value
        End Set
    End Property
    ''' <summary>
    ''' Resets every field. Before it runs, the names are Nothing and the four Date fields are 1
    ''' January 0001.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Programa_Id = 0
        _Programa_Nombre = ""
        _Video_Id = 0
        _Video_Nombre = ""
        _Fecha_Inicio = "1900/01/01"
        _Fecha_Final = "1900/01/01"
        ' Gets the same year-first string as the dates. After run-time conversion, which needs
        ' Option Strict Off, its time of day is midnight.
        _Hora_Inicio = "1900/01/01"
        _Hora_Final = "1900/01/01"
        _Dia1 = False
        _Dia2 = False
        _Dia3 = False
        _Dia4 = False
        _Dia5 = False
        _Dia6 = False
        _Dia7 = False
    End Sub
End Class
End Namespace
