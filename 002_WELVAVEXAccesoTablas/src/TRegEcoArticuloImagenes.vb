' Describes one image attached to an article: its path, whether it is the main image, and an
' update date. Each property maps directly onto one field. The date field is exposed through a
' String property, so values pass through Visual Basic's implicit Date/String conversion on every
' read and write.
Namespace WELVAVEX.AccesoTablas
Public Class TRegEcoArticuloImagenes
    Private _Emp_Id As Integer
    Private _Imagen_Id As Integer
    Private _Articulo_Id As String
    Private _Imagen_Path As String
    Private _Imagen_Principal As Boolean
    Private _Fec_Actualizacion As Date
    Public Property Emp_Id() As Integer
        Get
            Return Me._Emp_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Emp_Id = Value
        End Set
    End Property
    Public Property Imagen_Id() As Integer
        Get
            Return Me._Imagen_Id
        End Get
        Set(ByVal Value As Integer)
            Me._Imagen_Id = Value
        End Set
    End Property
    Public Property Articulo_Id() As String
        Get
            Return Me._Articulo_Id
        End Get
        Set(ByVal Value As String)
            Me._Articulo_Id = Value
        End Set
    End Property
    Public Property Imagen_Path() As String
        Get
            Return Me._Imagen_Path
        End Get
        Set(ByVal Value As String)
            Me._Imagen_Path = Value
        End Set
    End Property
    Public Property Imagen_Principal() As Boolean
        Get
            Return Me._Imagen_Principal
        End Get
        Set(ByVal Value As Boolean)
            Me._Imagen_Principal = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this property converts the text to a Date, and a string that cannot be read as a
    ''' date raises InvalidCastException. Reading it formats the Date back into text, so the string
    ''' you get back may not match the one you wrote.
    ''' </summary>
    Public Property Fec_Actualizacion() As String
        Get
            Return Me._Fec_Actualizacion
        End Get
        Set(ByVal Value As String)
            Me._Fec_Actualizacion = Value
        End Set
    End Property

    Public Sub Initialize()
        Me._Emp_Id = 0
        Me._Imagen_Id = 0
        Me._Articulo_Id = ""
        Me._Imagen_Path = ""
        Me._Imagen_Principal = False
        ' CDate turns the literal into 1 January 1900. That date is used as the empty value
        ' instead of the Date default of 1 January 0001.
        Me._Fec_Actualizacion = CDate("1900/01/01")
    End Sub
End Class
End Namespace
