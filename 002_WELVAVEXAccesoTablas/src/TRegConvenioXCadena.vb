' Links one agreement to a chain and a client as a mutable record, with its own id and the user
' and time of the last change. Initialize resets all six fields to zero or 1900/01/01.
Imports WELVAVEX.AccesoDatos
Namespace WELVAVEX.AccesoTablas
Public Class TRegConvenioXCadena

    Private _Id As Integer
    Private _Convenio_Id As Integer
    ''' <summary>
    ''' Cadena_Id and Cliente_Id are both stored. Nothing here requires one of them to be zero, so a
    ''' single row may carry both.
    ''' </summary>
    Private _Cadena_Id As Integer
    Private _Cliente_Id As Integer
    Private _Usuario_Id As Integer
    Private _Fec_Actualizacion As DateTime

    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal Value As Integer)
            _Id = Value
        End Set
    End Property
    Public Property Convenio_Id() As Integer
        Get
            Return _Convenio_Id
        End Get
        Set(ByVal Value As Integer)
            _Convenio_Id = Value
        End Set
    End Property
    Public Property Cadena_Id() As Integer
        Get
            Return _Cadena_Id
        End Get
        Set(ByVal Value As Integer)
            _Cadena_Id = Value
        End Set
    End Property

    Public Property Cliente_Id() As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(ByVal Value As Integer)
            _Cliente_Id = Value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return _Usuario_Id
        End Get
        Set(ByVal Value As Integer)
            _Usuario_Id = Value
        End Set
    End Property

    Public Property Fec_Actualizacion() As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(ByVal Value As DateTime)
            _Fec_Actualizacion = Value
        End Set
    End Property
    ''' <summary>
    ''' Resets the link for reuse. Until this is called, the date field holds 1 January 0001 instead
    ''' of the 1900 value set below.
    ''' </summary>
    Public Sub Initialize()

        _Id = 0
        _Convenio_Id = 0
        _Cadena_Id = 0
        _Cliente_Id = 0
        _Usuario_Id = 0
        ' The string literal is converted to the Date 1 January 1900, which only compiles with
        ' Option Strict Off.
        _Fec_Actualizacion = "1900/01/01"

    End Sub

End Class
End Namespace
