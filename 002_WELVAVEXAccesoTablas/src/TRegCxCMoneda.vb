' Holds one currency record as a flat set of read-write properties, each backed by a private field
' with no checks or conversion on get or set. The only behavior is Initialize, which gives every
' field a known empty value. Until Initialize runs, the strings are Nothing and Actualizacion is
' Date.MinValue, as with any newly created VB object.
Namespace WELVAVEX.AccesoTablas
Public Class TRegCxCMoneda
    Private _ID As Long
    Private _Empresa As Long
    Private _Nombre As String
    Private _Corto As String
    Private _Descripcion As String
    Private _Base As Boolean
    Private _Actualizacion As Date
    Private _Codigo As Integer
    Private _Empresas As Long
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(value As Long)
            _ID = value
        End Set
    End Property
    Public Property Empresa() As Long
        Get
            Return _Empresa
        End Get
        Set(value As Long)
            _Empresa = value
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
    Public Property Corto() As String
        Get
            Return _Corto
        End Get
        Set(value As String)
            _Corto = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(value As String)
            _Descripcion = value
        End Set
    End Property

    Public Property Base() As Boolean
        Get
            Return _Base
        End Get
        Set(value As Boolean)
            _Base = value
        End Set
    End Property
    Public Property Actualizacion() As Date
        Get
            Return _Actualizacion
        End Get
        Set(value As Date)
            _Actualizacion = value
        End Set
    End Property
    Public Property Codigo() As Integer
        Get
            Return _Codigo
        End Get
        Set(value As Integer)
            _Codigo = value
        End Set
    End Property
    Public Property Empresas() As Long
        Get
            Return _Empresas
        End Get
        Set(value As Long)
            _Empresas = value
        End Set
    End Property
    ''' <summary>
    ''' Resets the record to empty values instead of language defaults. Strings become "" so callers
    ''' can compare or concatenate without checking for Nothing, numbers become 0 and Base becomes
    ''' False. Call it after New and before reusing an instance for another record.
    ''' </summary>
    Public Sub Initialize()
        _ID = 0
        _Empresa = 0
        _Nombre = ""
        _Corto = ""
        _Descripcion = ""
        _Base = False
        ' VB converts the string literal to a Date at run time, giving 1 January 1900 as the
        ' placeholder for an update date that has not been set.
        _Actualizacion = "1900/01/01"
        _Codigo = 0
        _Empresas = 0
    End Sub
End Class
End Namespace
