' Holds one TRegProveedor_Formato_Archivo_Detalle record. Under an Emp_Id and Formato_Archivo_Id
' it stores an EncaDeta text, an integer Codigo, an Inicio and Largo pair, and Tipo and Formato
' texts. Every property passes straight through to its field, and Initialize clears them all for
' reuse.
Namespace WELVAVEX.AccesoTablas
Public Class TRegProveedor_Formato_Archivo_Detalle

    Private _Emp_Id As Integer
    Private _Formato_Archivo_Id As Integer
    ''' <summary>
    ''' Formato_Archivo_EncaDeta is free text. Any value is accepted, and nothing here restricts it
    ''' to a fixed set.
    ''' </summary>
    Private _Formato_Archivo_EncaDeta As String
    ''' <summary>
    ''' Formato_Archivo_Codigo is an integer here, unlike the text code fields in other records of
    ''' this namespace.
    ''' </summary>
    Private _Formato_Archivo_Codigo As Integer
    ''' <summary>
    ''' Inicio and Largo are two independent integers with no check on sign or size. For example,
    ''' Inicio 0 with Largo -1 is stored as given.
    ''' </summary>
    Private _Formato_Archivo_Inicio As Integer
    Private _Formato_Archivo_Largo As Integer
    ''' <summary>
    ''' Formato_Archivo_Tipo and Formato_Archivo_Formato are plain text with no checks in their
    ''' setters.
    ''' </summary>
    Private _Formato_Archivo_Tipo As String
    Private _Formato_Archivo_Formato As String

    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get

        Set(value As Integer)
            Me._Emp_Id = value
        End Set
    End Property

    Public Property Formato_Archivo_Id() As Integer
        Get
            Return Me._Formato_Archivo_Id
        End Get

        Set(value As Integer)
            Me._Formato_Archivo_Id = value
        End Set
    End Property
    Public Property Formato_Archivo_EncaDeta() As String
        Get
            Return Me._Formato_Archivo_EncaDeta
        End Get

        Set(value As String)
            Me._Formato_Archivo_EncaDeta = value
        End Set
    End Property
    Public Property Formato_Archivo_Tipo() As String
        Get
            Return Me._Formato_Archivo_Tipo
        End Get

        Set(value As String)
            Me._Formato_Archivo_Tipo = value
        End Set
    End Property


    Public Property Formato_Archivo_Codigo() As Integer
        Get
            Return Me._Formato_Archivo_Codigo
        End Get

        Set(value As Integer)
            Me._Formato_Archivo_Codigo = value
        End Set
    End Property

    Public Property Formato_Archivo_Inicio() As Integer
        Get
            Return Me._Formato_Archivo_Inicio
        End Get

        Set(value As Integer)
            Me._Formato_Archivo_Inicio = value
        End Set
    End Property

    Public Property Formato_Archivo_Largo() As Integer
        Get
            Return Me._Formato_Archivo_Largo
        End Get

        Set(value As Integer)
            Me._Formato_Archivo_Largo = value
        End Set
    End Property

    Public Property Formato_Archivo_Formato() As String
        Get
            Return Me._Formato_Archivo_Formato
        End Get

        Set(value As String)
            Me._Formato_Archivo_Formato = value
        End Set
    End Property

    ''' <summary>
    ''' Resets all eight fields. Text becomes empty instead of Nothing, and integers become zero.
    ''' </summary>
    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Formato_Archivo_Id = 0
        Me._Formato_Archivo_EncaDeta = ""
        Me._Formato_Archivo_Codigo = 0
        Me._Formato_Archivo_Inicio = 0
        Me._Formato_Archivo_Largo = 0
        Me._Formato_Archivo_Tipo = ""
        Me._Formato_Archivo_Formato = ""

    End Sub
End Class
End Namespace
