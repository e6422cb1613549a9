' Holds one agent row as a plain in-memory record: fourteen private fields, each behind a
' read-write property that stores and returns the value unchanged, with no validation or change
' tracking. Initialize puts every field back to a neutral value, so one instance can be reused for
' another row. Until Initialize runs, the string fields hold Nothing and Actualizacion holds
' Date's default of 1 January 0001. A fresh instance read without calling Initialize therefore
' gives those values instead of empty strings and the 1900 date.
Namespace WELVAVEX.AccesoTablas
Public Class TRegAgente
    Private _Empresa As Long
    Private _ID As Long
    Private _Tipo As Long
    Private _Codigo As String
    Private _Nombre1 As String
    Private _Apellido1 As String
    Private _Apellido2 As String
    ''' <summary>
    ''' Nombre is stored apart from Nombre1, Apellido1 and Apellido2, and no property here builds it
    ''' from them. A caller that changes the name parts must also set Nombre if the two should
    ''' match.
    ''' </summary>
    Private _Nombre As String
    Private _Venta As Boolean
    Private _Cobro As Boolean
    Private _Moneda As Long
    Private _Comentario As String
    Private _PasaFacturas As Boolean
    Private _Actualizacion As Date

    Public Property Empresa As Long
        Set(value As Long)
            _Empresa = value
        End Set

        Get
            Return _Empresa
        End Get
    End Property
    Public Property ID As Long
        Set(value As Long)
            _ID = value
        End Set

        Get
            Return _ID
        End Get
    End Property
    Public Property Tipo As Long
        Set(value As Long)
            _Tipo = value
        End Set

        Get
            Return _Tipo
        End Get
    End Property
    Public Property Codigo As String
        Set(value As String)
            _Codigo = value
        End Set

        Get
            Return _Codigo
        End Get
    End Property
    Public Property Nombre1 As String
        Set(value As String)
            _Nombre1 = value
        End Set

        Get
            Return _Nombre1
        End Get
    End Property
    Public Property Apellido1 As String
        Set(value As String)
            _Apellido1 = value
        End Set

        Get
            Return _Apellido1
        End Get
    End Property
    Public Property Apellido2 As String
        Set(value As String)
            _Apellido2 = value
        End Set

        Get
            Return _Apellido2
        End Get
    End Property
    Public Property Nombre As String
        Set(value As String)
            _Nombre = value
        End Set

        Get
            Return _Nombre
        End Get
    End Property
    Public Property Venta As Boolean
        Set(value As Boolean)
            _Venta = value
        End Set

        Get
            Return _Venta
        End Get
    End Property
    Public Property Cobro As Boolean
        Set(value As Boolean)
            _Cobro = value
        End Set

        Get
            Return _Cobro
        End Get
    End Property
    Public Property Moneda As Long
        Set(value As Long)
            _Moneda = value
        End Set

        Get
            Return _Moneda
        End Get
    End Property
    Public Property Comentario As String
        Set(value As String)
            _Comentario = value
        End Set

        Get
            Return _Comentario
        End Get
    End Property
    Public Property PasaFacturas As Boolean
        Set(value As Boolean)
            _PasaFacturas = value
        End Set

        Get
            Return _PasaFacturas
        End Get
    End Property
    Public Property Actualizacion As Date
        Set(value As Date)
            _Actualizacion = value
        End Set

        Get
            Return _Actualizacion
        End Get
    End Property
    ''' <summary>
    ''' Sets every field, including the three Boolean flags. Those flags are given 0, which converts
    ''' implicitly to False.
    ''' </summary>
    Public Sub Initialize()
        _Empresa = 0
        _ID = 0
        _Tipo = 0
        _Codigo = ""
        _Nombre1 = ""
        _Apellido1 = ""
        _Apellido2 = ""
        _Nombre = ""
        _Venta = 0
        _Cobro = 0
        _Moneda = 0
        _Comentario = ""
        _PasaFacturas = 0
        ' CDate parses the year-first text into 1 January 1900, not the 1 January 0001 default
        ' that a never-initialized instance keeps.
        _Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
