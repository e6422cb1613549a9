' Holds one entry with a sequence number, two type strings, role and user ids, a description, an
' entry date and the id of the recording user, as read-write properties over private fields, plus
' two auto-implemented string properties, Usuario_Nombre and Color_Etiqueta. Initialize blanks
' every field that has an explicit backing field and sets the date to 1900-01-01.
Namespace WELVAVEX.AccesoTablas
Public Class TRegSegBitacoraRolUsuario

    Private _Consecutivo As Int32
    Public Property Consecutivo() As Int32
        Get
            Return _Consecutivo
        End Get
        Set(value As Int32)
            _Consecutivo = value
        End Set
    End Property

    Private _Bit_Tipo As String
    Public Property Bit_Tipo() As String
        Get
            Return _Bit_Tipo
        End Get
        Set(value As String)
            _Bit_Tipo = value
        End Set
    End Property

    Private _Rol_Id As Int32
    Public Property Rol_Id() As Int32
        Get
            Return _Rol_Id
        End Get
        Set(value As Int32)
            _Rol_Id = value
        End Set
    End Property

    Private _Usuario_Id As Int32
    Public Property Usuario_Id() As Int32
        Get
            Return _Usuario_Id
        End Get
        Set(value As Int32)
            _Usuario_Id = value
        End Set
    End Property

    Private _Bit_Tipo_Cambio As String
    Public Property Bit_Tipo_Cambio() As String
        Get
            Return _Bit_Tipo_Cambio
        End Get
        Set(value As String)
            _Bit_Tipo_Cambio = value
        End Set
    End Property

    Private _Bit_Descripcion As String
    Public Property Bit_Descripcion() As String
        Get
            Return _Bit_Descripcion
        End Get
        Set(value As String)
            _Bit_Descripcion = value
        End Set
    End Property

    Private _Bit_Fecha_Ingreso As Date
    Public Property Bit_Fecha_Ingreso() As Date
        Get
            Return _Bit_Fecha_Ingreso
        End Get
        Set(value As Date)
            _Bit_Fecha_Ingreso = value
        End Set
    End Property

    Private _Bit_Usuario_Id As Int32
    Public Property Bit_Usuario_Id() As Int32
        Get
            Return _Bit_Usuario_Id
        End Get
        Set(value As Int32)
            _Bit_Usuario_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented, so each has a hidden backing field and no custom getter or setter; both
    ''' start as Nothing on a new instance.
    ''' </summary>
    Public Property Usuario_Nombre As String
    Public Property Color_Etiqueta As String

    ''' <summary>
    ''' Assigns through the properties, whose setters only store the value, so the order of these
    ''' assignments does not matter.
    ''' </summary>
    Public Sub Initialize()

        Consecutivo = 0
        Bit_Descripcion = ""
        ' Written with dashes where the other records use slashes; both literals convert to the
        ' same Date, midnight on 1 January 1900.
        Bit_Fecha_Ingreso = "1900-01-01"
        Bit_Tipo = ""
        Bit_Tipo_Cambio = ""
        Bit_Usuario_Id = 0

        Rol_Id = 0
        Usuario_Id = 0

    End Sub


End Class
End Namespace
