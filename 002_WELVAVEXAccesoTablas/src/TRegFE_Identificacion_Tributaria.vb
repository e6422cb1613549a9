' Holds one tax-identification record. It has the id and its type as text, a numeric format, a
' name, phone, email and address, an update timestamp, and the company and client ids it belongs
' to. Two auto-implemented properties, Actividad_Economica and EMail_CC, sit beside the
' field-backed ones. Initialize resets only the field-backed members.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFE_Identificacion_Tributaria
    ''' <summary>
    ''' Stored as text, so an identification with leading zeros or separators keeps them exactly as
    ''' given.
    ''' </summary>
    Private _Identificacion_Id As String
    Private _Formato As Integer
    Private _Nombre As String
    Private _Telefono As String
    Private _EMail As String
    Private _Direccion As String
    Private _Fec_Actualizacion As DateTime
    Private _Identificacion_Tipo As String

    Private _Emp_Id As Integer
    Private _Cliente_Id As Integer

    Public Property Identificacion_Id As String
        Get
            Return _Identificacion_Id
        End Get
        Set(value As String)
            _Identificacion_Id = value
        End Set
    End Property

    Public Property Formato As Integer
        Get
            Return _Formato
        End Get
        Set(value As Integer)
            _Formato = value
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

    Public Property Telefono As String
        Get
            Return _Telefono
        End Get
        Set(value As String)
            _Telefono = value
        End Set
    End Property

    Public Property EMail As String
        Get
            Return _EMail
        End Get
        Set(value As String)
            _EMail = value
        End Set
    End Property

    Public Property Direccion As String
        Get
            Return _Direccion
        End Get
        Set(value As String)
            _Direccion = value
        End Set
    End Property

    Public Property Fec_Actualizacion As DateTime
        Get
            Return _Fec_Actualizacion
        End Get
        Set(value As DateTime)
            _Fec_Actualizacion = value
        End Set
    End Property

    Public Property Identificacion_Tipo As String
        Get
            Return _Identificacion_Tipo
        End Get
        Set(value As String)
            _Identificacion_Tipo = value
        End Set
    End Property

    Public Property Emp_Id As Integer
        Get
            Return _Emp_Id
        End Get
        Set(value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Public Property Cliente_Id As Integer
        Get
            Return _Cliente_Id
        End Get
        Set(value As Integer)
            _Cliente_Id = value
        End Set
    End Property

    ''' <summary>
    ''' Formato starts at 1 and Identificacion_Tipo at "99" instead of zero or empty, so a reset
    ''' record already carries those two values. The other fields become empty, zero or the
    ''' timestamp parsed from the literal.
    ''' </summary>
    Public Sub Initialize()
        _Identificacion_Id = ""
        _Formato = 1
        _Nombre = ""
        _Telefono = ""
        _EMail = ""
        _Direccion = ""
        _Fec_Actualizacion = "1900/01/01"
        _Emp_Id = 0
        _Cliente_Id = 0
        _Identificacion_Tipo = "99"

    End Sub


    ' Members part 011 (TFE_Identificacion_Tributaria) reads and writes.
    Public Property Actividad_Economica As String
    ''' <summary>
    ''' Auto-implemented like Actividad_Economica. Initialize touches neither, so on a reused
    ''' instance both keep their earlier values.
    ''' </summary>
    Public Property EMail_CC As String
End Class
End Namespace
