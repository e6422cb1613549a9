' Holds one log record as plain state: each private field is read and written only through its
' matching property, with no checks or conversions, and Initialize puts all fourteen backing
' fields back to fixed defaults. The auto-properties at the end sit outside that reset, so a
' record reused after Initialize keeps whatever values they held. A new instance that skips
' Initialize has Nothing in its string fields and DateTime.MinValue in Fecha, so callers that
' expect empty text and the 1900 date must call Initialize first.
Namespace WELVAVEX.AccesoTablas
Public Class TRegBitacoraGeneral
    Private _Emp_Id As Integer
    Private _Suc_Id As Integer
    Private _Bodega_Id As Integer
    Private _Caja_Id As Integer
    Private _TipoDoc_Id As Integer
    ''' <summary>
    ''' Documento_Id is the only 64-bit identifier here, while the other ids are Integer, so a
    ''' document number above 2,147,483,647 fits this field but would overflow if copied into one of
    ''' them.
    ''' </summary>
    Private _Documento_Id As Int64
    Private _Usuario_Id As Integer
    Private _Articulo_Id As String
    Private _Tipo As String
    Private _Fecha As DateTime
    Private _Dato1 As String
    Private _Dato2 As String
    Private _Dato3 As String
    Private _Sincroniza As Boolean

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Suc_Id() As Integer
        Get
            Return Me._Suc_Id
        End Get
        Set(ByVal value As Integer)
            Me._Suc_Id = value
        End Set
    End Property

    Public Property Bodega_Id() As Integer
        Get
            Return Me._Bodega_Id
        End Get
        Set(ByVal value As Integer)
            Me._Bodega_Id = value
        End Set
    End Property

    Public Property Caja_Id() As Integer
        Get
            Return Me._Caja_Id
        End Get
        Set(ByVal value As Integer)
            Me._Caja_Id = value
        End Set
    End Property

    Public Property TipoDoc_Id() As Integer
        Get
            Return Me._TipoDoc_Id
        End Get
        Set(ByVal value As Integer)
            Me._TipoDoc_Id = value
        End Set
    End Property

    Public Property Documento_Id() As Int64
        Get
            Return Me._Documento_Id
        End Get
        Set(ByVal value As Int64)
            Me._Documento_Id = value
        End Set
    End Property

    Public Property Usuario_Id() As Integer
        Get
            Return Me._Usuario_Id
        End Get
        Set(ByVal value As Integer)
            Me._Usuario_Id = value
        End Set
    End Property

    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal value As String)
            Me._Articulo_Id = value
        End Set
    End Property

    Public Property Tipo() As String
        Get
            Return Me._Tipo
        End Get
        Set(ByVal value As String)
            Me._Tipo = value
        End Set
    End Property

    Public Property Fecha() As DateTime
        Get
            Return Me._Fecha
        End Get
        Set(ByVal value As DateTime)
            Me._Fecha = value
        End Set
    End Property

    Public Property Dato1() As String
        Get
            Return Me._Dato1
        End Get
        Set(ByVal value As String)
            Me._Dato1 = value
        End Set
    End Property

    Public Property Dato2() As String
        Get
            Return Me._Dato2
        End Get
        Set(ByVal value As String)
            Me._Dato2 = value
        End Set
    End Property

    Public Property Dato3() As String
        Get
            Return Me._Dato3
        End Get
        Set(ByVal value As String)
            Me._Dato3 = value
        End Set
    End Property

    Public Property Sincroniza() As Boolean
        Get
            Return Me._Sincroniza
        End Get
        Set(ByVal value As Boolean)
            Me._Sincroniza = value
        End Set
    End Property

    ''' <summary>
    ''' Resets every backing field to zero, empty text, False or the 1900 date; calling it before
    ''' filling a record keeps unset fields from reaching callers as Nothing.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Suc_Id = 0
        Me._Bodega_Id = 0
        Me._Caja_Id = 0
        Me._TipoDoc_Id = 0
        Me._Documento_Id = 0
        Me._Usuario_Id = 0
        Me._Articulo_Id = ""
        Me._Tipo = ""
        ' The string becomes a DateTime through Visual Basic's implicit conversion, which compiles
        ' only with Option Strict Off and gives 1 January 1900 as the placeholder date.
        Me._Fecha = "1900/01/01"
        Me._Dato1 = ""
        Me._Dato2 = ""
        Me._Dato3 = ""
        Me._Sincroniza = False
    End Sub
    ''' <summary>The accounting log's fields (part 014, CB_BitacoraGeneral).</summary>
    Public Property tipo_mov As String = ""
    Public Property tipo_doc As String = ""
    Public Property Documento As String = ""
    Public Property Comentario As String = ""
    ''' <summary>
    ''' empresa has no initializer, so it starts at 0, while the string properties around it start
    ''' as empty text; Initialize touches none of these seven properties.
    ''' </summary>
    Public Property empresa As Integer
    Public Property modulo As String = ""
    Public Property Usuario As String = ""
End Class
End Namespace
