' Holds one TRegBitacoraInterfaz row: the Emp_Id, Suc_Id and Bodega_Id integers, a document type,
' a numeric id and a string reference, Descripcion, Estado and the update stamp. The properties
' are plain pass-throughs with no validation, so any value a caller assigns is kept as it is. On a
' new instance the string fields are Nothing until Initialize runs.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraInterfaz
    Private _Emp_Id As Integer
    Public Property Emp_Id() As Integer
        Get
            Return _Emp_Id
        End Get
        Set(ByVal value As Integer)
            _Emp_Id = value
        End Set
    End Property

    Private _Suc_Id As Integer
    Public Property Suc_Id() As Integer
        Get
            Return _Suc_Id
        End Get
        Set(ByVal value As Integer)
            _Suc_Id = value
        End Set
    End Property

    Private _Bodega_Id As Integer
    Public Property Bodega_Id() As Integer
        Get
            Return _Bodega_Id
        End Get
        Set(ByVal value As Integer)
            _Bodega_Id = value
        End Set
    End Property

    Private _Documento_Tipo As String
    Public Property Documento_Tipo() As String
        Get
            Return _Documento_Tipo
        End Get
        Set(ByVal value As String)
            _Documento_Tipo = value
        End Set
    End Property

    Private _Documento_Id As Integer
    Public Property Documento_Id() As Integer
        Get
            Return _Documento_Id
        End Get
        Set(ByVal value As Integer)
            _Documento_Id = value
        End Set
    End Property

    ''' <summary>
    ''' This is a String, unlike the Integer Documento_Id, so the reference can hold text that is
    ''' not a number.
    ''' </summary>
    Private _Documento_Id_Referencia As String
    Public Property Documento_Id_Referencia() As String
        Get
            Return _Documento_Id_Referencia
        End Get
        Set(ByVal value As String)
            _Documento_Id_Referencia = value
        End Set
    End Property

    Private _Descripcion As String
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    Private _Estado As String
    Public Property Estado() As String
        Get
            Return _Estado
        End Get
        Set(ByVal value As String)
            _Estado = value
        End Set
    End Property

    Private _Fecha_Actualiza As DateTime
    Public Property Fecha_Actualiza() As DateTime
        Get
            Return _Fecha_Actualiza
        End Get
        Set(ByVal value As DateTime)
            _Fecha_Actualiza = value
        End Set
    End Property

    Private _Usuario_Actualiza As Integer
    Public Property Usuario_Actualiza() As Integer
        Get
            Return _Usuario_Actualiza
        End Get
        Set(ByVal value As Integer)
            _Usuario_Actualiza = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every field to a fixed default. Call it on a new instance whenever readers expect
    ''' empty text instead of Nothing.
    ''' </summary>
    Public Sub Initialize()
        _Emp_Id = 0
        _Suc_Id = 0
        _Bodega_Id = 0
        _Documento_Tipo = ""
        _Documento_Id = 0
        _Documento_Id_Referencia = 0
        _Descripcion = ""
        ' Estado defaults to "NA" rather than to empty, so this field is never blank on an
        ' initialized record.
        _Estado = "NA"
        ' CDate parses the year-first text to January 1, 1900, instead of leaving the Date default
        ' of year 1.
        _Fecha_Actualiza = CDate("1900/01/01")
        _Usuario_Actualiza = 0
    End Sub
End Class
End Namespace
