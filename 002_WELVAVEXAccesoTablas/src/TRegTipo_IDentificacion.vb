' Holds a TRegTipo_Identificacion record: the code, its description, the update date, a format id,
' format text and the Tipo_Formato_Extranjero flag. Every public property starts with Tipo_, while
' most backing fields drop that prefix; for example, Tipo_Descripcion reads _Descripcion, so a
' search by field name can miss the property.
Namespace WELVAVEX.AccesoTablas
Public Class TRegTipo_Identificacion
    ''' <summary>
    ''' The code is a String, the same type as TipoIdentificacion in TRegReceptor, so the two
    ''' compare without conversion.
    ''' </summary>
    Private _Tipo_Identificacion As String
    Public Property Tipo_Identificacion() As String
        Get
            Return _Tipo_Identificacion
        End Get
        Set(ByVal value As String)
            _Tipo_Identificacion = value
        End Set
    End Property

    Private _Descripcion As String
    Public Property Tipo_Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Private _Fecha_Actualizacion As Date
    Public Property Tipo_Fecha_Actualizacion() As Date
        Get
            Return _Fecha_Actualizacion
        End Get
        Set(ByVal value As Date)
            _Fecha_Actualizacion = value
        End Set
    End Property

    Private _Tipo_Formato_id As Integer
    Public Property Tipo_Formato_id() As Integer
        Get
            Return _Tipo_Formato_id
        End Get
        Set(ByVal value As Integer)
            _Tipo_Formato_id = value
        End Set
    End Property

    Private _Formato_Dato As String
    Public Property Tipo_Formato_Dato() As String
        Get
            Return _Formato_Dato
        End Get
        Set(ByVal value As String)
            _Formato_Dato = value
        End Set
    End Property

    Private _Formato_Extranjero As Boolean
    Public Property Tipo_Formato_Extranjero() As Boolean
        Get
            Return _Formato_Extranjero
        End Get
        Set(ByVal value As Boolean)
            _Formato_Extranjero = value
        End Set
    End Property

    ''' <summary>
    ''' Blanks the strings, zeroes the format id, clears the flag and sets the date to January 1,
    ''' 1900; without this call the strings are Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Tipo_Identificacion = ""
        _Descripcion = ""
        _Fecha_Actualizacion = CDate("1900/01/01")
        _Tipo_Formato_id = 0
        _Formato_Dato = ""
        _Formato_Extranjero = False
    End Sub
End Class
End Namespace
