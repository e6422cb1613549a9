' Holds one record of seven fields plus ValidarAPI, each read and written through a property that
' stores the value unchanged. Initialize resets the seven backing fields to zero, empty text,
' False and the 1900 date, but leaves ValidarAPI as it is.
Namespace WELVAVEX.AccesoTablas
Public Class TRegFormatoIdentificacion
    Private _Emp_Id As Integer
    Private _Id As Integer
    Private _Nombre As String
    Private _Codigo_Interfaz As String
    Private _Dato As String
    Private _Extranjero As Boolean
    Private _Fec_Actualiza As DateTime

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Integer)
            Me._Id = value
        End Set
    End Property

    Public Property Nombre() As String
        Get
            Return Me._Nombre
        End Get
        Set(ByVal value As String)
            Me._Nombre = value
        End Set
    End Property

    ''' <summary>
    ''' The public name CodigoInterfaz differs from its backing field _Codigo_Interfaz, so anything
    ''' that maps members by name sees CodigoInterfaz, not the underscore form.
    ''' </summary>
    Public Property CodigoInterfaz() As String
        Get
            Return Me._Codigo_Interfaz
        End Get
        Set(ByVal value As String)
            Me._Codigo_Interfaz = value
        End Set
    End Property

    Public Property Dato() As String
        Get
            Return Me._Dato
        End Get
        Set(ByVal value As String)
            Me._Dato = value
        End Set
    End Property

    Public Property Extranjero() As Boolean
        Get
            Return Me._Extranjero
        End Get
        Set(ByVal value As Boolean)
            Me._Extranjero = value
        End Set
    End Property

    Public Property Fec_Actualiza() As DateTime
        Get
            Return Me._Fec_Actualiza
        End Get
        Set(ByVal value As DateTime)
            Me._Fec_Actualiza = value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Id = 0
        Me._Nombre = ""
        Me._Codigo_Interfaz = ""
        Me._Dato = ""
        Me._Extranjero = False
        ' The same implicit string-to-DateTime conversion as in the log record; Fec_Actualiza
        ' holds DateTime.MinValue until Initialize sets it to 1 January 1900.
        Me._Fec_Actualiza = "1900/01/01"
    End Sub
    ' Members part 011 (TFormatoIdentificacion) reads and writes.
    Public Property ValidarAPI As Boolean
End Class
End Namespace
