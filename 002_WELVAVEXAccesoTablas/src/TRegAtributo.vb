' Carries one attribute row for a company: an Integer Id, the owning Emp_Id, and three text fields
' for name, type and type order. Each property reads and writes its backing field with no checks,
' so any value, including Nothing or empty text, is accepted. Initialize returns the record to
' zeros and empty strings so it can be reused.
Namespace WELVAVEX.AccesoTablas
    ''' <summary>
    ''' Attribute record of a company.
    ''' </summary>
    Public Class TRegAtributo

        ''' <summary>
        ''' Numeric id of the attribute. It is 0 both on a new instance and after Initialize.
        ''' </summary>
        Private _Id As Integer
        Private _Emp_Id As Integer
        Private _Nombre As String
        Private _Tipo As String
        ''' <summary>
        ''' Kept as text rather than a number, so any ordering it expresses is not checked here.
        ''' </summary>
        Private _Tipo_Orden As String


        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set(ByVal value As Integer)
                Me._Id = value
            End Set
        End Property

        Public Property Emp_Id() As Integer
            Get
                Return Me._Emp_Id
            End Get
            Set(ByVal value As Integer)
                Me._Emp_Id = value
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

        Public Property Tipo() As String
            Get
                Return Me._Tipo
            End Get
            Set(ByVal value As String)
                Me._Tipo = value
            End Set
        End Property

        Public Property Tipo_Orden() As String
            Get
                Return Me._Tipo_Orden
            End Get
            Set(ByVal value As String)
                Me._Tipo_Orden = value
            End Set
        End Property

        ''' <summary>
        ''' A new instance leaves the strings as Nothing until this is called; after it they are
        ''' empty.
        ''' </summary>
        Public Sub Initialize()
            Me._Id = 0
            Me._Emp_Id = 0
            Me._Nombre = ""
            Me._Tipo = ""
            Me._Tipo_Orden = ""
        End Sub
    End Class
End Namespace
