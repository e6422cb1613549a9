' Describes an article category path five levels deep: a Categoria plus SubCategoria,
' SubCategoria2, SubCategoria3 and SubCategoria4, each stored as an id with its name. It also
' carries a separate Nombre, a Usuario_Id and an update time. Each id and name pair is stored
' independently, so the class does not check that a name matches its id or that the lower levels
' belong to the upper ones. Initialize resets every field so one instance can be refilled for the
' next row.
Namespace WELVAVEX.AccesoTablas
    Public Class TRegSubCategoriaArtNivel4
        Private _Emp_Id As Integer
        ''' <summary>
        ''' Each level keeps its id and its name in separate fields, and callers must set both for
        ''' the level to be complete.
        ''' </summary>
        Private _Categoria_Id As Integer
        Private _Categoria_Nombre As String
        Private _SubCategoria_Id As Integer
        Private _SubCategoria_Nombre As String
        Private _SubCategoria2_Id As Integer
        Private _SubCategoria2_Nombre As String
        Private _SubCategoria3_Id As Integer
        Private _SubCategoria3_Nombre As String
        ''' <summary>
        ''' The deepest level stored. There is no field for a level below SubCategoria4.
        ''' </summary>
        Private _SubCategoria4_Id As Integer
        Private _SubCategoria4_Nombre As String
        ''' <summary>
        ''' Separate from the five level names. The class does not build it from them.
        ''' </summary>
        Private _Nombre As String
        ''' <summary>
        ''' An Integer stored with the row. Like the other ids, it becomes 0 after Initialize.
        ''' </summary>
        Private _Usuario_Id As Integer
        ''' <summary>
        ''' Initialize sets this to a fixed placeholder date rather than the current time.
        ''' </summary>
        Private _Fec_Actualizacion As DateTime

        Public Sub New()

        End Sub

        Public Property Emp_Id() As Integer
            Get
                Return _Emp_Id
            End Get
            Set(ByVal value As Integer)
                _Emp_Id = value
            End Set
        End Property
        Public Property Categoria_Id() As Integer
            Get
                Return _Categoria_Id
            End Get
            Set(ByVal value As Integer)
                _Categoria_Id = value
            End Set
        End Property
        Public Property SubCategoria_Id() As Integer
            Get
                Return _SubCategoria_Id
            End Get
            Set(ByVal value As Integer)
                _SubCategoria_Id = value
            End Set
        End Property
        Public Property SubCategoria2_Id() As Integer
            Get
                Return _SubCategoria2_Id
            End Get
            Set(ByVal value As Integer)
                _SubCategoria2_Id = value
            End Set
        End Property
        Public Property SubCategoria3_Id() As Integer
            Get
                Return _SubCategoria3_Id
            End Get
            Set(ByVal value As Integer)
                _SubCategoria3_Id = value
            End Set
        End Property
        Public Property SubCategoria4_Id() As Integer
            Get
                Return _SubCategoria4_Id
            End Get
            Set(ByVal value As Integer)
                _SubCategoria4_Id = value
            End Set
        End Property

        Public Property Usuario_Id() As Integer
            Get
                Return _Usuario_Id
            End Get
            Set(ByVal value As Integer)
                _Usuario_Id = value
            End Set
        End Property

        Public Property Nombre() As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property

        Public Property Categoria_Nombre() As String
            Get
                Return _Categoria_Nombre
            End Get
            Set(ByVal value As String)
                _Categoria_Nombre = value
            End Set
        End Property
        Public Property SubCategoria_Nombre() As String
            Get
                Return _SubCategoria_Nombre
            End Get
            Set(ByVal value As String)
                _SubCategoria_Nombre = value
            End Set
        End Property
        Public Property SubCategoria2_Nombre() As String
            Get
                Return _SubCategoria2_Nombre
            End Get
            Set(ByVal value As String)
                _SubCategoria2_Nombre = value
            End Set
        End Property
        Public Property SubCategoria3_Nombre() As String
            Get
                Return _SubCategoria3_Nombre
            End Get
            Set(ByVal value As String)
                _SubCategoria3_Nombre = value
            End Set
        End Property
        Public Property SubCategoria4_Nombre() As String
            Get
                Return _SubCategoria4_Nombre
            End Get
            Set(ByVal value As String)
                _SubCategoria4_Nombre = value
            End Set
        End Property

        Public Property Fec_Actualizacion() As DateTime
            Get
                Return _Fec_Actualizacion
            End Get
            Set(ByVal value As DateTime)
                _Fec_Actualizacion = value
            End Set
        End Property


        ''' <summary>
        ''' Resets all fourteen fields. The Integer ids, including Usuario_Id, become 0 through
        ''' Nothing. Every name, including Nombre, becomes an empty string rather than null.
        ''' </summary>
        Sub Initialize()
            _Emp_Id = Nothing
            _Categoria_Id = Nothing
            ' An empty string rather than null at every level, so code joining the five names into
            ' a path after a reset gets empty segments instead of a NullReferenceException.
            _Categoria_Nombre = ""
            _SubCategoria_Id = Nothing
            _SubCategoria_Nombre = ""
            _SubCategoria2_Id = Nothing
            _SubCategoria2_Nombre = ""
            _SubCategoria3_Id = Nothing
            _SubCategoria3_Nombre = ""
            _SubCategoria4_Id = Nothing
            _SubCategoria4_Nombre = ""
            _Nombre = ""
            ' The string is converted to a Date at run time, giving the same placeholder value on
            ' every call.
            _Fec_Actualizacion = CType("1900/01/01", Date)
            _Usuario_Id = Nothing
        End Sub

    End Class
End Namespace
